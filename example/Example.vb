' The library's one short example: reads a charger's status and, given an ENC file, programs it.
'   mono Example.exe PORTNAME [ENCFILE]     (PORTNAME: DQCOM-..., COM... or PCAN-...)
Imports System.Threading
Imports TorvaNo
Imports TorvaNo.Communications

''' <summary>
''' Opens the named port and picks a charger from the port name, then reads one status report
''' through ChargerStatusApp and prints it. If an ENC file is also given, it programs that file
''' through ProgrammerApp. Both apps report through events, and each handler sets a
''' ManualResetEventSlim that Main waits on. Exit code 2 means usage, 1 means failure and 0 means
''' success.
''' </summary>
Public Module Example
    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example PORTNAME [ENCFILE]")
            Return 2
        End If
        Dim port As New PortMaster
        Dim config As New ConfigureDictionary
        config(AbstractPort.CFG_PORTNAME) = args(0)
        If port.Configure(config) <> ErrorCodes.Success Then
            Console.WriteLine("Cannot open port {0}", args(0))
            Return 1
        End If
        Dim charger As AbstractCharger
        ' PCAN port names get a Qmax charger, whose existing protocol takes the port; any other
        ' name gets a QuiQ charger with a new Modbus protocol.
        If args(0).StartsWith(PCANPort.PCAN_COM) Then
            Dim qmax As New QmaxCharger
            qmax.Protocol.Port = port
            charger = qmax
        Else
            charger = New QuiqCharger(New ModbusProtocol With {.Port = port})
        End If

        Dim status As ChargerStatus = Nothing
        Dim reported As New ManualResetEventSlim
        Using statusApp As New ChargerStatusApp
            statusApp.Charger = charger
            AddHandler statusApp.ResultsReported, Sub(s)
                                                      ' Only the first report is kept; later reports just
                                                      ' set the event again.
                                                      If status Is Nothing Then status = s
                                                      reported.Set()
                                                  End Sub
            statusApp.StartWork()
            ' Blocks with no timeout until a report arrives.
            reported.Wait()
            statusApp.CancelAsync(TimeSpan.FromSeconds(10))
        End Using
        Console.Write(status.ToString())
        If args.Length < 2 Then Return 0

        Dim enc As New EncFile
        If Not enc.ReadENC(args(1)) Then
            Console.WriteLine("Cannot read {0}", args(1))
            Return 1
        End If
        Dim result As ProgrammingResult
        Dim completed As New ManualResetEventSlim
        Using programmer As New ProgrammerApp
            programmer.Charger = charger
            AddHandler programmer.ProgressReported, Sub(percent, s) Console.WriteLine("Progress: {0}%", percent)
            AddHandler programmer.ProgrammingCompleted, Sub(r)
                                                            ' Only this handler sets result, and the wait below
                                                            ' makes sure it is set before it is printed.
                                                            result = r
                                                            completed.Set()
                                                        End Sub
            programmer.ProgramEncFileAsync(enc)
            completed.Wait()
        End Using
        Console.WriteLine("Result: {0}", result)
        port.Dispose()
        ' Any result other than Success exits with 1.
        Return If(result = ProgrammingResult.Success, 0, 1)
    End Function
End Module

' Wraps one concrete port (FTDI, serial or PCAN) chosen from the prefix of the configured port
' name, and forwards every port operation to it. Configure must pick a port before receive, send,
' request or buffer discard is used. GetConfiguration and Dispose also work without a configured
' port. GetPortNames does not use the chosen port; it gathers names from temporary instances of
' all three kinds.
Namespace Communications

    ''' <summary>Provides a generic interface to all supported ports.</summary>
    Public Class PortMaster
        Inherits AbstractPort

#Region " Constructors "

        Public Sub New()
            MyBase.New("PortMaster")
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Set only by Configure and left Nothing until then, which GetConfiguration and Dispose
        ''' check for.
        ''' </summary>
        Private device As AbstractPort = Nothing : 'the actual port that gets used here

#End Region

#Region " Public Methods "

        ''' <summary>Configures port setting for target port (SerialPort, FTDIPort, or PCAN port)</summary>
        ''' <param name="config">The settings to configure to port to</param>
        ''' <returns>Success, or BadConfiguration (configuration error)</returns>
        Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
            Dim portName As String = ""

            ' If the name attribute is missing, the call returns BadConfiguration and leaves any
            ' previously chosen port in place.
            If Not (config.TryGetValue(CFG_PORTNAME, portName)) Then
                log.WriteLine("Attribute '{0}' not found.", CFG_PORTNAME)
                Return ErrorCodes.BadConfiguration 'no portname attribute found!
            End If

            ' The first prefix that matches wins, so a name matching both the FTDI and the serial
            ' prefix becomes an FTDI port.
            If Left(portName, QuiqFtdiPort.QUIQ_FTDI_COM.Length) = QuiqFtdiPort.QUIQ_FTDI_COM Then
                device = New QuiqFtdiPort
            ElseIf Left(portName, SerialPort.SERIAL_PORT_PREFIX.Length) = SerialPort.SERIAL_PORT_PREFIX Then
                device = New SerialPort
            ElseIf Left(portName, PCANPort.PCAN_COM.Length) = PCANPort.PCAN_COM Then
                device = New PCANPort
            Else
                ' An unrecognised prefix also leaves the previous port untouched.
                Return ErrorCodes.BadConfiguration 'invalid portname specified.
            End If

            ' The new port checks the rest of the settings itself and stays selected even if its
            ' Configure call fails.
            Return device.Configure(config)
        End Function

        Protected Friend Overrides Sub DiscardInBuffer()
            device.DiscardInBuffer()
        End Sub

        Public Overrides Function GetConfiguration() As ConfigureDictionary
            If device Is Nothing Then
                Return New ConfigureDictionary
            Else
                Return device.GetConfiguration()
            End If
        End Function

        Public Overrides Function GetPortNames() As List(Of String)
            Dim pNames As New List(Of String)

            'Add serial ports
            Try
                ' Each port kind is queried in its own Try, so a failing driver only logs its
                ' error while the others still add their names. Names appear in the order serial,
                ' FTDI, then PCAN.
                Using xcom As New SerialPort
                    pNames.AddRange(xcom.GetPortNames)
                End Using
            Catch ex As Exception
                log.WriteLine("Caught exception: {0}", ex.ToString())
            End Try

            'Add BELVOLOR-COMs
            Try
                Using qfp As New QuiqFtdiPort
                    pNames.AddRange(qfp.GetPortNames)
                End Using
            Catch ex As Exception
                log.WriteLine("Caught exception: {0}", ex.ToString())
            End Try

            'Add PCANs
            Try
                Using pcap As New PCANPort
                    pNames.AddRange(pcap.GetPortNames)
                End Using
            Catch ex As Exception
                log.WriteLine("Caught exception: {0}", ex.ToString())
            End Try

            Return pNames
        End Function

        Public Overrides Function ReceiveMessage(ByRef message() As Byte, ByVal length As Integer) As ErrorCodes
            Return device.ReceiveMessage(message, length)
        End Function

        Public Overrides Function SendMessage(ByVal message() As Byte) As ErrorCodes
            Return device.SendMessage(message)
        End Function

        Public Overrides Function Request(ByVal messageTx() As Byte, ByRef messageRx() As Byte, ByVal length As Integer, ByVal retries As Integer) As ErrorCodes
            Dim err As ErrorCodes = ErrorCodes.Failure

            ' Any exception from the port, including a call before Configure, is logged and
            ' reported as Failure instead of propagating.
            Try
                err = device.Request(messageTx, messageRx, length, retries)
            Catch ex As Exception
                Trace.WriteLine("Failed on Request")
            End Try
            Return err
        End Function

        Protected Friend Overrides Sub Dispose(ByVal disposing As Boolean)
            log.WriteLine("Disposing...")
            If device IsNot Nothing Then
                device.Dispose(disposing)
            End If
            log.WriteLine("Disposed.")
        End Sub

#End Region

    End Class

End Namespace

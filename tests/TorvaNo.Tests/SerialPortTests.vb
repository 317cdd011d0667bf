Imports System.IO
Imports TorvaNo.Communications
Imports Xunit

Public Class SerialPortTests

    ''' <summary>Links a pseudo-terminal named COM7 in the working folder to the charger stand-in
    ''' with socat. Mono's SerialPort needs stubs/ptyshim.c preloaded (./test.sh does it).</summary>
    <Fact>
    Public Sub ComPort_ReadsTheChargerThroughSerialPort()
        ' The shim must already be preloaded by the test script; checking first makes a missing
        ' preload fail here, not later as an obscure port error.
        Assert.Contains("libptyshim.so", Environment.GetEnvironmentVariable("LD_PRELOAD"))
        Using s As New StandIn()
            Dim link As String = Path.Combine(Environment.CurrentDirectory, "COM7")
            ' An earlier run may have left the link behind, so it is deleted first and the wait
            ' below only sees the link the new socat creates.
            File.Delete(link)
            Using socat As Process = Process.Start("socat", String.Format("pty,link={0},raw,echo=0 tcp:127.0.0.1:{1}", link, s.Charger.QuiqPort))
                Try
                    ' The loop waits up to 50 × 100 ms = 5 seconds for the link; if it never shows
                    ' up, the test goes on and fails when the port is configured.
                    For i As Integer = 1 To 50
                        If File.Exists(link) Then Exit For
                        Threading.Thread.Sleep(100)
                    Next
                    Dim config As New ConfigureDictionary From {{"PORTNAME", "COM7"}, {"BAUDRATE", "19200"}, {"PARITY", "odd"},
                        {"STOPBITS", "2"}, {"READTIMEOUT", "100"}, {"SINGLEWIRE", "True"}}
                    ' PORTNAME is already in the settings, so the helper skips looking a name up
                    ' with GetPortNames and only configures and asserts success.
                    Dim port As PortMaster = s.Port("COM", config)

                    Dim status As ChargerStatus = New QuiqCharger(New ModbusProtocol With {.Port = port}).GetStatus()

                    Assert.Equal(ChargerStatus.ChargerConnect.FirmwareAndSoftware, status.ChargerState)
                    Assert.Equal(StandIn.SerialNumber, status.SerialNumber)
                    Assert.Equal(5, status.AlgorithmList.Selected().Id)
                    Dim actual As ConfigureDictionary = port.GetConfiguration()
                    Assert.Equal("19200", actual("BAUDRATE"))
                    ' The parity is given as "odd" but reported as "O", so GetConfiguration
                    ' returns normalized values, not the caller's text.
                    Assert.Equal("O", actual("PARITY"))
                    Assert.Equal("2", actual("STOPBITS"))
                    Assert.Equal("100", actual("READTIMEOUT"))
                    Assert.Equal("True", actual("SINGLEWIRE"))
                Finally
                    If Not socat.HasExited Then socat.Kill()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Configure_RejectsBadNumbersAndUnknownPortNames()
        Using port As New PortMaster
            ' A baud rate that is not a number is rejected with BadConfiguration.
            Assert.Equal(ErrorCodes.BadConfiguration, port.Configure(New ConfigureDictionary From {{"PORTNAME", "COM9"}, {"BAUDRATE", "fast"}}))
            ' A port that cannot be opened keeps the settings read before the failure.
            Assert.Equal(ErrorCodes.BadConfiguration, port.Configure(New ConfigureDictionary From {{"PORTNAME", "COM9"}, {"SINGLEWIRE", "False"}}))
            Assert.Equal("False", port.GetConfiguration()("SINGLEWIRE"))
            ' A name that is not a COM port, or a dongle or adapter from GetPortNames, is
            ' rejected, and so is a dictionary with no PORTNAME at all.
            Assert.Equal(ErrorCodes.BadConfiguration, port.Configure(New ConfigureDictionary From {{"PORTNAME", "LPT1"}}))
            Assert.Equal(ErrorCodes.BadConfiguration, port.Configure(New ConfigureDictionary))
        End Using
    End Sub
End Class

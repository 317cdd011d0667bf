Imports System.IO
Imports TorvaNo.Communications

''' <summary>Runs the charger stand-in in-process and points the dongle and CAN stand-ins at it.</summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>A QuiQ charger with firmware 1.02, software 1.2.3.4 (2.14), algorithms 5 (current)
    ''' and 42 in slots 0 and 1, blank slots 2-9, a new-form serial number, and a Qmax
    ''' charger.</summary>
    Public Const QuiqState As String =
        "reg 1100 0102" & vbLf & "reg 1101 020E" & vbLf & "reg 1110 0000" & vbLf &
        "reg 1111 0001" & vbLf & "reg 1112 0002" & vbLf & "reg 1113 0003" & vbLf & "reg 1114 0004" & vbLf &
        "reg 1102 0005" & vbLf & "reg 1180 0005" & vbLf & "reg 1181 0200" & vbLf & "reg 1182 002A" & vbLf & "reg 1183 0107" & vbLf &
        "reg 1184 03E7" & vbLf & "reg 1185 0000" & vbLf & "reg 1186 03E7" & vbLf & "reg 1187 0000" & vbLf &
        "reg 1188 03E7" & vbLf & "reg 1189 0000" & vbLf & "reg 118A 03E7" & vbLf & "reg 118B 0000" & vbLf &
        "reg 118C 03E7" & vbLf & "reg 118D 0000" & vbLf & "reg 118E 03E7" & vbLf & "reg 118F 0000" & vbLf &
        "reg 1190 03E7" & vbLf & "reg 1191 0000" & vbLf & "reg 1192 03E7" & vbLf & "reg 1193 0000" & vbLf &
        "reg 1C00 0003" & vbLf & "reg 1C01 0002" & vbLf & "reg 1C02 0000" & vbLf & "reg 1C03 0000" & vbLf &
        "reg 1C04 0007" & vbLf & "reg 1C05 02E2" & vbLf & "reg 1C06 3000" & vbLf & "reg 1C07 0140" & vbLf &
        "reg 1C08 3000" & vbLf & "reg 1C09 0140" & vbLf & "reg 1C0A 0320" & vbLf & "reg 1C0B FFE0" & vbLf &
        "reg 1C0C 0028" & vbLf & "reg 1C0D 8000" & vbLf & "reg 1C0E 3000" & vbLf & "reg 1C0F 0001" & vbLf &
        "reg 1C10 FFFE" & vbLf & "reg 1813 0003" & vbLf & "reg 1205 007B" & vbLf & "reg 1840 0100" & vbLf &
        "reg 1A00 0005" & vbLf & "reg 1A01 0020" & vbLf & "reg 15C0 0000" & vbLf & "reg 1C30 0000" & vbLf &
        "factory 28 3132333435362E31323334355831323334353637383920200000" & vbLf &
        "can 0 0102" & vbLf & "can 1 0203" & vbLf & "can 5 0304" & vbLf & "can 6 0405" & vbLf

    Public Const SerialNumber As String = "123456.12345X123456789"

    Public ReadOnly Charger As ChargerStandIn
    Private ReadOnly ports As New List(Of AbstractPort)

    Public Sub New(Optional ByVal state As String = QuiqState)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, state)
        Charger = New ChargerStandIn(path)
        Charger.Start(0, 0)
        Environment.SetEnvironmentVariable("FTD2XX_STANDIN", "127.0.0.1:" & Charger.QuiqPort)
        Environment.SetEnvironmentVariable("PCAN_STANDIN", "127.0.0.1:" & Charger.QmaxPort)
    End Sub

    ''' <summary>A PortMaster configured as a caller does, with the name GetPortNames gives.</summary>
    Public Function Port(ByVal prefix As String, Optional ByVal config As ConfigureDictionary = Nothing) As PortMaster
        Dim pm As New PortMaster
        ports.Add(pm)
        If config Is Nothing Then config = New ConfigureDictionary
        If Not config.ContainsKey(AbstractPort.CFG_PORTNAME) Then
            config(AbstractPort.CFG_PORTNAME) = pm.GetPortNames().First(Function(n) n.StartsWith(prefix))
        End If
        Xunit.Assert.Equal(ErrorCodes.Success, pm.Configure(config))
        Return pm
    End Function

    Public Function Quiq() As QuiqCharger
        Return New QuiqCharger(New ModbusProtocol With {.Port = Port("DQCOM-")})
    End Function

    Public Function Qmax() As QmaxCharger
        Dim charger As New QmaxCharger
        charger.Protocol.Port = Port("PCAN-")
        Return charger
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As AbstractPort In ports
            p.Dispose()
        Next
        Charger.Dispose()
        Environment.SetEnvironmentVariable("FTD2XX_STANDIN", Nothing)
        Environment.SetEnvironmentVariable("PCAN_STANDIN", Nothing)
    End Sub
End Class

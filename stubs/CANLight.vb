' Stand-in for the PCAN-Light API (CANLight) and a PCAN-USB adapter, compiled into the library.
' The CAN bus is carried as UDP datagrams on loopback: each frame is one datagram holding
' TCLightMsg.ToDataBytes. The bus address comes from the setting PCAN_STANDIN (for example
' 127.0.0.1:5021, where the charger stand-in listens); without it there is no adapter.
Imports System.Net
Imports System.Net.Sockets

Namespace Communications.PCANLight
    Public Class CANLight

        Private Shared client As UdpClient
        Private Shared filterFrom As UInt32 = 0
        Private Shared filterTo As UInt32 = MaxIDValues.MAX_EXTENDED_ID

        Private Shared Function BusAddress() As IPEndPoint
            Dim setting As String = Environment.GetEnvironmentVariable("PCAN_STANDIN")
            If String.IsNullOrEmpty(setting) Then Return Nothing
            Dim parts As String() = setting.Split(":"c)
            Return New IPEndPoint(IPAddress.Parse(parts(0)), CInt(parts(1)))
        End Function

        Public Shared Function VersionInfo(ByVal hw As HardwareType, ByRef info As String) As CANResult
            Dim address As IPEndPoint = BusAddress()
            If address Is Nothing Then Return CANResult.ERR_ILLHW
            info = "PCAN-Light stand-in" & vbLf & "UDP bus " & address.ToString()
            Return CANResult.ERR_OK
        End Function

        Public Shared Function Init(ByVal hw As HardwareType, ByVal baud As Baudrates, ByVal frames As FramesType) As CANResult
            Dim address As IPEndPoint = BusAddress()
            If address Is Nothing Then Return CANResult.ERR_ILLHW
            If client IsNot Nothing Then client.Close()
            client = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            client.Connect(address)
            Return CANResult.ERR_OK
        End Function

        ''' <summary>ERR_ILLHW until Init has opened the adapter.</summary>
        Public Shared Function GetUSBDeviceNr(ByRef deviceNr As Long) As CANResult
            If client Is Nothing Then Return CANResult.ERR_ILLHW
            deviceNr = 0
            Return CANResult.ERR_OK
        End Function

        Public Shared Function MsgFilter(ByVal hw As HardwareType, ByVal fromId As UInt32, ByVal toId As UInt32, ByVal frames As FramesType) As CANResult
            filterFrom = fromId
            filterTo = toId
            Return CANResult.ERR_OK
        End Function

        Public Shared Function Write(ByVal hw As HardwareType, ByVal msg As TCLightMsg) As CANResult
            If client Is Nothing Then Return CANResult.ERR_ILLHW
            Dim bytes As Byte() = msg.ToDataBytes()
            client.Send(bytes, bytes.Length)
            Return CANResult.ERR_OK
        End Function

        ''' <summary>Frames with an ID outside the filter range are dropped.</summary>
        Public Shared Function Read(ByVal hw As HardwareType, ByRef msg As TCLightMsg) As CANResult
            If client Is Nothing Then Return CANResult.ERR_ILLHW
            Dim sender As IPEndPoint = Nothing
            Do While client.Available > 0
                Dim frame As New TCLightMsg
                If frame.FromDataBytes(client.Receive(sender)) AndAlso
                   CUInt(frame.ID) >= filterFrom AndAlso CUInt(frame.ID) <= filterTo Then
                    msg = frame
                    Return CANResult.ERR_OK
                End If
            Loop
            Threading.Thread.Sleep(1)
            Return CANResult.ERR_QRCVEMPTY
        End Function

        ''' <summary>Empties the receive queue.</summary>
        Public Shared Function ResetClient(ByVal hw As HardwareType) As CANResult
            If client Is Nothing Then Return CANResult.ERR_ILLHW
            Dim sender As IPEndPoint = Nothing
            Do While client.Available > 0
                client.Receive(sender)
            Loop
            Return CANResult.ERR_OK
        End Function

    End Class
End Namespace

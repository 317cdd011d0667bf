' Connects this program's port interface to a PCAN USB adapter through the CANLight wrapper.
' Configure initializes the USB hardware at 250K with extended frames, and GetPortNames reports
' the attached device under a single "PCAN-" name. SendMessage and ReceiveMessage convert between
' raw byte arrays and TCLightMsg frames, and each send or receive is logged. Every hardware call
' targets HardwareType.USB, so each instance's only own setting is its read timeout.
Imports System.Runtime.InteropServices
Imports TorvaNo.Communications.PCANLight

Namespace Communications
    Public Class PCANPort
        Inherits AbstractPort

#Region " Fields "
        ''' <summary>
        ''' Prefix for names reported by GetPortNames; device number 3 yields "PCAN-3".
        ''' </summary>
        Public Const PCAN_COM As String = "PCAN-"
        ''' <summary>
        ''' Upper bound, in milliseconds, on how long ReceiveMessage polls the receive queue before
        ''' giving up; it is public and can be changed per instance.
        ''' </summary>
        Public ReadTimeoutMs As Integer = 500
#End Region

#Region " Methods "

#Region " Constructor "
        Public Sub New()
            MyBase.New("PCANPort")
            SingleWireLink = False
        End Sub
#End Region

#Region " Configure "
        ''' <summary>
        ''' The config argument is ignored, so bitrate and frame type are fixed. Any CANLight result
        ''' other than ERR_OK becomes PortNotConfigured, so the specific driver error is not passed
        ''' back to the caller.
        ''' </summary>
        Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
            Dim ret As ErrorCodes = ErrorCodes.Failure
            Dim retPcan As CANResult
            retPcan = CANLight.Init(HardwareType.USB, Baudrates.BAUD_250K, FramesType.INIT_TYPE_EX)

            Select Case retPcan

                Case CANResult.ERR_OK
                    ret = ErrorCodes.Success

                Case Else
                    ret = ErrorCodes.PortNotConfigured

            End Select

            Return ret
        End Function
#End Region

#Region " GetConfiguration "
        ''' <summary>
        ''' Returns an empty dictionary, since Configure takes no settings from its argument.
        ''' </summary>
        Public Overrides Function GetConfiguration() As ConfigureDictionary
            Return New ConfigureDictionary

        End Function
#End Region

#Region " GetPortNames "
        ''' <summary>
        ''' Returns at most one name, built from the USB device number. The list is empty if the
        ''' version query fails or no device number is obtained.
        ''' </summary>
        Public Overrides Function GetPortNames() As List(Of String)
            Dim ret As New List(Of String)
            Dim retPcan As CANResult
            Dim ver As String = ""

            retPcan = CANLight.VersionInfo(HardwareType.USB, ver)
            ver = ver.Replace(vbLf, vbCrLf)

            If retPcan = CANResult.ERR_OK Then
                Dim nr As Long = 0
                retPcan = CANLight.GetUSBDeviceNr(nr)
                If retPcan = CANResult.ERR_OK Then
                    ret.Add(PCAN_COM & CStr(nr))

                ElseIf retPcan = CANResult.ERR_ILLHW Then
                    ' ERR_ILLHW is handled by initializing with the same settings as Configure and
                    ' asking for the device number once more; if that also fails, the list stays
                    ' empty.
                    retPcan = CANLight.Init(HardwareType.USB, Baudrates.BAUD_250K, FramesType.INIT_TYPE_EX)

                    If retPcan = CANResult.ERR_OK Then
                        retPcan = CANLight.GetUSBDeviceNr(nr)
                        If retPcan = CANResult.ERR_OK Then
                            ret.Add(PCAN_COM & CStr(nr))

                        End If
                    End If
                End If
            End If

            Return ret
        End Function

#End Region

#Region " DiscardInBuffer "
        ''' <summary>
        ''' Sometimes we need to flush the USB input
        ''' buffer. This resets the USB client.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Sub DiscardInBuffer()

            CANLight.ResetClient(HardwareType.USB)

        End Sub
#End Region

        ' Not using this anymore
        Private Class TCLightMsgList : Inherits List(Of TCLightMsg)
            Public Overloads Sub AddOrUpdate(ByVal msg As TCLightMsg)
                Dim inList As TCLightMsg = Find(msg.ID)

                If inList IsNot Nothing Then
                    inList.ID = msg.ID
                    inList.MsgType = msg.MsgType
                    inList.Len = msg.Len
                    inList.DATA = msg.DATA

                Else
                    Dim newMsg As New TCLightMsg

                    newMsg.ID = msg.ID
                    newMsg.MsgType = msg.MsgType
                    newMsg.Len = msg.Len
                    newMsg.DATA = msg.DATA
                    Me.Add(newMsg)

                End If
            End Sub

            Public Overloads Function Find(ByVal CanId As Integer) As TCLightMsg
                Dim ret As TCLightMsg

                For Each m As TCLightMsg In Me
                    If m.ID = CanId Then
                        ret = m
                        Exit For
                    End If
                Next

                Return ret
            End Function
        End Class

#Region " ReceiveMessage "
        Public Overrides Function ReceiveMessage(ByRef message() As Byte, ByVal length As Integer) As ErrorCodes
            Dim result As ErrorCodes = ErrorCodes.Failure
            Dim errCode As CANResult
            Dim msg As New TCLightMsg
            ' The deadline is fixed once, before polling starts; with the default 500 ms, a call
            ' made at 10:00:00.000 stops polling at or after 10:00:00.500.
            Dim endTime As Date = Now.AddMilliseconds(ReadTimeoutMs)

            ' The receive queue on the USB stick has at most one message on it (5/14/2008)
            ' and even then, it's got to be an incoming message from the device.  So, no
            ' need to count messages, worry about bus errors, etc.  Just read it until we
            ' time out.

            Do
                ' Polls without sleeping, and any result other than an empty queue ends the loop,
                ' so driver errors end it as well as success. Read runs before the deadline test,
                ' so at least one read is attempted even when ReadTimeoutMs is zero or negative.
                errCode = CANLight.Read(HardwareType.USB, msg)
            Loop Until (errCode <> CANResult.ERR_QRCVEMPTY) Or (Now >= endTime)
            ' On a timeout errCode is still ERR_QRCVEMPTY, which is logged and returns Failure,
            ' and message is not assigned. The length argument is not used, because the array size
            ' comes from ToDataBytes.
            If errCode = CANResult.ERR_OK Then
                message = msg.ToDataBytes()
                result = ErrorCodes.Success
                log.WriteLine("RX: {0}", CBytesToHex(message))
            Else
                log.WriteLine("RX: {0}", errCode.ToString)
            End If

            Return result
        End Function
#End Region

#Region " SendMessage "
        Public Overrides Function SendMessage(ByVal message() As Byte) As ErrorCodes
            Dim result As ErrorCodes = ErrorCodes.Failure
            Dim msg As New TCLightMsg
            Dim errCode As CANResult

            ' FromDataBytes decides whether the bytes form a usable frame; when it returns False
            ' nothing is written to the bus.
            If msg.FromDataBytes(message) Then
                errCode = CANLight.Write(HardwareType.USB, msg)
                If errCode = CANResult.ERR_OK Then
                    result = ErrorCodes.Success
                    log.WriteLine("TX: {0}", CBytesToHex(message))
                Else
                    log.WriteLine("TX: {0}", errCode.ToString)
                End If
            Else
                log.WriteLine("TX: message is invalid")
            End If

            Return result
        End Function
#End Region
#End Region

    End Class
End Namespace

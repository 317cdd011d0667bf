Namespace Communications.PCANLight
    ''' <summary>
    ''' One CAN frame. ToDataBytes packs the whole frame, so it can travel through
    ''' AbstractPort.Request as a byte array: ID (4 bytes, low byte first), MsgType, Len, then the
    ''' 8 DATA bytes.
    ''' </summary>
    Public Class TCLightMsg

        Public Const FRAME_SIZE As Integer = 14

        Public ID As Integer
        Public MsgType As MsgTypes
        Public Len As Byte
        Public DATA(7) As Byte

        Public Function ToDataBytes() As Byte()
            Dim bytes(FRAME_SIZE - 1) As Byte
            BitConverter.GetBytes(ID).CopyTo(bytes, 0)
            bytes(4) = CByte(MsgType And &HFF)
            bytes(5) = Len
            DATA.CopyTo(bytes, 6)
            Return bytes
        End Function

        ''' <summary>
        ''' Returns False, leaving this frame as it was, for bytes that are no frame: a wrong size
        ''' or a length past 8.
        ''' </summary>
        Public Function FromDataBytes(ByVal bytes As Byte()) As Boolean
            If bytes Is Nothing OrElse bytes.Length <> FRAME_SIZE OrElse bytes(5) > 8 Then Return False
            ID = BitConverter.ToInt32(bytes, 0)
            MsgType = CType(bytes(4), MsgTypes)
            Len = bytes(5)
            DATA = New Byte(7) {}
            Array.Copy(bytes, 6, DATA, 0, 8)
            Return True
        End Function

    End Class
End Namespace

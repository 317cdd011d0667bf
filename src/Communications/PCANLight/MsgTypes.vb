' Bit flags for message kinds; combine them with Or, with standard as the zero value.
Namespace Communications.PCANLight
    <Flags()> _
    Public Enum MsgTypes

        MSGTYPE_STANDARD = &H0
        MSGTYPE_RTR = &H1
        MSGTYPE_EXTENDED = &H2
        MSGTYPE_STATUS = &H80

    End Enum
End Namespace

' Two frame-type codes: 0 for standard frames and 1 for extended frames.
Namespace Communications.PCANLight
    Public Enum FramesType As Integer

        INIT_TYPE_ST = 0
        INIT_TYPE_EX = 1
    End Enum
End Namespace

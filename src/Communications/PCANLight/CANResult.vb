Namespace Communications.PCANLight
    ''' <summary>
    ''' Results of the CANLight calls that PCANPort tests for.
    ''' </summary>
    Public Enum CANResult As Integer

        ERR_OK = &H0
        ERR_QRCVEMPTY = &H20
        ERR_ILLHW = &H1400

    End Enum
End Namespace

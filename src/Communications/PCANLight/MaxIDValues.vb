' Largest standard (11-bit, 0x7FF) and extended (29-bit, 0x1FFFFFFF) CAN identifier values.
Namespace Communications.PCANLight
    Public Enum MaxIDValues

        MAX_STANDARD_ID = &H7FF
        MAX_EXTENDED_ID = &H1FFFFFFFI

    End Enum
End Namespace

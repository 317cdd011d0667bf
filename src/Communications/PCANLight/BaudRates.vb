' Names nine bit rates, from 1M down to 5K, each stored as a fixed Short code.
Namespace Communications.PCANLight
    Public Enum Baudrates As Short

        BAUD_1M = &H14
        BAUD_500K = &H1C
        BAUD_250K = &H11C
        BAUD_125K = &H31C
        BAUD_100K = &H432F
        BAUD_50K = &H472F
        BAUD_20K = &H532F
        BAUD_10K = &H672F
        BAUD_5K = &H7F7F

    End Enum
End Namespace

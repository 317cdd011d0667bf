' Fixed Integer codes for adapter hardware kinds; the values skip 2 through 4.
Namespace Communications.PCANLight
    Public Enum Hardware As Integer

        HW_ISA = 1
        HW_DONGLE_SJA = 5
        HW_DONGLE_SJA_EPP = 6
        HW_DONGLE_PRO = 7
        HW_DONGLE_PRO_EPP = 8
        HW_ISA_SJA = 9
        HW_PCI = 10


    End Enum
End Namespace

' Variants are numbered from 0 in declaration order, so reordering members changes their values.
Namespace Communications.PCANLight
    Public Enum HardwareType As Short

        ISA_1CH
        ISA_2CH
        PCI_1CH
        PCI_2CH
        PCC_1CH
        PCC_2CH
        USB
        DNP
        DNG

    End Enum
End Namespace

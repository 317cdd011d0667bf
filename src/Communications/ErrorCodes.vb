' General outcome codes, with separate failures for unconfigured ports and bad configuration.
Namespace Communications
    Public Enum ErrorCodes As Integer

        Success
        Failure

        PortNotConfigured
        BadConfiguration

    End Enum
End Namespace

' Programming outcomes numbered from 0, with Success as 0 and four other outcomes after it.
Namespace Communications
    Public Enum ProgrammingResult As Integer

        Success
        ChargerNotDetected
        ChargerFull
        ProgrammingFailure
        WrongDecryptionKey

    End Enum
End Namespace

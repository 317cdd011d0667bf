''' <summary>
''' Reads each named file into a new EncFile and appends it to this list, even when its read fails.
''' </summary>
Public Class EncFileList
    Inherits List(Of EncFile)

    Public Function ReadENCs(ByVal filenames As List(Of String)) As Boolean
        Dim success As Boolean = True

        For Each filename As String In filenames
            Dim enc As New EncFile()
            ' And, unlike AndAlso, still calls ReadENC for every later file after a failure.
            success = success And enc.ReadENC(filename)
            Me.Add(enc)
        Next

        Return success

    End Function


End Class

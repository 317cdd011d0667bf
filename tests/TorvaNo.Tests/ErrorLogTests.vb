Imports System.IO
Imports Xunit

Public Class ErrorLogTests

    ''' <summary>The ErrorLog file in the working folder that holds the text.</summary>
    Private Shared Function FileWith(ByVal text As String) As String
        ' Returns the bare file name, or Nothing if no file matches. FileShare.ReadWrite lets it
        ' open a file that the log may still hold open for writing.
        For Each path As String In Directory.GetFiles(Environment.CurrentDirectory, "ErrorLog*.txt")
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(fs)
                If reader.ReadToEnd().Contains(text) Then Return IO.Path.GetFileName(path)
            End Using
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub WriteLine_StampsEachLineAndCopiesItToAttachedWriters()
        Dim log As New ErrorLog("LogTest")
        Dim attached As TextWriter = New StringWriter
        log.AddDebugLog(attached)
        Dim marker As String = Guid.NewGuid().ToString("N")
        log.WriteLine("first {0} {1}", marker, 42)
        log.RemoveDebugLog(attached)
        log.WriteLine("second {0}", marker)

        Dim copied As String = attached.ToString()
        ' Only the first line reaches the attached writer, because the writer is removed before
        ' the second line. The pattern expects the name, the thread id, a ten-digit stamp in angle
        ' brackets, then the text.
        Assert.Matches("^LogTest\(" & Threading.Thread.CurrentThread.ManagedThreadId & "\):<\d{10}>first " & marker & " 42\r?\n$", copied)
        Dim file As String = FileWith("second " & marker)
        Assert.NotNull(file)
        ' Each writer stamps its own copy, so a tick may pass between them; the text after the stamp is the same.
        Assert.Equal(file, FileWith(">first " & marker & " 42"))
    End Sub

    <Fact>
    Public Sub WriteLine_RollsToTheNextFilePastTheSizeLimit()
        Dim log As New ErrorLog("LogTest")
        Dim before As String = Guid.NewGuid().ToString("N"), after As String = Guid.NewGuid().ToString("N")
        ' One line longer than MAX_SIZE_BYTES, so the next line has to go to another file.
        log.WriteLine(before & New String("x"c, CInt(ErrorLog.MAX_SIZE_BYTES)))
        log.WriteLine(after)
        ' Substring(8) drops "ErrorLog", so "ErrorLog3.txt" gives 3 and the next line is expected
        ' in ErrorLog4.txt. The number wraps to 0 after the last file number.
        Dim first As Integer = CInt(FileWith(before).Substring(8).Replace(".txt", ""))
        Assert.Equal("ErrorLog" & (first + 1) Mod ErrorLog.MAX_NUMBER_OF_LOGFILES & ".txt", FileWith(after))
    End Sub
End Class

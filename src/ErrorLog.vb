' Writes formatted lines, each tagged with the instance id, thread id and elapsed ticks, to a
' rotating set of files named ErrorLog0.txt to ErrorLog99.txt and to any registered writers. The
' open file, the writer list and the lock are Shared, so all instances write to the same place.
' Each instance only supplies its own id prefix.
Imports System.IO
Imports System.Threading

Public Class ErrorLog
    Private Shared ReadOnly lockObj As New Object()

    Private Shared internalLogNumber As Integer = 0
    Private Shared internalLogfile As StreamWriter = Nothing
    Private Shared otherLogfiles As New Generic.List(Of TextWriter)()

    Private id As String
    Public Const MAX_SIZE_BYTES As Long = 1048576
    Public Const MAX_NUMBER_OF_LOGFILES As Integer = 100

    ''' <summary>
    ''' Opens the first ErrorLog number that can be created, truncating it. If none opens,
    ''' internalLogfile stays Nothing and only registered writers get lines.
    ''' </summary>
    Shared Sub New()
        ' Try to roll the messages
        For i As Integer = 0 To MAX_NUMBER_OF_LOGFILES - 1
            Dim logName As String = "ErrorLog" & i & ".txt"
            Try
                Dim fs = New FileStream(logName, FileMode.Create, FileAccess.Write, FileShare.Read, 8, FileOptions.WriteThrough)
                internalLogfile = New StreamWriter(fs)
                internalLogNumber = i
            Catch ex As Exception
                internalLogfile = Nothing
                Continue For
            End Try
            ' Reached only after a successful open, because failures continue to the next number.
            Exit For
        Next

    End Sub


    Public Sub New(ByVal textId As String)
        id = textId
    End Sub


    Private Shared m_nStartStamp As Integer = Integer.MinValue
    Private Function StampTheTime() As String
        Dim ticks As Integer = Environment.TickCount
        ' Resets the origin on the first call, or when TickCount wraps below it. With a start of
        ' 5000 and a current value of 8250, the stamp is <0000003250>.
        If m_nStartStamp = Integer.MinValue OrElse ticks < m_nStartStamp Then m_nStartStamp = ticks
        Return String.Format("<{0:D10}>", CLng(ticks) - m_nStartStamp)
    End Function


    Public Sub WriteLine(ByVal line As String, ByVal ParamArray arg() As Object)
        SyncLock (lockObj)
            If internalLogfile IsNot Nothing Then
                ' Size is checked before writing, so a file can pass 1 MiB by one line.
                If (internalLogfile.BaseStream.Length() > MAX_SIZE_BYTES) Then
                    ' After ErrorLog99.txt the number wraps to 0, and FileMode.Create overwrites
                    ' that old file.
                    internalLogNumber = (internalLogNumber + 1) Mod MAX_NUMBER_OF_LOGFILES
                    Dim newFilename = "ErrorLog" & internalLogNumber & ".txt"
                    Try
                        internalLogfile.Dispose()

                        Dim fs = New FileStream(newFilename, FileMode.Create, FileAccess.Write, FileShare.Read, 8, FileOptions.WriteThrough)
                        internalLogfile = New StreamWriter(fs)
                    Catch ex As Exception
                        ' Rotation runs only while a file is open, so after this no file is
                        ' written again.
                        internalLogfile = Nothing
                    End Try
                End If

                If internalLogfile IsNot Nothing Then
                    internalLogfile.WriteLine(Me.id & "(" & Thread.CurrentThread.ManagedThreadId & "):" & StampTheTime() & line, arg)
                    internalLogfile.Flush()
                End If
            End If

            ' Registered writers still receive lines when no file is open.
            For Each tw As TextWriter In otherLogfiles
                tw.WriteLine(Me.id & "(" & Thread.CurrentThread.ManagedThreadId & "):" & StampTheTime() & line, arg)
                tw.Flush()
            Next
        End SyncLock

    End Sub


    Public Sub AddDebugLog(ByRef log As TextWriter)
        SyncLock (lockObj)
            otherLogfiles.Add(log)
        End SyncLock

    End Sub


    Public Sub RemoveDebugLog(ByRef log As TextWriter)
        SyncLock (lockObj)
            otherLogfiles.Remove(log)
        End SyncLock

    End Sub


End Class

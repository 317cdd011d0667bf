Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Threading

Namespace Communications
''' <summary>
''' Base for an app that runs one long task on a single BackgroundWorker; derived classes supply the
''' three handlers, which are wired to bw through Handles.
''' </summary>
Public MustInherit Class AbstractApp
    Implements IDisposable

    Protected log As ErrorLog

    Protected Sub New(ByVal derivedClassName As String)
        log = New ErrorLog(derivedClassName)
        ' Both flags must be on, or ReportProgress and CancelAsync on this worker throw
        ' InvalidOperationException.
        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True
    End Sub

    Protected WithEvents bw As New BackgroundWorker
    Protected MustOverride Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles bw.DoWork

    Protected MustOverride Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles bw.ProgressChanged
    Protected MustOverride Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles bw.RunWorkerCompleted

    ''' <summary>
    ''' Requests cancellation, then polls every 100 ms until the worker stops or the timeout passes,
    ''' and returns either way. For example, a one second timeout gives steps 0 to 1000, so up to 11
    ''' sleeps.
    ''' </summary>
    Public Sub CancelAsync(ByVal timeout As TimeSpan)

        bw.CancelAsync()
        For i As Integer = 0 To CInt(timeout.TotalMilliseconds) Step 100
            Thread.Sleep(100)
            If Not bw.IsBusy Then Exit For
        Next
    End Sub

    Protected Overridable Sub FreeUnmanagedResources()
        '   Free the object's unmanaged resources
    End Sub
    Protected Overridable Sub FreeSharedUnmanagedResources()
        '   Free the class's shared unmanaged resources
    End Sub

#Region " IDisposable Support "
    '	Do not change or add Overridable to these methods.
    '	Put cleanup code in Dispose(ByVal disposing As Boolean).
    Private disposedValue As Boolean = False		' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                '   free other state (managed objects)
                FreeUnmanagedResources()
                ' The worker is disposed only on an explicit Dispose, after the derived cleanup
                ' has run.
                Me.bw.Dispose()
            End If

            '   free your own state (unmanaged objects)
            FreeSharedUnmanagedResources()
        End If
        Me.disposedValue = True
    End Sub

    '	This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        '	Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
End Namespace

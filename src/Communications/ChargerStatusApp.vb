' Polls the charger for status in the background and hands each result to subscribers of
' ResultsReported. DoWork calls Charger.GetStatus about every 500 ms and passes the ChargerStatus
' through ReportProgress as UserState; ProgressChanged casts it back and raises the event. Charger
' must be assigned before StartWork is called.
Namespace Communications

    Public Class ChargerStatusApp
        Inherits AbstractApp

#Region "Event Delegates"
        Public Delegate Sub ResultsReportedEventHandler(ByVal status As ChargerStatus)
        Public Event ResultsReported As ResultsReportedEventHandler
#End Region

#Region "Member Variables"

        Public Charger As AbstractCharger

#End Region

#Region "Private Variables"

        Const SLEEP_TIME_MS As Integer = 500

#End Region

#Region "Inherited Members"

        Public Sub New()
            MyBase.New("ChargerStatusApp")
        End Sub

        Public Sub StartWork()
            ' RunWorkerAsync is called only when IsBusy is False, so calling StartWork again while
            ' polling does nothing.
            If bw.IsBusy <> True Then bw.RunWorkerAsync()
        End Sub

        Public Sub StopWork()
            bw.CancelAsync()
        End Sub

        Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            Dim status As ChargerStatus = Nothing

            Do
                status = Charger.GetStatus()

                ' A status fetched after cancellation was requested is dropped without being
                ' reported.
                If bw.CancellationPending = False Then
                    bw.ReportProgress(0, status)
                    System.Threading.Thread.Sleep(SLEEP_TIME_MS)
                End If
            Loop Until bw.CancellationPending

            e.Cancel = True
        End Sub

        Protected Overrides Sub ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
            Dim status As ChargerStatus = CType(e.UserState, ChargerStatus)

            RaiseEvent ResultsReported(status)
        End Sub

        Protected Overrides Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        End Sub

#End Region

    End Class

End Namespace

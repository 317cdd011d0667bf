Namespace Communications

    ''' <summary>Programs and Removes or collects events from BELVOLOR-Family Chargers</summary>
    Public Class ProgrammerApp
        Inherits AbstractApp

        ''' <summary>
        ''' Must be set before any async call, because DoWork uses it without a check. GetEvents
        ''' also requires it to be a QuiqCharger, or the DirectCast throws.
        ''' </summary>
        Public Charger As AbstractCharger

#Region " Constructors "

        Public Sub New()
            MyBase.New("ProgrammerApp")
        End Sub

#End Region

#Region " Events "

        Public Event ProgrammingCompleted(ByVal result As ProgrammingResult)
        Public Event ProgressReported(ByVal percentComplete As Integer, ByVal status As ChargerStatus)

#End Region

#Region " Public Methods "


#Region " Programming "

        ''' <summary>Programs the respective Firmware, Software, Syntax, Hourmeter, from the ENC file into the charger.</summary>
        ''' <remarks>This is done asynchronously.  To catch errors, you must handle the ProgrammingCompleted Event.</remarks>
        Public Sub ProgramEncFileAsync(ByVal enc As EncFile)
            ' All operations share one BackgroundWorker. Starting another while one runs makes
            ' RunWorkerAsync throw InvalidOperationException.
            bw.RunWorkerAsync(enc)
        End Sub

        ''' <summary>Only used for special purposes.  Do not use.</summary>
        ''' <param name="encs">A list of ENC files, which will each be downloaded into the charger, one after another.</param>
        Public Sub ProgramEncFileAsync(ByVal encs As EncFileList)
            bw.RunWorkerAsync(encs)
        End Sub

#End Region

#Region " Removal "

        ''' <summary>Grabs any events that may be stored on the charger.</summary>
        ''' <remarks>This is done asynchronously.  To catch the results, you must handle the ProgrammingCompleted Event as usual.</remarks>
        Public Sub GetEvents()
            ' The empty list only marks the operation for DoWork, which picks the job by the
            ' argument's type.
            Dim list As New List(Of QuiqCharger.RawChargeEvent)
            bw.RunWorkerAsync(list)
        End Sub

        ''' <summary>Removes Algorithms from the Unlocked Slots that have been Overwritten</summary>
        ''' <remarks>This is done asynchronously.  To catch the results, you must handle the ProgrammingCompleted Event as usual.</remarks>
        Public Sub RemoveAlgorithmsAsync(ByVal algs As AlgorithmSlotList)
            bw.RunWorkerAsync(algs)
        End Sub

#End Region

#End Region

#Region " Local Methods "

#Region " BackgroundWorker Overrides "
        ''' <summary>Actually calls the specified programming process from within the thread</summary>
        Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            ' Types are matched exactly, so a subclass of EncFile or of the list types runs no
            ' branch and e.Result stays Nothing.
            If e.Argument.GetType Is GetType(EncFile) Then
                Dim enc As EncFile = e.Argument
                e.Result = Charger.ProgramEncFile(enc, bw, e)

            ElseIf e.Argument.GetType Is GetType(EncFileList) Then
                Dim encs As EncFileList = e.Argument
                e.Result = Charger.ProgramEncFiles(encs, bw, e)

            ElseIf e.Argument.GetType Is GetType(AlgorithmSlotList) Then
                Dim algs As AlgorithmSlotList = e.Argument
                e.Result = Charger.RemoveAlgorithms(algs, bw, e)

            ElseIf e.Argument.GetType Is GetType(List(Of QuiqCharger.RawChargeEvent)) Then
                ' The event listing is cleared so events from a previous run are not mixed into
                ' this one.
                DirectCast(Charger, QuiqCharger).ChargeEvents = New List(Of QuiqCharger.RawChargeEvent) 'reset the event listing before beginning
                e.Result = Charger.GetEvents(bw, e)

            End If
        End Sub

        ''' <summary>Updates the user with the percentage complete as the programming progresses.</summary>
        Protected Overrides Sub ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
            Dim percentComplete As Integer = e.ProgressPercentage

            'NOTE: 'user state' holds the current charger's status and algorithm list at the time the progress change is reported.
            Dim stat As ChargerStatus = e.UserState
            ' UserState is Nothing for the plain percentage reports from ProgramAllFlash, so
            ' handlers of ProgressReported must accept a Nothing status.
            If Not (stat Is Nothing) Then
                If stat.ChargerState <> ChargerStatus.ChargerConnect.NotConnected Then
                    stat.ChargerState = DirectCast(e.UserState, ChargerStatus).ChargerState
                End If
            End If

            'alert program of pgm progress
            RaiseEvent ProgressReported(percentComplete, stat)
        End Sub

        ''' <summary>Notifies the user the programming has completed and how.</summary>
        Protected Overrides Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            Dim result As ProgrammingResult = ProgrammingResult.ProgrammingFailure

            ' Reading e.Result on a cancelled or failed run throws, so cancellation and an
            ' exception in the work are always reported as ProgrammingFailure.
            If Not (e.Cancelled) AndAlso e.Error Is Nothing Then
                result = CType(e.Result, ProgrammingResult)
            End If

            RaiseEvent ProgrammingCompleted(result)
        End Sub

#End Region

#End Region

    End Class

End Namespace

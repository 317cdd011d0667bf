Imports System.Threading
Imports TorvaNo.Communications
Imports Xunit

Public Class ProgrammingTests

    ''' <summary>Starts one ProgrammerApp job and waits for ProgrammingCompleted.</summary>
    Friend Shared Function RunJob(ByVal app As ProgrammerApp, ByVal start As Action, Optional ByVal progress As List(Of Integer) = Nothing) As ProgrammingResult
        Dim done As New ManualResetEventSlim
        Dim result As ProgrammingResult = CType(-1, ProgrammingResult)
        ' The result is stored before done is set, so it is in place when Wait returns.
        AddHandler app.ProgrammingCompleted, Sub(r)
                                                 result = r
                                                 done.Set()
                                             End Sub
        ' Progress may arrive off the test thread, so additions are locked. The handlers stay
        ' attached to app after RunJob returns.
        If progress IsNot Nothing Then AddHandler app.ProgressReported, Sub(p, st)
                                                                            SyncLock progress
                                                                                progress.Add(p)
                                                                            End SyncLock
                                                                        End Sub
        ' The handlers are attached first, so no early event is missed.
        start()
        ' Fails if the job does not complete within 120 s.
        Assert.True(done.Wait(120000))
        Return result
    End Function

    ''' <summary>
    ''' A 300-byte image whose first four bytes are the version parts, so Software(3, 1, 4, 1) reads
    ''' back as 3.1.4.1.
    ''' </summary>
    Private Shared Function Software(ByVal a As Byte, ByVal b As Byte, ByVal c As Byte, ByVal d As Byte) As Byte()
        Dim image As Byte() = EncFiles.AlgorithmImage(0, 0, 0, 300)
        image(0) = a : image(1) = b : image(2) = c : image(3) = d
        Return image
    End Function

    <Fact>
    Public Sub ProgramEncFileAsync_FlashesSoftwareAndAlgorithmsAndSetsTheDefault()
        ' The file holds low software 1.01, software 3.01, and algorithms 42 v1.9 and 77 v1.0,
        ' with 77 as the default.
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(
            EncFiles.SoftwareLowRow("1.01", Software(9, 9, 9, 9)), EncFiles.SoftwareRow("3.01", Software(3, 1, 4, 1)),
            EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(42, 1, 9)), EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(77, 1, 0)),
            "<SetDefaultAlg algId=""77"" />")))
        Using s As New StandIn(), app As New ProgrammerApp
            app.Charger = s.Quiq()
            Dim progress As New List(Of Integer)
            Dim states As New List(Of ChargerStatus.ChargerConnect)
            AddHandler app.ProgressReported, Sub(p, st)
                                                 ' Some reports carry no status, so only the present
                                                 ' ones are recorded.
                                                 If st IsNot Nothing Then SyncLock states : states.Add(st.ChargerState) : End SyncLock
                                             End Sub

            Assert.Equal(ProgrammingResult.Success, RunJob(app, Sub() app.ProgramEncFileAsync(enc), progress))

            ' The Programming state must appear in at least one report during the job.
            Assert.Contains(ChargerStatus.ChargerConnect.Programming, states)
            Assert.Contains(50, progress)
            Assert.Contains(100, progress)
            Dim status As ChargerStatus = app.Charger.GetStatus()
            Assert.Equal("3.1.4.1", status.Software.ToString())
            Assert.Equal("AlgId5-v2.00", status.AlgorithmList(0).ToString())
            Assert.Equal("AlgId42-v1.09", status.AlgorithmList(1).ToString())
            Assert.Equal("AlgId77-v1.00", status.AlgorithmList(2).ToString())
            Assert.Equal(77, status.AlgorithmList.Selected().Id)
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFileAsync_ProgramsEveryFileOfAList()
        Dim list As New EncFileList
        ' One file is plain and one encrypted, so the list reads both forms.
        Assert.True(list.ReadENCs(New List(Of String) From {
            EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(61, 1, 0)))),
            EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(62, 1, 0))), True)}))
        Using s As New StandIn(), app As New ProgrammerApp
            app.Charger = s.Quiq()
            Assert.Equal(ProgrammingResult.Success, RunJob(app, Sub() app.ProgramEncFileAsync(list)))
            Dim slots As AlgorithmSlotList = app.Charger.Algorithms()
            ' Slots 0 and 1 hold 5 and 42, so the two files fill slots 2 and 3 in list order.
            Assert.Equal(61, slots(2).Id)
            Assert.Equal(62, slots(3).Id)
        End Using
    End Sub

    <Fact>
    Public Sub ExclusiveFile_FillsFromTheFirstSlotAndBlanksTheRest()
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml("<Exclusive />",
            EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(77, 1, 0)), EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(78, 1, 0)))))
        ' The empty Exclusive element still counts as one row.
        Assert.Equal(1, enc.Exclusive.Count)
        Using s As New StandIn(StandIn.QuiqState & "reg 1190 0033" & vbLf), app As New ProgrammerApp
            app.Charger = s.Quiq()
            Assert.Equal(ProgrammingResult.Success, RunJob(app, Sub() app.ProgramEncFileAsync(enc)))
            Dim slots As AlgorithmSlotList = app.Charger.Algorithms()
            ' 77 and 78 replace 5 and 42 from slot 0 onward, and the other eight slots are
            ' blanked, shown as 999.
            Assert.Equal({77, 78, 999, 999, 999, 999, 999, 999, 999, 999}, slots.Select(Function(a) a.Id).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFile_OnAFullCharger_GivesChargerFull()
        Dim state As String = StandIn.QuiqState
        ' Slots 2 to 9 get ids 102 to 109 at &H1180 + 2 × slot; slot 2, for example, becomes "reg
        ' 1184 0066". With 5 and 42 already in slots 0 and 1, no slot is free.
        For slot As Integer = 2 To 9
            state &= String.Format("reg {0:X4} {1:X4}", &H1180 + 2 * slot, 100 + slot) & vbLf
        Next
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(77, 1, 0)))))
        Using s As New StandIn(state)
            ' Called directly without a ProgrammerApp, with Nothing for its last two arguments.
            Assert.Equal(ProgrammingResult.ChargerFull, s.Quiq().ProgramEncFile(enc, Nothing, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFile_WithAWrongCrc_FailsAndLeavesTheSlot()
        ' crc:=1234 replaces the image's real CRC.
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(42, 3, 0), crc:=1234))))
        Using s As New StandIn()
            Dim charger As QuiqCharger = s.Quiq()
            Assert.Equal(ProgrammingResult.ProgrammingFailure, charger.ProgramEncFile(enc, Nothing, Nothing))
            Assert.Equal("AlgId42-v1.07", charger.Algorithms()(1).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFile_ResendsALastPacketThatFailedOnce()
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(77, 1, 0)))))
        Using s As New StandIn()
            Dim charger As QuiqCharger = s.Quiq()
            Dim dropped As Boolean = False
            ' Fails exactly one frame: the first with &H41 in byte 1 and a byte 4 below 64. The
            ' dropped flag blocks any further failure.
            charger.Protocol.Port = New FailingPort(charger.Protocol.Port, Function(tx)
                                                                                If dropped OrElse tx(1) <> &H41 OrElse tx(4) >= 64 Then Return False
                                                                                dropped = True
                                                                                Return True
                                                                            End Function)
            Assert.Equal(ProgrammingResult.Success, charger.ProgramEncFile(enc, Nothing, Nothing))
            ' True only if that frame was sent and dropped, and the Success above shows
            ' programming finished despite the drop.
            Assert.True(dropped)
            Assert.Equal(77, charger.Algorithms()(2).Id)
        End Using
    End Sub

    <Fact>
    Public Sub AJobThatThrows_CompletesWithProgrammingFailure()
        Using app As New ProgrammerApp
            app.Charger = New QmaxCharger
            Assert.Equal(ProgrammingResult.ProgrammingFailure, RunJob(app, Sub() app.GetEvents()))
        End Using
    End Sub

    <Fact>
    Public Sub CancelAsync_StopsProgrammingAndLeavesProgrammingMode()
        ' 64 × 200 = 12800 bytes keeps programming going long enough to cancel it partway.
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(77, 1, 0, 64 * 200)))))
        Using s As New StandIn(), app As New ProgrammerApp
            app.Charger = s.Quiq()
            Dim started As New ManualResetEventSlim
            AddHandler app.ProgressReported, Sub(p, st)
                                                 If p > 0 Then started.Set()
                                             End Sub
            ' Runs on the test thread: the job starts, the first progress above 0 is awaited, then
            ' the job is cancelled, and RunJob waits for the completion.
            Dim result As ProgrammingResult = RunJob(app, Sub()
                                                              app.ProgramEncFileAsync(enc)
                                                              Assert.True(started.Wait(20000))
                                                              app.CancelAsync(TimeSpan.FromSeconds(10))
                                                          End Sub)
            Assert.Equal(ProgrammingResult.ProgrammingFailure, result)
            Dim charger As QuiqCharger = CType(app.Charger, QuiqCharger)
            ' A flash write after the cancel is refused with SlaveDeviceFailure, so the charger
            ' has left programming mode.
            Assert.Equal(ModbusProtocol.ExceptionCode.SlaveDeviceFailure, charger.Protocol.ProgramFlash(charger.Slave, 0, {1, 2, 3}))
            ' Slot 2 stays blank.
            Assert.Equal(999, charger.Algorithms()(2).Id)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAlgorithmsAsync_BlanksEachListedSlot()
        Using s As New StandIn(), app As New ProgrammerApp
            app.Charger = s.Quiq()
            Dim slots As AlgorithmSlotList = app.Charger.Algorithms()
            ' Only slot 1 is listed, so slot 0 must keep algorithm 5.
            Assert.Equal(ProgrammingResult.Success, RunJob(app, Sub() app.RemoveAlgorithmsAsync(New AlgorithmSlotList From {slots(1)})))
            slots = app.Charger.Algorithms()
            Assert.Equal(999, slots(1).Id)
            Assert.False(slots(1).IsValid)
            Assert.Equal(5, slots(0).Id)
        End Using
    End Sub

    <Fact>
    Public Sub SetDefaultAlgorithm_MakesTheAlgorithmCurrent()
        Using s As New StandIn()
            Dim charger As QuiqCharger = s.Quiq()
            ' 42 is already on the charger, in slot 1.
            Assert.Equal(ProgrammingResult.Success, charger.SetDefaultAlgorithm(42))
            Assert.Equal(42, charger.GetStatus().AlgorithmList.Selected().Id)
        End Using
    End Sub
End Class

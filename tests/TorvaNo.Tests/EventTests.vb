Imports TorvaNo.Communications
Imports Xunit

Public Class EventTests

    ''' <summary>
    ''' Pairs with encrypted traffic; the wrong-key test puts a different greeting in its place and
    ''' expects WrongDecryptionKey.
    ''' </summary>
    Private Const Greeting As String = "greeting QuiQ from TorvaNo Technologies!!" & vbLf

    Private Shared Function Hex(ByVal bytes As Byte()) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>A charge record: number, type 1, size 60, algorithm 5 v2.0, voltage 2500 at 16-17,
    ''' total charges 300 at 34-35, total amp hours 70000 at 30-33.</summary>
    Private Shared Function ChargeRecord(ByVal number As Integer, Optional ByVal size As Integer = 60) As String
        ' Fields are little-endian: the number sits in bytes 0-1, followed by type 1, size 60,
        ' algorithm 5 and version byte 2.
        Dim r(59) As Byte
        r(0) = CByte(number And &HFF) : r(1) = CByte(number >> 8) : r(2) = 1 : r(3) = 60 : r(4) = 5 : r(6) = 2
        ' &H09C4 is 2500.
        r(16) = &HC4 : r(17) = &H9
        ' &H011170 is 70000; byte 33 stays 0.
        r(30) = &H70 : r(31) = &H11 : r(32) = &H1
        ' &H012C is 300.
        r(34) = &H2C : r(35) = &H1
        ' Only the first size bytes are sent, so a smaller size gives a short record. Number 2,
        ' for example, gives "event 5 0002 " followed by the hex.
        Return String.Format("event 5 {0:X4} {1}", number, Hex(r.Take(size).ToArray())) & vbLf
    End Function

    ''' <summary>Tapping system record 3 (14 bytes), NewBattery record 4 (16 bytes) and program
    ''' record 9 (20 bytes, counter -2).</summary>
    Private Const OtherRecords As String =
        "event 6 0003 03002000E1A25C84020005000200" & vbLf &
        "event 6 0004 04004110E1A25C840200414243313233" & vbLf &
        "event 7 0009 0900021402000500020001000A000100C000FEFF" & vbLf

    ''' <summary>
    ''' Reuses the charger passed in, so later calls in one test read back through the same charger.
    ''' It reports through uploaded whether CompletedChargerUpload fired.
    ''' </summary>
    Private Shared Function Download(ByVal s As StandIn, ByRef charger As QuiqCharger, ByRef uploaded As Boolean) As ProgrammingResult
        Using app As New ProgrammerApp
            charger = If(charger, s.Quiq())
            app.Charger = charger
            Dim raised As Boolean = False
            AddHandler charger.CompletedChargerUpload, Sub(t) raised = True
            Dim result As ProgrammingResult = ProgrammingTests.RunJob(app, Sub() app.GetEvents())
            uploaded = raised
            Return result
        End Using
    End Function

    <Theory>
    <InlineData("0")>
    <InlineData("1")>
    Public Sub GetEvents_ParsesTheThreeQueues(ByVal encrypted As String)
        ' The last line sets register 1C30 to 0000 or 0001, and the test expects that value as
        ' m_EventTrafficEncrypted.
        Using s As New StandIn(StandIn.QuiqState & ChargeRecord(1) & ChargeRecord(2) & OtherRecords & Greeting & "reg 1C30 000" & encrypted & vbLf)
            Dim charger As QuiqCharger = Nothing, uploaded As Boolean
            Assert.Equal(ProgrammingResult.Success, Download(s, charger, uploaded))

            Assert.True(uploaded)
            Assert.Equal(encrypted = "1", charger.m_EventTrafficEncrypted)
            Assert.Equal({1, 2}, charger.ChargeEvents.Select(Function(c) c.nEventNumber).ToArray())
            ' Index 1 is the second record, number 2.
            Dim charge As QuiqCharger.RawChargeEvent = charger.ChargeEvents(1)
            Assert.Equal(5, charge.nAlgID)
            Assert.Equal(2500, charge.nBatteryVoltageFinal)
            Assert.Equal(70000L, charge.nTotAmpHours)
            Assert.Equal(300, charge.nTotCharges)
            Assert.Equal(2, charger.SystemEvents.Count)
            Assert.Equal(QuiqCharger.SystemEventType.Tapping, CType(charger.SystemEvents(0).nEventType, QuiqCharger.SystemEventType))
            Assert.Equal(5, charger.SystemEvents(0).nAlgID)
            Assert.Equal("ABC123", charger.SystemEvents(1).strBatteryCode)
            Assert.Equal(2, charger.SystemEvents(1).nLastChgEventNumber)
            Dim prog As QuiqCharger.RawProgramEvent = charger.ProgramEvents.Single()
            Assert.Equal(9, prog.nProgEventNumber)
            Assert.Equal(&HC0, prog.nProgEventCode)
            Assert.Equal(-2, prog.nCounter)
        End Using
    End Sub

    <Fact>
    Public Sub GetEvents_LeavesOutAShortRecord()
        ' The second record has only 30 of its 60 bytes.
        Using s As New StandIn(StandIn.QuiqState & ChargeRecord(1) & ChargeRecord(2, 30))
            Dim charger As QuiqCharger = Nothing, uploaded As Boolean
            Assert.Equal(ProgrammingResult.Success, Download(s, charger, uploaded))
            Assert.Equal(1, charger.ChargeEvents.Single().nEventNumber)
            ' A second read still holds one record, so it does not add to the earlier list.
            Assert.Equal(ProgrammingResult.Success, charger.GetEvents(Nothing, Nothing))
            Assert.Equal(1, charger.ChargeEvents.Single().nEventNumber)
        End Using
    End Sub

    <Fact>
    Public Sub GetEvents_WithAWrongKey_GivesWrongDecryptionKeyAndTouchesNoList()
        Using s As New StandIn(StandIn.QuiqState & ChargeRecord(1) & "greeting Hello from somebody else!!!!!" & vbLf & "reg 1C30 0001" & vbLf)
            Dim charger As QuiqCharger = Nothing, uploaded As Boolean
            Assert.Equal(ProgrammingResult.WrongDecryptionKey, Download(s, charger, uploaded))
            Assert.False(uploaded)
            ' ChargeEvents stays empty and SystemEvents stays Nothing, so neither list was filled
            ' before the failure.
            Assert.Empty(charger.ChargeEvents)
            Assert.Null(charger.SystemEvents)
        End Using
    End Sub

    <Fact>
    Public Sub WritingAndClearingEvents_FailWhenTheWriteIsLost()
        Using s As New StandIn(StandIn.QuiqState & ChargeRecord(1))
            Dim charger As QuiqCharger = s.Quiq()
            Dim lost As Byte = 0
            ' The predicate reads lost each time a frame is sent and drops frames whose second
            ' byte equals it. lost is 0 until the calls below set it, so each call runs with one
            ' kind of frame dropped.
            charger.Protocol.Port = New FailingPort(charger.Protocol.Port, Function(tx) tx(1) = lost)
            lost = &H47
            ' Only nSize is set, because the call just needs a write that gets lost.
            Assert.Equal(ProgrammingResult.ProgrammingFailure, charger.SetChargeEvent(New QuiqCharger.RawChargeEvent With {.nSize = 60}))
            lost = &H17
            Assert.Equal(ProgrammingResult.ProgrammingFailure, charger.ClearChargeEvents())
        End Using
    End Sub

    <Theory>
    <InlineData("0")>
    <InlineData("1")>
    Public Sub WrittenEvents_AreReadBackAndClearingEmptiesTheQueues(ByVal encrypted As String)
        Using s As New StandIn(StandIn.QuiqState & ChargeRecord(1) & OtherRecords & Greeting & "reg 1C30 000" & encrypted & vbLf)
            Dim charger As QuiqCharger = Nothing, uploaded As Boolean
            Assert.Equal(ProgrammingResult.Success, Download(s, charger, uploaded))
            ' The stamp is checked after the read-back, through Utilities.GetDateTime of the
            ' stored date and time fields.
            Dim stamp As New Date(2024, 5, 17, 10, 30, 0)
            Assert.Equal(ProgrammingResult.Success, charger.NewBattery(stamp, "XYZ789"))
            Assert.Equal(ProgrammingResult.Success, charger.SetAlgSystemEvent(stamp, 0, 1, 42, 1, 7))
            ' Record 1 is resent as number 2 with 301 charges, and the next read shows it at index
            ' 1.
            Dim charge As QuiqCharger.RawChargeEvent = charger.ChargeEvents(0)
            charge.nEventNumber = 2
            charge.nTotCharges = 301
            Assert.Equal(ProgrammingResult.Success, charger.SetChargeEvent(charge))
            Assert.Equal(ProgrammingResult.Success, charger.SetNextRunningState(3))

            ' charger is no longer Nothing, so this reads back through the same charger.
            Assert.Equal(ProgrammingResult.Success, Download(s, charger, uploaded))
            Assert.Equal(301, charger.ChargeEvents(1).nTotCharges)
            ' Index 2 follows the two original system records, 3 and 4, so the new battery record
            ' is number 5. Its last charge number is 1 because record 2 was written after it.
            Dim battery As QuiqCharger.RawGeneralSystemEvent = charger.SystemEvents(2)
            Assert.Equal(5, battery.nEventNumber)
            Assert.Equal("XYZ789", battery.strBatteryCode)
            Assert.Equal(1, battery.nLastChgEventNumber)
            Assert.Equal(stamp, Utilities.GetDateTime(battery.nDateStamp, battery.nTimeStamp))
            Assert.Equal(42, charger.SystemEvents(3).nAlgID)
            ' Register &H15C0 is read straight from the protocol to confirm the 3 passed to
            ' SetNextRunningState.
            Dim regs As New RegisterList From {New Register(&H15C0)}
            Assert.Equal(0, charger.Protocol.ReadRegisters(charger.Slave, regs))
            Assert.Equal(3, regs(0).value)

            Assert.Equal(ProgrammingResult.Success, charger.ClearChargeEvents())
            Assert.Equal(ProgrammingResult.Success, charger.ClearSystemEvents())
            Assert.Equal(ProgrammingResult.Success, charger.ClearProgramEvents())
            Assert.Equal(ProgrammingResult.Success, Download(s, charger, uploaded))
            Assert.Empty(charger.ChargeEvents)
            Assert.Empty(charger.SystemEvents)
            Assert.Empty(charger.ProgramEvents)
        End Using
    End Sub
End Class

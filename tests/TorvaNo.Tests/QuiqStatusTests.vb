Imports System.Threading
Imports TorvaNo.Communications
Imports Xunit

Public Class QuiqStatusTests

    <Fact>
    Public Sub GetPortNames_ListsTheDongleAndTheCanAdapterOnlyWithTheirDevices()
        Assert.DoesNotContain(New PortMaster().GetPortNames(), Function(n) n.StartsWith("DQCOM-") OrElse n.StartsWith("PCAN-"))
        Using s As New StandIn()
            Dim names As List(Of String) = New PortMaster().GetPortNames()
            Assert.Contains("DQCOM-XXFTSTAND1", names)
            Assert.Contains("PCAN-0", names)
            ' FTD2XX_STANDIN_NAME changes the dongle name that is reported, so the listed port
            ' becomes "DQCOM-" followed by that value.
            Environment.SetEnvironmentVariable("FTD2XX_STANDIN_NAME", "QD00004242")
            Try
                Assert.Contains("DQCOM-QD00004242", New PortMaster().GetPortNames())
            Finally
                ' The variable is process-wide, so it is cleared in Finally to keep later tests
                ' seeing the default name even when the assertion fails.
                Environment.SetEnvironmentVariable("FTD2XX_STANDIN_NAME", Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GetStatus_ReadsTheChargerThroughTheDongle()
        Using s As New StandIn()
            Dim status As ChargerStatus = s.Quiq().GetStatus()

            Assert.Equal(ChargerStatus.ChargerConnect.FirmwareAndSoftware, status.ChargerState)
            Assert.Equal(StandIn.SerialNumber, status.SerialNumber)
            Assert.Equal("1.02", status.Firmware.ToString())
            Assert.Equal("1.2.3.4", status.Software.ToString())
            Assert.Equal(10, status.AlgorithmList.Count)
            Assert.Equal(2, status.AlgorithmList.NumberOfValidAlgorithms)
            Assert.Equal(5, status.AlgorithmList.Selected().Id)
            ' Slot 1 holds algorithm 42, and its text form carries the id and the version.
            Assert.Equal("AlgId42-v1.07", status.AlgorithmList(1).ToString())
            Assert.Equal("24.0", status.DCVoltage)
            Assert.Equal("10.0", status.DCCurrent)
            Assert.Equal("25.0", status.Temperature)
            ' Elapsed time is shown as hours and minutes, so the 123 minutes that
            ' GetChargerElapsedMinutes returns become "02:03".
            Assert.Equal("02:03", status.ElapsedTime)
            Assert.Contains("5 - Trojan 30XHS", status.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ChargerStatusApp_ReportsStatusesUntilStopped()
        Using s As New StandIn(), app As New ChargerStatusApp
            app.Charger = s.Quiq()
            Dim reports As New List(Of ChargerStatus)
            Dim first As New ManualResetEventSlim
            ' The event is raised on the app's worker thread, so the list is locked, and the event
            ' signals the test thread once the first report is in.
            AddHandler app.ResultsReported, Sub(st)
                                                SyncLock reports
                                                    reports.Add(st)
                                                End SyncLock
                                                first.Set()
                                            End Sub
            app.StartWork()
            ' The wait allows up to 20 seconds for one report; a timeout fails the test instead of
            ' hanging it.
            Assert.True(first.Wait(20000))
            app.StopWork()
            Assert.Equal(StandIn.SerialNumber, reports(0).SerialNumber)
            Assert.Equal(ChargerStatus.ChargerConnect.FirmwareAndSoftware, reports(0).ChargerState)
        End Using
    End Sub

    <Fact>
    Public Sub GetStatus_WithNoChargerOnTheLine_SaysNoChargerDetected()
        Dim charger As QuiqCharger
        Using s As New StandIn()
            charger = s.Quiq()
            s.Charger.Dispose()
            ' A missing charger gives a status whose text is only the no-charger message, with no
            ' exception.
            Assert.Equal("No Charger Detected", charger.GetStatus().ToString().Trim())
            ' With nothing on the line, a raw send fails, and a register read reports
            ' UnknownFailure in place of a Modbus exception code.
            Assert.Equal(ErrorCodes.Failure, charger.Protocol.Port.SendMessage({37, 8, 0, 0}))
            Assert.Equal(ModbusProtocol.ExceptionCode.UnknownFailure, CType(charger.Protocol.ReadRegisters(charger.Slave, New RegisterList From {New Register(&H1100)}), ModbusProtocol.ExceptionCode))
        End Using
    End Sub

    <Fact>
    Public Sub GetStatus_WithNoValidSoftware_IsFirmwareOnly()
        ' The base state is changed in two places, the "reg 1110" line removed and register 0x1101
        ' zeroed, and with that the charger counts as firmware-only.
        Dim state As String = StandIn.QuiqState.Replace("reg 1110 0000" & vbLf, "").Replace("reg 1101 020E", "reg 1101 0000")
        Using s As New StandIn(state)
            Dim status As ChargerStatus = s.Quiq().GetStatus()
            Assert.Equal(ChargerStatus.ChargerConnect.FirmwareOnly, status.ChargerState)
            Assert.Contains("No Valid Software Detected", status.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub Versions_OfTheNewForm_OrderByTheirParts()
        ' Parts are compared as numbers, not as text, so minor version 2 sorts before 10.
        Assert.True(New DQVersion(1, 2, 3).CompareTo(New DQVersion(1, 10, 0)) < 0)
        ' The first part that differs decides, and the four-part form is compared like the
        ' three-part form.
        Assert.True(New DQVersion(2, 0, 0, 1).CompareTo(New DQVersion(1, 9, 9, 9)) > 0)
    End Sub

    <Fact>
    Public Sub Software_OnABootLoader_IsTheOldRevision()
        ' Removing only the "reg 1110" line makes Software fall back to the older revision
        ' registers.
        Using s As New StandIn(StandIn.QuiqState.Replace("reg 1110 0000" & vbLf, ""))
            Assert.Equal("2.14", s.Quiq().Software().ToString())
        End Using
    End Sub

    <Fact>
    Public Sub SerialNumber_ReadsTheOldFormAndRejectsAnInvalidOne()
        ' The appended factory records 28 and 30 give the serial number in its older form.
        Using s As New StandIn(StandIn.QuiqState & "factory 28 2020202020202020" & vbLf & "factory 30 41423132333435363738393031323334" & vbLf)
            Assert.Equal("AB12345678901234", s.Quiq().SerialNumber())
        End Using
        ' This record differs from the one above only in its first two bytes, and SerialNumber
        ' rejects it with "Not Available" rather than returning the raw text.
        Using s As New StandIn(StandIn.QuiqState & "factory 28 2020202020202020" & vbLf & "factory 30 61623132333435363738393031323334" & vbLf)
            Assert.Equal("Not Available", s.Quiq().SerialNumber())
        End Using
    End Sub
End Class

Imports TorvaNo.Communications
Imports Xunit

Public Class ReadingTests

    <Theory>
    <InlineData("AB12345678901234")>
    <InlineData("654321.54321Y987654321")>
    Public Sub RewriteSerialNumber_WritesTheFactoryDataBack(ByVal serial As String)
        Using s As New StandIn()
            Dim charger As QuiqCharger = s.Quiq()
            ' RewriteSerialNumber reports success as a Boolean.
            Assert.True(charger.RewriteSerialNumber(serial))
            Assert.Equal(serial, charger.SerialNumber())
            Assert.Equal(serial, s.Quiq().GetStatus().SerialNumber)
        End Using
    End Sub

    <Fact>
    Public Sub LiveReadings_AreScaledFromTheRegisters()
        Using s As New StandIn()
            Dim charger As QuiqCharger = s.Quiq()
            ' Each reading is a register value scaled to engineering units, and the expected
            ' values match the strings that GetStatus formats.
            Assert.Equal(25.0, charger.GetTemperature())
            Assert.Equal(24.0, charger.GetVoltage())
            Assert.Equal(10.0, charger.GetCurrent())
            Assert.Equal(123, charger.GetChargerElapsedMinutes())
            Dim chargeStatus As QuiqCharger.ChargeStatus
            ' GetChargeStatus returns its value through the ByRef argument and reports through its
            ' Boolean result whether the read worked.
            Assert.True(charger.GetChargeStatus(chargeStatus))
            Assert.Equal(QuiqCharger.ChargeStatus.Complete, chargeStatus)
            ' Active faults come back as a list in a fixed order, and the test compares that order
            ' exactly.
            Assert.Equal({QuiqCharger.ChargeFaults.LowBatteryVoltage, QuiqCharger.ChargeFaults.ChargeTimeout}, charger.GetChargeFault().ToArray())
            Assert.Equal("## NEW BATT ##", charger.GetSystemEventDescription(&H41))
            ' A code with no description gives "UNKNOWN", not an exception.
            Assert.Equal("UNKNOWN", charger.GetSystemEventDescription(&H42))
            Dim status As ChargerStatus = charger.GetStatus()
            Assert.Equal(10.0, status.dAmpHours)
            ' Readings scaled from signed registers can be negative, as the battery temperature
            ' and the general amp-hours are here.
            Assert.Equal(-1.0, status.dBatteryTempC)
            Assert.Equal(-0.5, status.dGeneralAH)
            Assert.Equal(24.0, status.dVoltageTempCompBatt)
            Assert.Equal(256, status.nStackSpaceRemaining)
        End Using
    End Sub

    <Fact>
    Public Sub LiveReadings_WithAZeroPerCellFactor_AreZero()
        ' The appended line sets register 0x1C0D to zero on top of the base state.
        Using s As New StandIn(StandIn.QuiqState & "reg 1C0D 0000" & vbLf)
            Dim charger As QuiqCharger = s.Quiq()
            ' With that register at zero, the voltage and the filtered battery voltage in the
            ' status both come out as 0.0 instead of throwing.
            Assert.Equal(0.0, charger.GetVoltage())
            Assert.Equal(0.0, charger.GetStatus().dVoltageBattFiltered)
        End Using
    End Sub

    <Fact>
    Public Sub GetChargerLEDStates_TheHighestStatusBitWins()
        Dim p100, p80, ac, fault As QuiqCharger.LightActionSelection
        Dim status As New ChargerStatus
        ' The second argument, 34, has bits 2 and 32 set, and the expected lights follow from bit
        ' 32 alone, the higher one.
        status.GetChargerLEDStates(1, 2 Or 32, 3, p100, p80, ac, fault)
        Assert.Equal({QuiqCharger.LightActionSelection.Solid, QuiqCharger.LightActionSelection.Off, QuiqCharger.LightActionSelection.Off, QuiqCharger.LightActionSelection.Solid}, {p100, p80, ac, fault})
        status.GetChargerLEDStates(0, 4, 1, p100, p80, ac, fault)
        Assert.Equal({QuiqCharger.LightActionSelection.Off, QuiqCharger.LightActionSelection.Flash, QuiqCharger.LightActionSelection.Flash, QuiqCharger.LightActionSelection.Off}, {p100, p80, ac, fault})
        ' Only three outputs are checked here, so this case leaves the fault light unchecked.
        status.GetChargerLEDStates(0, 128, 0, p100, p80, ac, fault)
        Assert.Equal({QuiqCharger.LightActionSelection.Flash, QuiqCharger.LightActionSelection.Flash, QuiqCharger.LightActionSelection.Solid}, {p100, p80, ac})
    End Sub

    Private Const DebugMemory As String =
        "mem 4000 0102030405060708090A0B0C0D0E0F101112131415161718" & vbLf &
        "mem 050E 010002000000" & vbLf &
        "mem 9DFE 0D90" & vbLf & "mem 9FFE 0D90" & vbLf & "mem A1FE 0D90" & vbLf & "mem A3FE 0D90" & vbLf & "mem A5FE 0D90" & vbLf &
        "mem A7FE 0D90" & vbLf & "mem A9FE 0D90" & vbLf & "mem ABFE 0D90" & vbLf & "mem ADFE 0D90" & vbLf & "mem AFFE 0D90" & vbLf

    <Fact>
    Public Sub Diagnostics_ComeFromTheDebugMemoryAndTheEcho()
        Using s As New StandIn(StandIn.QuiqState & DebugMemory)
            Dim protocol As ModbusProtocol = s.Quiq().Protocol
            ' Echo sends the bytes to slave 37 and succeeds only when the same bytes come back.
            Assert.Equal(ModbusProtocol.ExceptionCode.Success, protocol.Echo(37, {1, 2, 3, 4, 5}))
            Assert.True(protocol.IsLowMemoryValid(37))
            Dim flags As New List(Of UShort), commOK As Boolean
            Assert.True(protocol.GetGoodFlags(37, flags, commOK))
            Assert.True(commOK)
            ' Each flag's stored bytes 0D 90 read as &H900D, so the two bytes are combined low
            ' byte first, and there is one flag for each of the ten addresses.
            Assert.Equal(Enumerable.Repeat(CUShort(&H900D), 10), flags)
            Dim ticks As ULong
            Assert.True(protocol.GetChargerTicks(37, ticks, commOK))
            Assert.True(commOK)
            ' The ticks come from the block at 0x050E.
            Assert.Equal(131073UL, ticks)
        End Using
    End Sub

    <Fact>
    Public Sub Diagnostics_FailOnUnwantedMemory()
        ' Appended lines change the last flag to 0D91 and fill the 0x4000 block with 0xFF, so both
        ' checks see unwanted contents.
        Using s As New StandIn(StandIn.QuiqState & DebugMemory.Replace("mem AFFE 0D90", "mem AFFE 0D91") & "mem 4000 FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF" & vbLf)
            Dim protocol As ModbusProtocol = s.Quiq().Protocol
            Assert.False(protocol.IsLowMemoryValid(37))
            Dim flags As New List(Of UShort), commOK As Boolean
            ' The memory read itself still works, so GetGoodFlags returns False while commOK stays
            ' True; the Boolean result judges the contents and commOK the link.
            Assert.False(protocol.GetGoodFlags(37, flags, commOK))
            Assert.True(commOK)
            ' The flags are still returned, and the last one shows the changed bytes combined low
            ' byte first as &H910D.
            Assert.Equal(&H910DUS, flags(9))
        End Using
    End Sub

    <Fact>
    Public Sub Echo_ToASlaveThatDoesNotAnswer_Fails()
        Using s As New StandIn()
            Assert.Equal(ModbusProtocol.ExceptionCode.UnknownFailure, s.Quiq().Protocol.Echo(36, {1, 2, 3}))
        End Using
    End Sub

    ''' <summary>A port that answers every request with one fixed reply after the echo.</summary>
    Private Class ReplyPort
        Inherits AbstractPort
        ''' <summary>
        ''' The fixed answer bytes, which include their own CRC.
        ''' </summary>
        Private ReadOnly reply As Byte()
        ''' <summary>
        ''' The last request sent, kept so that ReceiveMessage can return it ahead of the reply, as
        ''' a single-wire line echoes its own transmission.
        ''' </summary>
        Private sent As Byte()
        Public Sub New(ByVal reply As Byte())
            MyBase.New("ReplyPort")
            Me.reply = reply
        End Sub
        ''' <summary>
        ''' There is never any buffered input to clear, since replies are built only when
        ''' ReceiveMessage is called.
        ''' </summary>
        Protected Overrides Sub DiscardInBuffer()
        End Sub
        Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
            Return ErrorCodes.Success
        End Function
        Public Overrides Function GetPortNames() As List(Of String)
            Return New List(Of String)
        End Function
        Public Overrides Function GetConfiguration() As ConfigureDictionary
            Return New ConfigureDictionary
        End Function
        Public Overrides Function SendMessage(ByVal message As Byte()) As ErrorCodes
            sent = message
            Return ErrorCodes.Success
        End Function
        ''' <summary>
        ''' The requested length is ignored, and every call returns the echo of the last request
        ''' followed by the reply.
        ''' </summary>
        Public Overrides Function ReceiveMessage(ByRef message As Byte(), ByVal length As Integer) As ErrorCodes
            message = sent.Concat(reply).ToArray()
            Return ErrorCodes.Success
        End Function
    End Class

    <Fact>
    Public Sub ReadRegisters_RejectsABadCrcAndMapsExceptionReplies()
        Dim regs As New RegisterList From {New Register(&H1100)}
        ' The CRC is computed over the reply frame and appended as crc(0) then crc(1); in this
        ' frame, byte count 2 is followed by the data bytes 1 and 2.
        Dim crc As Byte() = ModbusProtocol.GenerateCrc({37, &H17, 2, 1, 2})
        Dim good As New ModbusProtocol With {.Port = New ReplyPort({37, &H17, 2, 1, 2, crc(0), crc(1)})}
        ' A result of 0 means success, and the two data bytes are combined high byte first into
        ' &H102.
        Assert.Equal(0, good.ReadRegisters(37, regs))
        Assert.Equal(&H102, regs(0).value)
        ' Flipping one bit of the second CRC byte must make the whole reply rejected, reported as
        ' UnknownFailure.
        Dim bad As New ModbusProtocol With {.Port = New ReplyPort({37, &H17, 2, 1, 2, crc(0), CByte(crc(1) Xor 1)})}
        Assert.Equal(ModbusProtocol.ExceptionCode.UnknownFailure, CType(bad.ReadRegisters(37, regs), ModbusProtocol.ExceptionCode))
        Using s As New StandIn()
            Dim unknown As New RegisterList From {New Register(&H1234)}
            Assert.Equal(ModbusProtocol.ExceptionCode.IllegalDataAddress, CType(s.Quiq().Protocol.ReadRegisters(37, unknown), ModbusProtocol.ExceptionCode))
        End Using
    End Sub
End Class

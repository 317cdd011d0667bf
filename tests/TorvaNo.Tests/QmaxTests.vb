Imports TorvaNo.Communications
Imports TorvaNo.Communications.PCANLight
Imports Xunit

Public Class QmaxTests

    Private Shared Function EncWithCrc(ByVal crc As Integer) As EncFile
        Return EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(
            String.Format("<CanSoftware version=""4.06"" parserVersion=""1.0"" data="""" crc=""{0}"" />", crc),
            EncFiles.SoftwareRow("2.04", {0}, crc))))
    End Function

    Private Shared Function Mode(ByVal charger As QmaxCharger) As Integer
        Dim regs As New RegisterList From {New Register(&H31)}
        Assert.Equal(0, charger.Protocol.ReadRegisters(charger.Slave, regs))
        Return regs(0).value
    End Function

    <Fact>
    Public Sub GetStatusAndProgramEncFile_TalkToTheQmaxOverCan()
        Using s As New StandIn(), app As New ProgrammerApp
            Dim charger As QmaxCharger = s.Qmax()
            Dim status As ChargerStatus = charger.GetStatus()
            Assert.Equal(ChargerStatus.ChargerConnect.FirmwareAndSoftware, status.ChargerState)
            Assert.Equal("3.04", status.CanFirmware.ToString())
            Assert.Equal("4.05", status.CanSoftware.ToString())
            Assert.Equal("1.02", status.Firmware.ToString())
            Assert.Equal("2.03", status.Software.ToString())
            Assert.Contains("CAN Software:  4.05", status.ToString())

            ' The code sends one zero byte for each image, so the rows' crc is that byte's CRC.
            app.Charger = charger
            Assert.Equal(ProgrammingResult.Success, ProgrammingTests.RunJob(app, Sub() app.ProgramEncFileAsync(EncWithCrc(EncFiles.CrcOf({0})))))
            Assert.Equal(&H101, Mode(charger))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFile_WithAWrongCrc_FailsAndLeavesDisabledMode()
        Using s As New StandIn()
            Dim charger As QmaxCharger = s.Qmax()
            Assert.Equal(ProgrammingResult.ProgrammingFailure, charger.ProgramEncFile(EncWithCrc(1234), Nothing, Nothing))
            Assert.Equal(&H101, Mode(charger))
        End Using
    End Sub

    <Fact>
    Public Sub CanIdsAndExceptions_FollowTheirLayout()
        Dim protocol As New CanProtocol
        Assert.Equal(&H12345385, protocol.GenerateCanId(&H12345, 3, 1, 5))
        Assert.Equal(&H12345100, protocol.GenerateCanId(&H12345, &H11, 2, &H80))
        Dim msg As New TCLightMsg
        Assert.Equal(CanProtocol.ExceptionCode.UnknownFailure, protocol.ExtractException(msg))
        msg.Len = 1 : msg.DATA(0) = 2
        Assert.Equal(CanProtocol.ExceptionCode.IllegalDataAddress, protocol.ExtractException(msg))
    End Sub

    <Fact>
    Public Sub ReceiveFilter_AdmitsOnlyTheReplyOfTheFilteredRegister()
        Using s As New StandIn()
            Dim protocol As CanProtocol = s.Qmax().Protocol
            Dim request As New TCLightMsg With {.ID = protocol.GenerateCanId(protocol.DQ_CAN_ID, 1, 0, 5), .MsgType = MsgTypes.MSGTYPE_EXTENDED}
            Dim reply As Byte() = Nothing
            protocol.Filter(protocol.GenerateCanId(protocol.DQ_CAN_ID, 1, 1, 6))
            Assert.Equal(ErrorCodes.Failure, protocol.Port.Request(request.ToDataBytes(), reply, 3, 0))
            protocol.Filter(protocol.GenerateCanId(protocol.DQ_CAN_ID, 1, 1, 5))
            Assert.Equal(ErrorCodes.Success, protocol.Port.Request(request.ToDataBytes(), reply, 3, 0))
            Assert.True(request.FromDataBytes(reply))
            Assert.Equal(&H3, CInt(request.DATA(1)))
        End Using
    End Sub

    <Fact>
    Public Sub TCLightMsg_RoundTripsAWholeFrameAndRejectsOtherBytes()
        Dim msg As New TCLightMsg With {.ID = &H12345185, .MsgType = MsgTypes.MSGTYPE_EXTENDED, .Len = 3}
        msg.DATA(0) = 0 : msg.DATA(1) = &H12 : msg.DATA(2) = &H34
        Dim copy As New TCLightMsg
        Assert.True(copy.FromDataBytes(msg.ToDataBytes()))
        Assert.Equal(msg.ID, copy.ID)
        Assert.Equal(msg.MsgType, copy.MsgType)
        Assert.Equal(msg.Len, copy.Len)
        Assert.Equal(msg.DATA, copy.DATA)
        Assert.False(copy.FromDataBytes(msg.DATA))
        Dim tooLong As Byte() = msg.ToDataBytes()
        tooLong(5) = 9
        Assert.False(copy.FromDataBytes(tooLong))
        Assert.Equal(3, CInt(copy.Len))
    End Sub
End Class

Imports TorvaNo.Communications
Imports TorvaNo.Communications.PCANLight
Imports Xunit

Public Class QmaxTests

    ''' <summary>
    ''' Small images used only as data; AlgorithmImage just puts 1, 4, 6 and 2, 2, 4 in their first
    ''' bytes.
    ''' </summary>
    Private Shared ReadOnly CanImage As Byte() = EncFiles.AlgorithmImage(1, 4, 6, 27)
    Private Shared ReadOnly MainImage As Byte() = EncFiles.AlgorithmImage(2, 2, 4, 21)

    ''' <summary>Software and CanSoftware rows of one version, in the typed DataSet's order.</summary>
    Private Shared Function QmaxEnc(Optional ByVal crc As Integer = -1) As EncFile
        ' When crc is given, it replaces the CRC of both rows, so both rows carry the same given
        ' value.
        Return EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(
            EncFiles.SoftwareRow("2.04", MainImage, crc),
            String.Format("<CanSoftware version=""2.04"" parserVersion=""1.0"" data=""{0}"" crc=""{1}"" />", EncFiles.DataText(CanImage), If(crc < 0, EncFiles.CrcOf(CanImage), crc)))))
    End Function

    ''' <summary>
    ''' Reads one register, &amp;H31 by default, and fails the test unless the read returns
    ''' exception code 0.
    ''' </summary>
    Private Shared Function Read(ByVal charger As QmaxCharger, Optional ByVal register As Integer = &H31) As Integer
        Dim regs As New RegisterList From {New Register(register)}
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

            app.Charger = charger
            Assert.Equal(ProgrammingResult.Success, ProgrammingTests.RunJob(app, Sub() app.ProgramEncFileAsync(QmaxEnc())))
            Assert.Equal(&H101, Read(charger))
            Assert.Equal(EncFiles.CrcOf(MainImage), Read(charger, &H32))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramEncFile_WithAWrongCrc_FailsAndLeavesDisabledMode()
        Using s As New StandIn()
            Dim charger As QmaxCharger = s.Qmax()
            Assert.Equal(ProgrammingResult.ProgrammingFailure, charger.ProgramEncFile(QmaxEnc(1234), Nothing, Nothing))
            ' Reads &H101, the same value the successful Qmax test reads after programming.
            Assert.Equal(&H101, Read(charger))
        End Using
    End Sub

    <Fact>
    Public Sub CanIdsAndExceptions_FollowTheirLayout()
        Dim protocol As New CanProtocol
        ' &H12345 lands shifted left 12 bits, giving &H12345000, and 3, 1 and 5 fill the last
        ' three hex digits as &H385.
        Assert.Equal(&H12345385, protocol.GenerateCanId(&H12345, 3, 1, 5))
        ' Here the last three digits are only &H100, so the larger second and fourth values do not
        ' spill into the &H12345 part.
        Assert.Equal(&H12345100, protocol.GenerateCanId(&H12345, &H11, 2, &H80))
        Dim msg As New TCLightMsg
        ' A message with no data gives UnknownFailure. Once Len is 1, data byte 0 holds the code,
        ' and 2 maps to IllegalDataAddress.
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
            ' The filter names register 6 while the request asks for register 5, so the reply is
            ' not admitted and Request fails.
            protocol.Filter(protocol.GenerateCanId(protocol.DQ_CAN_ID, 1, 1, 6))
            Assert.Equal(ErrorCodes.Failure, protocol.Port.Request(request.ToDataBytes(), reply, 3, 0))
            ' Filtering on the request's id with 1 in place of 0 and register 5 admits the reply.
            protocol.Filter(protocol.GenerateCanId(protocol.DQ_CAN_ID, 1, 1, 5))
            Assert.Equal(ErrorCodes.Success, protocol.Port.Request(request.ToDataBytes(), reply, 3, 0))
            ' The reply bytes are parsed back into the request object, which then holds the
            ' reply's data.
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
        ' The bare data bytes are not a whole frame, so they are rejected.
        Assert.False(copy.FromDataBytes(msg.DATA))
        Dim tooLong As Byte() = msg.ToDataBytes()
        ' With byte 5 set to 9 the frame is rejected, and Len keeps 3 from the earlier read, so
        ' the rejected frame did not overwrite it.
        tooLong(5) = 9
        Assert.False(copy.FromDataBytes(tooLong))
        Assert.Equal(3, CInt(copy.Len))
    End Sub
End Class

Namespace Communications

    ''' <summary>Provides an interface for reading the status of the charger and programming its CAN and main software.</summary>
    Public Class QmaxCharger
        Inherits AbstractCharger

#Region " Constructors "

        Public Sub New()
            MyBase.New("QmaxCharger", New CanProtocol)
            ' This charger is always addressed as CAN slave 1.
            MyBase.Slave = 1
        End Sub

#End Region

#Region " Private Variables "

        'additional programming-specific registers
        Protected Enum REG_PGM As Integer
            PROT = &H30   'used to store programming program - password
            EN = &H31
            CRC = &H32
            DATA = &H34
        End Enum

        'version registers
        Protected Enum REG_VER As Integer
            MAIN_BL = &H0
            MAIN_SW = &H1
            ALG_ID = &H2
            ALG_VER = &H3
            TABLE_PARSER = &H4
            CAN_BL = &H5
            CAN_SW = &H6
        End Enum

        'register #49
        Protected Enum PGM As Integer
            ''' <summary>
            ''' These are the values written to REG_PGM.EN (&amp;H31 is register 49).
            ''' </summary>
            ENTER_DISABLED_MODE = &H100
            EXIT_DISABLED_MODE = &H101
            END_PROGRAMMING = &H1000

            BEGIN_PROG_CAN_SW = &H1101
            BEGIN_PROG_CAN_ID = &H1102

            BEGIN_PROG_MAIN_SW = &H1201
            BEGIN_PROG_MAIN_PER = &H1202
            BEGIN_PROG_MAIN_DEF_ALG = &H1203
            BEGIN_PROG_MAIN_CAL = &H1204
            ''' <summary>
            ''' FIRST to LAST spans ten algorithm slots, &amp;H1210 to &amp;H1219.
            ''' </summary>
            BEGIN_PROG_MAIN_ALG_FIRST = &H1210
            BEGIN_PROG_MAIN_ALG_LAST = &H1219
        End Enum

        ''' <summary>
        ''' This is written to REG_PGM.PROT in the same write as entering or leaving disabled mode.
        ''' </summary>
        Protected Const PWD_PGM As Integer = &H4441

        '8 bytes - actual programming data payload for a can message
        Protected Const PGM_PACKET_SIZE As Integer = 8

        '0 - charger will throw out a banana for every failed flash write
        '1+ - charger will retry this many times before throwing out a banana at the end
        Protected Const MAX_PROG_FLASH_RETRIES As Integer = 0

#End Region

#Region " Properties "

        Public ReadOnly Property Protocol() As CanProtocol
            Get
                Return m_protocol
            End Get
        End Property

#End Region

#Region " Charger Status Information Methods "

        ''' <summary>Gets the main firmware version of the charger.</summary>
        ''' <remarks>This may conflict with the bus and should be done after checking that no background worker is busy if running with one.</remarks>
        Public Overrides Function Firmware() As DQVersion
            ' A failed read returns a default DQVersion instead of throwing. The other version
            ' readers behave the same way.
            Dim regs As New RegisterList
            regs.Add(REG_VER.MAIN_BL)
            Dim err As Integer = Protocol.ReadRegisters(Slave, regs)

            If err = CanProtocol.ExceptionCode.Success Then
                Return New DQVersion(regs(0).value)
            Else
                Return New DQVersion
            End If
        End Function

        ''' <summary>Gets the main software version of the charger.</summary>
        ''' <remarks>This may conflict with the bus and should be done after checking that no background worker is busy if runnning with one.</remarks>
        Public Overrides Function Software() As DQVersion
            Dim regs As New RegisterList
            regs.Add(REG_VER.MAIN_SW)
            Dim err As Integer = Protocol.ReadRegisters(Slave, regs)

            If err = CanProtocol.ExceptionCode.Success Then
                Return New DQVersion(regs(0).value)
            Else
                Return New DQVersion
            End If
        End Function

        ''' <summary>Gets the CAN firmware version of the charger.</summary>
        ''' <remarks>This may conflict with the bus and should be done after checking that no background worker is busy if running with one.</remarks>
        Public Function CanFirmware() As DQVersion
            Dim regs As New RegisterList
            regs.Add(REG_VER.CAN_BL)
            Dim err As Integer = Protocol.ReadRegisters(Slave, regs)

            If err = CanProtocol.ExceptionCode.Success Then
                Return New DQVersion(regs(0).value)
            Else
                Return New DQVersion
            End If
        End Function

        ''' <summary>Gets the CAN software version of the charger.</summary>
        ''' <remarks>This may conflict with the bus and should be done after checking that no background worker is busy if running with one.</remarks>
        Public Function CanSoftware() As DQVersion
            Dim regs As New RegisterList
            regs.Add(REG_VER.CAN_SW)
            Dim err As Integer = Protocol.ReadRegisters(Slave, regs)

            If err = CanProtocol.ExceptionCode.Success Then
                Return New DQVersion(regs(0).value)
            Else
                Return New DQVersion
            End If
        End Function

        ''' <summary>Obtains a charger status, with a collection of useful information about the state, hardware, software, and calibration of the charger.</summary>
        ''' <remarks>This may conflict with the bus and should be done after checking that no background worker is busy if running with one.</remarks>
        Public Overrides Function GetStatus() As ChargerStatus
            Dim status As New ChargerStatus

            'first, ensure that a programming operation is not already underway
            SyncLock Protocol.Port
                log.WriteLine("Get Charger Status")
                status.CanFirmware = CanFirmware() 'determine firmware first
                ' The state is only raised step by step. If the CAN firmware read is not valid,
                ' nothing else is read and the state keeps its default.
                If status.CanFirmware.IsValid Then
                    status.ChargerState = ChargerStatus.ChargerConnect.FirmwareOnly
                    status.CanSoftware = CanSoftware()
                    status.SerialNumber = SerialNumber()

                    status.Firmware = Firmware()
                    status.Software = Software()
                    If status.Software.IsValid Then
                        status.ChargerState = ChargerStatus.ChargerConnect.FirmwareAndSoftware
                        status.AlgorithmList = Algorithms()
                    End If
                End If
            End SyncLock
            Return status
        End Function

#End Region

#Region " Programming Flash Methods "

        ''' <summary>
        ''' The steps are: enable programMode, stream the data in 8-byte packets, compare the
        ''' running CRC, write the CRC back, and always send END_PROGRAMMING. It returns True only
        ''' if every step, including the final END write, succeeds.
        ''' </summary>
        Protected Function ProgramAllFlash(ByVal slave As Integer, ByVal data() As Byte, ByVal crc() As Byte, ByVal programMode As Integer, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As Boolean
            log.WriteLine("Begin Programming Flash")
            Dim errored As String = "Error Programming Charger"
            Dim retries As Integer = 0
            Dim pgmstate As Boolean = False
            Dim bytesToGo As Integer

            If Not (worker Is Nothing) Then
                worker.ReportProgress(0) 'just let user know we've started a routine that will take a while...
            End If

            Try
                'determine total packets (for progress reporting purposes only, like meter reset/init, etc.)
                Dim totPackets As Integer = Math.Max(1, (data.Length + crc.Length) \ PGM_PACKET_SIZE)

                'start programming mode specified - note, can programming versus table programming versus main software programming
                Dim regs As New RegisterList
                regs.Add(REG_PGM.EN, programMode)
                ' This sets a 20 second limit on waiting for the one-byte reply below.
                Dim timeout As DateTime = Now.AddSeconds(20)
                Dim err As ErrorCodes = ErrorCodes.Success

                ' If the write reports failure, a single-byte reply is waited for instead. If none
                ' arrives before the timeout, err stays failed and the exception below is thrown.
                ' If the write succeeds, err stays Success.
                If Protocol.WriteRegisters(slave, regs) <> CanProtocol.ExceptionCode.Success Then
                    'we may receive a reply that is only one character long.. just receive that
                    Dim unused As Byte()
                    Do
                        err = Protocol.Port.ReceiveMessage(unused, 1)
                    Loop Until (err = ErrorCodes.Success) Or (Now >= timeout)
                End If

                If err <> ErrorCodes.Success Then
                    log.WriteLine("Error enabling programming mode.")
                    Throw New Exception("Error enabling programming mode.")
                End If

                'now, we pump out flash packets.
                'if they error with a read error, check for an exception code, save it, so when report progress goes, it automatically aborts
                Dim byteIdx As Integer = 0
                Dim pgmdata() As Byte
                ReDim pgmdata(0)
                Dim packets As Integer = 0 'for progress reporting purposes
                Do
                    ' This takes the next min(8, remaining) bytes. For 20 bytes the packets are 8,
                    ' 8, 4, and the short packet ends the loop. For 16 bytes the third pass has 0
                    ' bytes and exits here.
                    bytesToGo = Utilities.MinVal(PGM_PACKET_SIZE, data.Length - byteIdx)
                    Array.Resize(pgmdata, bytesToGo)

                    Array.ConstrainedCopy(data, byteIdx, pgmdata, 0, bytesToGo)

                    If pgmdata.Length <= 0 Then
                        Exit Do
                    End If

                    ' On failure byteIdx is not advanced, so the same packet is resent. retries
                    ' counts failures across all packets, and with MAX_PROG_FLASH_RETRIES = 0 the
                    ' first failure ends the loop.
                    If ProgramFlash(pgmdata) = (CanProtocol.ExceptionCode.Success) Then
                        packets += 1
                        byteIdx += pgmdata.Length
                    Else
                        retries += 1
                    End If

                    'report some form of packet count 0 to 100%
                    If Not (worker Is Nothing) Then
                        ' totPackets is at least 1, so this never divides by zero. For 100 data
                        ' and 4 CRC bytes it is 13, and 13 packets give 100%.
                        Dim progress As Integer = Utilities.Saturate((packets * 100) \ totPackets, 0, 100)
                        worker.ReportProgress(progress)
                    End If

                    ' After a cancel the CRC check below still runs, and the Finally block still
                    ' ends programming mode.
                    If Not (worker Is Nothing) AndAlso (worker.CancellationPending) Then
                        e.Cancel = True
                        Exit Do
                    End If
                Loop While (pgmdata.Length >= PGM_PACKET_SIZE) And (retries <= MAX_PROG_FLASH_RETRIES)

                'check running CRC
                Dim crcRegs As New RegisterList
                crcRegs.Add(REG_PGM.CRC)
                ' The charger's running CRC must match the expected CRC bytes before programming
                ' is closed out.
                If Protocol.ReadRegisters(slave, crcRegs) <> CanProtocol.ExceptionCode.Success Then
                    log.WriteLine("Error Reading Running CRC!")
                    Throw New Exception("Error Reading Running CRC!")
                ElseIf Not (Utilities.BACompare(crc, crcRegs(0).value)) Then
                    log.WriteLine("Running CRC is incorrect!")
                    Throw New Exception("Running CRC is Incorrect!")
                End If

                'end programming mode
                regs.Clear()
                regs.Add(REG_PGM.CRC, Utilities.C2BytesToInt(crc, 0)) 'add crc back in so we can check it.
                If Protocol.WriteRegisters(Me.Slave, regs) <> CanProtocol.ExceptionCode.Success Then
                    log.WriteLine("Error sending CRC")
                    Throw New Exception("Error sending CRC")
                End If

                log.WriteLine("Completed Programming Flash")
                pgmstate = True
            Catch ex As Exception
                ' Errors are only logged. The caller sees them only as a False return.
                log.WriteLine(ex.ToString)
            Finally
                ' END_PROGRAMMING is sent on every path, including exceptions and cancellation. If
                ' it fails, an otherwise good run returns False.
                Dim regs As New RegisterList
                regs.Add(REG_PGM.EN, PGM.END_PROGRAMMING)
                If Protocol.WriteRegisters(slave, regs) <> CanProtocol.ExceptionCode.Success Then
                    pgmstate = False
                End If

                If worker IsNot Nothing Then
                    ' 100% is reported whether or not programming succeeded.
                    worker.ReportProgress(100)
                End If
            End Try

            Return pgmstate
        End Function

        Protected Function ProgramFlash(ByVal data() As Byte) As CanProtocol.ExceptionCode
            Dim tx As New PCANLight.TCLightMsg
            tx.MsgType = PCANLight.MsgTypes.MSGTYPE_EXTENDED
            ' Data goes out as one extended-ID frame addressed to the DATA register.
            tx.ID = Protocol.GenerateCanId(Protocol.DQ_CAN_ID, Slave, 0, REG_PGM.DATA)

            'transmit length is limited in pgm mode!
            tx.Len = Utilities.Saturate(data.Length, 0, PGM_PACKET_SIZE)

            For i As Integer = 0 To tx.Len - 1
                tx.DATA(i) = CType(data.GetValue(i), Byte)
            Next i

            ' The receive filter is set to the reply ID (same register, with 1 in place of 0)
            ' before the frame is sent. One reply message is awaited with no retries.
            Protocol.Filter(Protocol.GenerateCanId(Protocol.DQ_CAN_ID, Slave, 1, REG_PGM.DATA))
            Dim rx() As Byte
            ' A transport failure or a reply that does not parse as a frame both map to
            ' UnknownFailure.
            If Protocol.Port.Request(tx.ToDataBytes(), rx, 1, 0) <> ErrorCodes.Success Then
                Return CanProtocol.ExceptionCode.UnknownFailure
            ElseIf tx.FromDataBytes(rx) Then
                Return Protocol.ExtractException(tx)
            Else
                Return CanProtocol.ExceptionCode.UnknownFailure
            End If
        End Function

        Public Overrides Function ProgramEncFile(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            Dim result As ProgrammingResult = ProgrammingResult.Success
            Dim regs As New RegisterList
            regs.Add(REG_PGM.PROT, PWD_PGM)
            ' The password and the enter command go out in one write.
            regs.Add(REG_PGM.EN, PGM.ENTER_DISABLED_MODE)

            If Protocol.WriteRegisters(Slave, regs) <> CanProtocol.ExceptionCode.Success Then
                result = ProgrammingResult.ProgrammingFailure
            End If

            If result = ProgrammingResult.Success Then
                ' CAN software is programmed before main software, and each step runs only if
                ' everything before it succeeded.
                result = ProgramCanSoftware(enc, worker, e)
            End If

            If result = ProgrammingResult.Success Then
                result = ProgramSoftware(enc, worker, e)
            End If

            'exit disabled mode
            regs.Clear()
            regs.Add(REG_PGM.PROT, PWD_PGM)
            regs.Add(REG_PGM.EN, PGM.EXIT_DISABLED_MODE)
            If Protocol.WriteRegisters(Slave, regs) <> CanProtocol.ExceptionCode.Success Then
                result = ProgrammingResult.ProgrammingFailure
            End If

            Return result
        End Function

        Protected Function ProgramCanSoftware(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            Dim result As ProgrammingResult = ProgrammingResult.Success

            ' Only the first CanSoftware row is used. With no rows the charger is not touched and
            ' Success is returned.
            If enc.CanSoftware.Count > 0 Then
                Dim row As EncFile.CanSoftwareRow = enc.CanSoftware(0)
                Dim ver As New DQVersion(row.version)

                SyncLock Protocol.Port
                    log.WriteLine("Program CAN Software {0}", ver.ToString)

                    ' This status is read before flashing and is sent with the 0% report.
                    Dim stat As ChargerStatus = GetStatus()
                    stat.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If Not (worker Is Nothing) Then
                        worker.ReportProgress(0, stat)
                    End If

                    Dim prog(0) As Byte
                    If Not (enc.GetCanSWData(row.version, prog)) OrElse Not (ProgramAllFlash(Me.Slave, prog, Utilities.CIntToBytes(row.crc), PGM.BEGIN_PROG_CAN_SW, worker, e)) Then
                        result = ProgrammingResult.ProgrammingFailure
                    End If
                End SyncLock
            End If

            Return result
        End Function

        Protected Function ProgramSoftware(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            Dim result As ProgrammingResult = ProgrammingResult.Success

            ' Only the first Software row is used. With no rows the charger is not touched and
            ' Success is returned.
            If enc.Software.Count > 0 Then
                Dim row As EncFile.SoftwareRow = enc.Software(0)
                Dim ver As New DQVersion(row.version)

                SyncLock Protocol.Port
                    log.WriteLine("Program Main Software {0}", ver.ToString)

                    Dim stat As ChargerStatus = GetStatus()
                    stat.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If Not (worker Is Nothing) Then
                        worker.ReportProgress(0, stat)
                    End If

                    Dim prog(0) As Byte
                    If Not (enc.GetSWData(row.version, prog)) OrElse Not (ProgramAllFlash(Me.Slave, prog, Utilities.CIntToBytes(row.crc), PGM.BEGIN_PROG_MAIN_SW, worker, e)) Then
                        result = ProgrammingResult.ProgrammingFailure
                    End If
                End SyncLock
            End If

            Return result
        End Function

#End Region

    End Class

End Namespace

' Controls a charger over Modbus: it reads versions, serial numbers, algorithm slots and live
' charge readings, writes firmware and algorithm images to flash, and uploads, decodes, clears and
' appends event-queue records. Device calls go through Protocol with the Slave address, and
' multi-step exchanges hold SyncLock on Protocol.Port so other locking callers cannot interleave.
' ProgramEncFile runs the software, personality, algorithm and default-algorithm steps in order
' and stops at the first failure. GetEvents sets m_EventTrafficEncrypted, loads each queue's first
' and last record numbers into the m_nFirst/m_nLast fields, fetches the records with ReadQueue and
' parses them into three lists. The event writers reuse that flag and those fields.
Imports System.Configuration.Install
Imports TorvaNo.Communications.ModbusProtocol

Namespace Communications
    <CLSCompliant(False)> _
    Public Class QuiqCharger
        Inherits AbstractCharger

        ''' <summary>
        ''' Native routine in an unmanaged library that reads length bytes at inputArray and writes
        ''' length bytes to outputArray. Every caller allocates both buffers with
        ''' Marshal.AllocHGlobal at the same size, copies the managed bytes in, calls this, copies
        ''' the result out and frees both buffers in a Finally block. The same routine is applied
        ''' both to records read from the charger and to records about to be written to it.
        ''' </summary>
        Public Declare Ansi Sub DecryptByteStream Lib "QuiQChargerEncryptLib.dll" (ByVal inputArray As IntPtr, ByVal length As Int32, ByVal outputArray As IntPtr)

        ' data sizes for special files
        Public Const EVTSIZE_NEWBATTERY As Byte = 16 'the rest of the event record can be found in the header
        ''' <summary>
        ''' Total Tapping record size. ParseSystemEvent reads a tapping record as 4 header bytes,
        ''' then 2 bytes each of date, time, charge event number and algorithm ID, then 2 version
        ''' bytes: 14 in all.
        ''' </summary>
        Public Const EVTSIZE_TAPPING As Byte = 14
        ''' <summary>
        ''' Total SetAlgorithm record size used by SetAlgSystemEvent. It leaves 10 payload bytes
        ''' after the header, filled with the timestamp, charge event number, algorithm ID and two
        ''' version bytes.
        ''' </summary>
        Public Const EVTSIZE_SETALG As Byte = 14
        ''' <summary>
        ''' ParseChargeEvent and SetChargeEvent both treat a charge record as byte offsets 0 to 59,
        ''' which is 60 bytes.
        ''' </summary>
        Public Const EVTCHG_SIZE As Byte = 60

        'This value is intended to be set when a data read from the stack failed to generate an uint16 output. This could occur if the device is being used with firmware that does not contain the stack register
        Public Const INVALID_STACKREAD As Int32 = -99999

        ''' <summary>
        ''' Number of low bits that GetChargeFault tests, one per ChargeFaults member: the values 1,
        ''' 2, 4 and so on up to 64.
        ''' </summary>
        Public Const FAULTS_COUNT As Int32 = 7

        ''' <summary>
        ''' Record numbers of the oldest and newest entries in the charge queue, as last read by
        ''' GetEventStartEnd. A pair of zeros means the queue is empty: ReadQueue returns at once
        ''' for it, and ClearEvents requires it after an erase.
        ''' </summary>
        Public m_nFirstChargeEvent As Int32 = 0
        Public m_nLastChargeEvent As Int32 = 0
        ''' <summary>
        ''' Same pair for the system event queue. SetSystemEvent numbers a new record as
        ''' m_nLastSystemEvent + 1 when the caller leaves nEventNumber at zero.
        ''' </summary>
        Public m_nFirstSystemEvent As Int32 = 0
        Public m_nLastSystemEvent As Int32 = 0
        ''' <summary>
        ''' Same pair for the program event queue, refreshed only by GetEvents and
        ''' ClearProgramEvents.
        ''' </summary>
        Public m_nFirstProgramEvent As Int32 = 0
        Public m_nLastProgramEvent As Int32 = 0
        ''' <summary>
        ''' Set by GetEvents from the charger's encryption register, then read by the three Parse
        ''' methods, SetChargeEvent and SetSystemEvent. Until GetEvents has run it stays False, so
        ''' those methods pass bytes through untransformed.
        ''' </summary>
        Public m_EventTrafficEncrypted As Boolean = False

        ''' <summary>
        ''' True from just after the key check in GetEvents until that method returns. An early
        ''' return for a wrong key leaves it False.
        ''' </summary>
        Protected m_bRunningUpload As Boolean = False
        Public ReadOnly Property IsRunningUpload() As Boolean
            Get
                Return m_bRunningUpload
            End Get
        End Property

        ''' <summary>
        ''' Filled by GetEvents, which assigns a new list on each run. A list obtained through the
        ''' property before a later upload therefore keeps the older records. The setter lets
        ''' callers replace the list outright.
        ''' </summary>
        Protected m_listSystemEvents As List(Of RawGeneralSystemEvent)
        Public Property SystemEvents() As List(Of RawGeneralSystemEvent)
            Get
                Return m_listSystemEvents
            End Get
            Set(ByVal value As List(Of RawGeneralSystemEvent))
                m_listSystemEvents = value
            End Set
        End Property

        ''' <summary>
        ''' Parsed charge records in queue order from the last GetEvents run. Records that fail to
        ''' parse are left out rather than added with default values.
        ''' </summary>
        Protected m_listChargeEvents As List(Of RawChargeEvent)
        Public Property ChargeEvents() As List(Of RawChargeEvent)
            Get
                Return m_listChargeEvents
            End Get
            Set(ByVal value As List(Of RawChargeEvent))
                m_listChargeEvents = value
            End Set
        End Property

        ''' <summary>
        ''' Parsed program records from the last GetEvents run, replaced wholesale on each upload
        ''' like the other two lists.
        ''' </summary>
        Protected m_listProgramEvents As List(Of RawProgramEvent)
        Public Property ProgramEvents() As List(Of RawProgramEvent)
            Get
                Return m_listProgramEvents
            End Get
            Set(ByVal value As List(Of RawProgramEvent))
                m_listProgramEvents = value
            End Set
        End Property

        ''' <summary>
        ''' Codes 1 to 4, numerically equal to AlgDisable, ExtDisable, ACFail and DCOOR in
        ''' ProgEvents.
        ''' </summary>
        Public Enum TerminationReasonType As Integer
            Terminate = &H1
            External = &H2
            ACFail = &H3
            DCOutOfRange = &H4
        End Enum

        Public Enum IndicatorSelection As Integer
            Perc100 = &H0
            Perc80 = &H1
            AC = &H2
            Fault = &H3
        End Enum

        Public Enum LightActionSelection As Integer
            Off = &H0
            Flash = &H1
            Solid = &H2
        End Enum

        ''' <summary>
        ''' Target addresses handed to ProgramAllFlash. Loader and main software both go to
        ''' SOFTWARE. The ten algorithm targets are consecutive, so slot index n maps to ALG1 + n
        ''' (slot 3 maps to &amp;HFF05), and ALG_FIRST and ALG_LAST alias the two ends of that run.
        ''' </summary>
        Protected Enum REG_PGM As Integer

            'old style register address
            OLD_STYLE = &HFF00

            'flash/firmware address
            SOFTWARE = &HFF01

            ''' <summary>
            ''' ProgramAlgorithmsExclusive walks from ALG_FIRST up to ALG_LAST inclusive, and
            ''' RemoveAlgorithms adds a slot index to ALG_FIRST. Inserting a value inside this run
            ''' would shift every slot.
            ''' </summary>
            ALG_FIRST = &HFF02
            ALG1 = &HFF02
            ALG2 = &HFF03
            ALG3 = &HFF04
            ALG4 = &HFF05
            ALG5 = &HFF06
            ALG6 = &HFF07
            ALG7 = &HFF08
            ALG8 = &HFF09
            ALG9 = &HFF0A
            ALG10 = &HFF0B
            ALG_LAST = &HFF0B

            DISABLE = &HFF0

        End Enum

        ''' <summary>
        ''' Version and algorithm-identity registers read by Firmware, Software,
        ''' GetOldRevisionNumbers, Algorithms and GetChargeEventDataEncrypted.
        ''' </summary>
        Protected Enum REG_VER As Integer

            FW = &H1100 ' major hi, major lo, minor hi, minor lo
            SW_OLD = &H1101
            ALG_ID = &H1102 ' algID
            ALG_VER = &H1103

            ''' <summary>
            ''' Software writes 0 here as a probe. An IllegalDataAddress reply selects the path that
            ''' reads only SW_OLD.
            ''' </summary>
            ESL_REG = &H1110 ' the register is available in current fw
            ESL_MAJ = &H1111 ' ESL Major number
            ESL_MIN = &H1112 ' ESL Minor number
            ESL_VAR = &H1113 ' ESL Variant number set by ESL
            ESL_BLD = &H1114

            ' Currently loaded algorithm version
            ALG1_ID = &H1180
            ''' <summary>
            ''' Each version register sits directly after its ID register, so the ten pairs cover
            ''' &amp;H1180 to &amp;H1193. Algorithms depends on this: it reads the 20 addresses as
            ''' one range and pairs address i with i + 1.
            ''' </summary>
            ALG1_VER = &H1181

            ALG2_ID = &H1182
            ALG2_VER = &H1183

            ALG3_ID = &H1184
            ALG3_VER = &H1185

            ALG4_ID = &H1186
            ALG4_VER = &H1187

            ALG5_ID = &H1188
            ALG5_VER = &H1189

            ALG6_ID = &H118A
            ALG6_VER = &H118B

            ALG7_ID = &H118C
            ALG7_VER = &H118D

            ALG8_ID = &H118E
            ALG8_VER = &H118F

            ALG9_ID = &H1190
            ALG9_VER = &H1191

            ALG10_ID = &H1192
            ALG10_VER = &H1193

            ''' <summary>
            ''' GetChargeEventDataEncrypted treats a value of exactly 1 as encrypted, and any other
            ''' value, or a failed read, as plain.
            ''' </summary>
            CHG_EVENT_ENC = &H1C30 ' Register 'DataTrafficEncrypted'

        End Enum

        ''' <summary>
        ''' Live charge registers. GetActiveChargeInfo reads most of them in batches, and the
        ''' single-value getters further down read one or two each.
        ''' </summary>
        Protected Enum REG_CHARGEOPS As Integer
            OLDchargeFault = &H1200
            AHW_elapsedTime = &H1205


            ''' <summary>
            ''' Written by SetNextRunningState with the caller's value and never read back.
            ''' </summary>
            NextRunningState = &H15C0

            AHW_filteredBatteryVoltage = &H1802
            AHW_filteredChargerCurrent = &H1808
            AHW_internalTemp = &H180A
            HardwareVersion = &H1813
            ''' <summary>
            ''' Read in its own request by GetActiveChargeInfo, so a failure here does not void the
            ''' other readings.
            ''' </summary>
            StackSpaceRemaining = &H1840

            ''' <summary>
            ''' GetChargeFault decodes this register, not ChargeFaults below, as a bit field of
            ''' ChargeFaults flags.
            ''' </summary>
            AlgFaults = &H1A00
            ''' <summary>
            ''' GetChargeStatus reads this register. GetActiveChargeInfo reports ChargeStatusLED as
            ''' nChargeStatus instead.
            ''' </summary>
            ChargeStatus = &H1A01
            AlgState = &H1C00
            ChargeStatusLED = &H1C01
            ChargeFaults = &H1C02
            ChargeExceptions = &H1C03
            EventID = &H1C04
            ''' <summary>
            ''' Charge duration in tens of seconds; GetActiveChargeInfo multiplies it by 10 to give
            ''' seconds.
            ''' </summary>
            ChargeDurSecTens = &H1C05
            VoltageRefPWM = &H1C06
            CurrentRefPWM = &H1C07
            VoltageSenseFiltered = &H1C08
            CurrentSenseFiltered = &H1C09
            InternalTemperatureC = &H1C0A
            BatteryTemperatureC = &H1C0B
            AmpHours = &H1C0C
            ''' <summary>
            ''' Fixed-point scale: dividing by 65536 gives the per-cell divisor used in every
            ''' voltage conversion here, so 65536 means 1.0.
            ''' </summary>
            PerCellFactor = &H1C0D
            VoltageTempCompBatt = &H1C0E
            TerminationReason = &H1C0F
            ''' <summary>
            ''' Read separately by GetActiveChargeInfo. When that read fails, the caller's
            ''' dGeneralAH keeps its previous value.
            ''' </summary>
            GPAmpHours = &H1C10
        End Enum

        ''' <summary>
        ''' Oldest and newest record numbers for each queue, always read as a first/last pair by
        ''' GetEventStartEnd. Writing an erase code to a First register clears that queue.
        ''' </summary>
        Protected Enum REG_EVENTS As Integer
            UsedFreeChargeRecs = &H1C1E
            UsedFreeSystemRecs = &H1C1F
            FirstChargeEvent = &H1C20
            LastChargeEvent = &H1C21
            FirstSystemEvent = &H1C22
            LastSystemEvent = &H1C23
            FirstProgramEvent = &H1C24
            LastProgramEvent = &H1C25
        End Enum

        ''' <summary>
        ''' Each protected register sits directly after its password register. The password must go
        ''' first in the same write, as SetDefaultAlgorithm does with ALG_ID_PROT and ALG_ID.
        ''' </summary>
        Protected Enum REG_CFG As Integer
            BAT_PROT = &H1400 ' write password to unlock
            BAT_CAP = &H1401 ' write current battery capacity

            ALG_ID_PROT = &H1440 ' write password to unlock
            ALG_ID = &H1441 ' write current battery capacity

            MB_PROT = &H1480 ' write password to unlock
            MB_ADDR = &H1481 ' write current modbus address
        End Enum

        ''' <summary>
        ''' One bit per state. GetChargeStatus casts the raw register value straight to this type,
        ''' so the result may hold several bits, or bits that match no member.
        ''' </summary>
        Public Enum ChargeStatus As Integer
            LessThan80 = &H1
            GreaterThan80 = &H2
            Resting = &H4
            Finishing = &H8
            Equalisation = &H10
            Complete = &H20
            Inactive = &H40
            PowerSupplyMode = &H80
        End Enum

        ' ChargeFaults is a bit field, only one should be set at a time
        Public Enum ChargeFaults As Integer
            ''' <summary>
            ''' GetChargeFault tests exactly these seven bit values in this order and adds every bit
            ''' it finds set, not only the first one.
            ''' </summary>
            LowBatteryVoltage = &H1
            HighBatteryVoltage = &H2
            ChargeTimeout = &H4
            OverTemperature = &H8
            BatteryDefective = &H10
            QuiQFault = &H20
            BatteryTemperature = &H40
        End Enum

        ' ChargeExceptions is a bit field, so multiple can exist at once
        Public Enum ChargeExceptions As Integer
            ''' <summary>
            ''' Bit 64 has no member; MaintenanceCycle is bit 128.
            ''' </summary>
            ACBrownOut = &H1
            ACOutOfRange = &H2
            UnderTemperature = &H4
            ThermalCutback = &H8
            ThermalShutdown = &H10
            Unhandled = &H20
            MaintenanceCycle = 128
        End Enum

        ' System Events
        Public Enum SystemEventType As Integer
            ''' <summary>
            ''' ParseSystemEvent and GetSystemEventDescription switch on these values. Any other
            ''' type byte parses with only the header filled and is described as UNKNOWN.
            ''' </summary>
            Tapping = &H20
            SetAlgorithm = &H40
            NewBattery = &H41
        End Enum

        ' Program Event Codes
        Public Enum ProgEvents As Integer
            Start = &H40
            Enter = &H80
            MonitorA = &H1C0
            MonitorB = &H200
            MonitorC = &H240
            TimerA = &H280
            TimerB = &H2C0
            TimerC = &H300
            AlgDisable = &H1
            ExtDisable = &H2
            ACFail = &H3
            DCOOR = &H4
            WDTimeOut = &HA
            UnhandledException = &HB
        End Enum


        ''' <summary>
        ''' In-memory form of a 60-byte charge record. ParseChargeEvent and SetChargeEvent map the
        ''' fields to byte offsets in declaration order. The event number, algorithm ID, voltages,
        ''' temperatures, duration, amp-hours and several totals take two bytes each, the two Int64
        ''' totals four bytes, and the rest one byte. Offset 15 is skipped.
        ''' </summary>
        Public Structure RawChargeEvent
            Public nEventNumber As Integer
            Public nEventType As Integer
            Public nSize As Integer
            Public nAlgID As Integer
            Public nAlgVerMajor As Integer
            Public nAlgVerMinor As Integer
            Public nChgStatusFinal As Integer
            Public nChgStatusCumulative As Integer
            Public nChgFaultsFinal As Integer
            Public nChgFaultsCumulative As Integer
            Public nChgExceptionsFinal As Integer
            Public nChgExceptionsCumulative As Integer
            Public nTerminationReason As Integer
            Public nBatteryVoltageFinal As Integer
            Public nInternalTemperatureFinal As Integer
            Public nBatteryTemperatureFinal As Integer
            Public nChgDurSecTens As Integer
            Public nAmpHours As Integer
            ''' <summary>
            ''' Declared Int64 but carried in four bytes on the wire; SetChargeEvent sends only bits
            ''' 0 to 31.
            ''' </summary>
            Public nTotChargeDurSecTens As Int64
            Public nTotAmpHours As Int64
            Public nTotCharges As Integer
            Public nTotCompleteCharges As Integer
            Public nTotCompleteEqCharges As Integer
            Public nTotTermAlgDisable As Integer
            Public nTotTermACFail As Integer
            Public nTotTermExtDisable As Integer
            Public nTotTermDCOutOfRange As Integer
            Public nTotMaintCycle As Integer
            Public nTotACBrownOuts As Integer
            Public nTotACOutOfRange As Integer
            Public nTotACUnderTemperature As Integer
            Public nTotThermalCutbacks As Integer
            Public nTotThermalShutdowns As Integer
            Public nTotLowBattVoltage As Integer
            Public nTotHighBattVoltage As Integer
            Public nTotFaultChgTimeout As Integer
            Public nTotFaultOverTemp As Integer
            Public nTotFaultBattDefective As Integer
            Public nTotFaultQuiQInternal As Integer
            Public nTotFaultBattTemp As Integer
            ''' <summary>
            ''' Not part of the record bytes. ParseChargeEvent copies it from the status passed in,
            ''' and SetChargeEvent does not send it.
            ''' </summary>
            Public nPerCellFactor As Integer
            ''' <summary>
            ''' Neither parsed nor written by this class.
            ''' </summary>
            Public strAppVer As String
        End Structure

        ''' <summary>
        ''' Outgoing system record. SetSystemEvent turns the header fields into bytes 0 to 3, and
        ''' data holds the payload from byte 4, so data must have nSize - 4 elements. Leaving
        ''' nEventNumber at 0 lets SetSystemEvent number the record.
        ''' </summary>
        Public Structure RawSystemEvent
            Public nEventNumber As Integer
            Public nEventType As Byte
            Public nSize As Byte
            Public data As Byte()
        End Structure

        ''' <summary>
        ''' Decoded system record produced by ParseSystemEvent. Only the fields used by the record's
        ''' type are set and the rest keep their defaults; strAppVer is never filled here.
        ''' </summary>
        Public Structure RawGeneralSystemEvent
            Public nEventNumber As Integer
            Public nEventType As Byte
            Public nSize As Byte
            Public nDateStamp As Integer
            Public nTimeStamp As Integer
            Public nLastChgEventNumber As Integer
            Public nAlgID As Integer
            Public nAlgVerMajor As Integer
            Public nAlgVerMinor As Integer
            Public strBatteryCode As String
            Public strAppVer As String
        End Structure

        ''' <summary>
        ''' Decoded program record. ParseProgramEvent reads it from offsets 0 to 19, skipping offset
        ''' 15, and nCounter is the only field interpreted as signed.
        ''' </summary>
        Public Structure RawProgramEvent
            Public nProgEventNumber As Integer
            Public nProgEventType As Integer
            Public nProgEventSize As Integer
            Public nChgEventNum As Integer
            Public nAlgID As Integer
            Public nAlgVerMajor As Integer
            Public nAlgVerMinor As Integer
            Public nParserVerMajor As Integer
            Public nParserVerMinor As Integer
            Public nChgDuration As Integer
            Public nAlgState As Integer
            Public nProgEventCode As Integer
            Public nCounter As Integer
        End Structure

        ''' <summary>
        ''' Battery codes occupy exactly six bytes. NewBattery copies six bytes into payload offset
        ''' 6, and ParseSystemEvent reads six from record offset 10, which is the same position once
        ''' the four header bytes are counted.
        ''' </summary>
        Public Const MAX_BATTCODE_CHARS As Integer = 6


        ''' <summary>
        ''' Values ClearEvents writes to a queue's First register. The charge queue uses 0, while
        ''' the system and program queues share one nonzero code.
        ''' </summary>
        Private Const CHARGE_ERASE_CODE As Integer = &H0
        Private Const SYSTEM_ERASE_CODE As Integer = &HC0DE
        Private Const PROG_ERASE_CODE As Integer = &HC0DE
        ''' <summary>
        ''' SerialNumber decodes the calibration block only when it is exactly this many bytes long;
        ''' any other length returns an empty string.
        ''' </summary>
        Private Const INFOSEG_SIZE As Integer = 128
        ''' <summary>
        ''' Old layout: 16 bytes at offset 48, that is bytes 48 to 63.
        ''' </summary>
        Private Const SN_OLD_OFFSET As Integer = 48
        ''' <summary>
        ''' New layout: a 24-byte area at offset 40 (bytes 40 to 63), of which the first 22 hold the
        ''' number. It overlaps the old layout, which is why RewriteSerialNumber blanks the whole
        ''' 24-byte area before writing either form.
        ''' </summary>
        Private Const SN_NEW_OFFSET As Integer = 40
        Private Const SN_OLD_BUFSIZE As Integer = 16
        Private Const SN_NEW_BUFSIZE As Integer = 24
        Private Const SN_NEW_SIZE As Integer = 22
        ''' <summary>
        ''' Separator that IsNewSNValid expects at index 6 of the new-layout buffer.
        ''' </summary>
        Private Const PERIOD_STR As String = "."
        Private Const FILE_DEBUG As Integer = 4 'File number used in WriteSpecial to protect access to the debug partition
        Private Const MAINSW_CONTEXT As Integer = 0 'Parameter used in ProgramAllFlash, to signal 1st/2nd boot loader write
        Protected Const SET_DEFAULT_ALG_WAIT_MS As Integer = 200 'The current FW will reset twice (once running alg, once in background finisher) to activate the change
        ''' <summary>
        ''' Written to REG_CFG.ALG_ID_PROT immediately before the new default ID, in the same
        ''' request.
        ''' </summary>
        Protected Const PWD_ALG_ID As Integer = &H4451

        Private rValCalc As New Random(Environment.TickCount)

        Private retval As ProgrammingResult = ProgrammingResult.Success

        ''' <summary>
        ''' Exposes the ModbusProtocol held by the base. Every register and flash operation in this
        ''' class goes through it, and its Port object is the lock target.
        ''' </summary>
        Public ReadOnly Property Protocol() As ModbusProtocol
            Get
                Return m_protocol
            End Get
        End Property

        ''' <summary>
        ''' Fixes Slave for every later Protocol call from this instance; all reads and writes in
        ''' the class pass this address.
        ''' </summary>
        Public Sub New(ByVal mb As ModbusProtocol)
            MyBase.New("QuiQCharger", mb)
            Slave = 37 'The PIC in the QuiqCharger responds to 37 (0x25) otherwise ignores it's serial port, altering the PIC is beyond the scope of the current project.
        End Sub

        Public Overrides Function ProgramEncFile(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            ' Runs the ENC steps in a fixed order and skips each later step once retval is no
            ' longer Success. The first failure is returned as is, so ChargerFull from
            ' ProgramAlgorithms passes through unchanged.
            Dim retval As ProgrammingResult = ProgrammingResult.Success ' Good Result
            Dim bUseExclusiveAlgProgramming As Boolean

            bUseExclusiveAlgProgramming = False

            ' Any row in the Exclusive table switches to exclusive mode. That mode rewrites slots
            ' from the first one and blanks the rest, instead of fitting algorithms around what is
            ' already loaded.
            If enc.Exclusive.Count > 0 Then
                bUseExclusiveAlgProgramming = True
            End If

            If retval = ProgrammingResult.Success Then
                retval = ProgramSoftware(enc, worker, e)
            End If

            If retval = ProgrammingResult.Success Then
                ' Runs only after software programming succeeds; its Boolean result does not
                ' change retval.
                SetPersonality(enc.Personality)
            End If

            If retval = ProgrammingResult.Success Then
                If bUseExclusiveAlgProgramming Then
                    retval = ProgramAlgorithmsExclusive(enc, worker, e)
                Else
                    retval = ProgramAlgorithms(enc, worker, e)
                End If
            End If

            If retval = ProgrammingResult.Success Then
                If enc.SetDefaultAlg.Count > 0 Then
                    ' SetDefaultAlgorithm's own result replaces retval, so a failed read-back
                    ' makes the whole ENC programming report failure even though flash was
                    ' written.
                    retval = SetDefaultAlgorithm(enc.SetDefaultAlg.Item(0).algId) 'We support only one default algorithm selection in newer encfiles that drive the Universal Charger.
                End If
            End If

            Return retval
        End Function

        ''' <summary>
        ''' Program the software section of the ENC file
        ''' </summary>
        ''' <param name="enc">the EncFile</param>
        ''' <param name="worker">background worker used to track progress</param>
        ''' <param name="e">event args (contains flag to check if user cancels</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function ProgramSoftware(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult

            ' Programs the loader (SoftwareLow) image first, then the main software, each only if
            ' the ENC has a row for it, and both to REG_PGM.SOFTWARE. The main image is still
            ' attempted after a loader failure. Because only failures assign retval, either
            ' failure makes the result ProgrammingFailure.
            Dim retval As ProgrammingResult = ProgrammingResult.Success ' Good Result

            If enc.SoftwareLow.Count > 0 Then
                Dim pSWLow As EncFile.SoftwareLowRow = enc.SoftwareLow.Item(0)
                Dim ver As New DQVersion(pSWLow.loaderVersion)

                ' Holds the port for both the status refresh and the whole flash transfer, so no
                ' other locking exchange can interleave.
                SyncLock Protocol.Port
                    log.WriteLine("Program Loader Software {0}", ver.ToString)
                    ' The fresh status is reported through the worker with its state forced to
                    ' Programming, giving the caller a snapshot before the transfer starts.
                    Dim status As ChargerStatus = GetStatus()
                    status.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If worker IsNot Nothing Then
                        worker.ReportProgress(0, status)
                    End If
                    ' One-element placeholder; what gets flashed is the array prog holds after
                    ' GetSWLowData returns True.
                    Dim prog(0) As Byte

                    If (enc.GetSWLowData(pSWLow.loaderVersion, prog)) Then
                        ' The row's integer CRC is converted to bytes with CIntToBytes and sent
                        ' alongside the image.
                        If Protocol.ProgramAllFlash(Slave, prog, Utilities.CIntToBytes((pSWLow.crc)), REG_PGM.SOFTWARE, worker, e) = False Then
                            retval = ProgrammingResult.ProgrammingFailure
                        Else
                            ' Three-second pause, only after a successful loader write, before
                            ' anything else is sent to the charger.
                            Threading.Thread.Sleep(3000)
                        End If
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                    End If

                End SyncLock
            End If

            If enc.Software.Count > 0 Then
                Dim pSW As EncFile.SoftwareRow = enc.Software.Item(0)
                Dim ver As New DQVersion(pSW.version)

                SyncLock Protocol.Port
                    log.WriteLine("Program Main Software {0}", ver.ToString)
                    Dim status As ChargerStatus = GetStatus()
                    status.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If worker IsNot Nothing Then
                        worker.ReportProgress(0, status)
                    End If
                    Dim prog(0) As Byte

                    ' A False return leaves nothing to flash and counts as a failure, just like a
                    ' failed transfer.
                    If (enc.GetSWData(pSW.version, prog)) Then
                        If Protocol.ProgramAllFlash(Slave, prog, Utilities.CIntToBytes((pSW.crc)), REG_PGM.SOFTWARE, worker, e) = False Then
                            retval = ProgrammingResult.ProgrammingFailure
                        End If
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                    End If

                End SyncLock
            End If

            Return retval
        End Function

        ''' <summary>
        ''' Program all algorithms in slots
        ''' </summary>
        ''' <param name="enc">EncFile</param>
        ''' <param name="worker">Background worker for status updates</param>
        ''' <param name="e">Event args for breaking out</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function ProgramAlgorithms(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            ' Places each algorithm row in turn. It first looks for a slot whose Id equals the
            ' row's algId, so an existing copy is overwritten in place, and otherwise takes the
            ' first slot not marked valid. The status, and with it the slot list, is re-read for
            ' every row, so a slot filled by the previous row is seen as taken. Processing stops
            ' at the first failure.
            Dim retval As ProgrammingResult = ProgrammingResult.Success ' Good Result

            ' handle algorithms
            For Each pAlg As EncFile.AlgorithmRow In enc.Algorithm
                ' The lock is taken per row, so other locking callers may use the port between
                ' algorithms.
                SyncLock Protocol.Port
                    log.WriteLine("Program Algorithm ID {0}", pAlg.algId)
                    Dim status As ChargerStatus = GetStatus()
                    status.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If worker IsNot Nothing Then
                        worker.ReportProgress(0, status)
                    End If

                    Dim alg_reg As Integer = -1

                    For Each algSlot As AlgorithmSlot In status.AlgorithmList
                        If algSlot.Id = pAlg.algId Then ' already exists
                            ' Slot index to flash target: an algorithm found in slot 3 gives
                            ' &HFF02 + 3 = &HFF05.
                            alg_reg = REG_PGM.ALG1 + algSlot.Slot
                            Exit For
                        End If
                    Next

                    ' A value still at -1 means the ID is not loaded, so fall back to the first
                    ' free slot.
                    If alg_reg < 0 Then
                        ' alg_reg is still invalid so we can look for an open slot
                        For Each algSlot As AlgorithmSlot In status.AlgorithmList
                            If algSlot.IsValid = False Then ' not an existing one
                                alg_reg = REG_PGM.ALG1 + algSlot.Slot
                                Exit For
                            End If
                        Next
                    End If

                    If alg_reg >= 0 Then
                        Dim prog(0) As Byte


                        ' If this throws an exception, let's deal with it in the outer exception handler
                        enc.GetAlgData(pAlg, prog)
                        ' Both the image and its CRC come from the ENC row, and the charger
                        ' receives them together through ProgramAllFlash.
                        Dim crc As Byte() = Utilities.CIntToBytes(pAlg.crc)

                        If enc.GetAlgData(pAlg, prog) Then
                            If Protocol.ProgramAllFlash(Slave, prog, crc, alg_reg, worker, e) = False Then
                                retval = ProgrammingResult.ProgrammingFailure
                            End If
                        Else
                            retval = ProgrammingResult.ProgrammingFailure
                        End If

                    Else
                        ' device is full
                        If status.Software.IsValid = False Then
                            ' With no free slot, invalid software on the charger is reported as a
                            ' general ProgrammingFailure. Only a charger with valid software and
                            ' every slot taken gets ChargerFull.
                            log.WriteLine("The charger needs valid software to be able to load algorithms.")
                            retval = ProgrammingResult.ProgrammingFailure
                        Else
                            log.WriteLine("The charger is full.  Please delete an algorithm and try again.")
                            retval = ProgrammingResult.ChargerFull
                        End If
                    End If

                    ' Leaving the For from inside the SyncLock still releases the lock, as
                    ' SyncLock does on any exit.
                    If retval <> ProgrammingResult.Success Then Exit For

                End SyncLock
            Next

            Return retval

        End Function

        Protected Function RemoveAllAlgorithms(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            ' Blanks all ten slots, indices 0 to 9, by handing RemoveAlgorithms a list of
            ' placeholder entries with Id 0. Only the Slot field of each entry chooses the flash
            ' target.
            Dim _ProgRes As ProgrammingResult = ProgrammingResult.Success
            Dim _AlgsToRemoveList As AlgorithmSlotList

            _AlgsToRemoveList = New AlgorithmSlotList

            For _SlotIDX As Integer = 0 To 9
                _AlgsToRemoveList.Add(New AlgorithmSlot(_SlotIDX, 0, Nothing, False))
            Next

            ' RemoveAlgorithms takes the same lock again for each slot. SyncLock is re-entrant on
            ' the owning thread, so this outer lock keeps the whole sequence together without
            ' deadlocking.
            SyncLock Protocol.Port
                'To remove an Algorithm, Save an all ones set of 512 bytes to the SPI flash Start 0x400000 (fist byte of local array) + 512 * slot index (x_10000 starting at the second nybble of first word)
                If Me.RemoveAlgorithms(_AlgsToRemoveList, worker, e) <> ProgrammingResult.Success Then
                    ' Any slot failure collapses to ProgrammingFailure.
                    _ProgRes = ProgrammingResult.ProgrammingFailure
                End If
            End SyncLock

            Return (_ProgRes)
        End Function

        Protected Function ProgramAlgorithmsExclusive(ByVal enc As EncFile, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            ' Writes the ENC algorithms in row order to consecutive slots starting at ALG1,
            ' ignoring what is already loaded, then blanks every slot after the last one written.
            ' An ENC with no algorithm rows blanks all ten slots instead.
            Dim retval As ProgrammingResult = ProgrammingResult.Success ' Good Result

            If enc.Algorithm.Count < 1 Then
                retval = RemoveAllAlgorithms(worker, e)
            Else
                SyncLock Protocol.Port
                    Dim alg_reg As Integer
                    ' Advanced after each successful write. For three rows the writes go to
                    ' &HFF02, &HFF03 and &HFF04, and alg_reg ends at &HFF05.
                    alg_reg = REG_PGM.ALG1

                    ' handle algorithms
                    For Each pAlg As EncFile.AlgorithmRow In enc.Algorithm
                        log.WriteLine("Program Algorithm ID {0}", pAlg.algId)
                        Dim status As ChargerStatus = GetStatus()
                        status.ChargerState = ChargerStatus.ChargerConnect.Programming
                        If worker IsNot Nothing Then
                            worker.ReportProgress(0, status)
                        End If

                        Dim prog(0) As Byte

                        ' If this throws an exception, let's deal with it in the outer exception handler
                        enc.GetAlgData(pAlg, prog)

                        Dim crc As Byte() = Utilities.CIntToBytes(pAlg.crc)

                        If enc.GetAlgData(pAlg, prog) Then
                            If Protocol.ProgramAllFlash(Slave, prog, crc, alg_reg, worker, e) = False Then
                                retval = ProgrammingResult.ProgrammingFailure
                            End If
                        Else
                            retval = ProgrammingResult.ProgrammingFailure
                        End If

                        ' On failure the loop exits before advancing, so the cleanup below starts
                        ' at the slot whose write failed.
                        If retval <> ProgrammingResult.Success Then Exit For
                        alg_reg += 1
                    Next

                    'alg_reg now points to the first algorithm slot register that we want to delete as we move to the next slot counting starting from the first slot
                    If alg_reg <= REG_PGM.ALG_LAST Then 'Some slots not used for new algorithels must be cleaned
                        ' Continuing the three-row example, slots 3 to 9 (seven entries) are
                        ' blanked. With all ten slots written, alg_reg is already past ALG_LAST
                        ' and nothing is blanked.
                        Dim _AlgSlotList As AlgorithmSlotList

                        _AlgSlotList = New AlgorithmSlotList

                        Do Until alg_reg > REG_PGM.ALG_LAST
                            ' Converts the register back to a slot index, for example &HFF05 -
                            ' &HFF02 = 3.
                            _AlgSlotList.Add(New AlgorithmSlot(alg_reg - REG_PGM.ALG_FIRST, 0, Nothing, False))
                            alg_reg = alg_reg + 1
                        Loop

                        'To remove an Algorithm, Save an all ones set of 512 bytes to the SPI flash Start 0x400000 (fist byte of local array) + 512 * slot index (x_10000 starting at the second nybble of first word)
                        If Me.RemoveAlgorithms(_AlgSlotList, worker, e) <> ProgrammingResult.Success Then
                            ' A blanking failure overrides an earlier Success.
                            retval = ProgrammingResult.ProgrammingFailure
                        End If

                    End If
                End SyncLock
            End If

            Return retval
        End Function

        Public Overrides Function SetDefaultAlgorithm(ByVal algId As Integer) As ProgrammingResult

            ' Starts as failure, so Success is returned only by a verified read-back equal to
            ' algId. A failed write, a failed read or a mismatching value is logged and returns
            ' ProgrammingFailure.
            Dim retval As ProgrammingResult = ProgrammingResult.ProgrammingFailure
            Dim CfgRegs As RegisterList

            SyncLock Protocol.Port
                log.WriteLine("Set Default Algorithm to ID {0}", algId)

                ' write the default algorithm on the status
                ' ( it always returns a -1 should they fix this at the QuiQ before we
                '   release to production, we can check for the actual flash contents here )
                CfgRegs = New RegisterList()
                ' Password and new ID travel in one WriteRegisters call, password first, so the
                ' protected register is unlocked for the write that follows it.
                CfgRegs.Add(REG_CFG.ALG_ID_PROT, PWD_ALG_ID)
                CfgRegs.Add(REG_CFG.ALG_ID, algId)
                If Protocol.WriteRegisters(Slave, CfgRegs) <> ModbusProtocol.ExceptionCode.Success Then
                    log.WriteLine("Write Failed")
                Else
                    'To go through a full software reset cycle after saving the flash content, we need to wait for 200ms otherwise we risk getting on the boot loader
                    Threading.Thread.Sleep(SET_DEFAULT_ALG_WAIT_MS)
                    CfgRegs = New RegisterList()
                    ' -1 is the placeholder value used throughout this class for registers that
                    ' are to be read.
                    CfgRegs.Add(REG_CFG.ALG_ID, -1)
                    If Protocol.ReadRegisters(Slave, CfgRegs) <> ModbusProtocol.ExceptionCode.Success Then
                        log.WriteLine("Verify Algorithm ID Failed")
                    Else
                        ' Compares the stored default against the requested ID.
                        If CfgRegs.FindAddress(REG_CFG.ALG_ID).value = algId Then
                            retval = ProgrammingResult.Success
                        Else
                            log.WriteLine("Verify Algorithm ID Failed {0}", CfgRegs.FindAddress(REG_CFG.ALG_ID).value)
                        End If
                    End If
                End If
            End SyncLock

            Return retval
        End Function

        ''' <summary>
        ''' Sets personality of this charger according to its type.
        ''' There is nothing to set for this charger.
        ''' </summary>
        ''' <param name="personality"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function SetPersonality(ByVal personality As EncFile.PersonalityDataTable) As Boolean
            ' Always reports success. It is Overridable so a derived charger can apply real
            ' personality data.
            Return (True)
        End Function

        ''' <summary>
        ''' Remove a specific algorithm
        ''' </summary>
        ''' <param name="algorithmList"></param>
        ''' <param name="worker"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function RemoveAlgorithms(ByVal algorithmList As AlgorithmSlotList, ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            ' QuiQ doesn't really remove the algorithm.  It just loads an empty one in it's place.

            Dim rv As ProgrammingResult = ProgrammingResult.Success ' Good Result
            ' Loads a blank algorithm image from an ENC embedded in this assembly and flashes it
            ' into every slot in the list, addressed as ALG_FIRST + Slot; the Id of each entry is
            ' only logged. A failing slot marks the result ProgrammingFailure, but the remaining
            ' slots are still attempted.
            Dim enc As EncFile
            Dim alg As EncFile.AlgorithmRow
            Dim _EncStrm As System.IO.Stream
            Dim _ThisAsm As System.Reflection.Assembly

            _ThisAsm = System.Reflection.Assembly.GetExecutingAssembly()
            ' The embedded resource is looked up by its exact manifest name, so renaming or moving
            ' it in the project breaks every removal.
            _EncStrm = _ThisAsm.GetManifestResourceStream("AlgId999-v0_91.enc")

            enc = New EncFile
            enc.ReadENC(_EncStrm)
            alg = enc.Algorithm.Item(0) 'we expect only one empty Algorithm in the ENC file

            For Each _Algorithm As AlgorithmSlot In algorithmList
                ' The lock is taken per slot. RemoveAllAlgorithms and ProgramAlgorithmsExclusive
                ' already hold it when they call this, which the re-entrant SyncLock allows.
                SyncLock Protocol.Port
                    Dim status As ChargerStatus = GetStatus()
                    status.ChargerState = ChargerStatus.ChargerConnect.Programming
                    If worker IsNot Nothing Then worker.ReportProgress(0, status)

                    log.WriteLine("Remove Algorithm ID {0} in slot {1}", _Algorithm.Id, _Algorithm.Slot)
                    ' Slot 0 maps to &HFF02 and slot 9 to &HFF0B.
                    Dim slot As Integer = REG_PGM.ALG_FIRST + _Algorithm.Slot
                    ' Program Majority of Flash
                    Dim crc(0) As Byte
                    Dim prog(0) As Byte

                    ' Get all bytes of the EncFile
                    If enc.GetBlankAlgData(prog, crc) = False OrElse Protocol.ProgramAllFlash(Slave, prog, crc, slot, worker, e) = False Then
                        rv = ProgrammingResult.ProgrammingFailure
                    End If
                End SyncLock
            Next

            Return rv

        End Function

        ''' <summary>
        ''' A single read of REG_VER.FW, without the port lock. DQVersion is built from the raw
        ''' register value, and any failure returns an empty DQVersion.
        ''' </summary>
        Public Overrides Function Firmware() As TorvaNo.Communications.DQVersion
            Dim rl As New RegisterList
            rl.Add(REG_VER.FW, -1)

            Dim rv As Integer = Protocol.ReadRegisters(Slave, rl)
            ' must only contain an ACK to the read request
            If rv = ModbusProtocol.ExceptionCode.Success Then
                Return New TorvaNo.Communications.DQVersion(rl(0).value)
            End If
            Return New DQVersion
        End Function

        ''' <summary>
        ''' Reads the encryption register alone. GetEvents calls this at the start of each upload
        ''' and stores the answer in m_EventTrafficEncrypted.
        ''' </summary>
        Public Function GetChargeEventDataEncrypted() As Boolean
            Dim _Regs As RegisterList = New RegisterList()
            Dim _RetVal As Int32

            _Regs.Add(REG_VER.CHG_EVENT_ENC, -1)
            _RetVal = Protocol.ReadRegisters(Slave, _Regs)
            If _RetVal = ModbusProtocol.ExceptionCode.Success Then
                ' Only a value of exactly 1 counts as encrypted.
                If _Regs.Item(0).value = 1 Then
                    Return (True)
                Else
                    Return (False)
                End If
            Else
                Return (False)
            End If
        End Function

        ''' <summary>
        ''' Confirms that DecryptByteStream matches the charger's key. It fetches the KeyChkHelloMsg
        ''' record from the charge event file, decrypts it and checks the plain text. True needs a
        ''' successful read, text starting with the fixed expected prefix, and exactly 32
        ''' characters; a failed read returns False.
        ''' </summary>
        Public Function CheckChargerDecryptionKey() As Boolean
            Dim _LstReadSpecSubReq As List(Of ModbusProtocol.ReadSpecialSubRequest)
            Dim _ReadSpecSubReq As ModbusProtocol.ReadSpecialSubRequest
            Dim _HelloMsgChkReq As String
            Dim _ClearBuf() As Byte
            Dim _SrcPtr As IntPtr
            Dim _DstPtr As IntPtr

            _LstReadSpecSubReq = New List(Of ModbusProtocol.ReadSpecialSubRequest)
            _ReadSpecSubReq = New ModbusProtocol.ReadSpecialSubRequest()
            _ReadSpecSubReq.Record = RecordNumber.KeyChkHelloMsg
            _ReadSpecSubReq.Count = 1
            _LstReadSpecSubReq.Add(_ReadSpecSubReq)
            _HelloMsgChkReq = ""

            'Read data and decrypt
            'Read special returns encrypted data
            If Protocol.ReadSpecial(Slave, SpecialFile.ChargeEventQueue, _LstReadSpecSubReq) = ModbusProtocol.ExceptionCode.Success Then
                'Allocate unmanaged source buffer
                _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(_LstReadSpecSubReq(0).Data(0)) * _LstReadSpecSubReq(0).Data.Length)
                'Allocate unmanaged destination buffer
                _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(_LstReadSpecSubReq(0).Data(0)) * _LstReadSpecSubReq(0).Data.Length)

                'Build decrypted record
                Try
                    ' Marshal.SizeOf of a Byte is 1, so both unmanaged buffers are Data.Length
                    ' bytes, the same size as the clear copy.
                    ReDim _ClearBuf(_LstReadSpecSubReq(0).Data.Length - 1)
                    'Copy original data to the source buffer
                    System.Runtime.InteropServices.Marshal.Copy(_LstReadSpecSubReq(0).Data, 0, _SrcPtr, _LstReadSpecSubReq(0).Data.Length)
                    'Decript data
                    DecryptByteStream(_SrcPtr, _LstReadSpecSubReq(0).Data.Length, _DstPtr)
                    'Copy decrypted record to independent clear array
                    System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, _LstReadSpecSubReq(0).Data.Length)

                    ' Each byte becomes the Char with the same code (0 to 255), so the string has
                    ' one character per decrypted byte.
                    For i As Int32 = 0 To _LstReadSpecSubReq(0).Data.Length - 1
                        Dim _Char As Char

                        _Char = Convert.ToChar(_ClearBuf(i))
                        _HelloMsgChkReq = _HelloMsgChkReq + _Char
                    Next
                Catch ex As Exception
                Finally
                    'Free all pointers
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                    ' Both buffers are freed in Finally whether or not decryption worked.
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                End Try

                ' An exception swallowed above leaves a short or empty string, which fails this
                ' test. And evaluates both sides, which has no side effects here.
                If _HelloMsgChkReq.StartsWith("QuiQ from TorvaNo Technologies") And _HelloMsgChkReq.Length = 32 Then
                    Return (True)
                Else
                    Return (False)
                End If
            Else
                Return (False)
            End If
        End Function

        ''' <summary>
        ''' Reads the SW_OLD register and splits it into two bytes: &amp;H0203 gives Hi 2 and Lo 3.
        ''' rVal is changed only on success. The raw exception code is returned, so callers compare
        ''' it with ExceptionCode.Success.
        ''' </summary>
        Public Overridable Function GetOldRevisionNumbers(ByRef rVal As DQVersion) As Integer

            Dim rl As New RegisterList
            rl.Add(REG_VER.SW_OLD, -1)

            Dim rv As Integer = Protocol.ReadRegisters(Slave, rl)

            If rv = ModbusProtocol.ExceptionCode.Success Then


                Dim old_hi As Integer = rl(0).value \ 256
                Dim old_lo As Integer = rl(0).value And &HFF

                ' The high part exceeds a byte, or goes negative, when the register value lies
                ' outside 0 to 65535. Both cases become 0 so Convert.ToByte cannot throw.
                If old_hi > &HFF Or old_hi < 0 Then
                    old_hi = 0
                End If
                If old_lo > &HFF Or old_lo < 0 Then
                    old_lo = 0
                End If

                rVal.Hi = Convert.ToByte(old_hi)

                rVal.Lo = Convert.ToByte(old_lo)

            End If

            Return rv

        End Function

        ''' <summary>
        ''' An IllegalDataAddress reply to the ESL_REG probe write takes the path that reads only
        ''' the old revision. Otherwise the ESL major, minor and variant are read, then the build in
        ''' a separate read. If any path fails, an empty DQVersion is returned.
        ''' </summary>
        Public Overrides Function Software() As TorvaNo.Communications.DQVersion

            ' rVal is handed ByRef to GetOldRevisionNumbers, which fills Hi and Lo. Those two
            ' parts are then copied onto the ESL version, so the result carries both numbering
            ' schemes.
            Dim rVal As New DQVersion()
            Dim rl As New RegisterList
            Dim rv As Integer
            rv = 0

            'This is a QuiqCharger  Bootloader Version specific command, this special register only exists on bootloader FW, so we may want to move this code in a separate section.
            rl.Add(REG_VER.ESL_REG, 0)
            ' Any reply other than IllegalDataAddress, including other errors, continues to the
            ' ESL register path.
            rv = Protocol.WriteRegisters(Slave, rl)


            If rv = ModbusProtocol.ExceptionCode.IllegalDataAddress Then

                'This is a bootlaoder FW, we can return the Bootloader FW version register and return
                If GetOldRevisionNumbers(rVal) = ModbusProtocol.ExceptionCode.Success Then
                    Return rVal
                End If
            Else

                rl.Clear()
                rl.Add(REG_VER.ESL_MAJ, -1)
                rl.Add(REG_VER.ESL_MIN, -1)
                rl.Add(REG_VER.ESL_VAR, -1)

                ' The values come back in the order the registers were added: major, minor,
                ' variant.
                rv = Protocol.ReadRegisters(Slave, rl)

                If rv = ModbusProtocol.ExceptionCode.Success Then

                    Dim Major As Integer = rl(0).value
                    Dim Minor As Integer = rl(1).value
                    Dim [Variant] As Integer = rl(2).value

                    rl.Clear()
                    rl.Add(REG_VER.ESL_BLD, -1)

                    ' The build register is read in a separate request, so firmware without it
                    ' still yields a three-part version.
                    rv = Protocol.ReadRegisters(Slave, rl)

                    If (rv = ModbusProtocol.ExceptionCode.Success) Then

                        Dim Build As Integer = rl(0).value

                        Dim esl_rVal As New DQVersion(Major, Minor, [Variant], Build)

                        ' Merging the old revision is optional; the ESL version is returned even
                        ' if this read fails.
                        If GetOldRevisionNumbers(rVal) = ModbusProtocol.ExceptionCode.Success Then

                            esl_rVal.Hi = rVal.Hi
                            esl_rVal.Lo = rVal.Lo

                        End If

                        Return esl_rVal
                    Else
                        'ESL FW is patched and the FW does not return us the Build number
                        Dim esl_rVal As New DQVersion(Major, Minor, [Variant])

                        If GetOldRevisionNumbers(rVal) = ModbusProtocol.ExceptionCode.Success Then

                            esl_rVal.Hi = rVal.Hi
                            esl_rVal.Lo = rVal.Lo

                        End If

                        Return esl_rVal

                    End If

                End If

            End If

            ' Reached when the old-revision read fails on the loader path, or when the
            ' major/minor/variant read fails.
            Return New DQVersion

        End Function

        ''' <summary>
        ''' Checks that every byte from startIdx to endIdx inclusive, read as the character with the
        ''' same code, is a number; startIdx 0 with endIdx 5 covers six bytes. An empty array is
        ''' rejected, and an endIdx past the end of the array throws. Char.IsNumber also accepts a
        ''' few Latin-1 symbols such as superscript digits and fractions, not only '0' to '9'.
        ''' </summary>
        Protected Overridable Function CheckNumberOnly(ByVal snArr() As Byte, ByVal startIdx As Integer, ByVal endIdx As Integer) As Boolean
            If (snArr.Length < 1) Then
                Return (False)
            End If
            For idx As Integer = startIdx To endIdx
                Dim currByte As Byte
                Dim currChar As Char

                currByte = CByte(snArr.GetValue(idx))
                currChar = Convert.ToChar(currByte)
                If (Char.IsNumber(currChar) = False) Then
                    Return (False)
                End If
            Next

            Return (True)
        End Function

        ''' <summary>
        ''' New-layout check on the 24-byte area: indices 0 to 5 numeric, a period at 6, indices 7
        ''' to 11 numeric and indices 13 to 21 numeric. That is 22 characters, matching SN_NEW_SIZE.
        ''' Index 12 and the last two bytes are not examined.
        ''' </summary>
        Protected Overridable Function IsNewSNValid(ByVal snArr() As Byte) As Boolean
            If (CByte(snArr.GetValue(6)) = Asc(PERIOD_STR)) = False Or (CByte(snArr.GetValue(6)) = Asc(PERIOD_STR)) = False Then
                Return (False)
            End If
            If (CheckNumberOnly(snArr, 0, 5) = False) Then
                Return (False)
            End If
            If (CheckNumberOnly(snArr, 7, 11) = False) Then
                Return (False)
            End If
            If (CheckNumberOnly(snArr, 13, 21) = False) Then
                Return (False)
            End If

            Return (True)
        End Function

        '--------------------------------------------------------------------------
        ' ReadSerialNumber
        '   Read the serial number from info char segment in Flash
        '--------------------------------------------------------------------------
        Private Function ReadSerialNumber() As String
            ' Reads the SerialNumber special record and turns its bytes into a string. The string
            ' is returned only if every character is a digit or an upper-case letter; any other
            ' character gives "Not Available", and a failed read gives an empty string. Count is 0
            ' here, unlike the other special reads in this class.
            Dim _LstRdSpSubRq As List(Of ReadSpecialSubRequest)
            Dim _SpSubRq As ReadSpecialSubRequest
            Dim _Resp As ExceptionCode

            _LstRdSpSubRq = New List(Of ReadSpecialSubRequest)
            _SpSubRq = New ReadSpecialSubRequest
            _SpSubRq.Record = RecordNumber.SerialNumber
            _SpSubRq.Count = 0
            _LstRdSpSubRq.Add(_SpSubRq)
            _Resp = Protocol.ReadSpecial(Slave, SpecialFile.SerialNumber, _LstRdSpSubRq)
            If _Resp = ExceptionCode.Success Then
                Dim _RdSn As String

                _RdSn = Utilities.CBytesToStr(_LstRdSpSubRq(0).Data, _LstRdSpSubRq(0).Data.GetUpperBound(0) + 1)
                For Each c As Char In _RdSn
                    If Char.IsNumber(c) = False And Char.IsUpper(c) = False Then
                        Return ("Not Available")
                    End If
                Next

                Return (_RdSn)
            Else
                Return ("")
            End If
        End Function

        ''' <summary>
        ''' Reads the calibration block and prefers the new 22-character serial at offset 40,
        ''' falling back to the 16-byte old serial at offset 48 when IsNewSNValid rejects the new
        ''' one. A failed read, or a block that is not exactly INFOSEG_SIZE bytes, returns an empty
        ''' string. An old serial containing any byte that is not a digit or upper-case letter,
        ''' spaces included, returns "Not Available". The result is trimmed.
        ''' </summary>
        Public Overrides Function SerialNumber() As String
            Dim _RetVal As Int32
            Dim _SerNum As String = ""
            Dim _CalArr() As Byte
            Dim _OldSerArr() As Byte

            ' One-element placeholder. The read is judged by the array ReadCalibration leaves,
            ' which must be exactly 128 bytes.
            ReDim _CalArr(0)
            _RetVal = Protocol.ReadCalibration(Slave, _CalArr)
            If _RetVal = ModbusProtocol.ExceptionCode.Success AndAlso _
               _CalArr.Length = INFOSEG_SIZE Then
                'This is compatible with old calibration memory layout
                Dim _NewSerArr() As Byte

                ReDim _OldSerArr(SN_OLD_BUFSIZE - 1)
                ReDim _NewSerArr(SN_NEW_BUFSIZE - 1)
                Array.ConstrainedCopy(_CalArr, SN_OLD_OFFSET, _OldSerArr, 0, SN_OLD_BUFSIZE)
                ' The two copies overlap: bytes 48 to 63 appear in both buffers.
                Array.ConstrainedCopy(_CalArr, SN_NEW_OFFSET, _NewSerArr, 0, SN_NEW_BUFSIZE)
                If (IsNewSNValid(_NewSerArr)) Then
                    Dim _NewSN As String

                    _NewSN = ""
                    For idx As Integer = 0 To SN_NEW_BUFSIZE - 1
                        Dim _byte As Byte
                        Dim _char As Char

                        _byte = CByte(_NewSerArr.GetValue(idx))
                        _char = Convert.ToChar(_byte)
                        _NewSN = _NewSN & _char
                    Next
                    ' Keeps the first 22 of the 24 characters; Trim then drops any padding spaces.
                    _SerNum = Left(_NewSN, SN_NEW_SIZE)
                Else
                    For idx As Integer = 0 To SN_OLD_BUFSIZE - 1
                        Dim _byte As Byte
                        Dim _char As Char

                        _byte = CByte(_OldSerArr.GetValue(idx))
                        _char = Convert.ToChar(_byte)
                        ' And evaluates both tests; a character fails only if it is neither a
                        ' number nor upper case.
                        If Char.IsNumber(_char) = False And Char.IsUpper(_char) = False Then
                            'No a valid Old serial number format, return Not Available
                            Return ("Not Available")
                        End If
                        _SerNum = _SerNum & _char
                    Next
                End If
            End If

            Return (_SerNum.Trim())
        End Function

        Public Overrides Function Algorithms() As AlgorithmSlotList

            ' Reads REG_VER.ALG_ID and the 20 slot registers in one request. It builds ten
            ' AlgorithmSlot entries, numbered 0 to 9, from the ID/version pairs, and marks as
            ' Selected the one whose ID equals the current ALG_ID. A failed read returns an empty
            ' list.
            Dim rVal As New AlgorithmSlotList
            Dim rl As New RegisterList

            ' load register list with hw and all alg ids so we can invalidate
            rl.Add(REG_VER.ALG_ID, -1)

            ' Adds every address from &H1180 to &H1193 inclusive, IDs and versions alike.
            For i As Integer = REG_VER.ALG1_ID To REG_VER.ALG10_VER
                rl.Add(i, -1)
            Next

            Dim rv As Integer = Protocol.ReadRegisters(Slave, rl)
            If rv = ModbusProtocol.ExceptionCode.Success Then

                Dim cnt As Integer = 0

                ' Step 2 visits only the ID addresses. The version is at i + 1, and cnt becomes
                ' the slot number, so &H1184 gives slot 2.
                For i As Integer = REG_VER.ALG1_ID To REG_VER.ALG10_ID Step 2

                    ' write into Algorithm slot, get whether valid or not
                    '  algId, algVer

                    rVal.Add(New AlgorithmSlot( _
                                     cnt, _
                                     rl.FindAddress(i).value, _
                                     New DQVersion( _
                                            rl.FindAddress(i + 1).value), _
                                            False))

                    cnt = cnt + 1

                Next

                ' FindId looks the entry up by algorithm ID, not by slot.
                rVal.FindId(rl.FindAddress(REG_VER.ALG_ID).value).Selected = True

            End If

            Return rVal
        End Function

        ''' <summary>
        ''' One read of InternalTemperatureC, converted with SignedQ5. A failed read converts 0
        ''' instead.
        ''' </summary>
        Public Function GetTemperature() As Double
            Dim Temp As Int32
            Dim rl As RegisterList
            Dim CalRV As Int32

            rl = New RegisterList()
            Temp = 0

            rl.Add(REG_CHARGEOPS.InternalTemperatureC, -1) '- 1 will return (uint)
            CalRV = Protocol.ReadRegisters(Slave, rl)
            If (CalRV = ModbusProtocol.ExceptionCode.Success) Then
                Temp = rl.Item(0).value

            End If

            Return Utilities.SignedQ5(Temp)

        End Function

        ''' <summary>
        ''' Returns the raw AHW_elapsedTime register value with no scaling, or 0 when the read
        ''' fails.
        ''' </summary>
        Public Function GetChargerElapsedMinutes() As Int32
            Dim Min As Int32
            Dim rl As RegisterList
            Dim CalRV As Int32

            rl = New RegisterList()
            Min = 0

            rl.Add(REG_CHARGEOPS.AHW_elapsedTime, -1)
            CalRV = Protocol.ReadRegisters(Slave, rl)
            If (CalRV = ModbusProtocol.ExceptionCode.Success) Then
                Min = rl.Item(0).value

            End If

            Return Min

        End Function

        ''' <summary>
        ''' Volts = raw / 1024 / (PerCellFactor / 65536). With raw 2048 and factor 65536 the divisor
        ''' is 1.0 and the result is 2.0. A raw reading of 0, a factor of 0 or a failed read returns
        ''' 0.
        ''' </summary>
        Public Function GetVoltage() As Double
            Dim Voltage As Double
            Dim Temp As Int32
            Dim rl As RegisterList
            Dim CalRV As Int32

            rl = New RegisterList()
            Temp = 0
            Voltage = 0

            'Read CELLS_PER_UNIT (QuickPaq or BatteryPaq)
            'Read Battery Voltage, divide reading by CELLS_PER_UNIT and then divide by 1024 for conversion to Volts

            rl.Add(REG_CHARGEOPS.VoltageSenseFiltered, -1)
            rl.Add(REG_CHARGEOPS.PerCellFactor, -1) 'Charger contains only 1 cell
            CalRV = Protocol.ReadRegisters(Slave, rl)
            If (CalRV = ModbusProtocol.ExceptionCode.Success) Then
                Temp = rl.Item(0).value

                If Not Temp = 0 Then
                    ' Voltage temporarily holds the per-cell divisor here, not a voltage.
                    Voltage = rl.Item(1).value / CDbl(65536)
                End If

            End If

            If (Voltage = 0) Then
                Return (CDbl(0))
            End If

            Return (Temp / 1024 / Voltage)

        End Function

        ''' <summary>
        ''' Treats CurrentSenseFiltered as unsigned Q5 fixed point, raw / 32, so 160 reads as 5.0. A
        ''' failed read returns 0. GetActiveChargeInfo converts the same register with Utilities.Q5
        ''' instead.
        ''' </summary>
        Public Function GetCurrent() As Double
            Dim Current As Int32
            Dim rl As RegisterList
            Dim CalRV As Int32

            rl = New RegisterList()

            Current = 0

            rl.Add(REG_CHARGEOPS.CurrentSenseFiltered, -1)
            CalRV = Protocol.ReadRegisters(Slave, rl)
            If (CalRV = ModbusProtocol.ExceptionCode.Success) Then
                Current = rl.Item(0).value

            End If

            Return Current / 32.0

        End Function

        ''' <summary>
        ''' Reads AlgFaults and lists every set bit among the lowest seven as a ChargeFaults value:
        ''' &amp;H05 yields LowBatteryVoltage, then ChargeTimeout. Higher bits are ignored, and a
        ''' failed read returns an empty list.
        ''' </summary>
        Public Function GetChargeFault() As List(Of ChargeFaults)
            Dim rVal As List(Of ChargeFaults)
            Dim rl As RegisterList
            Dim _RegVal As Int32
            Dim _CmpVal As Int32
            Dim CalRV As Int32

            rVal = New List(Of ChargeFaults)
            rl = New RegisterList()
            rl.Add(REG_CHARGEOPS.AlgFaults, -1)
            CalRV = Protocol.ReadRegisters(Slave, rl)
            If (CalRV = ModbusProtocol.ExceptionCode.Success) Then
                _RegVal = rl.Item(0).value
                ' bit field
                _CmpVal = 1
                ' under, over, timeout, overtemp, defective, fault
                For i As Integer = 1 To FAULTS_COUNT
                    If (_RegVal And _CmpVal) > 0 Then
                        rVal.Add(CType(_CmpVal, ChargeFaults))
                    End If
                    ' Next flag bit: 1, 2, 4 and so on up to 64.
                    _CmpVal = _CmpVal * 2
                Next

            End If

            Return rVal

        End Function

        ''' <summary>
        ''' Reads the factory data block, blanks the 24-byte serial area at offsets 40 to 63 with
        ''' spaces, writes the trimmed serial in the layout its length selects, and writes the block
        ''' back. A 16-byte serial goes to offset 48 and a 22-byte serial to offset 40. Any other
        ''' length still writes the block, with the area left blank. Returns True only when the
        ''' final write succeeds; exceptions are traced and give False.
        ''' </summary>
        Public Function RewriteSerialNumber(ByVal strSN As String) As Boolean
            Dim _Buf() As Byte
            Dim _Ans() As Byte
            Dim _Res As ModbusProtocol.ExceptionCode = ModbusProtocol.ExceptionCode.UnknownFailure
            Dim _BufLen As Int32

            Try
                SyncLock Protocol.Port
                    _Res = Protocol.ReadFactoryData(Slave, _Buf)
                    If _Res = ModbusProtocol.ExceptionCode.Success Then
                        ' BAAdd fills _Ans from the serial's bytes, and its length then picks the
                        ' layout.
                        Utilities.BAAdd(_Ans, Utilities.CStrToBytes(strSN.Trim()), 0)
                        For _Idx As Int32 = SN_NEW_OFFSET To SN_NEW_OFFSET + SN_NEW_BUFSIZE - 1
                            ' ASCII 32 is a space, the padding that SerialNumber's Trim removes.
                            _Buf.SetValue(CType(32, Byte), _Idx)
                        Next
                        _BufLen = _Ans.Length
                        ' Example: a 16-character serial lands at bytes 48 to 63 while bytes 40 to
                        ' 47 stay spaces. On the next SerialNumber call the new-layout check
                        ' therefore fails and the old layout is read.
                        If _BufLen = SN_OLD_BUFSIZE Then
                            Array.ConstrainedCopy(_Ans, 0, _Buf, SN_OLD_OFFSET, SN_OLD_BUFSIZE)
                        ElseIf _BufLen = SN_NEW_SIZE Then
                            Array.ConstrainedCopy(_Ans, 0, _Buf, SN_NEW_OFFSET, SN_NEW_SIZE)
                        End If
                        ' The whole block is written back, not just the serial area, so the other
                        ' factory bytes are returned as they were read.
                        _Res = Protocol.WriteFactoryData(Slave, _Buf)
                    End If
                End SyncLock
            Catch ex As Exception
                Trace.WriteLine("Failed on RewriteSerialNumber function call")
                Trace.WriteLine(ex.Message)
            End Try
            If _Res = ModbusProtocol.ExceptionCode.Success Then
                Return (True)
            Else
                Return (False)
            End If
        End Function


        ''' <summary>
        ''' Reads REG_CHARGEOPS.ChargeStatus and casts the raw value to the ChargeStatus type. When
        ''' the read fails, nChargeStatus is left unchanged and False is returned.
        ''' </summary>
        Public Function GetChargeStatus(ByRef nChargeStatus As ChargeStatus) As Boolean
            Dim rv As Int32
            Dim rl As RegisterList

            rl = New RegisterList()

            rl.Add(REG_CHARGEOPS.ChargeStatus, -1)
            rv = Protocol.ReadRegisters(Slave, rl)

            If (rv = ModbusProtocol.ExceptionCode.Success) Then
                Dim result As Int32 = rl.Item(0).value

                ' only care about the most up to date status, not the cumulative status
                nChargeStatus = CType(result, ChargeStatus)

                Return (True)
            End If
            Return (False)
        End Function

        ''' <summary>
        ''' Stores the DOS date and time from Utilities.GetDosTime big-endian in payload bytes 0 to
        ''' 3, date first. ParseSystemEvent reads them back with C2BytesToIntBE at record offsets 4
        ''' to 7. data must already hold at least four bytes.
        ''' </summary>
        Public Sub SetSysEvTimeStamp(ByVal tmStamp As Date, ByRef sysEvent As RawSystemEvent)
            Dim nDosDate As Int32 = 0
            Dim nDosTime As Int32 = 0
            Utilities.GetDosTime(tmStamp, nDosDate, nDosTime)
            ' Example: a DOS date of &H5A21 becomes data(0) = &H5A and data(1) = &H21.
            sysEvent.data(0) = CByte((nDosDate >> 8) And 255)
            sysEvent.data(1) = CByte(nDosDate And 255)
            sysEvent.data(2) = CByte((nDosTime >> 8) And 255)
            sysEvent.data(3) = CByte(nDosTime And 255)
        End Sub

        ''' <summary>
        ''' Appends a NewBattery system record that links to the newest charge record. The charge
        ''' queue range is refreshed first, and a failure there returns without writing.
        ''' </summary>
        Public Function NewBattery(ByVal tmStamp As Date, ByVal battCode As String) As ProgrammingResult
            'Get start end event locations first
            Dim retval As ProgrammingResult = GetEventStartEnd(m_nFirstChargeEvent, m_nLastChargeEvent, REG_EVENTS.FirstChargeEvent, REG_EVENTS.LastChargeEvent)

            If retval = ProgrammingResult.Success Then
                ' The link uses the last charge record number as read, not last + 1.
                Dim nNextEventNumber As Integer = m_nLastChargeEvent

                ' We're clear to write the new event
                retval = ProgrammingResult.Success
                If retval = ProgrammingResult.Success Then

                    Dim sysEvent As New RawSystemEvent
                    ' 16 = A0, 0 = （LSB）51, 3 = （MSB）51
                    sysEvent.nEventType = SystemEventType.NewBattery
                    sysEvent.nSize = EVTSIZE_NEWBATTERY
                    ' 16 - 4 = 12 payload bytes: timestamp at 0 to 3, charge link at 4 and 5,
                    ' battery code at 6 to 11.
                    ReDim sysEvent.data(sysEvent.nSize - 4 - 1)

                    'Set timestamp
                    SetSysEvTimeStamp(tmStamp, sysEvent)

                    ' The rest of NewBattery Event contains last Charge Event Number that can be retrieved from Registers
                    sysEvent.data(4) = CByte(nNextEventNumber And 255)
                    ' Little-endian, matching C2BytesToInt in ParseSystemEvent: 300 becomes 44 and
                    ' 1.
                    sysEvent.data(5) = CByte(nNextEventNumber \ 256)

                    ' must be uppercase ASCII
                    ' battCode is 0-5 so for example 12345678 needs to be cut down to the first 6 characters
                    Dim codeBytes() As Byte
                    codeBytes = Utilities.CStrToBytes(battCode)
                    ' Exactly six bytes are copied. Longer codes are cut to their first six bytes,
                    ' and a code shorter than six bytes makes Array.Copy throw.
                    Array.Copy(codeBytes, 0, sysEvent.data, 6, MAX_BATTCODE_CHARS)

                    ' nEventNumber is still 0, so SetSystemEvent numbers the record after the
                    ' newest system record.
                    retval = SetSystemEvent(sysEvent)

                End If

            End If

            Return retval
        End Function


        Public Function ClearChargeEvents() As ProgrammingResult
            ' Erases the charge queue and verifies that it is empty. m_nFirstChargeEvent and
            ' m_nLastChargeEvent are passed ByRef and end up holding the re-read indices.
            ' Exceptions from the protocol become ProgrammingFailure.
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            Try
                retval = ClearEvents(REG_EVENTS.FirstChargeEvent, REG_EVENTS.LastChargeEvent, m_nFirstChargeEvent, m_nLastChargeEvent, CHARGE_ERASE_CODE)
            Catch ex As Exception
                Trace.WriteLine("ClearChargeEvents called possibly without dongle/charger connected")
                retval = ProgrammingResult.ProgrammingFailure
            End Try

            Return retval
        End Function

        Public Function ClearSystemEvents() As ProgrammingResult
            ' Same as ClearChargeEvents, for the system queue with its own erase code.
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            Try
                retval = ClearEvents(REG_EVENTS.FirstSystemEvent, REG_EVENTS.LastSystemEvent, m_nFirstSystemEvent, m_nLastSystemEvent, SYSTEM_ERASE_CODE)
            Catch ex As Exception
                Trace.WriteLine("ClearSystemEvents called possibly without dongle/charger connected")
                retval = ProgrammingResult.ProgrammingFailure
            End Try

            Return retval
        End Function

        Public Function ClearProgramEvents() As ProgrammingResult
            ' Same as ClearChargeEvents, for the program queue.
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            Try
                retval = ClearEvents(REG_EVENTS.FirstProgramEvent, REG_EVENTS.LastProgramEvent, m_nFirstProgramEvent, m_nLastProgramEvent, PROG_ERASE_CODE)
            Catch ex As Exception
                Trace.WriteLine("ClearProgramEvents called possibly without dongle/charger connected")
                retval = ProgrammingResult.ProgrammingFailure
            End Try

            Return retval
        End Function

        ''' <summary>
        ''' Writes eraseCode to the queue's First register, then re-reads the First/Last pair
        ''' through GetEventStartEnd into the ByRef arguments. Success needs the write and the read
        ''' to succeed and both numbers to be 0; any record still reported counts as a failed erase.
        ''' The lock spans both the write and the verify.
        ''' </summary>
        Public Function ClearEvents(ByVal nFirstRegAddr As Int32, ByVal nLastRegAddr As Int32, ByRef nFirstEvent As Int32, ByRef nLastEvent As Int32, ByVal eraseCode As Int32) As ProgrammingResult
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            Dim rl As New RegisterList
            ' The -1 address and value are overwritten before use.
            Dim reg As New Register(-1, -1)

            ' setting value to 0 resets the events
            ' can certainly check first to see if the flag is set to 0
            ' since setting it to 0 more than once is pointless but harmless

            reg.address = nFirstRegAddr
            ' flash erase patterns are dependant on what we are erasing
            reg.value = eraseCode
            rl.Add(reg)

            SyncLock Protocol.Port

                If Protocol.WriteRegisters(Slave, rl) <> ModbusProtocol.ExceptionCode.Success Then
                    retval = ProgrammingResult.ProgrammingFailure
                Else
                    retval = GetEventStartEnd(nFirstEvent, nLastEvent, nFirstRegAddr, nLastRegAddr)

                    If retval = ProgrammingResult.Success Then
                        If nFirstEvent <> 0 OrElse nLastEvent <> 0 Then
                            retval = ProgrammingResult.ProgrammingFailure
                        End If
                    End If

                End If

            End SyncLock

            Return retval
        End Function

        ''' <summary>
        ''' Any type that is not a SystemEventType returns "UNKNOWN".
        ''' </summary>
        Public Function GetSystemEventDescription(ByVal nEventType As Int32) As String
            ' Assigning to the function name sets the return value; a matching Case overwrites
            ' this preset.
            GetSystemEventDescription = "UNKNOWN"
            Select Case nEventType
                Case SystemEventType.Tapping
                    GetSystemEventDescription = "Battery Tapping"
                Case SystemEventType.SetAlgorithm
                    GetSystemEventDescription = "Set Algorithm"
                Case SystemEventType.NewBattery
                    GetSystemEventDescription = "## NEW BATT ##"
            End Select
        End Function

        ''' <summary>
        ''' Starts from the base status, blanks the four display strings, and fills in charge
        ''' details only when the base reports FirmwareAndSoftware. The whole refresh runs under the
        ''' port lock, so its several reads are not interleaved with other locking callers.
        ''' </summary>
        Public Overrides Function GetStatus() As TorvaNo.Communications.ChargerStatus
            Dim status As ChargerStatus

            SyncLock Protocol.Port

                status = MyBase.GetStatus()

                log.WriteLine("Get More Charger Status")

                status.DCCurrent = ""
                status.DCVoltage = ""
                status.Temperature = ""
                status.ElapsedTime = ""

                '#Get the data specific to this charger
                If status.ChargerState = ChargerStatus.ChargerConnect.FirmwareAndSoftware Then

                    ' All outputs go ByRef into the status fields. When GetActiveChargeInfo
                    ' returns False, the fields from its two main batches keep whatever the base
                    ' status held.
                    If GetActiveChargeInfo( _
                        status.nAlgState, _
                        status.nChargeStatus, _
                        status.nChgFltPattern, _
                        status.nDurationSec, _
                        status.nChgExceptions, _
                        status.nEventID, _
                        status.dVoltageRef, _
                        status.dCurrentRef, _
                        status.dVoltageBattFiltered, _
                        status.dCurrentSenseFiltered, _
                        status.dInternalTempC, _
                        status.nBatteryTempRaw, _
                        status.dBatteryTempC, _
                        status.dAmpHours, _
                        status.nPerCellFactor, _
                        status.dVoltageTempCompBatt, _
                        status.nTerminationReason, _
                        status.nFirstChargeEvent, _
                        status.nLastChargeEvent, _
                        status.nFirstSystemEvent, _
                        status.nLastSystemEvent, _
                        status.nHardwareVersion, _
                        status.nStackSpaceRemaining, _
                        status.dGeneralAH) Then
                        'Note that if the charger is running a new FW that contains the GENERAL_AMP_HOURS C3 register, the value will go in the dGeneralAH field, otherwise the field is not changed

                        If (status.nEventID > 0) AndAlso (status.nFirstNonZeroEventID = 0) Then
                            ' nFirstNonZeroEventID latches the first non-zero event ID seen, and
                            ' is reset to 0 when the read fails.
                            status.nFirstNonZeroEventID = status.nEventID
                        End If
                        status.bValidActiveCharge = True
                    Else
                        Trace.WriteLine("Falsed out")
                        status.bValidActiveCharge = False
                        status.nFirstNonZeroEventID = 0
                    End If


                    ' The strings are formatted with one decimal even after a failed read, from
                    ' whatever the numeric fields hold.
                    status.DCCurrent = String.Format("{0:F1}", status.dCurrentSenseFiltered)
                    status.DCVoltage = String.Format("{0:F1}", status.dVoltageBattFiltered)
                    status.Temperature = String.Format("{0:F1}", status.dInternalTempC)

                    ' Seconds to hh:mm: 5430 s gives 90 minutes, shown as 01:30. Leftover seconds
                    ' are dropped.
                    Dim nDurationSec As Integer = status.nDurationSec
                    nDurationSec = nDurationSec \ 60
                    Dim min As Integer = nDurationSec Mod 60
                    Dim hrs As Integer = nDurationSec \ 60
                    ' D2 pads to two digits but does not cap hours above 99.
                    status.ElapsedTime = String.Format("{0:D2}:{1:D2}", hrs, min)

                End If

            End SyncLock

            Return status

        End Function

        ''' <summary>
        ''' Top-level upload. It returns WrongDecryptionKey when traffic is encrypted and the key
        ''' check fails, before the lists are replaced. Otherwise it resets the three lists, reads
        ''' the first/last numbers for the charge, program and system queues in that order, fetches
        ''' the raw records of all three, parses them and records completion. Records that fail to
        ''' parse are dropped without failing the upload.
        ''' </summary>
        Public Overrides Function GetEvents(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As ProgrammingResult
            Dim chgEvents As List(Of Byte())
            Dim sysEvents As List(Of Byte())
            Dim progEvents As List(Of Byte())

            'Check if Traffic is encrypted, if so perform a roundtrip check to verify decryption key
            m_EventTrafficEncrypted = GetChargeEventDataEncrypted()
            ' And evaluates both sides, so the key-check record is requested even when traffic is
            ' plain; its result is ignored in that case.
            If (m_EventTrafficEncrypted = True) And (CheckChargerDecryptionKey() = False) Then
                Return (ProgrammingResult.WrongDecryptionKey)
            End If

            ' Flag it that we are running an upload for the display process to see if we need a Popup or not
            m_bRunningUpload = True

            'Initialise the Event Lists
            m_listChargeEvents = New List(Of RawChargeEvent)
            m_listSystemEvents = New List(Of RawGeneralSystemEvent)
            m_listProgramEvents = New List(Of RawProgramEvent)

            chgEvents = New List(Of Byte())
            sysEvents = New List(Of Byte())
            progEvents = New List(Of Byte())

            Dim retval As ProgrammingResult
            ' One status snapshot is shared by the progress reports and by ParseChargeEvent, which
            ' copies its nPerCellFactor into every charge record.
            Dim status As ChargerStatus = GetStatus()

            'Get Charger Events
            retval = GetEventStartEnd(m_nFirstChargeEvent, m_nLastChargeEvent, REG_EVENTS.FirstChargeEvent, REG_EVENTS.LastChargeEvent)
            If retval = ProgrammingResult.Success Then
                retval = GetEventStartEnd(m_nFirstProgramEvent, m_nLastProgramEvent, REG_EVENTS.FirstProgramEvent, REG_EVENTS.LastProgramEvent)
                If retval = ProgrammingResult.Success Then
                    retval = GetEventStartEnd(m_nFirstSystemEvent, m_nLastSystemEvent, REG_EVENTS.FirstSystemEvent, REG_EVENTS.LastSystemEvent)
                    If retval = ProgrammingResult.Success Then
                        retval = GetEvents(worker, m_nFirstChargeEvent, m_nLastChargeEvent, m_nFirstSystemEvent, m_nLastSystemEvent, m_nFirstProgramEvent, m_nLastProgramEvent, chgEvents, sysEvents, progEvents, status)

                        If retval = ProgrammingResult.Success Then
                            Dim chgEvent As New RawChargeEvent
                            ' chgEvent is a structure, so Add stores a copy and the next parse can
                            ' reuse the variable.
                            For i As Integer = 0 To chgEvents.Count - 1
                                ' Convert raw data into RawChargeEvent structure
                                If ParseChargeEvent(chgEvents(i), chgEvent, status) Then
                                    m_listChargeEvents.Add(chgEvent)
                                End If
                            Next

                            Dim sysGenEvent As New RawGeneralSystemEvent
                            For i As Integer = 0 To sysEvents.Count - 1
                                ' Convert raw data into the RawGeneralSystemEvent structure
                                If ParseSystemEvent(sysEvents(i), sysGenEvent, status) Then
                                    m_listSystemEvents.Add(sysGenEvent)
                                End If
                            Next

                            Dim progEvent As New RawProgramEvent
                            For i As Integer = 0 To progEvents.Count - 1
                                ' Convert raw data into the RawProgramEvent structure
                                If ParseProgramEvent(progEvents(i), progEvent, status) Then
                                    m_listProgramEvents.Add(progEvent)
                                End If
                            Next

                        End If

                        ' done reading events
                        Dim tmStamp As Date = Date.Now()
                        ' Called once all three queue ranges have been read, even when fetching
                        ' the records failed; only a failure reading the ranges skips it.
                        Me.CompletedReadingEvents(tmStamp)

                    End If

                End If

            End If

            ' Cleared on every normal return that passed the key check.
            m_bRunningUpload = False

            Return retval

        End Function

        ''' <summary>
        ''' Reads a queue's first and last record numbers in one request under the port lock. On
        ''' failure the ByRef outputs keep their previous values and ProgrammingFailure is returned.
        ''' </summary>
        Public Function GetEventStartEnd( _
            ByRef nFirstEvent As Integer, _
            ByRef nLastEvent As Integer, _
            ByVal nFirstRegister As Integer, _
            ByVal nLastRegister As Integer) As ProgrammingResult

            Dim retval As ProgrammingResult = ProgrammingResult.Success
            Dim rl As New RegisterList
            rl.Add(nFirstRegister, -1)
            rl.Add(nLastRegister, -1)

            log.WriteLine("Reading Event Start and End Values")

            SyncLock Protocol.Port
                Dim rv As Integer = Protocol.ReadRegisters(Slave, rl)
                If rv <> ModbusProtocol.ExceptionCode.Success Then
                    retval = ProgrammingResult.ProgrammingFailure
                Else
                    nFirstEvent = rl.Item(0).value
                    nLastEvent = rl.Item(1).value
                End If
            End SyncLock

            Return retval
        End Function

        ''' <summary>
        ''' Fetches records nFirstEvent to nLastEvent inclusive from one special file, one
        ''' ReadSpecial per record, and appends each record's bytes to dataEvents. nStartIndex and
        ''' nEndIndex only drive progress: the percentage is the running index over nEndIndex,
        ''' capped at 100. The first failed read stops the loop and returns ProgrammingFailure,
        ''' keeping the records already appended.
        ''' </summary>
        Public Function ReadQueue(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal nStartIndex As Integer, ByVal nEndIndex As Integer, ByVal status As ChargerStatus, ByVal nFirstEvent As Integer, ByVal nLastEvent As Integer, ByVal fileNumber As SpecialFile, ByRef dataEvents As List(Of Byte())) As ProgrammingResult
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            ' Both numbers 0 means an empty queue: report 100% and succeed without sending any
            ' request.
            If nFirstEvent = 0 AndAlso nLastEvent = 0 Then
                If worker IsNot Nothing Then worker.ReportProgress(100, status)
                Return retval
            End If

            SyncLock Protocol.Port
                'Initialize variables 
                Dim tot_records_remaining As Double = 0
                Dim percentage As Double = 0
                Dim _StartTime As Integer
                Dim _DwnLdMsg As String
                Dim _LSTReadSpecSubRq As List(Of ReadSpecialSubRequest)

                Const _RECORD_SIZE_BYTES As Integer = 4
                ' Loop through messages
                Dim i As Integer = nStartIndex
                ' The count is nLastEvent - nFirstEvent + 1, so with 5 and 7 the records 5, 6 and
                ' 7 are requested. If nLastEvent is below nFirstEvent the body never runs and the
                ' call succeeds with nothing appended.
                For idx As Integer = 0 To nLastEvent - nFirstEvent
                    ' Update Status
                    status.ChargerState = ChargerStatus.ChargerConnect.Uploading
                    ' Report Progress
                    Dim _SpSubReq As ReadSpecialSubRequest
                    Dim _RealRecIDX As Integer

                    _RealRecIDX = idx + nFirstEvent
                    _SpSubReq = New ReadSpecialSubRequest
                    _SpSubReq.Record = CType(_RealRecIDX, RecordNumber)
                    _SpSubReq.Count = 1
                    ReDim _SpSubReq.Data(_RECORD_SIZE_BYTES - 1)
                    ' Four request bytes: a constant 3, the record number's low byte then high
                    ' byte, and a constant 1. Record 300 gives 3, 44, 1, 1.
                    _SpSubReq.Data(0) = 3
                    _SpSubReq.Data(1) = CByte(_RealRecIDX And &HFF)
                    _SpSubReq.Data(2) = CByte(_RealRecIDX >> 8)
                    _SpSubReq.Data(3) = 1
                    _LSTReadSpecSubRq = New List(Of ReadSpecialSubRequest)
                    _LSTReadSpecSubRq.Add(_SpSubReq)
                    _DwnLdMsg = String.Format("Requesting event #{0:D} (from {1:D} to {2:D})", _RealRecIDX, nFirstEvent, nLastEvent)
                    log.WriteLine(_DwnLdMsg)
                    Trace.WriteLine(_DwnLdMsg)
                    _StartTime = Environment.TickCount
                    If Protocol.ReadSpecial(Slave, fileNumber, _LSTReadSpecSubRq) = ModbusProtocol.ExceptionCode.Success Then
                        ' The Data array returned by ReadSpecial is stored as is, one array per
                        ' record.
                        dataEvents.Add(_LSTReadSpecSubRq(0).Data)
                        ' Example: with nStartIndex 10 and nEndIndex 16, the first record reports
                        ' 10 / 16, which is 62%. An nEndIndex of 0 reports a fixed 50%.
                        tot_records_remaining = CDbl(nEndIndex)
                        If tot_records_remaining = 0 Then
                            percentage = 0.5
                        Else
                            percentage = CDbl(i) / tot_records_remaining
                        End If
                        If percentage > 1.0 Then
                            percentage = 1.0
                        End If
                        Trace.WriteLine(String.Format("Time reading (no progress) was {0:D} msec", Environment.TickCount - _StartTime))
                        Trace.WriteLine(String.Format("Events {0:F1}% complete.", percentage * 100))
                        If worker IsNot Nothing Then worker.ReportProgress(CInt(percentage * 100), status)
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                        If worker IsNot Nothing Then worker.ReportProgress(100, status)
                        Trace.WriteLine(String.Format("(failed) Time reading was {0:D} msec", Environment.TickCount - _StartTime))
                        Exit For
                    End If
                    Trace.WriteLine(String.Format("Time reading (with progress) was {0:D} msec", Environment.TickCount - _StartTime))
                    i = i + 1
                Next
            End SyncLock

            Return retval

        End Function

        Public Overloads Function GetEvents( _
            ByVal worker As System.ComponentModel.BackgroundWorker, _
            ByVal nFirstChargeEvent As Integer, _
            ByVal nLastChargeEvent As Integer, _
            ByVal nFirstSystemEvent As Integer, _
            ByVal nLastSystemEvent As Integer, _
            ByVal nFirstProgramEvent As Integer, _
            ByVal nLastProgramEvent As Integer, _
            ByRef dataChargeEvents As List(Of Byte()), _
            ByRef dataSystemEvents As List(Of Byte()), _
            ByRef dataProgramEvents As List(Of Byte()), _
            ByVal status As ChargerStatus) As ProgrammingResult

            ' Drives ReadQueue for the charge, system and program queues in that order and stops
            ' at the first failure. The ByRef lists are replaced with new ones first, so callers
            ' see only this run's records.
            Dim retval As ProgrammingResult = ProgrammingResult.Success

            Dim nChgAndSysEvents, nChgEvSize, nPrgEvSize As Integer

            'Load all events including charge and system
            nChgAndSysEvents = nLastSystemEvent - nFirstSystemEvent + nLastChargeEvent - nFirstChargeEvent + nLastProgramEvent - nFirstProgramEvent + 1
            ' The system queue's progress starts at the charge count (10 in that example); the
            ' program queue starts at its own count, nPrgEvSize (3).
            nChgEvSize = nLastChargeEvent - nFirstChargeEvent + 1
            nPrgEvSize = nLastProgramEvent - nFirstProgramEvent + 1

            dataChargeEvents = New List(Of Byte())

            dataSystemEvents = New List(Of Byte())

            dataProgramEvents = New List(Of Byte())

            ' Read each and every event and then sort it out in the next function, The Pseudo variables will be coming up as negative numbers for this function
            ' Logging is handled in the function ReadQueue
            If (ReadQueue(worker, 0, nChgAndSysEvents, status, nFirstChargeEvent, nLastChargeEvent, ModbusProtocol.SpecialFile.ChargeEventQueue, dataChargeEvents) = ProgrammingResult.Success) Then
                If (ReadQueue(worker, nChgEvSize, nChgAndSysEvents, status, nFirstSystemEvent, nLastSystemEvent, ModbusProtocol.SpecialFile.SystemEventQueue, dataSystemEvents) = ProgrammingResult.Success) Then
                    If (ReadQueue(worker, nPrgEvSize, nChgAndSysEvents, status, nFirstProgramEvent, nLastProgramEvent, ModbusProtocol.SpecialFile.ProgramEventQueue, dataProgramEvents) = ProgrammingResult.Success) Then
                        retval = ProgrammingResult.Success
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                    End If
                Else
                    retval = ProgrammingResult.ProgrammingFailure
                End If
            Else
                retval = ProgrammingResult.ProgrammingFailure
            End If

            Return (retval)
        End Function

        ''' <summary>
        ''' Decodes one charge record. When m_EventTrafficEncrypted is set the bytes are first
        ''' decrypted in place, which also changes the array stored in the caller's list. Fields are
        ''' then read at fixed offsets up to 59. A shorter record throws while indexing, the
        ''' exception is caught and the method returns False, so GetEvents drops the record.
        ''' nPerCellFactor comes from the status, not from the record.
        ''' </summary>
        Private Function ParseChargeEvent(ByVal byArr() As Byte, ByRef chEvent As RawChargeEvent, ByVal status As ChargerStatus) As Boolean

            chEvent = New RawChargeEvent()

            Dim bRet As Boolean = False

            Try
                'Decrypt Charge Event if needed
                Dim _SrcPtr As IntPtr
                Dim _DstPtr As IntPtr
                Dim _ClearBuf() As Byte

                ' If decryption throws, the exception is swallowed and the bytes are parsed as
                ' received.
                If (m_EventTrafficEncrypted = True) Then
                    'Allocate unmanaged source buffer
                    _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)
                    'Allocate unmanaged destination buffer
                    _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)

                    'Build decrypted record
                    Try
                        ReDim _ClearBuf(byArr.Length - 1)
                        'Copy original data to the source buffer
                        System.Runtime.InteropServices.Marshal.Copy(byArr, 0, _SrcPtr, byArr.Length)
                        'Decript data
                        DecryptByteStream(_SrcPtr, byArr.Length, _DstPtr)
                        'Copy decrypted record to independent clear array
                        System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, byArr.Length)

                        For i As Int32 = 0 To byArr.Length - 1
                            byArr(i) = _ClearBuf(i)
                        Next
                    Catch ex As Exception
                    Finally
                        'Free all pointers
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                    End Try
                End If

                ' Two-byte fields use C2BytesToInt, the inverse of SetChargeEvent's low-byte-first
                ' layout.
                chEvent.nEventNumber = Utilities.C2BytesToInt(byArr(0), byArr(1))
                chEvent.nEventType = CInt(byArr(2))
                chEvent.nSize = CInt(byArr(3))
                chEvent.nAlgID = Utilities.C2BytesToInt(byArr(4), byArr(5))
                chEvent.nAlgVerMajor = CInt(byArr(6))
                chEvent.nAlgVerMinor = CInt(byArr(7))
                chEvent.nChgStatusFinal = CInt(byArr(8))
                chEvent.nChgStatusCumulative = CInt(byArr(9))
                chEvent.nChgFaultsFinal = CInt(byArr(10))
                chEvent.nChgFaultsCumulative = CInt(byArr(11))
                chEvent.nChgExceptionsFinal = CInt(byArr(12))
                chEvent.nChgExceptionsCumulative = CInt(byArr(13))
                ' Offset 15 is not used.
                chEvent.nTerminationReason = CInt(byArr(14))
                chEvent.nBatteryVoltageFinal = Utilities.C2BytesToInt(byArr(16), byArr(17))
                chEvent.nInternalTemperatureFinal = Utilities.C2BytesToInt(byArr(18), byArr(19))
                chEvent.nBatteryTemperatureFinal = Utilities.C2BytesToInt(byArr(20), byArr(21))
                chEvent.nChgDurSecTens = Utilities.C2BytesToInt(byArr(22), byArr(23))
                chEvent.nAmpHours = Utilities.C2BytesToInt(byArr(24), byArr(25))
                ' Four-byte totals at offsets 26 to 29 and 30 to 33, read with C4BytesToLong.
                chEvent.nTotChargeDurSecTens = Utilities.C4BytesToLong(byArr(26), byArr(27), byArr(28), byArr(29))
                chEvent.nTotAmpHours = Utilities.C4BytesToLong(byArr(30), byArr(31), byArr(32), byArr(33))
                chEvent.nTotCharges = Utilities.C2BytesToInt(byArr(34), byArr(35))
                chEvent.nTotCompleteCharges = Utilities.C2BytesToInt(byArr(36), byArr(37))
                chEvent.nTotCompleteEqCharges = Utilities.C2BytesToInt(byArr(38), byArr(39))
                chEvent.nTotTermAlgDisable = Utilities.C2BytesToInt(byArr(40), byArr(41))
                chEvent.nTotTermACFail = Utilities.C2BytesToInt(byArr(42), byArr(43))
                chEvent.nTotTermExtDisable = CInt(byArr(44))
                chEvent.nTotTermDCOutOfRange = CInt(byArr(45))
                chEvent.nTotMaintCycle = Utilities.C2BytesToInt(byArr(46), byArr(47))
                chEvent.nTotACBrownOuts = CInt(byArr(48))
                chEvent.nTotACOutOfRange = CInt(byArr(49))
                chEvent.nTotACUnderTemperature = CInt(byArr(50))
                chEvent.nTotThermalCutbacks = CInt(byArr(51))
                chEvent.nTotThermalShutdowns = CInt(byArr(52))
                chEvent.nTotLowBattVoltage = CInt(byArr(53))
                chEvent.nTotHighBattVoltage = CInt(byArr(54))
                chEvent.nTotFaultChgTimeout = CInt(byArr(55))
                chEvent.nTotFaultOverTemp = CInt(byArr(56))
                chEvent.nTotFaultBattDefective = CInt(byArr(57))
                chEvent.nTotFaultQuiQInternal = CInt(byArr(58))
                chEvent.nTotFaultBattTemp = CInt(byArr(59))
                chEvent.nPerCellFactor = status.nPerCellFactor

                bRet = True

            Catch ex1 As ArgumentOutOfRangeException
                Trace.WriteLine("Parsing Charge Event with out of range array spec, possibly an unknown format.")
            Catch ex2 As Exception
                Trace.WriteLine("Error parsing Charge Event.")
            End Try

            Return bRet

        End Function

        ''' <summary>
        ''' Decodes one system record: optional in-place decryption as in ParseChargeEvent, a common
        ''' 4-byte header, then a body chosen by the type byte. Unknown types are traced but still
        ''' return True with only the header set. A record too short for its type is caught and
        ''' gives False.
        ''' </summary>
        Private Function ParseSystemEvent(ByVal byArr() As Byte, ByRef sysGenEvent As RawGeneralSystemEvent, ByVal status As ChargerStatus) As Boolean

            sysGenEvent = New RawGeneralSystemEvent()

            Dim bRet As Boolean = False

            Try

                'Decrypt System Event if needed
                Dim _SrcPtr As IntPtr
                Dim _DstPtr As IntPtr
                Dim _ClearBuf() As Byte

                If (m_EventTrafficEncrypted = True) Then
                    'Allocate unmanaged source buffer
                    _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)
                    'Allocate unmanaged destination buffer
                    _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)

                    'Build decrypted record
                    Try
                        ReDim _ClearBuf(byArr.Length - 1)
                        'Copy original data to the source buffer
                        System.Runtime.InteropServices.Marshal.Copy(byArr, 0, _SrcPtr, byArr.Length)
                        'Decript data
                        DecryptByteStream(_SrcPtr, byArr.Length, _DstPtr)
                        'Copy decrypted record to independent clear array
                        System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, byArr.Length)

                        For i As Int32 = 0 To byArr.Length - 1
                            byArr(i) = _ClearBuf(i)
                        Next
                    Catch ex As Exception
                    Finally
                        'Free all pointers
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                    End Try
                End If

                sysGenEvent.nEventNumber = Utilities.C2BytesToInt(byArr(0), byArr(1))
                sysGenEvent.nEventType = byArr(2)
                sysGenEvent.nSize = byArr(3)

                Select Case CType(sysGenEvent.nEventType, SystemEventType)

                    Case SystemEventType.Tapping
                        ' Date and time are big-endian, as SetSysEvTimeStamp writes them, while
                        ' the event numbers after them are read with C2BytesToInt.
                        sysGenEvent.nDateStamp = Utilities.C2BytesToIntBE(byArr(4), byArr(5))
                        sysGenEvent.nTimeStamp = Utilities.C2BytesToIntBE(byArr(6), byArr(7))
                        sysGenEvent.nLastChgEventNumber = Utilities.C2BytesToInt(byArr(8), byArr(9))
                        sysGenEvent.nAlgID = Utilities.C2BytesToInt(byArr(10), byArr(11))
                        sysGenEvent.nAlgVerMajor = CInt(byArr(12))
                        sysGenEvent.nAlgVerMinor = CInt(byArr(13))

                    ' Same layout as Tapping; SetAlgSystemEvent writes this layout at offsets 8 to
                    ' 13.
                    Case SystemEventType.SetAlgorithm
                        sysGenEvent.nDateStamp = Utilities.C2BytesToIntBE(byArr(4), byArr(5))
                        sysGenEvent.nTimeStamp = Utilities.C2BytesToIntBE(byArr(6), byArr(7))
                        sysGenEvent.nLastChgEventNumber = Utilities.C2BytesToInt(byArr(8), byArr(9))
                        sysGenEvent.nAlgID = Utilities.C2BytesToInt(byArr(10), byArr(11))
                        sysGenEvent.nAlgVerMajor = CInt(byArr(12))
                        sysGenEvent.nAlgVerMinor = CInt(byArr(13))

                    Case SystemEventType.NewBattery
                        sysGenEvent.nDateStamp = Utilities.C2BytesToIntBE(byArr(4), byArr(5))
                        sysGenEvent.nTimeStamp = Utilities.C2BytesToIntBE(byArr(6), byArr(7))
                        sysGenEvent.nLastChgEventNumber = Utilities.C2BytesToInt(byArr(8), byArr(9))
                        Dim codeBytes(MAX_BATTCODE_CHARS - 1) As Byte
                        ' Six code bytes at offsets 10 to 15, the position NewBattery writes them
                        ' to.
                        Array.Copy(byArr, 10, codeBytes, 0, MAX_BATTCODE_CHARS)
                        sysGenEvent.strBatteryCode = Utilities.CBytesToStr(codeBytes, MAX_BATTCODE_CHARS)

                    Case Else
                        Trace.WriteLine("Error in parsing system event, no idea what event #" + sysGenEvent.nEventType.ToString + " is.")
                End Select

                bRet = True

            Catch ex1 As ArgumentOutOfRangeException
                Trace.WriteLine("Parsing System Event with out of range array spec, possibly an unknown format.")
            Catch ex2 As Exception
                Trace.WriteLine("Error parsing System Event.")
            End Try

            Return bRet

        End Function

        ''' <summary>
        ''' Decodes one program record at fixed offsets 0 to 19, after optional in-place decryption,
        ''' skipping offset 15. A short record is caught and gives False.
        ''' </summary>
        Private Function ParseProgramEvent(ByVal byArr() As Byte, ByRef progEvent As RawProgramEvent, ByVal status As ChargerStatus) As Boolean

            progEvent = New RawProgramEvent()

            Dim bRet As Boolean = False

            Try

                'Decrypt Program Event if needed
                Dim _SrcPtr As IntPtr
                Dim _DstPtr As IntPtr
                Dim _ClearBuf() As Byte

                If (m_EventTrafficEncrypted = True) Then
                    'Allocate unmanaged source buffer
                    _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)
                    'Allocate unmanaged destination buffer
                    _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(byArr(0)) * byArr.Length)

                    'Build decrypted record
                    Try
                        ReDim _ClearBuf(byArr.Length - 1)
                        'Copy original data to the source buffer
                        System.Runtime.InteropServices.Marshal.Copy(byArr, 0, _SrcPtr, byArr.Length)
                        'Decript data
                        DecryptByteStream(_SrcPtr, byArr.Length, _DstPtr)
                        'Copy decrypted record to independent clear array
                        System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, byArr.Length)

                        For i As Int32 = 0 To byArr.Length - 1
                            byArr(i) = _ClearBuf(i)
                        Next
                    Catch ex As Exception
                    Finally
                        'Free all pointers
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                    End Try
                End If


                progEvent.nProgEventNumber = Utilities.C2BytesToInt(byArr(0), byArr(1))
                progEvent.nProgEventType = CInt(byArr(2))
                progEvent.nProgEventSize = CInt(byArr(3))
                progEvent.nChgEventNum = Utilities.C2BytesToInt(byArr(4), byArr(5))
                progEvent.nAlgID = Utilities.C2BytesToInt(byArr(6), byArr(7))
                progEvent.nAlgVerMajor = CInt(byArr(8))
                progEvent.nAlgVerMinor = CInt(byArr(9))
                progEvent.nParserVerMajor = CInt(byArr(10))
                progEvent.nParserVerMinor = CInt(byArr(11))
                progEvent.nChgDuration = Utilities.C2BytesToInt(byArr(12), byArr(13))
                progEvent.nAlgState = CInt(byArr(14))
                progEvent.nProgEventCode = Utilities.C2BytesToInt(byArr(16), byArr(17))
                Dim myCounter As Integer = Utilities.C2BytesToInt(byArr(18), byArr(19))
                ' Reinterprets the 16-bit counter as signed: 65535 becomes -1 and 32768 becomes
                ' -32768.
                If myCounter > 32767 Then
                    myCounter = myCounter - 65536
                End If
                progEvent.nCounter = myCounter

                bRet = True

            Catch ex1 As ArgumentOutOfRangeException
                Trace.WriteLine("Parsing Program Event with out of range array spec, possibly an unknown format.")
            Catch ex2 As Exception
                Trace.WriteLine("Error parsing Program Event.")
            End Try

            Return bRet

        End Function

        ''' <summary>
        ''' Reads the live charge registers in two batches and fills the ByRef outputs from them. It
        ''' returns True only when both batches succeed; otherwise those outputs are left untouched.
        ''' Stack space and general amp-hours are then read in separate requests regardless, so
        ''' firmware lacking them does not spoil the rest. A failed stack read stores
        ''' INVALID_STACKREAD, and a failed amp-hour read leaves dGeneralAH as it was.
        ''' </summary>
        Public Function GetActiveChargeInfo(ByRef nAlgState As Int32, ByRef nChargeStatus As Int32, ByRef nChgFltPattern As Int32, ByRef nDurationSec As Int32, ByRef nChgExceptions As Int32, ByRef nEventID As Int32, _
                                            ByRef dVoltageRef As Double, ByRef dCurrentRef As Double, ByRef dVoltageBattFiltered As Double, ByRef dCurrentSenseFiltered As Double, ByRef dInternalTempC As Double, ByRef nBatteryTempRaw As Int32, ByRef dBatteryTempC As Double, ByRef dAmpHours As Double, _
                                            ByRef nPerCellFactor As Int32, ByRef dVoltageTempCompBatt As Double, ByRef nTerminationReason As Int32, ByRef nFirstChargeEvent As Int32, ByRef nLastChargeEvent As Int32, ByRef nFirstSystemEvent As Int32, ByRef nLastSystemEvent As Int32, ByRef nHardwareVersion As Int32, _
                                            ByRef nStackSpaceRemaining As Int32, ByRef dGeneralAH As Double) As Boolean

            ' information that only matters when there is an active charge
            Dim bRetVal As Boolean = False
            Dim retVal As Int32
            Dim myList As RegisterList
            Dim myListB As RegisterList
            Dim myListC As RegisterList

            myList = New RegisterList()
            myListB = New RegisterList()
            myListC = New RegisterList()

            ' Order matters: the values are later taken by position, myList(0) to myList(9), in
            ' the order they are added here.
            myList.Add(REG_CHARGEOPS.AlgState, -1)
            myList.Add(REG_CHARGEOPS.ChargeStatusLED, -1)
            myList.Add(REG_CHARGEOPS.ChargeFaults, -1)
            myList.Add(REG_CHARGEOPS.ChargeExceptions, -1)
            myList.Add(REG_CHARGEOPS.EventID, -1)
            myList.Add(REG_CHARGEOPS.ChargeDurSecTens, -1)
            myList.Add(REG_CHARGEOPS.VoltageRefPWM, -1)
            myList.Add(REG_CHARGEOPS.CurrentRefPWM, -1)
            myList.Add(REG_CHARGEOPS.VoltageSenseFiltered, -1)
            myList.Add(REG_CHARGEOPS.CurrentSenseFiltered, -1)
            ' myListB positions: 0 internal temperature, 1 battery temperature, 2 amp-hours, 3
            ' per-cell factor, 4 compensated voltage, 5 termination reason, 6 to 9 event bounds,
            ' 10 hardware version.
            myListB.Add(REG_CHARGEOPS.InternalTemperatureC, -1)
            myListB.Add(REG_CHARGEOPS.BatteryTemperatureC, -1)
            myListB.Add(REG_CHARGEOPS.AmpHours, -1)
            myListB.Add(REG_CHARGEOPS.PerCellFactor, -1)
            myListB.Add(REG_CHARGEOPS.VoltageTempCompBatt, -1)
            myListB.Add(REG_CHARGEOPS.TerminationReason, -1)
            myListB.Add(REG_EVENTS.FirstChargeEvent, -1)
            myListB.Add(REG_EVENTS.LastChargeEvent, -1)
            myListB.Add(REG_EVENTS.FirstSystemEvent, -1)
            myListB.Add(REG_EVENTS.LastSystemEvent, -1)
            myListB.Add(REG_CHARGEOPS.HardwareVersion, -1)

            myListB.Add(REG_CHARGEOPS.AHW_elapsedTime, -1)

            myListC.Add(REG_CHARGEOPS.StackSpaceRemaining, -1)
            myListC.Add(REG_CHARGEOPS.GPAmpHours, -1)

            retVal = Protocol.ReadRegisters(Slave, myList)
            Dim retVal2 As Int32 = Protocol.ReadRegisters(Slave, myListB)
            Dim retVal3 As Int32

            If ((retVal = ModbusProtocol.ExceptionCode.Success) AndAlso (retVal2 = ModbusProtocol.ExceptionCode.Success)) Then

                ' PerCellFactor, TerminationReason
                nPerCellFactor = myListB(3).value
                Dim nPerCell As Double = 0.0
                If (nPerCellFactor <> 0) Then
                    ' Per-cell divisor: a factor of 131072 gives 2.0, so a raw voltage of 4096
                    ' reads as 4096 / 1024 / 2 = 2.0.
                    nPerCell = nPerCellFactor / 65536.0
                End If
                If (nPerCell = 0) Then
                    dVoltageTempCompBatt = 0
                Else
                    dVoltageTempCompBatt = myListB(4).value / 1024 / nPerCell
                    ' Negative compensated voltages are clamped to 0.
                    If (dVoltageTempCompBatt < 0) Then
                        dVoltageTempCompBatt = 0
                    End If
                End If
                nTerminationReason = myListB(5).value

                nFirstChargeEvent = myListB(6).value
                nLastChargeEvent = myListB(7).value
                nFirstSystemEvent = myListB(8).value
                nLastSystemEvent = myListB(9).value

                nHardwareVersion = myListB(10).value

                nAlgState = myList(0).value
                nChargeStatus = myList(1).value
                nChgFltPattern = myList(2).value
                nChgExceptions = myList(3).value
                nEventID = myList(4).value
                ' The register counts tens of seconds, so 45 becomes 450 seconds.
                nDurationSec = myList(5).value * 10

                ' BYTES: 6 reflects bulk voltage while charging but not in null state or rest where it reflects the
                '   actual filtered measured battery voltage. Voltage is represented
                '   from battery mV * 2 ^ 10 / per_cell_factor
                ' BYTES: 7 ref voltage here reflects what the controller is attempting to regulate the
                '   battery to in contrast with the actual measured battery voltage. Also represented
                '   in mV / cell
                ' Bytes: 8 Will always contain an average voltage value as given in the charge algorithm
                ' to produce the maximum output voltage of the charger. This field should be displayed when
                'the charger is in the null state or algorithm.
                ' This register was changed in FW for QuiQ 1.2.87 to keep track of averages at the end of charge if Battery capacity exceeded, enabling more reading and correct trouble shooting
                '1C08: Average_V_Batt current hardware filtered battery voltage as sensed by the PIC. A/D 2’s complement represented battery mV * 2 ^10 / per_cell_factor on the QPAQ and BPAQ
                ' We assuming only 1 unit
                If (nPerCell = 0) Then
                    dVoltageRef = 0
                    dVoltageBattFiltered = 0
                Else
                    ' Same conversion as GetVoltage, applied to the reference voltage and the
                    ' filtered voltage.
                    dVoltageRef = myList(6).value / 1024 / nPerCell
                    dVoltageBattFiltered = myList(8).value / 1024 / nPerCell
                End If

                'Should be interpreted as a Q5 number in the representation [7.5]
                dCurrentRef = myList(7).value / 32

                'Should be interpreted as a Q5 number in the representation [7.5]
                dCurrentSenseFiltered = Utilities.Q5(myList(9).value)

                'Should be interpreted as a SQ5 number in the representation [7.5] as for A0 we have an negative range
                dInternalTempC = Utilities.SignedQ5(myListB(0).value)

                'Assign only raw data here, let the view choose the correct conversion to F if necessary
                nBatteryTempRaw = myListB(1).value

                'Should be interpreted as a S[3.5] number in the representation [7.5] as for A0 we have an negative range
                dBatteryTempC = Utilities.SignedQ5(nBatteryTempRaw)

                'Should be interpreted as a Q2 number in the representation [13.2]
                dAmpHours = Utilities.Q2(myListB(2).value)

                bRetVal = True

            End If

            'New read to get stack remaining register, if it fails, return INVALID_STACKREAD instead of the register value
            myListC.Clear()
            ' A separate request, so an error from firmware without this register does not fail
            ' the batches above.
            myListC.Add(REG_CHARGEOPS.StackSpaceRemaining, -1)
            retVal3 = Protocol.ReadRegisters(Slave, myListC)
            If (retVal3 = ModbusProtocol.ExceptionCode.Success) Then
                nStackSpaceRemaining = myListC(0).value
            Else
                nStackSpaceRemaining = INVALID_STACKREAD
            End If

            'Perform Read of general purpose Amp Hours register in a separate transaction (temporary support of Legacy FW that does not have this register)
            'Check for cell count to be valid as standard amp hours cannot be used

            myListC.Clear()
            myListC.Add(REG_CHARGEOPS.GPAmpHours, -1)
            retVal3 = Protocol.ReadRegisters(Slave, myListC)
            If (retVal3 = ModbusProtocol.ExceptionCode.Success) Then
                ' Signed Q2 conversion, unlike the unsigned Q2 used for AmpHours.
                dGeneralAH = Utilities.SignedQ2(myListC(0).value)
            Else
                'The FW in the build did not support the register, do nothing
            End If

            Return bRetVal

        End Function

        ''' <summary>
        ''' Builds a 14-byte SetAlgorithm system record and writes it through SetSystemEvent.
        ''' Payload: DOS timestamp at 0 to 3, then the charge event number at 4 and 5 and the
        ''' algorithm ID at 6 and 7, low byte first, then one byte each for the high and low version
        ''' parts. nEventNumber stays 0, so SetSystemEvent assigns the next system number.
        ''' </summary>
        Public Function SetAlgSystemEvent(ByVal tmStamp As Date, ByVal nLastSystemEventID As Int32, ByVal nChargeEventID As Int32, ByVal nAlgID As Int32, ByVal algVerHi As Int32, ByVal algVerLo As Int32) As ProgrammingResult

            Dim retval As ProgrammingResult

            'Create System Event
            Dim sysEvent As New RawSystemEvent
            sysEvent.nEventType = SystemEventType.SetAlgorithm
            sysEvent.nSize = EVTSIZE_SETALG
            ReDim sysEvent.data((sysEvent.nSize - 4) - 1)

            'WAP-61 changed 6 bytes event to 2 bytes event number
            SetSysEvTimeStamp(tmStamp, sysEvent)
            ' Example: ID 1234 is stored as 210, 4.
            sysEvent.data(4) = CByte(nChargeEventID And 255)
            ' The \ 256 result is not masked, so a value of 65536 or more makes CByte throw
            ' OverflowException.
            sysEvent.data(5) = CByte(nChargeEventID \ 256)
            sysEvent.data(6) = CByte(nAlgID And 255)
            sysEvent.data(7) = CByte(nAlgID \ 256)
            sysEvent.data(8) = CByte(algVerHi And 255)
            sysEvent.data(9) = CByte(algVerLo And 255)

            ' Write it
            retval = SetSystemEvent(sysEvent)

            Return retval
        End Function

        ''' <summary>
        ''' Appends one charge record. It refreshes the charge queue bounds, then under the lock
        ''' serialises every field into nSize bytes, passes them through DecryptByteStream when
        ''' traffic is encrypted, and writes them to the charge queue file. nEventNumber is sent as
        ''' given. SlaveDeviceFailure is accepted as success alongside Success.
        ''' </summary>
        Public Function SetChargeEvent(ByVal chgEvent As RawChargeEvent) As ProgrammingResult
            Dim retval As ProgrammingResult = GetEventStartEnd(m_nFirstChargeEvent, m_nLastChargeEvent, REG_EVENTS.FirstChargeEvent, REG_EVENTS.LastChargeEvent)


            If retval = ProgrammingResult.Success Then
                SyncLock Protocol.Port

                    ' write the event
                    Dim lst As New List(Of ModbusProtocol.WriteSpecialSubRequest)
                    Dim req As New ModbusProtocol.WriteSpecialSubRequest
                    req.Record = 0
                    ' nSize must be at least 60, since every offset through 59 is assigned below;
                    ' a smaller size makes the indexing throw.
                    ReDim req.Data(chgEvent.nSize - 1)

                    ' Build the charge event 
                    req.Data(0) = CByte(chgEvent.nEventNumber And 255)
                    ' Multi-byte fields are little-endian, low byte at the lower offset, which is
                    ' the layout ParseChargeEvent reads back.
                    req.Data(1) = CByte(chgEvent.nEventNumber \ 256)
                    req.Data(2) = CByte(chgEvent.nEventType And 255)
                    req.Data(3) = CByte(chgEvent.nSize And 255)
                    req.Data(4) = CByte(chgEvent.nAlgID And 255)
                    req.Data(5) = CByte(chgEvent.nAlgID \ 256)
                    req.Data(6) = CByte(chgEvent.nAlgVerMajor And 255)
                    req.Data(7) = CByte(chgEvent.nAlgVerMinor And 255)
                    req.Data(8) = CByte(chgEvent.nChgStatusFinal And 255)
                    req.Data(9) = CByte(chgEvent.nChgStatusCumulative And 255)
                    req.Data(10) = CByte(chgEvent.nChgFaultsFinal And 255)
                    req.Data(11) = CByte(chgEvent.nChgFaultsCumulative And 255)
                    req.Data(12) = CByte(chgEvent.nChgExceptionsFinal And 255)
                    req.Data(13) = CByte(chgEvent.nChgExceptionsCumulative And 255)
                    req.Data(14) = CByte(chgEvent.nTerminationReason And 255)
                    req.Data(15) = &H0 'unused
                    req.Data(16) = CByte(chgEvent.nBatteryVoltageFinal And 255)
                    req.Data(17) = CByte(chgEvent.nBatteryVoltageFinal \ 256)
                    req.Data(18) = CByte(chgEvent.nInternalTemperatureFinal And 255)
                    req.Data(19) = CByte(chgEvent.nInternalTemperatureFinal \ 256)
                    req.Data(20) = CByte(chgEvent.nBatteryTemperatureFinal And 255)
                    req.Data(21) = CByte(chgEvent.nBatteryTemperatureFinal \ 256)
                    req.Data(22) = CByte(chgEvent.nChgDurSecTens And 255)
                    req.Data(23) = CByte(chgEvent.nChgDurSecTens \ 256)
                    req.Data(24) = CByte(chgEvent.nAmpHours And 255)
                    req.Data(25) = CByte(chgEvent.nAmpHours \ 256)
                    ' Only the low 32 bits of the Int64 totals are sent.
                    req.Data(26) = CByte(chgEvent.nTotChargeDurSecTens And 255)
                    req.Data(27) = CByte((chgEvent.nTotChargeDurSecTens >> 8) And 255)
                    req.Data(28) = CByte((chgEvent.nTotChargeDurSecTens >> 16) And 255)
                    req.Data(29) = CByte((chgEvent.nTotChargeDurSecTens >> 24) And 255)
                    req.Data(30) = CByte(chgEvent.nTotAmpHours And 255)
                    req.Data(31) = CByte((chgEvent.nTotAmpHours >> 8) And 255)
                    req.Data(32) = CByte((chgEvent.nTotAmpHours >> 16) And 255)
                    req.Data(33) = CByte((chgEvent.nTotAmpHours >> 24) And 255)
                    req.Data(34) = CByte(chgEvent.nTotCharges And 255)
                    req.Data(35) = CByte(chgEvent.nTotCharges \ 256)
                    req.Data(36) = CByte(chgEvent.nTotCompleteCharges And 255)
                    req.Data(37) = CByte(chgEvent.nTotCompleteCharges \ 256)
                    req.Data(38) = CByte(chgEvent.nTotCompleteEqCharges And 255)
                    req.Data(39) = CByte(chgEvent.nTotCompleteEqCharges \ 256)
                    req.Data(40) = CByte(chgEvent.nTotTermAlgDisable And 255)
                    req.Data(41) = CByte(chgEvent.nTotTermAlgDisable \ 256)
                    req.Data(42) = CByte(chgEvent.nTotTermACFail And 255)
                    req.Data(43) = CByte(chgEvent.nTotTermACFail \ 256)
                    req.Data(44) = CByte(chgEvent.nTotTermExtDisable And 255)
                    req.Data(45) = CByte(chgEvent.nTotTermDCOutOfRange And 255)
                    req.Data(46) = CByte(chgEvent.nTotMaintCycle And 255)
                    req.Data(47) = CByte(chgEvent.nTotMaintCycle \ 256)
                    req.Data(48) = CByte(chgEvent.nTotACBrownOuts And 255)
                    req.Data(49) = CByte(chgEvent.nTotACOutOfRange And 255)
                    req.Data(50) = CByte(chgEvent.nTotACUnderTemperature And 255)
                    req.Data(51) = CByte(chgEvent.nTotThermalCutbacks And 255)
                    req.Data(52) = CByte(chgEvent.nTotThermalShutdowns And 255)
                    req.Data(53) = CByte(chgEvent.nTotLowBattVoltage And 255)
                    req.Data(54) = CByte(chgEvent.nTotHighBattVoltage And 255)
                    req.Data(55) = CByte(chgEvent.nTotFaultChgTimeout And 255)
                    req.Data(56) = CByte(chgEvent.nTotFaultOverTemp And 255)
                    req.Data(57) = CByte(chgEvent.nTotFaultBattDefective And 255)
                    req.Data(58) = CByte(chgEvent.nTotFaultQuiQInternal And 255)
                    req.Data(59) = CByte(chgEvent.nTotFaultBattTemp And 255)

                    ' write it
                    'Encrypt is encryption is needed
                    Dim _SrcPtr As IntPtr
                    Dim _DstPtr As IntPtr
                    Dim _ClearBuf() As Byte

                    ' Same buffer round-trip as in the parsers. A swallowed exception leaves
                    ' req.Data as built.
                    If (m_EventTrafficEncrypted = True) Then
                        'Allocate unmanaged source buffer
                        _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(req.Data(0)) * req.Data.Length)
                        'Allocate unmanaged destination buffer
                        _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(req.Data(0)) * req.Data.Length)

                        'Build encrypted record
                        Try
                            ReDim _ClearBuf(req.Data.Length - 1)
                            'Copy original data to the source buffer
                            System.Runtime.InteropServices.Marshal.Copy(req.Data, 0, _SrcPtr, req.Data.Length)
                            'Process data
                            DecryptByteStream(_SrcPtr, req.Data.Length, _DstPtr)
                            'Copy processed record to independent array
                            System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, req.Data.Length)

                            For i As Int32 = 0 To req.Data.Length - 1
                                req.Data(i) = _ClearBuf(i)
                            Next
                        Catch ex As Exception
                        Finally
                            'Free all pointers
                            System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                            System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                        End Try
                    End If

                    lst.Add(req)
                    Trace.WriteLine("Write Special Start")
                    Dim status As ModbusProtocol.ExceptionCode = Protocol.WriteSpecial(Slave, ModbusProtocol.SpecialFile.ChargeEventQueue, lst)

                    ' SlaveDeviceFailure counts as success here, as it also does in
                    ' SetSystemEvent.
                    If status = ModbusProtocol.ExceptionCode.Success OrElse _
                       status = ModbusProtocol.ExceptionCode.SlaveDeviceFailure Then
                        ' read results, should be read results if successful
                        retval = ProgrammingResult.Success
                        Trace.WriteLine("Returned Success - " + CInt(status).ToString())
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                        Trace.WriteLine("Returned Failed - " + CInt(status).ToString())
                    End If

                End SyncLock

            End If

            Return retval
        End Function

        ''' <summary>
        ''' Appends a system record. It refreshes the system queue bounds and numbers the record as
        ''' last + 1 when nEventNumber is 0, so 42 follows 41. It then writes the header and
        ''' payload, transformed as in SetChargeEvent when traffic is encrypted. The write happens
        ''' only if the bounds read succeeded.
        ''' </summary>
        Public Function SetSystemEvent(ByVal sysEvent As RawSystemEvent) As ProgrammingResult
            Dim retval As ProgrammingResult = GetEventStartEnd(m_nFirstSystemEvent, m_nLastSystemEvent, REG_EVENTS.FirstSystemEvent, REG_EVENTS.LastSystemEvent)


            ' sysEvent is a structure passed ByVal, so the assigned number stays local and the
            ' caller's copy keeps 0. Numbering uses m_nLastSystemEvent even if the read above
            ' failed, but nothing is written in that case.
            If sysEvent.nEventNumber = 0 Then
                sysEvent.nEventNumber = m_nLastSystemEvent + 1
            End If

            If retval = ProgrammingResult.Success Then
                SyncLock Protocol.Port

                    log.WriteLine("Write System Event")

                    Dim lst As New List(Of ModbusProtocol.WriteSpecialSubRequest)
                    Dim req As New ModbusProtocol.WriteSpecialSubRequest
                    req.Record = 0
                    ' nSize fixes the record length; the header takes bytes 0 to 3.
                    ReDim req.Data(sysEvent.nSize - 1)
                    req.Data(0) = CByte(sysEvent.nEventNumber And 255)
                    req.Data(1) = CByte(sysEvent.nEventNumber \ 256)
                    req.Data(2) = CByte(sysEvent.nEventType)
                    req.Data(3) = CByte(sysEvent.nSize And 255)

                    ' Payload index i - 4 puts data(0) at byte 4, so data needs nSize - 4
                    ' elements.
                    For i As Integer = 4 To sysEvent.nSize - 1
                        req.Data.SetValue(sysEvent.data(i - 4), i)
                    Next

                    'Encrypt is encryption is needed
                    Dim _SrcPtr As IntPtr
                    Dim _DstPtr As IntPtr
                    Dim _ClearBuf() As Byte

                    If (m_EventTrafficEncrypted = True) Then
                        'Allocate unmanaged source buffer
                        _SrcPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(req.Data(0)) * req.Data.Length)
                        'Allocate unmanaged destination buffer
                        _DstPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(req.Data(0)) * req.Data.Length)

                        'Build encrypted record
                        Try
                            ReDim _ClearBuf(req.Data.Length - 1)
                            'Copy original data to the source buffer
                            System.Runtime.InteropServices.Marshal.Copy(req.Data, 0, _SrcPtr, req.Data.Length)
                            'Process data
                            DecryptByteStream(_SrcPtr, req.Data.Length, _DstPtr)
                            'Copy processed record to independent array
                            System.Runtime.InteropServices.Marshal.Copy(_DstPtr, _ClearBuf, 0, req.Data.Length)

                            For i As Int32 = 0 To req.Data.Length - 1
                                req.Data(i) = _ClearBuf(i)
                            Next
                        Catch ex As Exception
                        Finally
                            'Free all pointers
                            System.Runtime.InteropServices.Marshal.FreeHGlobal(_SrcPtr)
                            System.Runtime.InteropServices.Marshal.FreeHGlobal(_DstPtr)
                        End Try
                    End If

                    lst.Add(req)
                    Dim status As ModbusProtocol.ExceptionCode = Protocol.WriteSpecial(Slave, ModbusProtocol.SpecialFile.SystemEventQueue, lst)

                    If status = ModbusProtocol.ExceptionCode.Success OrElse _
                       status = ModbusProtocol.ExceptionCode.SlaveDeviceFailure Then
                        ' read results, should be read results if successful
                        retval = ProgrammingResult.Success
                    Else
                        retval = ProgrammingResult.ProgrammingFailure
                    End If

                End SyncLock

            End If

            Return retval
        End Function

        ''' <summary>
        ''' Writes nNewState to NextRunningState in one locked request. Success only when the write
        ''' is acknowledged; there is no read-back.
        ''' </summary>
        Public Function SetNextRunningState(ByVal nNewState As Integer) As ProgrammingResult
            Dim retval As ProgrammingResult = ProgrammingResult.ProgrammingFailure

            SyncLock Protocol.Port
                Dim rl As New RegisterList
                rl.Add(REG_CHARGEOPS.NextRunningState, nNewState)
                If Protocol.WriteRegisters(Slave, rl) = ModbusProtocol.ExceptionCode.Success Then
                    retval = ProgrammingResult.Success
                End If
            End SyncLock

            Return retval
        End Function

    End Class
End Namespace

Namespace Communications
Partial Public Class ModbusProtocol
    Inherits AbstractProtocol
#Region " Declarations "

    Protected Const MIN_MESSAGE_LEN As Integer = 4
    Protected Const EXCEPTION_RESPONSE_LENGTH As Integer = 5
    Protected Const EXCEPTION_CODE_LOCATION As Integer = 2
    Protected Const BYTES_PER_REGISTER As Integer = 2

    ''' <summary>
    ''' The base record that IsLowMemoryValid reads from.
    ''' </summary>
    Const LOW_MEM_VERLOC As Integer = &H4000
#Region " CRC Declarations "
    Public Const CRC_LEN As Integer = 2
    Private Shared ReadOnly CRC_SIZE_BYTES As Integer = 256 * 1
    ''' <summary>
    ''' Both tables have CRC_SIZE_BYTES (256) entries, one for each value of the one-byte index, so
    ''' no lookup can fall outside them.
    ''' </summary>
    Private Shared ReadOnly mbl_tCRCHi() As Byte = { _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40}
    Private Shared ReadOnly mbl_tCRCLo() As Byte = { _
        &H0, &HC0, &HC1, &H1, &HC3, &H3, &H2, &HC2, &HC6, &H6, &H7, &HC7, &H5, &HC5, &HC4, &H4, _
        &HCC, &HC, &HD, &HCD, &HF, &HCF, &HCE, &HE, &HA, &HCA, &HCB, &HB, &HC9, &H9, &H8, &HC8, _
        &HD8, &H18, &H19, &HD9, &H1B, &HDB, &HDA, &H1A, &H1E, &HDE, &HDF, &H1F, &HDD, &H1D, &H1C, &HDC, _
        &H14, &HD4, &HD5, &H15, &HD7, &H17, &H16, &HD6, &HD2, &H12, &H13, &HD3, &H11, &HD1, &HD0, &H10, _
        &HF0, &H30, &H31, &HF1, &H33, &HF3, &HF2, &H32, &H36, &HF6, &HF7, &H37, &HF5, &H35, &H34, &HF4, _
        &H3C, &HFC, &HFD, &H3D, &HFF, &H3F, &H3E, &HFE, &HFA, &H3A, &H3B, &HFB, &H39, &HF9, &HF8, &H38, _
        &H28, &HE8, &HE9, &H29, &HEB, &H2B, &H2A, &HEA, &HEE, &H2E, &H2F, &HEF, &H2D, &HED, &HEC, &H2C, _
        &HE4, &H24, &H25, &HE5, &H27, &HE7, &HE6, &H26, &H22, &HE2, &HE3, &H23, &HE1, &H21, &H20, &HE0, _
        &HA0, &H60, &H61, &HA1, &H63, &HA3, &HA2, &H62, &H66, &HA6, &HA7, &H67, &HA5, &H65, &H64, &HA4, _
        &H6C, &HAC, &HAD, &H6D, &HAF, &H6F, &H6E, &HAE, &HAA, &H6A, &H6B, &HAB, &H69, &HA9, &HA8, &H68, _
        &H78, &HB8, &HB9, &H79, &HBB, &H7B, &H7A, &HBA, &HBE, &H7E, &H7F, &HBF, &H7D, &HBD, &HBC, &H7C, _
        &HB4, &H74, &H75, &HB5, &H77, &HB7, &HB6, &H76, &H72, &HB2, &HB3, &H73, &HB1, &H71, &H70, &HB0, _
        &H50, &H90, &H91, &H51, &H93, &H53, &H52, &H92, &H96, &H56, &H57, &H97, &H55, &H95, &H94, &H54, _
        &H9C, &H5C, &H5D, &H9D, &H5F, &H9F, &H9E, &H5E, &H5A, &H9A, &H9B, &H5B, &H99, &H59, &H58, &H98, _
        &H88, &H48, &H49, &H89, &H4B, &H8B, &H8A, &H4A, &H4E, &H8E, &H8F, &H4F, &H8D, &H4D, &H4C, &H8C, _
        &H44, &H84, &H85, &H45, &H87, &H47, &H46, &H86, &H82, &H42, &H43, &H83, &H41, &H81, &H80, &H40}
#End Region
#Region " Coils Declarations "
    ''' <summary>
    ''' Record numbers are masked to 16 bits with this value.
    ''' </summary>
    Protected Const MAX As Integer = &HFFFF
    ''' <summary>
    ''' These are the Modbus coil values: &amp;HFF00 switches a coil on and 0 switches it off.
    ''' </summary>
    Public Const REG_ENABLE As Integer = &HFF00L
    Public Const REG_DISABLE As Integer = &H0L
#End Region ' " Coils Declarations "
#Region " Echo Declarations "
    ''' <summary>
    ''' 1 address + 1 function + 2 sub-function + 250 data + 2 CRC gives 256 bytes, the Modbus RTU
    ''' frame limit.
    ''' </summary>
    Protected Const MAX_ECHO_DATA_LEN As Integer = 250
#End Region '" Echo Declarations "
#Region " ProgramAllFlash Declarations "
    ''' <summary>
    ''' ProgramAllFlash slices the image into 64-byte packets, well under the 249-byte cap that
    ''' ProgramFlash applies.
    ''' </summary>
    Protected Const PACKET_SIZE As Integer = &H40
    Protected Const MSG_PROG_FLASH_LEN As Integer = 7 'num bytes in FC ProgFlash Msg
    Protected Const MAX_PROG_FLASH_LEN As Integer = 249 'max num data bytes in FCProgFlash

    ' Begin mbDeclarations
    ' Modbus Addresses.
    Public Const MB_ADDR_MIN As Integer = &H0
    Public Const MB_ADDR_BROADCAST As Integer = &H0
    Public Const MB_ADDR_MAX As Integer = &HF7  ' 247

    ' Exception codes.
    Public Const EXC_NONE As Integer = &H0
    Public Const EXC_FUNCTION As Integer = &H1
    Public Const EXC_ADDRESS As Integer = &H2
    Public Const EXC_DATA As Integer = &H3
    Public Const EXC_FAILURE As Integer = &H4
    ''' <summary>
    ''' As an Integer this is -1, the same value as ExceptionCode.UnknownFailure.
    ''' </summary>
    Public Const EXC_UNKNOWN As Integer = &HFFFFFFFF

    ' Modbus addresses.
    Protected Const MB_ADDRESS_MIN As Integer = &H0
    ''' <summary>
    ''' Also used as the one-byte mask &amp;HFF and as the upper bound for packet numbers.
    ''' Changing it affects all of those, not only address checks.
    ''' </summary>
    Protected Const MB_ADDRESS_MAX As Integer = &HFF

    ' Special file number assignments for Modbus function &H46  - ReadSpecial
    Protected Const FILE_DEBUG As Integer = 4
    Protected Const FILE_CHARGE_EVENTREC As Integer = 5
    Protected Const FILE_SYSTEM_EVENTREC As Integer = 6
#End Region 'ProgramAllFlash Delarations
#Region " FC41 ProgramFlash Declarations "
    Const MAX_MESSAGE_LENGTH As Integer = 71
    Const FC0x41_MSG_LEN As Integer = 7
#End Region ' " FC41 ProgramFlash Declarations "
#Region " FC43 Read/WriteRegisters Declarations "
#End Region ' " FC43 Read/WriteRegisters Declarations "
#Region " FC46 Read Special Declarations "
    Const FC0x43_MSG_LEN As Integer = 7
    Const FC0x44_MSG_LEN As Integer = 6
    Const FC0x45_MSG_LEN As Integer = 6

    Const FC0x47_MSG_MIN_LEN As Integer = 11

    Const FILE_SER_NUM_RESP_LEN As Integer = 26
    Const FILE_HISTORY_RESP_LEN As Integer = 10
    Const FILE_HISTORY_REC_BYTES As Integer = 8
    Const FILE_USER_DATA_RESP_LEN As Integer = 27
    Const FILE_DEBUG_MIN_RESP_LEN As Integer = 7
    Const FILE_DEBUG_REC_BYTES As Integer = 3
#End Region ' " FC46 Read Special Declarations "
#Region " Register Declarations "
    Protected Const REG_PGM_PROT As Integer = &H1600
    Protected Const REG_PGM_EN As Integer = &H1601
    Protected Const REG_PGM_CRC As Integer = &H1602
    Protected Const PWD_PGM As Integer = &H4451
    Public Const REG_PGM_DISABLE As Integer = &HFF0
    Protected Const MAX_PROG_FLASH_RETRIES As Integer = 10
    Protected Const REBOOT_WAIT_MS As Integer = 100
    Protected Const MAX_NUM_READ_REGS As Integer = 125
    Protected Const MAX_NUM_WRITE_REGS As Integer = 121
    Protected Const MSG_READ_WRITE_REGS_LEN As Integer = 5
    Public Const COUNT_DEFAULT As Integer = 0
    Protected Const FC_READ_FILE_MSG_MIN_LEN As Integer = 10
    Protected Const FC_READ_FILE_MSG_MIN_COUNT As Integer = 4
    Protected Const FACTORY_DATA_MAX_PACKET As Integer = 1
    Protected Const FACTORY_DATA_PACKET_SIZE As Integer = 64
    Protected Const FACTORY_DATA_SIZE As Integer = 128
    Protected Const FACTORY_DATA_MSG_LEN As Integer = 6
    Protected Const REG_CAL_PROT As Integer = &H2000
    Protected Const PWD_CALIB As Integer = &H4451
#End Region ' " Register Declarations "
#End Region ' " Declarations "
#Region " Enums "
    Public Enum FunctionCode
        Echo = &H8
        ''' <summary>
        ''' &amp;H17 is standard Modbus function 23, Read/Write Multiple Registers.
        ''' </summary>
        ReadWriteRegisters = &H17
        ''' <summary>
        ''' &amp;H41 to &amp;H47 fall in the Modbus user-defined function code range 65–72.
        ''' </summary>
        ProgramFlash = &H41
        ReadFactoryData = &H44
        WriteFactoryData = &H45
        ReadSpecial = &H46
    End Enum 'FunctionCodes
    Public Enum ExceptionCode
        ''' <summary>
        ''' The negative values are local results only; an exception code on the wire is one byte, 1
        ''' to 4 here.
        ''' </summary>
        BadParameter = -2
        UnknownFailure = -1
        Success = &H0
        IllegalFunction = &H1
        IllegalDataAddress = &H2
        IllegalDataValue = &H3
        SlaveDeviceFailure = &H4
    End Enum 'ExceptionCodes
    Public Enum SpecialFile
        SerialNumber = &H1
        Debugging = &H4
        ChargeEventQueue = &H5
        SystemEventQueue = &H6
        ProgramEventQueue = &H7
    End Enum 'SpecialFiles
    Public Enum RecordNumber
        SerialNumber = &H0
        'keyChkHelloMsg sent from 1.3 on.
        KeyChkHelloMsg = &H270F
    End Enum 'RecordNumbers

#End Region 'ENUMS
#Region " Constructor & Destructor Declarations "
    Public Sub New()
        MyBase.New("ModbusProtocol")
    End Sub

    Protected Overrides Sub FreeUnmanagedResources()
        log.WriteLine("Disposing...")

        ' Disposing Port here makes this instance its owner; a port shared with another instance
        ' is closed along with it.
        If Not (Me.Port Is Nothing) Then
            Me.Port.Dispose()
        End If

        log.WriteLine("Disposed.")
    End Sub
#End Region ' " Constructor & Destructor Declarations "
#Region " Exception Declarations "

    Public Function ExtractException(ByVal Message() As Byte, ByVal funCode As FunctionCode) As ExceptionCode
        Dim retVal As ExceptionCode
        retVal = ExceptionCode.UnknownFailure
        ' An exception reply is exactly 5 bytes: slave, function code + &H80, exception code, then
        ' 2 CRC bytes. Anything else returns UnknownFailure.
        If (Message.Length = EXCEPTION_RESPONSE_LENGTH) Then
            If (CByte(Message.GetValue(1)) = funCode + &H80) Then
                If (CheckCRC(Message)) Then
                    'make sure that the exception code is legal and from charger
                    Try
                        retVal = CType(CByte(Message.GetValue(EXCEPTION_CODE_LOCATION)), ModbusProtocol.ExceptionCode)
                    Catch ex As Exception
                        retVal = ExceptionCode.UnknownFailure
                    End Try
                End If 'check CRC
            End If 'check funcode
        End If 'check length
        Return retVal
    End Function
#End Region
#Region "ReadSpecial Functions"
#Region "Charge Events"

    Public Function GetGoodFlags(ByVal slaveAddress As Integer, ByRef nRetArr As List(Of UInt16), ByRef bCommOK As Boolean) As Boolean

        Dim i As Integer
        Dim j As Integer
        Dim nRetVal As Boolean
        Dim nRetInt As UInt16
        Dim fileNumber As Integer
        Dim cGrabData() As Byte
        Dim arrReadSpecialSubReq(-1) As ModbusProtocol.ReadSpecialSubRequest2       'Holds all Modbus Requests
        Dim subResponseArr(-1) As ModbusProtocol.ReadSpecialSubResponse
        Dim nCommErr As Integer

        nRetVal = True
        fileNumber = FILE_DEBUG

        ReDim arrReadSpecialSubReq(9)

        For i = 0 To 9
            With arrReadSpecialSubReq(i)
                ' Ten records, from 40446 to 40446 + 9 * 512 = 45054, each 2 bytes. Each must read
                ' 36877 when combined low byte first.
                .Record = 40446 + (512 * i)
                .Count = 2
            End With
        Next

        ' bCommOK reflects only the read result. After a failed read no response is copied, so the
        ' result stays True with bCommOK False; callers must check bCommOK.
        bCommOK = False
        nCommErr = Me.ReadFileSingle(slaveAddress, fileNumber, arrReadSpecialSubReq, subResponseArr)

        For i = 0 To subResponseArr.Length - 1

            cGrabData = subResponseArr(i).Data

            nRetInt = 0
            If cGrabData.Length = 2 Then
                'Store the 16 bit register as Lo(bits0-7) + hi(bits8-15)
                nRetInt = Convert.ToUInt16(cGrabData(0)) + _
                                          Convert.ToUInt16(Convert.ToInt32(cGrabData(1)) * 256)
                If nRetInt <> 36877 Then

                    nRetVal = False

                End If
            Else

                nRetVal = False

            End If

            ' Every record is appended, as 0 when its length is wrong. nRetArr must already be a
            ' list, because values are appended to it, not replaced.
            nRetArr.Add(nRetInt)

        Next

        If nCommErr = ModbusProtocol.ExceptionCode.Success Then
            bCommOK = True
        End If

        Return nRetVal
    End Function

    ''' <summary>
    ''' Gets the number of ticks in the charger.
    ''' </summary>
    Public Function GetChargerTicks(ByVal slaveAddress As Integer, _
                                     ByRef nRetTicks As UInt64, _
                                     ByRef bCommOK As Boolean) As Boolean


        Dim i As Integer
        Dim j As UInt64
        Dim nRes As UInt64
        Dim nRetVal As Boolean
        Dim nRetVar As UInt64
        Dim fileNumber As Integer
        Dim cGrabData() As Byte
        Dim arrReadSpecialSubReq(-1) As ModbusProtocol.ReadSpecialSubRequest2       'Holds all Modbus Requests
        Dim subResponseArr(-1) As ModbusProtocol.ReadSpecialSubResponse
        Dim nCommErr As Integer

        nRetVal = True
        fileNumber = FILE_DEBUG

        ReDim arrReadSpecialSubReq(2)

        For i = 0 To 2
            With arrReadSpecialSubReq(i)
                ' Three consecutive 2-byte records: &H50E, &H510, &H512.
                .Record = &H50E + (2 * i)
                .Count = 2
            End With
        Next

        bCommOK = False

        nRes = 1
        Try
            ' A failed read returns -1, which Convert.ToUInt64 rejects with an OverflowException.
            ' The catch then leaves nRetTicks unchanged and the loop never runs.
            nRes = Convert.ToUInt64(Me.ReadFileSingle(slaveAddress, fileNumber, arrReadSpecialSubReq, subResponseArr))

            nRetTicks = 0
            nRetVar = 1

            For i = 0 To subResponseArr.Length - 1

                cGrabData = subResponseArr(i).Data

                If cGrabData.Length = 2 Then

                    j = Convert.ToUInt64(cGrabData(0)) + _
                                              Convert.ToUInt64(CDec(Convert.ToUInt64(cGrabData(1))) * 256)
                    'Store the 16 bit register as Lo(bits0-7) + hi(bits8-15)
                    nRetTicks += (j * nRetVar)

                    ' The records combine as 16-bit words, least significant first: ticks = w0 +
                    ' w1 * 65536 + w2 * 65536². For example, words 1, 2, 0 give 131073.
                    nRetVar *= 65536

                Else

                    nRetVal = False

                End If

            Next

        Catch exc As Exception

            Trace.WriteLine(exc.Message)

        End Try

        ' nRes starts at 1, so bCommOK stays False whenever the read throws or does not return
        ' Success.
        If nRes = ModbusProtocol.ExceptionCode.Success Then
            bCommOK = True
        End If

        Return nRetVal

    End Function

    Public Function GetEventsFromCharger(ByVal slaveAddress As Integer, _
                                          ByVal bSystemEvents As Boolean, _
                                          ByRef nRetEvents As List(Of Byte()), _
                                          ByRef bCommOK As Boolean) As Boolean

        Dim i As Integer
        Dim nRetVal As Boolean
        Dim nRetVar As UInt16
        Dim fileNumber As Integer
        Dim cGrabData() As Byte
        Dim arrReadSpecialSubReq(-1) As ModbusProtocol.ReadSpecialSubRequest2       'Holds all Modbus Requests
        Dim subResponseArr(-1) As ModbusProtocol.ReadSpecialSubResponse
        Dim nCommErr As Integer

        nRetVal = True

        fileNumber = ModbusProtocol.FILE_CHARGE_EVENTREC
        If bSystemEvents Then
            fileNumber = ModbusProtocol.FILE_SYSTEM_EVENTREC
        End If

        ReDim arrReadSpecialSubReq(2)

        For i = 0 To 2
            With arrReadSpecialSubReq(i)
                .Record = &H50E + (2 * i)
                .Count = 2
            End With
        Next

        Return True

    End Function

#End Region
#End Region
    Private Function ReadFileSingle(ByVal slaveAddress As Integer, _
                                           ByVal FileNumber As Integer, _
                                           ByRef SubRequest() As ReadSpecialSubRequest2, _
                                           ByRef SubResponse() As ReadSpecialSubResponse) As Integer

        'Sends 1 Modbus Message to read 1 slaves multiple requests from a file'

        Dim i As Integer
        Dim pos As Integer
        Dim NumBytes As Integer

        Dim TxMessage() As Byte
        Dim RxMessage() As Byte
        Dim arrSubResponse(-1) As ModbusProtocol.ReadSpecialSubResponse
        Dim recordIndex As Integer
        Dim bytesToSend As Integer
        Dim res As Integer

        res = -1

        FileNumber = Utilities.CToUInt(FileNumber)

        ' Outside 0..&HFF nothing is sent and -1 is returned.
        If slaveAddress >= 0 And slaveAddress <= ModbusProtocol.MB_ADDRESS_MAX Then

            '/Start to build the Request
            Utilities.BAAdd(TxMessage, CType(slaveAddress, Byte))
            Utilities.BAAdd(TxMessage, Me.FCReadFile(FileNumber, SubRequest), 0)


            '/Generate CRC from BaseMsg, send with CRC
            Dim sendCRC As Byte() = GenerateCrc(TxMessage)
            Utilities.BAAdd(TxMessage, sendCRC, 0)

            '/Expect that slave sent and address byte (slaveAddress), and Function code byte (FC 0x46)
            '/ then followed by a byte that is the number of bytes in the response, followed by the resulting
            '/ response bytes and then 2 CRC bytes.
            NumBytes = 1 + 1 + 1 + _
                       1 + 1 + _
                       2

            '/Calculate te total number of bytes in the response
            For Each subReq As ModbusProtocol.ReadSpecialSubRequest2 In SubRequest
                NumBytes += subReq.Count + 3
            Next

            If (Me.Port.Request(TxMessage, RxMessage, NumBytes, 0) = ErrorCodes.Success) Then
                ' Structure only (byte-count walk and CRC) is verified before the records are
                ' copied out below.
                If CheckFCReadFile(RxMessage, slaveAddress, FileNumber, SubRequest) Then
                    '/FC got correct reponses, extract the data from each response here
                    res = ModbusProtocol.ExceptionCode.Success

                    '/Read each individual result starting at the 6th byte in the message array
                    recordIndex = 0
                    ' A response is address, function code, two bytes, then the byte count at
                    ' index 4. Records begin at index 5. Each record is a 2-byte record number, a
                    ' 1-byte data length, then the data. With two 2-byte records, the first data
                    ' sits at 8–9, the second record starts at 10 and its data at 13–14.
                    pos = 5

                    '/Loop through each sub request and grab the data out of the response array
                    For Each subReq As ModbusProtocol.ReadSpecialSubRequest2 In SubRequest

                        Try
                            ReDim Preserve arrSubResponse(recordIndex)

                            '/Array element recordIndex receives the record number from the response
                            arrSubResponse(recordIndex).recNum = subReq.Record

                            '/Dim the data length and save just the number of data bytes to
                            '/the SubResponse data length variable (location of this byte in 
                            '/the RxMessage array is pos)
                            arrSubResponse(recordIndex).dataLen = CType(RxMessage.GetValue(pos + 2), Byte)

                            '/Redim the array for the data that will be retrieved
                            Dim dataBuffer(arrSubResponse(recordIndex).dataLen - 1) As Byte

                            '/Copy the data from the RxMessage array to the data buffer
                            Array.ConstrainedCopy(RxMessage, pos + 3, dataBuffer, 0, arrSubResponse(recordIndex).dataLen)

                            '/Finally set the dataPriv variable to the newly received byte array
                            arrSubResponse(recordIndex).dataPriv = dataBuffer

                            '/Increment the pos variable to the next record number which is 
                            '/the amount of bytes of data received for one record, plus this
                            '/record (1 byte) plus 2 bytes of the record number.
                            pos += ((arrSubResponse(recordIndex).dataLen) + 3)
                            recordIndex += 1
                        Catch ex As Exception
                            Trace.WriteLine("Failed during loop of ReadSpecialSubrequest2")
                        End Try

                    Next

                    ' SubResponse is replaced only after a fully checked reply. On any failure the
                    ' caller's array is left as passed in and the result is -1.
                    SubResponse = arrSubResponse

                End If
            End If
        End If

        Return res
    End Function

    Protected Function FCReadFile(ByVal fileNo As Integer, _
                                  ByRef subReq() As ModbusProtocol.ReadSpecialSubRequest2) As Byte()
        Dim bytesToSend As Integer = 0
        Dim TxMessage As Byte()

        Utilities.BAAdd(TxMessage, CType(ModbusProtocol.FunctionCode.ReadSpecial, Byte))
        Utilities.BAAdd(TxMessage, Utilities.CIntToBytes(fileNo), 0)

        '/Calculate the bytes to send for the How many bytes to this FC field
        For Each oneRequest As ModbusProtocol.ReadSpecialSubRequest2 In subReq
            bytesToSend += 3
        Next

        ' Each sub-request takes 3 bytes (record number and count) and the count field is one
        ' byte, so at most 85 sub-requests fit (85 × 3 = 255).
        Utilities.BAAdd(TxMessage, CType(bytesToSend, Byte))

        '/Add the Record Number and the number of bytes to retrieve
        For Each oneRequest As ModbusProtocol.ReadSpecialSubRequest2 In subReq
            Utilities.BAAdd(TxMessage, Utilities.CIntToBytes(oneRequest.Record), 0)
            Utilities.BAAdd(TxMessage, CType(oneRequest.Count, Byte))
        Next

        Return TxMessage

    End Function

    Protected Function CheckFCReadFile(ByRef Message() As Byte, _
                                       ByVal slaveAddress As Integer, _
                                       ByVal fileNo As Integer, _
                                       ByRef subReq() As ModbusProtocol.ReadSpecialSubRequest2) As Boolean
        Dim pos As Integer
        Dim retVal As Boolean = False

        If (Message.Length > ModbusProtocol.FC_READ_FILE_MSG_MIN_LEN) AndAlso _
           (CByte(Message.GetValue(0)) = CByte(slaveAddress)) AndAlso _
           (CByte(Message.GetValue(1)) = ModbusProtocol.FunctionCode.ReadSpecial) Then

            Dim byteCount As Integer = CByte(Message.GetValue(4))

            If (byteCount >= ModbusProtocol.FC_READ_FILE_MSG_MIN_COUNT) Then
                pos = 5
                For Each oneRequest As ModbusProtocol.ReadSpecialSubRequest2 In subReq
                    Try
                        ' A length byte that points past the buffer throws here, and the reply is
                        ' rejected as malformed. Only the lengths are walked; record numbers in
                        ' the reply are not compared with subReq.
                        byteCount -= (CByte(Message.GetValue(pos + 2)) + 3)
                    Catch ex As Exception
                        Trace.WriteLine("CheckFCReadFile index exception (OK, Ignore) - " & ex.Message)
                        Return False
                    End Try
                    pos += (CByte(Message.GetValue(pos + 2)) + 3)
                Next

                ' Each record consumes its length + 3 bytes. The byte count must reach exactly 0,
                ' for example 10 for two 2-byte records.
                If (byteCount = 0) Then
                    retVal = CheckCRC(Message)
                End If
            End If
        End If

        Return retVal
    End Function


#Region "Read Calib Data"
    Public Function IsLowMemoryValid(ByVal slaveAddress As Integer) As Boolean
        '/Read 6 records from memory location 0x4000, 4 bytes each
        '/Note: the slave device stores 2 8-bit bytes per 16-bit register

        Dim res As Boolean
        Dim reqCnt As Integer
        Dim fileNumber As Integer
        Dim i As Integer
        Dim j As Integer

        Dim arrBack() As Byte
        Dim cmpVal As Byte
        Dim commErr As Integer

        Dim arrReadSpecialSubReq() As ModbusProtocol.ReadSpecialSubRequest2
        Dim subResp() As ReadSpecialSubResponse

        res = False
        '/File to read, and Number of recs to read
        fileNumber = FILE_DEBUG
        reqCnt = 5

        '/Set up and dim the arrays for retrieving the data, the subrequest
        '/structure (each read record number variable), and the subreposnse
        '/structure (contains returned data)
        ReDim arrReadSpecialSubReq(reqCnt)
        ReDim subResp(-1)

        '/Configure each record number and how many bytes to read
        For i = 0 To reqCnt
            With arrReadSpecialSubReq(i)
                ' Six records (i = 0 to reqCnt = 5), 4 bytes each, at LOW_MEM_VERLOC, +4, … +20,
                ' for 24 bytes in total.
                .Record = LOW_MEM_VERLOC + (4 * i)
                .Count = 4

            End With
        Next

        '/Extract the byte buffer information from the response and populate in this
        '/buffer array
        Dim buf((((reqCnt + 1) * 4) - 1)) As Byte

        '/Function should return a 0 if successful
        commErr = ReadFileSingle(slaveAddress, fileNumber, arrReadSpecialSubReq, subResp)

        ' A failed read leaves subResp empty, so the result is False.
        If (subResp.Length > 0) Then
            '/Cat the four bytes of each request into one byte array "buf"
            For i = 0 To reqCnt
                ' This relies on the read having returned all six records with at least 4 bytes
                ' each.
                Array.ConstrainedCopy(subResp(i).Data, 0, buf, i * 4, 4)
            Next

            '/Take the first byte as the reference value
            cmpVal = CType(buf.GetValue(0), Byte)

            '/Test each byte, looking for the first deviation from the set (first) value
            For j = 0 To buf.GetUpperBound(0)
                ' Any byte that differs from the first makes the result True.
                If (cmpVal <> CType(buf.GetValue(j), Byte)) Then
                    res = True
                    Exit For
                End If
            Next

            '/If all stored records are the same, test if they are 0's of 255's (ones that we don't want)
            If (Not res) Then
                If ((cmpVal <> 0) AndAlso (cmpVal <> &HFF)) Then
                    res = True
                End If
            End If
        End If

        Return res


    End Function

#End Region

#Region " ReadCharger Functions "

#End Region 'Read Charger

#Region " Echo Functions "
    ''' <summary>
    ''' Check if a returned Echo matches its Request.
    ''' </summary>
    ''' <param name="msgTx">The Request.</param>
    ''' <param name="msgRx">The Response.</param>
    ''' <returns>An error code or Success.</returns>
    ''' <remarks>Uses a Modbus Protocol.</remarks>
    Protected Function CheckFCEcho(ByVal msgTx() As Byte, ByVal msgRx() As Byte) As ExceptionCode
        Dim retVal As ExceptionCode = ExceptionCode.Success

        ' Any difference from the request is treated as a possible exception reply; an ordinary
        ' mismatch gives UnknownFailure.
        If Not (Utilities.BACompare(msgTx, msgRx, 0)) Then
            retVal = Me.ExtractException(msgRx, ModbusProtocol.FunctionCode.Echo)
        End If

        Return retVal
    End Function

    Public Function Echo(ByVal slave As Byte, ByVal data As Byte()) As ModbusProtocol.ExceptionCode
        '/Temporary buffers
        Dim buf(0) As Byte
        Dim bytesToSend As Byte

        '/Msg bytes
        Dim msgTx As Byte()

        '/Response bytes
        Dim msgRx As Byte()

        '/Error buffers
        Dim commErr As ErrorCodes
        Dim excErr As ModbusProtocol.ExceptionCode

        '/Build Modbus Msg
        Utilities.BAAdd(msgTx, slave)
        ' Function 8 with sub-function 0 asks the slave to return the request unchanged.
        Utilities.BAAdd(msgTx, CType(FunctionCode.Echo, Byte))
        Utilities.BAAdd(msgTx, CType(0, Byte))
        Utilities.BAAdd(msgTx, CType(0, Byte))
        Utilities.BAAdd(msgTx, data, MAX_ECHO_DATA_LEN)
        Dim calcCRC() As Byte = GenerateCrc(msgTx)
        ' A correct echo is the request byte for byte, so the expected reply length is the full
        ' request length including the CRC.
        Utilities.BAAdd(msgTx, calcCRC, 0)

        '/Send the msg through the 8-bit character set
        commErr = Me.Port.Request(msgTx, buf, msgTx.Length, 0)

        '/Error checking in the Request-Reponse 
        excErr = ExceptionCode.UnknownFailure
        If (commErr = ErrorCodes.Success) Then
            excErr = Me.CheckFCEcho(msgTx, buf)
        End If

        Return excErr

    End Function

#End Region ' " Echo Function "
#Region " ProgramAllFlash Functions "

    Protected Function CheckFCProgFlash(ByVal msgTx() As Byte, _
                                       ByVal msgRx() As Byte) As ExceptionCode
        Dim retVal As ExceptionCode
        retVal = ExceptionCode.UnknownFailure
        ' The first 5 bytes must be echoed. The reply is 7 bytes (MSG_PROG_FLASH_LEN): 5 echoed
        ' bytes plus the 2 CRC bytes.
        If (Utilities.BACompare(msgTx, msgRx, 5)) Then 'compare bytes 0 thru 4
            'last 2 bytes on Rx are checksum
            If (CheckCRC(msgRx)) Then
                retVal = ExceptionCode.Success
            End If
        Else
            retVal = Me.ExtractException(msgRx, ModbusProtocol.FunctionCode.ProgramFlash)
        End If  'andif BACompare
        Return retVal
    End Function

    Public Function ProgramAllFlash(ByVal slave As Integer, ByVal data As Byte(), ByVal crc As Byte(), _
                                       ByVal programMode As Integer, _
                                       ByVal worker As ComponentModel.BackgroundWorker, _
                                       ByVal e As System.ComponentModel.DoWorkEventArgs) As Boolean

        '' Programs the charger's flash with whatever data is passed in
        '' Function takes a 2-byte CRC and returns a bool instead of an exceptioncode
        '' We write to registers 0x1600, 0x1601, and 0x1602
        log.WriteLine("Begin Programming Flash")
        Dim errMsg As String = "Error Programming Charger"
        Dim numAttempts As Integer = 0 'count the # of errors
        Dim sendNextBytes As Integer
        Dim slicedData() As Byte
        Dim i As Integer                'Loop counter
        Dim maxPackets As Integer       'Will Contain the maximum number of packets that will be sent on the entire bus
        Dim prgErr As Integer           'Biggest level error
        Dim crcErr As Integer           'verify CRC error
        Dim bytesSent As Integer        'Number of bytes sent so far
        Dim packetNumCount As Integer   'Counter of which packet is sent next
        Dim bytesToSend As Integer
        Dim regList As RegisterList     'the list of registers to read and write
        Dim regListCRC As RegisterList 'the list of registers to read and write
        Dim percentComplete As Integer  ' what percentage of bytes have been written so far?
        Dim success As Boolean = False

        If (worker IsNot Nothing) Then
            worker.ReportProgress(0)
        End If


        Try
            ' how many packets do we expect to send?
            maxPackets = (data.Length + crc.Length) \ PACKET_SIZE

            'Put the charger in programming mode and use password
            regList = New RegisterList()
            ' REG_PGM_PROT and REG_PGM_EN are adjacent (&H1600, &H1601). The password and the mode
            ' therefore go out in one write, password first.
            regList.Add(REG_PGM_PROT, PWD_PGM)
            regList.Add(REG_PGM_EN, programMode)
            prgErr = Me.WriteRegisters(slave, regList)

            ' error? abort
            If (prgErr <> 0) Then
                log.WriteLine("Error enabling programming mode.")
                Throw New Exception("Error enabling programming mode.")
            End If

            'OK, We are sure we are successful at this point.
            bytesSent = 0
            ReDim slicedData(0)
            packetNumCount = 0

            'Keep writing until finished or 10 bad attempts
            Do
                ' determine how many bytes to send
                sendNextBytes = Utilities.MinVal(PACKET_SIZE, data.Length - bytesSent)

                ' are we done? break out of the loop
                If sendNextBytes < 1 Then
                    Exit Do
                End If

                ' create the byte array & copy the next bytes from data 
                Array.Resize(slicedData, sendNextBytes)
                Array.ConstrainedCopy(data, bytesSent, slicedData, 0, sendNextBytes)

                log.WriteLine("About to write packet #" & packetNumCount.ToString & " to the charger")
                prgErr = ProgramFlash(slave, packetNumCount, slicedData)

                If prgErr = ModbusProtocol.ExceptionCode.Success Then
                    packetNumCount += 1
                    bytesSent += slicedData.Length
                    log.WriteLine("Wrote " & _
                            slicedData.Length.ToString & " bytes for " & _
                            "packet #" & (packetNumCount - 1).ToString & _
                            " to the charger.")

                Else
                    ' packetNumCount and bytesSent do not move on failure, so the next pass
                    ' resends the same slice under the same packet number. Packets reach the
                    ' charger in order, starting at 0.
                    numAttempts += 1
                    log.WriteLine("Error writing packet #" & _
                            packetNumCount.ToString & _
                            " to the charger, increment retry counter")
                End If

                'Tell the parent thread where we are
                If (worker IsNot Nothing) Then
                    ' With maxPackets = 15 and 7 packets sent: 7 * 100 \ 15 = 46 %. MinVal keeps
                    ' the extra CRC packet from passing 100.
                    percentComplete = _
                            Utilities.MinVal(((packetNumCount * 100) \ _
                                        maxPackets), 100)
                    worker.ReportProgress(percentComplete)
                End If

                ' test for cancel
                If (worker IsNot Nothing) Then
                    If worker.CancellationPending Then
                        ' e.Cancel is set before the throw, so the worker reports cancellation.
                        ' The Finally block still takes the charger out of programming mode. e
                        ' must be supplied whenever a worker is passed.
                        e.Cancel = True
                        Throw New Exception("User Cancelled Operation")
                    End If
                End If

                'Until no more data to send or if there is a comm error
            Loop Until (bytesSent >= data.Length) Or _
                       (numAttempts >= MAX_PROG_FLASH_RETRIES)
            ' End of loop. Either we've sent all the packets or we've hit our 
            ' maximum resend attempt limit.

            'Attempt lto verify the CRC word

            'Read the CRC.
            regListCRC = New RegisterList()
            ' -1 only fills the slot; ReadRegisters overwrites the value with the charger's
            ' running CRC.
            regListCRC.Add(REG_PGM_CRC, -1)
            log.WriteLine("About to read CRC to see if it is correct")
            crcErr = Me.ReadRegisters(slave, regListCRC)
            'Error check
            If (crcErr <> ModbusProtocol.ExceptionCode.Success) Then
                log.WriteLine("Error Reading Running CRC!")
                Throw New Exception("Error Reading Running CRC!")
            End If
            log.WriteLine("Just finished read CRC to see if it is correct")

            'Now Verify that the running CRC equals the expected CRC 
            If Not Utilities.BACompare(crc, regListCRC.Item(0).value) Then
                log.WriteLine("Running CRC is incorrect!")
                Throw New Exception("Running CRC is Incorrect!")
            End If

            log.WriteLine("About to send CRC")
            ' The CRC goes out only after the charger's running CRC has matched it. It is sent as
            ' the packet after the last data packet.
            prgErr = ProgramFlash(slave, packetNumCount, crc)
            If (prgErr <> ModbusProtocol.ExceptionCode.Success) Then
                log.WriteLine("Error sending CRC")
                Throw New Exception("Error sending CRC")
            End If
            log.WriteLine("Sent CRC")

            log.WriteLine("Completed Programming Flash")
            success = True

        Catch ex As Exception
            ' log and abort.
            log.WriteLine(ex.ToString())

        Finally
            ' done. Exit flash mode.

            ' 1.5 and above: charger exits pgm mode on a main board warm reset.
            ' we still need to disable the pgm flag -- if we dont we won't be
            ' able to send passwords.
            Dim lastRegList As New RegisterList()

            ' This runs on success, failure and cancel alike, and its result is ignored. The
            ' password must precede the disable value in the same write.
            lastRegList.Add(REG_PGM_PROT, PWD_PGM)
            lastRegList.Add(REG_PGM_EN, REG_PGM_DISABLE)
            WriteRegisters(slave, lastRegList)

            ' march progress to 100% complete
            System.Threading.Thread.Sleep(ModbusProtocol.REBOOT_WAIT_MS)
            ' The 100 ms wait comes before the final 100 % report, so progress completes only
            ' after the exit-mode write and the pause.
            If (worker IsNot Nothing) Then
                worker.ReportProgress(100)
            End If

        End Try

        Return success
    End Function

    Public Function ProgramFlash(ByVal slave As Integer, ByVal packet As Integer, ByVal data As Byte()) As ModbusProtocol.ExceptionCode
        '//Copied from Delphi Set 20061221
        '// The Stellaris code expects packets sent in order starting at zero. 
        Dim buf() As Byte
        Dim bytesToSend As Integer
        Dim msgTx As Byte()
        Dim msgRx As Byte()
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode
        excErr = ExceptionCode.UnknownFailure

        Utilities.BAAdd(msgTx, CType(slave, Byte))
        Utilities.BAAdd(msgTx, CType(FunctionCode.ProgramFlash, Byte))
        Utilities.BAAdd(msgTx, packet)
        ' The length byte is capped at 249; ProgramAllFlash never sends more than 64.
        If (data.Length > MAX_PROG_FLASH_LEN) Then
            Utilities.BAAdd(msgTx, CType(MAX_PROG_FLASH_LEN, Byte))
        Else
            Utilities.BAAdd(msgTx, CType(data.Length, Byte))
        End If

        'Add in the data to size sliced length
        Utilities.BAAdd(msgTx, data, MAX_PROG_FLASH_LEN)

        Dim calcCRC() As Byte = GenerateCrc(msgTx)
        Utilities.BAAdd(msgTx, calcCRC, 0)

        commErr = Me.Port.Request(msgTx, buf, MSG_PROG_FLASH_LEN, 0)

        'Error checking in the Request-Response 
        If (commErr = ErrorCodes.Success) Then
            excErr = CheckFCProgFlash(msgTx, buf)
        End If
        Return excErr
    End Function

#End Region 'ProgramAllFlash
#Region " ReadWriteRegisters Functions "


    Protected Function CheckFCReadWriteRegisters(ByVal msgTx() As Byte, _
                                             ByVal msgRx() As Byte, _
                                             ByRef readRegisters As RegisterList) As ExceptionCode
        '/Function CheckFC23 
        '/Need To Update the registers with readings

        Dim retVal As ExceptionCode
        Dim ok As Boolean
        Dim addrS As Integer
        Dim numS As Integer
        Dim numB As Integer
        Dim slaveS As Integer
        Dim pos As Integer

        retVal = ExceptionCode.Success

        '/Setup Message Parameters to check
        slaveS = CType(msgTx.GetValue(0), Byte)
        ' Request layout: slave, function, read address at index 2, read count at index 4, then
        ' the write fields.
        addrS = Utilities.C2BytesToInt(msgTx, 2)
        numS = Utilities.C2BytesToInt(msgTx, 4)

        Dim okmsg As Byte() = New Byte(3) {}
        okmsg.SetValue(CByte(slaveS), 0)
        okmsg.SetValue(CByte(ModbusProtocol.FunctionCode.ReadWriteRegisters), 1)
        okmsg.SetValue(CByte(BYTES_PER_REGISTER * numS), 2)

        '/Check that the response is the same except for the CRC
        ok = Utilities.BACompare(msgRx, okmsg, 3)
        ' The reply carries the slave, function code 0x17 and a byte count of 2 * numS, then the
        ' data and CRC. Anything else is treated as a possible exception reply.
        If (msgRx.Length = (BYTES_PER_REGISTER * numS) + MSG_READ_WRITE_REGS_LEN) AndAlso _
                (ok <> False) AndAlso CheckCRC(msgRx) Then

            For pos = 0 To readRegisters.Count - 1
                If readRegisters(pos).address >= addrS And _
                   readRegisters(pos).address < addrS + numS Then

                    ' The register data starts at index 3, 2 bytes per register. Starting at
                    ' &H1600, register &H1602 is read from index 3 + 4 = 7.
                    readRegisters(pos).value = Utilities.C2BytesToInt(msgRx, 3 + _
                                                      ((readRegisters(pos).address - addrS) * BYTES_PER_REGISTER))
                End If
            Next

        Else
            retVal = Me.ExtractException(msgRx, ModbusProtocol.FunctionCode.ReadWriteRegisters)
        End If
        Return retVal
    End Function

    Protected Function FCReadWriteRegisters(ByVal slave As Integer, _
                                      ByRef writeRegisters As List(Of Register), _
                                      ByRef readRegisters As List(Of Register), _
                                      ByRef length As Integer) As Byte()
        '/Note: length = ACTUAL length! (in =bytes!) 
        Dim writeData() As Byte
        Dim writeLen As Integer = 0
        Dim readLen As Integer = 0
        Dim writeAddr As Integer = 0
        Dim readAddr As Integer = 0
        Dim baseMsg() As Byte
        Dim sendCRC() As Byte
        Dim i As Integer
        Dim j As Integer
        For i = 0 To writeRegisters.Count - 1
            If writeAddr = 0 Then
                writeAddr = writeRegisters.Item(i).address
                writeLen += 1
                'Add 2 bytes of data 
                Utilities.BAAdd(writeData, writeRegisters.Item(i).value)
            ElseIf writeRegisters.Item(i).address <> writeAddr + i Then
                Exit For
            Else
                writeLen += 1
                Utilities.BAAdd(writeData, writeRegisters.Item(i).value)
            End If
        Next i

        writeRegisters.RemoveRange(0, writeLen)

        For j = 0 To readRegisters.Count - 1
            If readAddr = 0 Then
                readAddr = readRegisters.Item(j).address
                readLen += 1
            ElseIf readRegisters.Item(j).address <> readAddr + j Then
                Exit For
            Else
                readLen += 1
            End If
        Next j

        readRegisters.RemoveRange(0, readLen)

        ' Expected reply: slave, function, byte count, 2 bytes per read register, CRC. Reading 3
        ' registers gives 5 + 6 = 11 bytes; with no reads it is 5.
        length = MSG_READ_WRITE_REGS_LEN + (BYTES_PER_REGISTER * readLen)

        Utilities.BAAdd(baseMsg, CType(slave, Byte))
        Utilities.BAAdd(baseMsg, CType(ModbusProtocol.FunctionCode.ReadWriteRegisters, Byte))
        Utilities.BAAdd(baseMsg, readAddr)
        Utilities.BAAdd(baseMsg, readLen)
        Utilities.BAAdd(baseMsg, writeAddr)
        Utilities.BAAdd(baseMsg, writeLen)
        ' The byte count is one byte holding 2 bytes per written register.
        Utilities.BAAdd(baseMsg, CType(BYTES_PER_REGISTER * writeLen, Byte))
        Utilities.BAAdd(baseMsg, writeData, 0)

        sendCRC = GenerateCrc(baseMsg)
        Utilities.BAAdd(baseMsg, sendCRC, 0)

        Return baseMsg
    End Function

    Public Overrides Function ReadRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer

        Dim readRegistersList As New RegisterList()

        Return CType(Me.ReadWriteRegisters(slave, readRegistersList, registers), Integer)

    End Function

    Public Function ReadWriteRegisters(ByVal slave As Integer, _
                                       ByVal writeRegisters As RegisterList, _
                                       ByRef readRegisters As RegisterList) As ModbusProtocol.ExceptionCode
        Dim length As Integer = 0
        Dim buf() As Byte
        Dim msgTx As Byte()
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode
        Dim readList As New List(Of Register)(readRegisters)
        Dim writeList As New List(Of Register)(writeRegisters)

        commErr = ErrorCodes.Success
        excErr = ModbusProtocol.ExceptionCode.Success

        'Continue Until all data requests have been fulfilled Or 1+ errors/exception occurred
        Do While ((readList.Count > 0 Or writeList.Count > 0) And commErr = ErrorCodes.Success And excErr = ExceptionCode.Success)
            ' FCReadWriteRegisters removes each consecutive run it encodes from readList and
            ' writeList. That is why copies are used: the caller's lists stay intact, and
            ' readRegisters still holds every register for the responses to fill.
            msgTx = FCReadWriteRegisters(slave, writeList, readList, length)

            commErr = Me.Port.Request(msgTx, buf, length, 0)

            'check data was received
            If (commErr = ErrorCodes.Success) Then
                ' Each response fills only the registers inside its own address window. The loop
                ' stops at the first comms or exception error, and values from earlier runs stay
                ' written.
                excErr = CheckFCReadWriteRegisters(msgTx, buf, readRegisters)
            Else
                excErr = ExceptionCode.UnknownFailure
            End If
        Loop

        Return excErr
    End Function

    Public Overrides Function WriteRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer
        Dim readRegistersList As New RegisterList()

        Return CType(Me.ReadWriteRegisters(slave, registers, readRegistersList), Integer)

    End Function

#End Region ' " FC43 Read/Write Register Functions "
#Region " ReadSpecial Functions "

    Protected Function CheckFCReadSpecial(ByVal msgRx() As Byte, _
                                          ByVal slave As Byte, _
                                          ByVal fileNumber As Integer, _
                                          ByVal subRequests As List(Of ModbusProtocol.ReadSpecialSubRequest)) As ExceptionCode
        Dim retVal As ExceptionCode
        Dim pos As Integer
        Dim subRequestNum As Integer
        Dim byteCount As Integer
        Dim dataBuf() As Byte

        ' A 5-byte exception reply yields its code here. Any other reply that fails the checks
        ' below keeps UnknownFailure.
        retVal = Me.ExtractException(msgRx, ModbusProtocol.FunctionCode.ReadSpecial)

        '//check to see if this is an exception response
        If (msgRx.Length > FC_READ_FILE_MSG_MIN_LEN) Then 'not exception response
            If (CByte(msgRx.GetValue(0)) = slave) Then
                If (CByte(msgRx.GetValue(1)) = ModbusProtocol.FunctionCode.ReadSpecial) Then
                    '//make sure that the Byte count agrees with the actual number of bytes
                    byteCount = CByte(msgRx.GetValue(4))


                    If (byteCount >= FC_READ_FILE_MSG_MIN_COUNT) Then
                        pos = 5
                        For Each subR As ModbusProtocol.ReadSpecialSubRequest In subRequests

                            ' Record numbers come back high byte first and must match the requests
                            ' in order. The first mismatch returns IllegalDataValue.
                            If CType(subR.Record, Integer) <> (CByte(msgRx.GetValue(pos)) * 256I) + _
                                           CByte(msgRx.GetValue(pos + 1)) Then
                                Return ModbusProtocol.ExceptionCode.IllegalDataValue
                            End If

                            byteCount -= (CByte(msgRx.GetValue(pos + 2)) + 3I)
                            pos += (CByte(msgRx.GetValue(pos + 2)) + 3I)

                        Next

                        If (byteCount = 0) Then
                            If (CheckCRC(msgRx)) Then
                                retVal = ModbusProtocol.ExceptionCode.Success
                            End If
                        End If
                    End If
                End If
            End If
        End If


        '//Got a good reading, put data into the requests
        If retVal = ModbusProtocol.ExceptionCode.Success Then

            pos = 5
            For i As Integer = 0 To subRequests.Count - 1
                Dim numtoRead As Integer = CByte(msgRx.GetValue(pos + 2))
                Dim dataBuffer(numtoRead - 1) As Byte
                Array.ConstrainedCopy(msgRx, pos + 3, dataBuffer, 0, numtoRead)
                ' ReadSpecialSubRequest is a class, so this fills the caller's own request
                ' objects.
                subRequests(i).Data = dataBuffer
                pos += (subRequests(i).Data.Length + 3)

            Next

        End If

        Return retVal


    End Function

    Protected Function FCReadSpecial(ByVal slave As Byte, _
                                     ByVal fileNumber As Integer, _
                                     ByVal subRequests As List(Of ModbusProtocol.ReadSpecialSubRequest)) As Byte()
        Dim bytesToSend As Integer
        Dim msg() As Byte
        Dim crc() As Byte

        '/Start to build the Request
        Utilities.BAAdd(msg, slave)
        Utilities.BAAdd(msg, CType(ModbusProtocol.FunctionCode.ReadSpecial, Byte))
        Utilities.BAAdd(msg, fileNumber)

        '/Calculate the bytes to send for the How many bytes to this FC field
        '/We have 3 bytes per request (dont need any frame)
        bytesToSend = 3 * subRequests.Count

        '/Set the how many bytes to read
        Utilities.BAAdd(msg, CType(bytesToSend, Byte))

        '/Add the record number and count of each request
        For i As Integer = 0 To subRequests.Count - 1

            Utilities.BAAdd(msg, CType(subRequests(i).Record, Integer))
            Utilities.BAAdd(msg, CType(subRequests(i).Count, Byte))

        Next

        '/Generate CRC from BaseMsg, send with CRC
        crc = GenerateCrc(msg)
        Utilities.BAAdd(msg, crc, 0)


        Return msg

    End Function
    ''' <summary>
    ''' Reads the requested records from a special file.
    ''' </summary>
    Public Function ReadSpecial(ByVal slave As Byte, _
                               ByVal fileNumber As ModbusProtocol.SpecialFile, _
                               ByRef subRequests As List(Of ModbusProtocol.ReadSpecialSubRequest)) As ModbusProtocol.ExceptionCode

        Dim respBytes As Integer
        Dim buf() As Byte
        Dim msgTx As Byte()
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode
        excErr = ExceptionCode.UnknownFailure
        msgTx = FCReadSpecial(slave, fileNumber, subRequests)

        Select Case fileNumber
            Case ModbusProtocol.SpecialFile.SerialNumber
                For Each request As ModbusProtocol.ReadSpecialSubRequest In subRequests
                    ' The fixed serial-number length applies only when every request is for record
                    ' 0. Any other record skips straight to sending with an expected length of 0.
                    If request.Record <> ModbusProtocol.RecordNumber.SerialNumber Then
                        respBytes = 0
                        GoTo fileTypeCheck
                    End If
                Next
                respBytes = FILE_SER_NUM_RESP_LEN
            Case ModbusProtocol.SpecialFile.Debugging
                ' Debugging and the unlisted files pass -1 or 0 as the expected length instead of
                ' a fixed size.
                respBytes = -1
            Case ModbusProtocol.SpecialFile.ChargeEventQueue
                respBytes = MAX_MESSAGE_LENGTH
            Case ModbusProtocol.SpecialFile.SystemEventQueue
                respBytes = FILE_USER_DATA_RESP_LEN
            Case ModbusProtocol.SpecialFile.ProgramEventQueue
                respBytes = FILE_USER_DATA_RESP_LEN + 3
            Case Else
                respBytes = 0
        End Select

        '/Send the msg through the 8-bit character set
fileTypeCheck:
        commErr = Me.Port.Request(msgTx, buf, respBytes, 0)

        '/Error checking in the Request-Reponse 
        If (commErr = ErrorCodes.Success) Then
            excErr = CheckFCReadSpecial(buf, slave, fileNumber, subRequests)
        End If

        Return excErr
    End Function

    Public Function ReadAlgorithm(ByVal slave As Integer, ByVal packet As Integer, ByVal slot As Integer, _
                                  ByRef data As Byte(), _
                                  ByVal length As Integer) As ExceptionCode

        Throw New Exception("ReadAlgorithm() not implemented.")
    End Function
#End Region

#Region "Read Calib Data"
    Public Function ReadCalibration(ByVal slaveAddress As Integer, ByRef readData As Byte()) As Integer
        Dim i As Integer
        Dim errNo As Integer
        Dim packetBuf() As Byte

        ' Cleared first, because BAAdd appends. Packets 0 and 1 of 64 bytes give 128 bytes. After
        ' an error in packet 1, readData still holds packet 0.
        readData = Nothing

        For i = 0 To 1
            errNo = Me.ReadCalibPacket(slaveAddress, i, packetBuf, FACTORY_DATA_PACKET_SIZE)

            If errNo <> 0 Then
                Return errNo
            End If

            Utilities.BAAdd(readData, packetBuf, 0)
        Next

        Return 0

    End Function

    Public Function ReadCalibPacket(ByVal slaveAddress As Integer, ByVal packetNumber As Integer, ByRef readData As Byte(), ByVal dataLength As Integer) As Integer
        Dim readDataBuf() As Byte
        Dim reqMsg() As Byte
        Dim crc() As Byte
        Dim errCode As Integer

        'Check validity of parameters passed in
        If (slaveAddress < 0) Or (slaveAddress > ModbusProtocol.MB_ADDRESS_MAX) Or _
        (dataLength < 0) Or (dataLength > ModbusProtocol.FACTORY_DATA_SIZE) Or _
        (packetNumber < 0) Or (packetNumber > ModbusProtocol.MB_ADDRESS_MAX) Then 'bad params

            ' -1 covers both bad parameters and a failed request, so any nonzero result means no
            ' data.
            Return -1
        End If

        'Create request 
        Utilities.BAAdd(reqMsg, CType(slaveAddress, Byte))
        Utilities.BAAdd(reqMsg, Me.FC0x44(packetNumber, dataLength), 0)
        crc = GenerateCrc(reqMsg)
        Utilities.BAAdd(reqMsg, crc, 0)

        'Send request 
        If (Me.Port.Request(reqMsg, readDataBuf, FC0x44_MSG_LEN + dataLength, 0) <> ErrorCodes.Success) Then
            Return -1
        End If

        'Check request 
        If (Not Me.checkFC0x44(readDataBuf, slaveAddress, packetNumber, dataLength)) Then
            ' A device exception code (1–4) is returned as is; a reply that is neither valid nor
            ' an exception becomes -1.
            errCode = Me.IsException(readDataBuf, ModbusProtocol.FunctionCode.ReadFactoryData)
            If (errCode <> 0) Then
                Return errCode
            Else
                Return -1
            End If
        End If

        Array.Resize(readData, dataLength)
        ' The data starts after the 4 echoed header bytes.
        Array.ConstrainedCopy(readDataBuf, 4, readData, 0, dataLength)
        Return 0

    End Function

    Private Function checkFC0x44(ByRef Message() As Byte, ByVal slaveAddress As Integer, ByVal packetNumber As Integer, ByVal dataLength As Integer) As Boolean
        Return (Message.Length = (FC0x44_MSG_LEN + dataLength)) AndAlso _
           (CByte(Message.GetValue(0)) = slaveAddress) AndAlso _
           (CByte(Message.GetValue(1)) = ModbusProtocol.FunctionCode.ReadFactoryData) AndAlso _
           (CByte(Message.GetValue(2)) = packetNumber) AndAlso _
           (CByte(Message.GetValue(3)) = dataLength) AndAlso _
           CheckCRC(Message)
    End Function


    Private Function FC0x44(ByVal packetNumber As Integer, ByVal dataLength As Integer) As Byte()
        Dim retArray() As Byte

        'msg[0] := function code = $44 
        'msg[1] := packet number 
        'msg[2] := length 
        Utilities.BAAdd(retArray, CByte(ModbusProtocol.FunctionCode.ReadFactoryData))
        ' The mask keeps the packet number to one byte. The length is capped at FACTORY_DATA_SIZE
        ' below.
        Utilities.BAAdd(retArray, CByte(packetNumber And (ModbusProtocol.MB_ADDRESS_MAX)))
        If (dataLength > ModbusProtocol.FACTORY_DATA_SIZE) Then
            Utilities.BAAdd(retArray, CByte(ModbusProtocol.FACTORY_DATA_SIZE))
        Else
            Utilities.BAAdd(retArray, CByte(dataLength))
        End If

        Return retArray
        '// See ReadCalibPacket for slave and crc fields. 
    End Function

#End Region ' "ReadCalibPacket"
#Region "Write Calib Data"
    Public Function WriteSpecial(ByVal slave As Byte, _
                                   ByVal fileNumber As ModbusProtocol.SpecialFile, _
                                   ByRef subRequests As List(Of ModbusProtocol.WriteSpecialSubRequest)) As ModbusProtocol.ExceptionCode

        Dim respBytes As Integer
        Dim buf() As Byte
        Dim msgTx As Byte()
        Dim crc() As Byte
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode
        Dim retVal As Integer
        Dim addamt As Integer

        'Begin WriteSpecial Function
        excErr = ExceptionCode.UnknownFailure

        '/Build Modbus Msg
        Utilities.BAAdd(msgTx, slave)
        'Adds the array of write special commands
        Utilities.BAAdd(msgTx, Me.FC0x47(fileNumber, subRequests), 0)
        crc = GenerateCrc(msgTx)
        Utilities.BAAdd(msgTx, crc, 0)

        respBytes = 0

        'Long response bytes scheme Not used for write commands

        Select Case fileNumber
            Case ModbusProtocol.SpecialFile.ChargeEventQueue, _
                 ModbusProtocol.SpecialFile.SystemEventQueue

                ' The reply is 7 bytes plus 3 per sub-request, for example 13 for two. Other files
                ' pass 0.
                respBytes = (subRequests.Count * 3) + 7

        End Select

        '//Send the msg through the 8-bit character set
        commErr = Me.Port.Request(msgTx, buf, respBytes, 0)

        '//Error checking in the Request-Reponse 
        If (commErr = ErrorCodes.Success) Then

            If (Not Me.checkFC0x47(buf, slave, fileNumber, subRequests)) Then
                retVal = Me.IsException(buf, &H47)

                Dim retExcept As ModbusProtocol.ExceptionCode = ModbusProtocol.ExceptionCode.UnknownFailure

                Try
                    retExcept = CType(retVal, ModbusProtocol.ExceptionCode)
                Catch ex As Exception
                    Trace.WriteLine(ex.Message)
                End Try

                Return retExcept

            End If
        Else
            Return excErr
        End If
        '/Exits the function when complete
        Return ModbusProtocol.ExceptionCode.Success
    End Function
    ''' <summary>
    ''' The reply is accepted on length, slave address and CRC.
    ''' </summary>
    Private Function checkFC0x47(ByRef Message() As Byte, ByVal slaveAddress As Integer, ByVal fileNo As Integer, ByRef subRequests As List(Of ModbusProtocol.WriteSpecialSubRequest)) As Boolean
        If (Message.Length > ModbusProtocol.FC0x47_MSG_MIN_LEN) AndAlso _
           (CByte(Message.GetValue(0)) = slaveAddress) Then
            If (CByte(Message.GetValue(1)) = &H47) Then
                'this is a write special response
                Dim byteCount As Integer
                byteCount = CByte(Message.GetValue(4))
            End If

            Return CheckCRC(Message)
        Else
            Return False
        End If


    End Function

    Private Function FC0x47(ByVal fileNo As Integer, _
                          ByRef subRequests As List(Of ModbusProtocol.WriteSpecialSubRequest)) As Byte()

        Dim msg() As Byte
        Dim bytesToSend As Integer = 0

        bytesToSend = 0

        'set up the header.
        'msg[0] := function code = $47
        'msg[1] := file no 
        'msg[2] := Record Number
        'msg[3] :=  No.Bytes
        'msg[n] := data
        Utilities.BAAdd(msg, CType(&H47, Byte))
        Utilities.BAAdd(msg, fileNo)
        Utilities.BAAdd(msg, CType(0, Byte))
        For Each specialSubRequest As ModbusProtocol.WriteSpecialSubRequest In subRequests
            ' Get Record & add to the string 
            ' Get Data Length and Data to add to the string 
            ' Add the Subrequest to the main string 
            Utilities.BAAdd(msg, specialSubRequest.Record)
            Utilities.BAAdd(msg, CType(specialSubRequest.dataLen, Byte))
            Utilities.BAAdd(msg, specialSubRequest.Data, 0)
            ' Each sub-request adds a 2-byte record, a 1-byte length and its data. Records of 4
            ' and 6 bytes give 7 + 9 = 16.
            bytesToSend += (specialSubRequest.dataLen + 3)
        Next

        ' Patches the zero placeholder added after the file number with the total sub-request
        ' length. Index 3 must remain that placeholder's position.
        msg.SetValue(CType(bytesToSend, Byte), 3)

        Return msg

    End Function
    ''' <summary>
    ''' Returns 0 when the message is not an exception reply. That is the same value as success, so
    ''' callers map 0 to their own failure value.
    ''' </summary>
    Public Function IsException(ByRef Message() As Byte, ByVal funCode As Integer) As Integer
        Dim errCode As Integer = 0
        If (Message.Length = ModbusProtocol.EXCEPTION_RESPONSE_LENGTH) Then
            If (CheckCRC(Message) AndAlso CByte(Message.GetValue(1)) = (funCode + &H80I)) Then
                errCode = CByte(Message.GetValue(2))
            End If
        End If

        Return errCode
    End Function

#End Region ' "Write Calib Data"
#Region " Factory Data Functions "

    Public Function ReadFactoryData(ByVal slave As Integer, ByRef data As Byte()) As ModbusProtocol.ExceptionCode
        Dim n As Integer
        Dim res As ModbusProtocol.ExceptionCode
        Dim buf() As Byte

        res = ModbusProtocol.ExceptionCode.UnknownFailure

        log.WriteLine("Read Factory Data call")
        For n = 0 To FACTORY_DATA_MAX_PACKET

            res = Me.ReadFactoryDataPacket(slave, n, buf, FACTORY_DATA_PACKET_SIZE)

            If res <> ModbusProtocol.ExceptionCode.Success Then
                Exit For
            End If

            ' data is appended to, not reset, so callers should pass Nothing to get exactly the
            ' 128 bytes. The first failing packet stops the loop and returns its code.
            Utilities.BAAdd(data, buf, 0)

        Next

        Return res

    End Function

    Protected Function ReadFactoryDataPacket(ByVal slave As Integer, ByVal packet As Integer, ByRef data As Byte(), ByVal length As Integer) As ModbusProtocol.ExceptionCode
        Dim buf() As Byte
        Dim msgTx() As Byte
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode

        excErr = ExceptionCode.UnknownFailure
        If slave < ModbusProtocol.MB_ADDRESS_MIN Or _
               slave > ModbusProtocol.MB_ADDRESS_MAX Or _
               packet < 0 Or _
               packet > ModbusProtocol.MB_ADDRESS_MAX Or _
               length < 0 Or _
               length > ModbusProtocol.FACTORY_DATA_SIZE Then

            ' slave and packet are limited to one byte (0..&HFF) and length to 0..128.
            Return ModbusProtocol.ExceptionCode.BadParameter

        End If

        '/Build Modbus Msg
        Utilities.BAAdd(msgTx, CType(slave, Byte))
        Utilities.BAAdd(msgTx, CType(ModbusProtocol.FunctionCode.ReadFactoryData, Byte))
        Utilities.BAAdd(msgTx, CType(packet, Byte))
        Utilities.BAAdd(msgTx, CType(length, Byte))
        Dim calcCRC() As Byte = GenerateCrc(msgTx)
        Utilities.BAAdd(msgTx, calcCRC, 0)

        '//Send the msg through the 8-bit character set
        commErr = Me.Port.Request(msgTx, buf, FACTORY_DATA_MSG_LEN + length, 1)

        If (commErr = ErrorCodes.Success) Then

            excErr = CheckFCReadFactoryData(msgTx, buf, length)

            ' A length of 0 is reported as IllegalDataValue even when the reply checks out. data
            ' is reallocated only on success.
            If ((excErr = ExceptionCode.Success) AndAlso (length > 0)) Then

                ReDim data(length - 1)
                Array.ConstrainedCopy(buf, 4, data, 0, length)

            Else
                excErr = ExceptionCode.IllegalDataValue
            End If

        End If

        Return excErr
    End Function

    Public Function WriteFactoryData(ByVal slave As Integer, ByVal data As Byte()) As ModbusProtocol.ExceptionCode

        Dim n As Integer
        Dim res As ModbusProtocol.ExceptionCode
        Dim buf() As Byte

        res = ModbusProtocol.ExceptionCode.UnknownFailure

        ' Exactly 128 bytes, sent as packets 0 and 1.
        If data.Length <> ModbusProtocol.FACTORY_DATA_SIZE Then
            Return ModbusProtocol.ExceptionCode.BadParameter
        End If

        For n = 0 To FACTORY_DATA_MAX_PACKET

            'disable write protection

            Dim reglist As New RegisterList
            ' The calibration protection register is written before every packet, not once. A
            ' failure here stops before that packet is sent.
            reglist.Add(ModbusProtocol.REG_CAL_PROT, ModbusProtocol.PWD_CALIB)
            res = CType(Me.WriteRegisters(slave, reglist), ModbusProtocol.ExceptionCode)
            If res <> ModbusProtocol.ExceptionCode.Success Then
                Trace.WriteLine("Failed to write Protection Register for Calibration data")
                Exit For
            End If

            'And now write the packet.
            ReDim buf(FACTORY_DATA_PACKET_SIZE - 1)
            ' Packet n covers bytes n * 64 to n * 64 + 63, so packet 1 takes bytes 64–127.
            Array.ConstrainedCopy(data, (n * FACTORY_DATA_PACKET_SIZE), buf, 0, FACTORY_DATA_PACKET_SIZE)

            res = Me.WriteFactoryDataPacket(slave, n, buf)

            If res <> ModbusProtocol.ExceptionCode.Success Then
                Trace.WriteLine("Failed to Write Factory Data Packet #" & n.ToString)
                Exit For
            End If

        Next

        Return res

    End Function

    Protected Function WriteFactoryDataPacket(ByVal slave As Integer, ByVal packet As Integer, ByVal data As Byte()) As ModbusProtocol.ExceptionCode
        Dim buf() As Byte
        Dim msgTx() As Byte
        Dim commErr As ErrorCodes
        Dim excErr As ExceptionCode

        excErr = ExceptionCode.UnknownFailure
        If (slave < ModbusProtocol.MB_ADDRESS_MIN) Or _
               (slave > ModbusProtocol.MB_ADDRESS_MAX) Or _
               (packet < 0) Or _
               (packet > ModbusProtocol.MB_ADDRESS_MAX) Or _
               (data.Length < 0) Or _
               (data.Length > ModbusProtocol.FACTORY_DATA_SIZE) Then
            Return ExceptionCode.BadParameter 'error here. 
        End If

        '/Build Modbus Msg
        Utilities.BAAdd(msgTx, CType(slave, Byte))
        Utilities.BAAdd(msgTx, CType(ModbusProtocol.FunctionCode.WriteFactoryData, Byte))
        Utilities.BAAdd(msgTx, CType(packet, Byte))
        Utilities.BAAdd(msgTx, CType(data.Length, Byte))
        Utilities.BAAdd(msgTx, data, 0)
        Dim calcCRC() As Byte = GenerateCrc(msgTx)
        Utilities.BAAdd(msgTx, calcCRC, 0)

        ' The reply is a fixed 6 bytes: slave, function, packet, length and CRC, with no data.
        commErr = Me.Port.Request(msgTx, buf, FACTORY_DATA_MSG_LEN, 0)

        'If Error Check in the Request-Reponse
        If (commErr = ErrorCodes.Success) Then excErr = CheckFCWriteFactoryData(msgTx, buf, data.Length)

        Return excErr
    End Function

    Protected Function CheckFCReadFactoryData(ByVal msgTx() As Byte, ByVal msgRx() As Byte, ByVal length As Integer) As ModbusProtocol.ExceptionCode
        Try
            Dim ok As Boolean
            ' Both copies cover the request minus its two CRC bytes (slave, function, packet,
            ' length), so the reply must echo that header exactly.
            Dim msgTxTemp(msgTx.Length - 2) As Byte
            Dim msgRxTemp(msgTx.Length - 2) As Byte
            Array.ConstrainedCopy(msgRx, 0, msgRxTemp, 0, msgTx.Length - 2)
            Array.ConstrainedCopy(msgTx, 0, msgTxTemp, 0, msgTx.Length - 2)
            '//Check that it is the same except for the CRC
            ok = Utilities.BACompare(msgRxTemp, msgTxTemp, 0)
            ' The reply is the request header, then length data bytes, then the CRC. That gives 6
            ' + length bytes, for example 70 when reading 64.
            If (msgRx.Length = msgTx.Length + length) Then
                If ok AndAlso CheckCRC(msgRx) Then Return ExceptionCode.Success
            End If

            '//Abnormal execution - set comms result to Good+Failed(Exception Code)
        Catch ex As Exception
            ' A reply shorter than the request header makes the copy throw; it then falls through
            ' to the exception-reply check.
            Trace.WriteLine("Failed on CheckFCReadFactoryData call")
            Trace.WriteLine(ex.Message)
        End Try

        Return ExtractException(msgRx, FunctionCode.ReadFactoryData)
    End Function

    Protected Function CheckFCWriteFactoryData(ByVal msgTx() As Byte, ByVal msgRx() As Byte, ByVal length As Integer) As ModbusProtocol.ExceptionCode
        ' The arguments are passed in swapped order so the fixed 6-byte reply plays the short
        ' side. The write request is the reply's 4 header bytes plus the data plus the CRC. So the
        ' request length is 6 + length, for example 70 for a 64-byte packet.
        Return CheckFCReadFactoryData(msgRx, msgTx, length)
    End Function

#End Region ' "Factory Data Functions "
#Region " CRC Functions "
    '/// Description: CRC values are computed using the same polynomial for 
    '/// all addresses as per Modbus spec, Section 6.2.
    '/// Note that this code ripped from "Modbus Applications Handbook"
    '/// pg. 6-11, Rev. B.
    Public Shared Function GenerateCrc(ByVal message() As Byte) As Byte()
        Dim thisCRC(CRC_LEN - 1) As Byte

        ' Both halves start at &HFF, so the CRC register starts at &HFFFF, the Modbus seed.
        thisCRC.SetValue(CByte(&HFF), 0)
        thisCRC.SetValue(CByte(&HFF), 1)

        Return GenerateRunningCrc(message, thisCRC)

    End Function

    Public Shared Function GenerateRunningCrc(ByVal message() As Byte, ByVal RunningCRC() As Byte) As Byte()
        '// Returns recomputed CRC value given CRC value arrives at 
        '// nSlaveAddr. Doesn't check values are in bounds. 
        '// Indexing algorithm from pg. 6-11 with mod, logical ops. 
        '// changed to C.

        ' nCRCHi and nCRCLo are within one-byte range, initialized
        Dim nCRCHi As Byte = CType(RunningCRC.GetValue(1), Byte)
        ' RunningCRC is read as element 0 = low and element 1 = high, the same order this function
        ' returns. Passing a previous result back in continues the same CRC over the next chunk.
        Dim nCRCLo As Byte = CType(RunningCRC.GetValue(0), Byte)
        Dim nIndex As Integer
        Dim i As Integer

        For i = 0 To message.Length - 1
            'calculate the CRC
            nIndex = CInt(nCRCLo Xor CType(message.GetValue(i), Byte))
            ' The Hi table yields the new low byte and the Lo table becomes the new high byte.
            ' Swapping the tables or the two assignments changes every CRC.
            nCRCLo = CType(nCRCHi Xor mbl_tCRCHi(nIndex), Byte)
            nCRCHi = mbl_tCRCLo(nIndex)
        Next

        ' put into two-byte array and return
        Dim returnVal(1) As Byte
        ' Low byte first, so appending the result directly to a message gives the wire order that
        ' CheckCRC expects.
        returnVal.SetValue(nCRCLo, 0)
        returnVal.SetValue(nCRCHi, 1)

        Return returnVal
    End Function
    Public Shared Function CheckCRC(ByVal message() As Byte) As Boolean
        Dim retVal As Boolean = False

        If (message.Length >= MIN_MESSAGE_LEN) Then
            ' Running the CRC over a frame that still has its own CRC appended, low byte first,
            ' leaves a remainder of zero. An intact message therefore gives two zero bytes, and no
            ' separate compare against the trailing bytes is needed. Anything shorter than
            ' MIN_MESSAGE_LEN returns False without computing.
            Dim calcedCRC() As Byte = GenerateCrc(message)

            '//if CRC is equal then return true.
            If (CByte(calcedCRC.GetValue(0)) = 0) AndAlso (CByte(calcedCRC.GetValue(1)) = 0) Then
                retVal = True
            End If
        End If

        Return retVal
    End Function
#End Region ' CRC Functions
#Region " WriteRegister Struct Subject to be deleted"

    Public Structure WriteSpecialSubRequest
        Friend recNum As Integer
        Friend dataLen As Integer
        Friend dataPriv As Byte()

        Public Property Record As Integer
            Get
                Return recNum
            End Get
            Set(ByVal value As Integer)
                ' Only the low 16 bits are kept, so &H12345 is stored as &H2345.
                recNum = value And MAX
            End Set
        End Property

        Public Property Data As Byte()
            Get
                Return dataPriv

            End Get
            Set(ByVal value As Byte())
                dataPriv = value
                ' Data must not be set to Nothing, because the length is read from it.
                dataLen = dataPriv.Length
            End Set
        End Property

        ReadOnly Property DataLength As Integer
            Get
                Return dataLen
            End Get
        End Property

    End Structure

    Public Structure WriteSpecialSubResponse
        Friend recNum As Integer
        Public DataLength As Integer

        Public Property Record As Integer
            Get
                Return recNum
            End Get
            Set(ByVal value As Integer)
                recNum = value And MAX
            End Set
        End Property
    End Structure

#End Region 'Subject to be deleted
#Region " ReadRegister Struct Subject to be deleted"

    ''' <summary>
    ''' A class, unlike the structures here, so data filled in by CheckFCReadSpecial reaches the
    ''' caller's objects.
    ''' </summary>
    Public Class ReadSpecialSubRequest
        Public Record As RecordNumber
        Public Count As Byte
        Public Data As Byte()


    End Class

    Public Structure ReadSpecialSubRequest2
        Friend recNum As Integer
        Friend countPriv As Integer

        Public Property Record As Integer
            Get
                Return recNum
            End Get
            Set(ByVal value As Integer)
                recNum = value And MAX
            End Set
        End Property

        Public Property Count As Integer
            Get
                Return countPriv
            End Get
            Set(ByVal value As Integer)
                ' Masked to one byte, so 300 is stored as 44. It is sent as a single byte.
                countPriv = value And MB_ADDRESS_MAX
            End Set
        End Property
    End Structure

    Public Structure ReadSpecialSubResponse
        Friend recNum As Integer
        Friend dataLen As Integer
        Friend dataPriv As Byte()

        Public Property Record As Integer
            Get
                Return recNum
            End Get
            Set(ByVal value As Integer)
                recNum = value And MAX
            End Set
        End Property

        Public Property Data As Byte()
            Get
                Return dataPriv

            End Get
            Set(ByVal value As Byte())
                dataPriv = value
                dataLen = dataPriv.Length
            End Set
        End Property

        ReadOnly Property DataLength As Integer
            Get
                Return dataLen
            End Get
        End Property

    End Structure

#End Region 'Subject to be deleted
End Class 'ModbusProtocol
End Namespace

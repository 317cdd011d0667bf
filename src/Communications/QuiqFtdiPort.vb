Imports System.Runtime.InteropServices 'Namespace required for DllImport
Namespace Communications
    ''' <summary>
    ''' Serial port over the FTDI D2XX driver. Devices are listed by matching QUIQ_FTDI_ID and named
    ''' QUIQ_FTDI_COM plus a name read from the EEPROM user area. Configure stores the settings and
    ''' reopens the device.
    ''' </summary>
    Public Class QuiqFtdiPort
        Inherits AbstractPort

#Region " Dll Import Functions "

        'List total no. of FTDI devices connected.
        ' All D2XX functions return type is FT_STATUS - a 32 bit enumerated type.
        ' [In FTD2XX.h, all of the D2XX API functions are declared to return a FT_STATUS type.]
        ' [FT_STATUS is type UNSIGNED INT (equivalent to vb uinteger)?: VB.net has no equivalent data type.]
        ' Enumerated type constants are listed in the order by which they are assigned, from 0 (FT_OK)

        ' ------------------ Enumerated Types for use in VB.net ------------------

        ' Note: when retrieving or setting parameter values such as baud rates or word lengths, use the 
        ' numeric value because these constants have different values from the numbers themselves.

        ' ------------------
        'Direct Call Functions
        ' ------------------

        'Lists  number  of devices connected to USB. Number in lngNumberOfDevices.
        Protected Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" _
          (ByRef lngNumberOfDevices As Integer, _
           <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvArg2 As String, _
           ByVal lngFlags As Integer) _
         As Integer

        'Returns the device name in lpszDeviceString for a device
        Protected Declare Function FT_GetDeviceString Lib "FTD2XX.DLL" Alias "FT_ListDevices" _
          (ByVal lngDeviceIndex As Integer, _
           <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDeviceString As String, _
           ByVal lngFlags As Integer) _
         As Integer

        'Returns device information, given the device index.
        Protected Declare Function FT_GetDeviceInfo Lib "FTD2XX.DLL" Alias "FT_GetDeviceInfo" ( _
          ByVal lngHandle As Integer, _
          ByRef lngFT_Type As Integer, _
          ByRef lngID As Integer, _
          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucSerialNumber As String, _
          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucDescription As String, _
          ByRef pvDummy As Byte) _
        As Integer

        'Builds an internal device information list and returns the number of devices connected to the system. 
        Protected Declare Function FT_CreateDeviceInfoList Lib "FTD2XX.DLL" Alias "FT_CreateDeviceInfoList" ( _
          ByRef lpdwNumDevs As Integer) _
        As Integer

        'Get an entry from the internal device information list at the specified index. [Must be in range 0...Count-1]
        'The device information list is updated. Will   return device information, and the device handle of an open device.
        Protected Declare Function FT_GetDeviceInfoDetail Lib "FTD2XX.DLL" Alias "FT_GetDeviceInfoDetail" ( _
        ByVal dwIndex As Integer, _
         ByRef lpdwFlags As Integer, _
         ByRef lpdwType As Integer, _
        ByRef lpdwID As Integer, _
        ByRef lpdwLocId As Integer, _
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pcSerialNumber As String, _
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pcDescription As String, _
        ByRef ftHandle As Integer) As Integer

        'Opens specified device (by device number) and returns a handle that will be used for all subsequent accesses.
        'If zero is returned, no device with the specified number exists.
        Protected Declare Function FT_OpenByIndex Lib "FTD2XX.DLL" Alias "FT_Open" ( _
          ByVal intDeviceNumber As Integer, _
          ByRef lngHandle As Integer) _
        As Integer

        'Opens specific device (by serial number) and returns a handle that will be used for all subsequent accesses. A handle of zero means no device with the specified serial number exists.
        Protected Declare Function FT_OpenBySerialNumber Lib "FTD2XX.DLL" Alias "FT_OpenEx" ( _
          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef SerialNumber As String, _
          ByVal lngFlags As Integer, _
          ByRef lngHandle As Integer) _
        As Integer

        'Open a specific device (by description) and returns a handle that will be used for all subsequent accesses. A handle of zero means no device with the specified description exists.
        Protected Declare Function FT_OpenByDescription Lib "FTD2XX.DLL" Alias "FT_OpenEx" ( _
          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Description As String, _
          ByVal lngFlags As Integer, _
          ByRef lngHandle As Integer) _
        As Integer

        'Closes open device.
        Protected Declare Function FT_Close Lib "FTD2XX.DLL" Alias "FT_Close" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Overload FT_Read to accept both Byte and String arguments
        'Read takes the number of bytes specified in lngBufferSize from the input queue of the device and stores that data in the buffer. 
        'Different declaration required for byte and string array variables.
        Protected Declare Function FT_Read_String Lib "FTD2XX.DLL" Alias "FT_Read" ( _
          ByVal lngHandle As Integer, _
          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpvBuffer As String, _
          ByVal lngBufferSize As Integer, _
          ByRef lngBytesReturned As Integer) _
        As Integer

        'Write takes the number of bytes specified in lngBufferSize from the buffer and writes that data to the output queue of the device.
        Protected Declare Function FT_Write_String Lib "FTD2XX.DLL" Alias "FT_Write" (
           ByVal lngHandle As Integer,
           <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpvBuffer As String,
           ByVal lngBufferSize As Integer,
           ByRef lngBytesWritten As Integer) _
        As Integer

        ''' <summary>
        ''' Pass the first array element by reference. The driver fills consecutive bytes from
        ''' there, so the array must hold at least lngBufferSize bytes.
        ''' </summary>
        Protected Declare Function FT_Read_Bytes Lib "FTD2XX.DLL" Alias "FT_Read" (
           ByVal lngHandle As Integer,
           ByRef lpvBuffer As Byte,
           ByVal lngBufferSize As Integer,
           ByRef lngBytesReturned As Integer) _
        As Integer

        'Write takes the number of bytes specified in lngBufferSize from the buffer and writes that data to the output queue of the device.
        Protected Declare Function FT_Write_Bytes Lib "FTD2XX.DLL" Alias "FT_Write" (
           ByVal lngHandle As Integer,
           ByRef lpvBuffer As Byte,
           ByVal lngBufferSize As Integer,
           ByRef lngBytesWritten As Integer) _
        As Integer

        'Sets the device baud rate. 
        Protected Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" Alias "FT_SetBaudRate" ( _
          ByVal lngHandle As Integer, _
          ByVal lngBaudRate As Integer) _
        As Integer

        'FT_SetDivisor -  For USB - no effect.
        Protected Declare Function FT_SetDivisor Lib "FTD2XX.DLL" Alias "FT_SetDivisor" ( _
          ByVal lngHandle As Integer, _
          ByVal intDivisor As Integer) _
        As Integer

        'Set the data characteristics of the device.
        ' VB.Net has no equivalent type to the 'unsigned char' of VSBasic so use the more easily distinguished constant value.
        Protected Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" Alias "FT_SetDataCharacteristics" ( _
          ByVal lngHandle As Integer, _
          ByVal byWordLength As Byte, _
          ByVal byStopBits As Byte, _
          ByVal byParity As Byte) _
        As Integer
        'Sets flow control for device. Can disable, enable RTS/CTS or enable DTR/DSR. Also enable XON/XOFF flow control; in this case, you must supply an XOnCh character and XOffCh character.
        ' The XON character is sent to signal that the receive buffer can accept more data and the XOFF character is sent to signal that the receive buffer is getting full.
        Protected Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" Alias "FT_SetFlowControl" ( _
          ByVal lngHandle As Integer, _
          ByVal intFlowControl As Integer, _
          ByVal byXonChar As Byte, _
          ByVal byXoffChar As Byte) _
        As Integer

        'Reset the  device.
        Protected Declare Function FT_ResetDevice Lib "FTD2XX.DLL" Alias "FT_ResetDevice" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Following commands will work for any type of D2XX drivers and devices. 
        'Sets the Data Terminal Ready (DTR) line to high.
        Protected Declare Function FT_SetDtr Lib "FTD2XX.DLL" Alias "FT_SetDtr" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Clears the Data Terminal Ready (DTR) line to low.
        Protected Declare Function FT_ClrDtr Lib "FTD2XX.DLL" Alias "FT_ClrDtr" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Sets the Request To Send (RTS) line to high.
        Protected Declare Function FT_SetRts Lib "FTD2XX.DLL" Alias "FT_SetRts" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Clears the Request To Send (RTS) line to low.
        Protected Declare Function FT_ClrRts Lib "FTD2XX.DLL" Alias "FT_ClrRts" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Gets the device modemstatus - which is the current state of the four control input lines - CTS, DSR, DCD and RI.
        ' Use Bit Mask constants  to test for status of the four control lines.
        Protected Declare Function FT_GetModemStatus Lib "FTD2XX.DLL" Alias "FT_GetModemStatus" ( _
          ByVal lngHandle As Integer, _
          ByRef lngModemStatus As Integer) _
        As Integer

        'Set the 'event' and 'error' characters. After enabling event and/or error character, all remaining hidden data is replaced with that byte.
        Protected Declare Function FT_SetChars Lib "FTD2XX.DLL" Alias "FT_SetChars" ( _
          ByVal lngHandle As Integer, _
          ByVal byEventChar As Byte, _
          ByVal byEventCharEnabled As Byte, _
          ByVal byErrorChar As Byte, _
          ByVal byErrorCharEnabled As Byte) _
        As Integer
        ''' <summary>
        ''' lngMask takes FT_PURGE_RX, FT_PURGE_TX, or both combined with Or.
        ''' </summary>
        Protected Declare Function FT_Purge Lib "FTD2XX.DLL" Alias "FT_Purge" ( _
          ByVal lngHandle As Integer, ByVal lngMask As Integer) _
        As Integer

        'Set timeout value. Timeouts are used when reading data if the read request is not satisfied; e.g. if the requested  number of characters is not satisfied.
        Protected Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" Alias "FT_SetTimeouts" ( _
          ByVal lngHandle As Integer, _
          ByVal lngReadTimeout As Integer, _
          ByVal lngWriteTimeout As Integer) _
        As Integer

        'Get the no. of bytes in the receive buffer
        Protected Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" Alias "FT_GetQueueStatus" ( _
          ByVal lngHandle As Integer, _
          ByRef lngRxBytes As Integer) _
        As Integer

        'Gets the current value of the latency timer for a device.
        Protected Declare Function FT_GetLatencyTimer Lib "FTD2XX.DLL" Alias "FT_GetLatencyTimer" ( _
          ByVal lngHandle As Integer, _
          ByRef ucTimer As Byte) _
        As Integer

        'Set value of the latency timer. Timer will determine how long the device will wait before sending data to the PC.
        Protected Declare Function FT_SetLatencyTimer Lib "FTD2XX.DLL" Alias "FT_SetLatencyTimer" ( _
          ByVal lngHandle As Integer, _
          ByVal ucTimer As Byte) _
        As Integer

        'Get mode byte - used in Bit Bang and MPSSE modes. For use with devices other than FT232BM.
        Protected Declare Function FT_GetBitMode Lib "FTD2XX.DLL" Alias "FT_GetBitMode" ( _
          ByVal lngHandle As Integer, _
          ByRef ucMode As Byte) _
        As Integer
        'Puts the device in FT_BIT_BANG modes. Device gives byte-wide access to the status and control lines: 8 pins of D Bus. There is a bit for each  line. This command can be used for different bit bang modes.
        Protected Declare Function FT_SetBitMode Lib "FTD2XX.DLL" Alias "FT_SetBitMode" ( _
          ByVal lngHandle As Integer, _
          ByVal ucMask As Byte, _
          ByVal ucEnable As Byte) _
        As Integer
        'Sets the USB in (device to host) and out (host to device) transfer sizes.  (unit for both is bytes.) Used for optimisation. Speed gain.
        ' Is not a permanent setting. Must be re-set each time the application provides it.
        Protected Declare Function FT_SetUSBParameters Lib "FTD2XX.DLL" Alias "FT_SetUSBParameters" ( _
          ByVal lngHandle As Integer, _
          ByVal lngInTransferSize As Integer, _
          ByVal lngOutTransferSize As Integer) _
        As Integer

        'Put the UART into the break condition. i.e. Set Transmit Data line low.
        Protected Declare Function FT_SetBreakOn Lib "FTD2XX.DLL" Alias "FT_SetBreakOn" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Take UART out of break condition
        Protected Declare Function FT_SetBreakOff Lib "FTD2XX.DLL" Alias "FT_SetBreakOff" ( _
          ByVal lngHandle As Integer) _
        As Integer

        'Get the status of the tx and rx queues 
        Protected Declare Function FT_GetStatus Lib "FTD2XX.DLL" Alias "FT_GetStatus" (
          ByVal lngHandle As Integer,
          ByRef lngamountInRxQueue As Integer,
          ByRef lngAmountInTxQueue As Integer,
          ByRef lngEventStatus As Integer) _
        As Integer

        ' ------------------
        'EE (Electronic Eprom) Direct Call Functions
        ' ------------------

        'Get device User Area size. Is used to find out how much size is present.  UA size should be 4096 bytes for FT232BM.Not currently supported - scheduled for future release.
        Protected Declare Function FT_EE_UASize Lib "FTD2XX.DLL" Alias "FT_EE_UASize" ( _
          ByVal lngHandle As Integer, _
          ByRef lpdwSize As Integer) _
        As Integer
        'Read a byte from the device User Area (Read-writable memory). Byte in lpucData. Second word in lpucProductId.Not currently supported - scheduled for future release.
        Protected Declare Function FT_EE_UARead Lib "FTD2XX.DLL" Alias "FT_EE_UARead" ( _
          ByVal lngHandle As Integer, _
          ByRef pucData As Byte, _
          ByVal dwDataLen As Integer, _
          ByRef lpdwBytesRead As Integer) _
        As Integer


#End Region

        ''' <summary>
        ''' GetSerialNumber uses this prefix when the EEPROM user area holds no stored number.
        ''' </summary>
        Protected Const OLD_DONGLE_PREFIX = "XX"  ' Prefix character for serial numbers on the first and second version dongles (non-static, and static respectively).

#Region " Properties "

        'Port status property
        Protected ReadOnly Property BytesToRead() As Integer
            Get
                ' A failed query is only logged. The caller gets whatever count is in ret, which
                ' is 0 unless the driver wrote to it.
                Dim ret As Integer = 0
                Dim status As Integer = FT_GetQueueStatus(handle, ret)
                If status <> FT_OK Then
                    log.WriteLine("Error {0} reading queue status.", status)
                End If
                Return ret
            End Get
        End Property

        'Port status read only property
        Protected ReadOnly Property IsOpen() As Boolean
            'Return TRUE if open.
            Get
                ' Close sets handle back to 0, so 0 always means closed here. SendMessage and
                ' ReceiveMessage check this before they touch the handle.
                Return handle <> 0
            End Get
        End Property

#End Region

#Region " Enumerated Constants "

        'Flags for FT_ListDevices
        Protected Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
        Protected Const FT_LIST_BY_INDEX As Integer = &H40000000
        Protected Const FT_LIST_ALL As Integer = &H20000000

        'FT_ListDevices - Device Status Returns
        Protected Const FT_OK = 0
        ''' <summary>
        ''' Logged error numbers map to these names; for example, "Error 2" is FT_DEVICE_NOT_FOUND.
        ''' </summary>
        Protected Const FT_INVALID_HANDLE = 1
        Protected Const FT_DEVICE_NOT_FOUND = 2
        Protected Const FT_DEVICE_NOT_OPENED = 3
        Protected Const FT_IO_ERROR = 4
        Protected Const FT_INSUFFICIENT_RESOURCES = 5
        Protected Const FT_INVALID_PARAMETER = 6
        Protected Const FT_INVALID_BAUD_RATE = 7
        Protected Const FT_DEVICE_NOT_OPENED_FOR_ERASE = 8
        Protected Const FT_DEVICE_NOT_OPENED_FOR_WRITE = 9
        Protected Const FT_FAILED_TO_WRITE_DEVICE = 10
        Protected Const FT_EEPROM_READ_FAILED = 11
        Protected Const FT_EEPROM_WRITE_FAILED = 12
        Protected Const FT_EEPROM_ERASE_FAILED = 13
        Protected Const FT_EEPROM_NOT_PRESENT = 14
        Protected Const FT_EEPROM_NOT_PROGRAMMED = 15
        Protected Const FT_INVALID_ARGS = 16
        Protected Const FT_OTHER_ERROR = 17
        Protected Const FT_DEVICE_LIST_NOT_READY = 18

        Protected Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
        Protected Const FT_OPEN_BY_DESCRIPTION As Integer = 2

        'FT_Open Bit Flags for Communication Setup Values
        Protected FT_BAUD_RATES() As Integer = {300, 600, 1200, 2400, 4800, 9600, 14400, 19200, 38400, 57600, 115200, 230400, 460800, 921600}

        ''' <summary>
        ''' These constants equal the bit counts, so databits is passed to the driver unchanged.
        ''' </summary>
        Protected Const FT_DATA_BITS_5 As Integer = 5
        Protected Const FT_DATA_BITS_6 As Integer = 6
        Protected Const FT_DATA_BITS_7 As Integer = 7
        Protected Const FT_DATA_BITS_8 As Integer = 8

        ''' <summary>
        ''' These are driver codes, not counts: FT_STOP_BITS_1 is 0. Configure only accepts 1 or 2,
        ''' so the 1.5 code is never selected.
        ''' </summary>
        Protected Const FT_STOP_BITS_1 As Integer = 0
        Protected Const FT_STOP_BITS_1_5 As Integer = 1
        Protected Const FT_STOP_BITS_2 As Integer = 2

        ''' <summary>
        ''' Open maps the parity letters N, O, E, M and S to these codes.
        ''' </summary>
        Protected Const FT_PARITY_NONE As Integer = 0
        Protected Const FT_PARITY_ODD As Integer = 1
        Protected Const FT_PARITY_EVEN As Integer = 2
        Protected Const FT_PARITY_MARK As Integer = 3
        Protected Const FT_PARITY_SPACE As Integer = 4

        ''' <summary>
        ''' Open passes FT_FLOW_NONE to FT_SetFlowControl.
        ''' </summary>
        Protected Const FT_FLOW_NONE As Integer = 0
        Protected Const FT_FLOW_RTS_CTS As Integer = &H100
        Protected Const FT_FLOW_DTR_DSR As Integer = &H200
        Protected Const FT_FLOW_XON_XOFF As Integer = &H400

        ' Communication Errors
        'FT_GetModemStatus - Modem Status and Line Status Bit Masks
        ' [ See Line Status Errors p. 318 ]

        Protected Const FT_MODEM_STATUS_CTS As Integer = &H10
        Protected Const FT_MODEM_STATUS_DSR As Integer = &H20
        Protected Const FT_MODEM_STATUS_RI As Integer = &H40
        Protected Const FT_MODEM_STATUS_DCD As Integer = &H80

        'FT_ Purge Flags 
        Protected Const FT_PURGE_RX As Integer = 1
        Protected Const FT_PURGE_TX As Integer = 2

        'FT_SetBitMode
        Protected Const FT_RESET_BITMODE As Integer = &H0   ' reset to Default/off
        Protected Const FT_ASYNCHRONOUS_BIT_BANG As Integer = &H1
        Protected Const FT_MPSSE As Integer = &H2
        Protected Const FT_SYNCHRONOUS_BIT_BANG As Integer = &H4
        Protected Const FT_MCU_HOST As Integer = &H8
        Protected Const FT_OPTO_ISOLATE As Integer = &H10

        'FT_Status Event Status
        Protected Const FT_EVENT_RXCHAR As Integer = &H1
        Protected Const FT_EVENT_MODEM_STATUS As Integer = &H2
        Protected Const FT_EVENT_LINE_STATUS As Integer = &H4

        Protected Const WAIT_ABANDONED As Integer = &H80
        Protected Const WAIT_OBJECT_0 As Integer = &H0
        Protected Const WAIT_TIMEOUT As Integer = &H102
        ''' <summary>
        ''' As an Integer, &amp;HFFFFFFFF is -1.
        ''' </summary>
        Protected Const INFINITE As Integer = &HFFFFFFFF

#End Region

#Region " Member Variables "

        ''' <summary>
        ''' usbSerialNumber is the driver serial used by FT_OpenEx. deviceSerialNumber is the
        ''' user-area name that PortName shows after the prefix.
        ''' </summary>
        Protected usbSerialNumber As String = ""
        Protected deviceSerialNumber As String = ""
        ''' <summary>
        ''' The defaults give 9600 baud, 8 data bits, even parity and 1 stop bit, with 200 ms read
        ''' and write timeouts.
        ''' </summary>
        Protected baudrate As Integer = 9600
        Protected parity As Char = "E"c
        Protected databits As Byte = 8
        Protected sendDelayMs As Integer = 5
        Protected stopbits As Byte = 1
        Protected readTimeout As Integer = 200
        Protected writeTimeout As Integer = 200

        ''' <summary>
        ''' 0 means no device is open; see IsOpen.
        ''' </summary>
        Protected handle As Integer = 0

#End Region

#Region " Public Constants "

        ''' <summary>
        ''' This prefix starts every name from GetPortNames, and the PortName setter strips it
        ''' again.
        ''' </summary>
        Public Const QUIQ_FTDI_COM As String = "DQCOM-"
        ''' <summary>
        ''' GetFtdiDevices lists only devices whose driver-reported ID equals this value.
        ''' </summary>
        Protected Const QUIQ_FTDI_ID = &H403BA08 '67353096 '
        Protected Const QUIQ_FTDI_MFR As String = "TorvaNo"
        Protected Const QUIQ_FTDI_MFR_ID As String = "BELVOLOR"
        Protected Const QUIQ_FTDI_DESC As String = "TorvaNo USB Interface"

        'TorvaNo quic905 dongle serial numbers are vary in length depending on the version of quic905. 
        'Serial numbers are converted to fixed length strings of length SER_NUM_SIZE characters in order to guarantee uniqueness.
        Public Const SER_NUM_SIZE As Integer = 10

#End Region

#Region " Public Configurable Parameter Strings " 'Can set parameters by name or by value as in VB6
        Public Const CFG_BAUDRATE As String = "BAUDRATE"
        Public Const CFG_DATABITS As String = "DATABITS"
        Public Const CFG_PARITY As String = "PARITY"
        Public Const CFG_READ_TIMEOUT As String = "READTIMEOUT"
        Public Const CFG_SEND_DELAY_MS As String = "SENDDELAY"
        Public Const CFG_SINGLE_WIRE As String = "SINGLEWIRE"
        Public Const CFG_STOPBITS As String = "STOPBITS"
        Public Const CFG_WRITE_TIMEOUT As String = "WRITETIMEOUT"
#End Region

#Region "Properties"

        ''' <summary>
        ''' The getter returns "" until a device serial is known; otherwise it returns QUIQ_FTDI_COM
        ''' plus the serial, for example "DQCOM-A123".
        ''' </summary>
        Public Overridable Property PortName() As String
            'Property returning the string name of the port.

            Get
                Dim output As String = ""
                If Not deviceSerialNumber = "" Then
                    output = QUIQ_FTDI_COM + deviceSerialNumber
                End If
                Return output
            End Get

            Protected Set(ByVal value As String)
                ' Replace removes every occurrence of the prefix, so "DQCOM-A123" becomes "A123".
                deviceSerialNumber = value.Replace(QUIQ_FTDI_COM, "")
                ' When nothing remains, the alphabetically first device from GetPortNames is
                ' chosen. With no devices, the serial stays empty and PortName returns "".
                If deviceSerialNumber <> "" Then Exit Property
                ' GetPortNames opens and closes every matching adapter to read its name.
                Dim portNames As List(Of String) = GetPortNames()
                If portNames.Count > 0 Then
                    deviceSerialNumber = portNames(0).Replace(QUIQ_FTDI_COM, "")
                End If
            End Set
        End Property

#End Region

#Region " Implementing Public Functions "
#Region " Overrides "

        'Close closes the FTDI device.
        Protected Sub Close()
            'Close the port (FTDI and Comm Port)

            Dim status As Integer

            ' The FT_Close status is ignored and handle is cleared regardless, so the port always
            ' counts as closed afterwards.
            status = FT_Close(handle) 'Close the device - comm port and data port

            handle = 0
        End Sub

        ''' <summary>
        ''' Only the receive queue is discarded, and a failure is only logged.
        ''' </summary>
        Protected Friend Overrides Sub DiscardInBuffer()
            Dim status As Integer = FT_Purge(handle, FT_PURGE_RX)
            If status <> FT_OK Then
                log.WriteLine("Error {0} purging receive buffer.", status)
            End If
        End Sub

        ''' <summary>
        ''' Returns False without opening when deviceSerialNumber is not in the device list or
        ''' FT_OpenEx fails. Once the device is open, a failed setup step sets rc to False but every
        ''' remaining step still runs and the handle stays open, so IsOpen can be True after a False
        ''' return.
        ''' </summary>
        Protected Function Open() As Boolean
            Dim rc As Boolean = True

            Dim DevStatus As Integer = FT_OK
            Dim strDescription As String = ""

            ' Device Count does not provide 'unique' ID for each device because device no. changes when one device disconn.

            Dim parityValue As Byte
            Dim stopValue As Byte
            Dim ftdiDevices As SortedList(Of String, String) = GetFtdiDevices()

            'Attempt to open the device using the 4-char serial number
            Try
                ' SortedList.Item throws when the key is absent, and that is how a missing device
                ' is detected. The key is the user-area name and the value is the driver serial
                ' number that FT_OpenEx needs.
                usbSerialNumber = ftdiDevices.Item(deviceSerialNumber)
                log.WriteLine("Device serial number of '{0}' is '{1}'.", deviceSerialNumber, usbSerialNumber)
            Catch ex As Exception
                log.WriteLine("Error: FTDI Device '{0}' not found.", deviceSerialNumber)
                Return (False)
            End Try

            'Open the FTDI device.
            DevStatus = FT_OpenBySerialNumber(usbSerialNumber, FT_OPEN_BY_SERIAL_NUMBER, handle) 'handle is internal variable holding device handle.

            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} opening device '{1}'.", DevStatus, usbSerialNumber)
                Return (False)
            End If

            'Reset the device
            DevStatus = FT_ResetDevice(handle)
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} resetting device.", DevStatus)
                rc = False
            End If
            '--------

            'Purge - empties input and output buffers. Failing to do this in the past has created problems trying to capture communication data...
            DevStatus = FT_Purge(handle, FT_PURGE_RX Or FT_PURGE_TX)
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} purging buffers.", DevStatus)
                rc = False
            End If

            ' The rate is passed as the plain number, for example 9600. Configure only stores
            ' rates found in FT_BAUD_RATES.
            DevStatus = FT_SetBaudRate(handle, baudrate)
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} setting baudrate to '{1}'.", DevStatus, baudrate)
                rc = False
            End If

            ' The driver takes a code, not a count: one stop bit is 0 and two is 2. An unsupported
            ' value leaves stopValue at 0, so one stop bit is still configured below while Open
            ' returns False.
            Select Case stopbits
                Case 1
                    stopValue = FT_STOP_BITS_1
                Case 2
                    stopValue = FT_STOP_BITS_2
                Case Else
                    log.WriteLine("Unsupported stop bits value '{0}'.", stopbits)
                    rc = False
            End Select

            ' An unsupported character leaves parityValue at 0, so FT_SetDataCharacteristics still
            ' runs with no parity.
            Select Case parity
                Case "N"c
                    parityValue = FT_PARITY_NONE
                Case "O"c
                    parityValue = FT_PARITY_ODD
                Case "E"c
                    parityValue = FT_PARITY_EVEN
                Case "M"c
                    parityValue = FT_PARITY_MARK
                Case "S"c
                    parityValue = FT_PARITY_SPACE
                Case Else
                    log.WriteLine("Unsupported parity value '{0}'.", parity)
                    rc = False
            End Select

            'Set FTDI characteristics for :- Word length, Stop bit, parity
            DevStatus = FT_SetDataCharacteristics(handle, databits, stopValue, parityValue)
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} setting data bits to '{1}', stop bits to '{2}', parity to '{3}'", DevStatus, databits, stopbits, parity)
                rc = False
            End If

            'Set flow control - None
            DevStatus = FT_SetFlowControl(handle, FT_FLOW_NONE, &H11, &H13) 'Flow control Off, Xon/Off Characters
            ' The call above passes FT_FLOW_NONE, meaning none. The XON/XOFF characters &H11 and
            ' &H13 are still required by the signature.
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} setting flow control to 'None'.", DevStatus)
                rc = False
            End If

            'Set timeouts
            DevStatus = FT_SetTimeouts(handle, readTimeout, writeTimeout)
            ' Timeouts are in milliseconds. The read timeout bounds how long ReceiveMessage waits
            ' for the requested count.
            If DevStatus <> FT_OK Then
                log.WriteLine("Error {0} setting read timeout to {1}, write timeout to {2}.", DevStatus, readTimeout, writeTimeout)
                rc = False
            End If

            ' True only when every step after opening succeeded.
            Return (rc)

        End Function


        ''' <summary>
        ''' Close zeroes the handle whatever FT_Close returns.
        ''' </summary>
        Protected Overrides Sub FreeUnmanagedResources()
            log.WriteLine("Disposing...")
            Close()
            log.WriteLine("Disposed.")
        End Sub

#End Region


        ''' <summary>
        ''' Settings missing from config keep their current values. An unsupported baud rate, parity
        ''' or stop bits value is logged and the old value is kept. A conversion error throws and
        ''' ends in BadConfiguration; the port is then left closed, and any settings parsed before
        ''' the error are already stored.
        ''' </summary>
        Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
            Dim ret As ErrorCodes = ErrorCodes.Success
            Try
                ' The device is closed here and reopened by Open at the end, because Open is what
                ' sends the stored settings to the device.
                If IsOpen Then Close() 'Will need to close and reopen the port after setting parameters.

                'Get baudrate
                Dim brStr As String = ""
                Dim br As Integer
                If config.TryGetValue(CFG_BAUDRATE, brStr) Then
                    br = CInt(brStr)
                    ' Only exact entries of FT_BAUD_RATES are accepted. 19200 is stored; 19000 is
                    ' logged and the previous rate is kept.
                    If Array.IndexOf(FT_BAUD_RATES, br) >= 0 Then
                        baudrate = br
                    Else
                        log.WriteLine("Unsupported baud rate '{0}'.", brStr)
                    End If
                End If

                'Get databits
                Dim dbStr As String = ""
                If config.TryGetValue(CFG_DATABITS, dbStr) Then
                    ' No range check is made here. A value above 255 overflows the Byte and ends
                    ' in BadConfiguration; other values outside 5 to 8 are passed to the driver as
                    ' they are when Open runs.
                    databits = CInt(dbStr)
                End If

                'Get parity
                Dim parityStr As String = ""
                If config.TryGetValue(CFG_PARITY, parityStr) Then
                    ' Only the first character counts, and it is uppercased, so "even" gives 'E'
                    ' and "Odd" gives 'O'.
                    Dim p As Char = UCase(Left(parityStr, 1))
                    Select Case p
                        Case "N"c, "E"c, "S"c, "M"c, "O"c
                            parity = p
                        Case Else
                            log.WriteLine("Unsupported parity '{0}'.", parityStr)
                    End Select
                End If

                'Get port name
                Dim pnStr As String = ""
                If config.TryGetValue(CFG_PORTNAME, pnStr) Then
                    ' An empty or prefix-only name makes the setter pick the first enumerated
                    ' device.
                    PortName = pnStr
                End If

                'Get read timeout
                Dim rtStr As String = ""
                If config.TryGetValue(CFG_READ_TIMEOUT, rtStr) Then
                    ' The string is converted implicitly, so a non-numeric value throws and
                    ' Configure returns BadConfiguration. Timeouts are in milliseconds.
                    readTimeout = rtStr
                End If

                'Get single wire link
                Dim swlStr As String = ""
                If config.TryGetValue(CFG_SINGLE_WIRE, swlStr) Then
                    ' CBool accepts "True", "False" or a number, with any nonzero number giving
                    ' True. Anything else throws.
                    SingleWireLink = CBool(swlStr)
                End If

                'Get send delay
                Dim sdStr As String = ""
                If config.TryGetValue(CFG_SEND_DELAY_MS, sdStr) Then
                    sendDelayMs = sdStr
                End If

                'Get stop bits
                Dim sbStr As String = ""
                If config.TryGetValue(CFG_STOPBITS, sbStr) Then
                    ' A value above 255 overflows the Byte conversion and ends in BadConfiguration
                    ' rather than the unsupported message.
                    Dim sb As Byte = CInt(sbStr)
                    Select Case sb 'Should equate to 1 or 2.
                        Case 1, 2
                            stopbits = sb
                        Case Else
                            log.WriteLine("Unsupported stop bits '{0}'.", sbStr)
                    End Select
                End If

                'Get write timeout
                Dim wtStr As String = ""
                If config.TryGetValue(CFG_WRITE_TIMEOUT, wtStr) Then
                    writeTimeout = wtStr
                End If

                'Reopen the port with the new settings
                If Not Open() Then ret = ErrorCodes.PortNotConfigured

            Catch ex As Exception
                log.WriteLine("Configure({0}) exception: {1}", config, ex.ToString)
                ret = ErrorCodes.BadConfiguration
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Values are returned as the strings Configure parses, for example parity "E" and stop
        ''' bits "1", so the dictionary can be passed back to Configure.
        ''' </summary>
        Public Overrides Function GetConfiguration() As ConfigureDictionary
            Dim ret As New ConfigureDictionary
            ret(CFG_BAUDRATE) = CStr(baudrate)
            ret(CFG_DATABITS) = CStr(databits)
            ret(CFG_PARITY) = CStr(parity)
            ret(CFG_PORTNAME) = PortName
            ret(CFG_READ_TIMEOUT) = CStr(readTimeout)
            ret(CFG_SEND_DELAY_MS) = CStr(sendDelayMs)
            ret(CFG_STOPBITS) = CStr(stopbits)
            ret(CFG_WRITE_TIMEOUT) = CStr(writeTimeout)
            Return ret
        End Function

        ''' <summary>
        ''' Each call enumerates and opens every matching adapter. Names come out in sorted key
        ''' order, so "DQCOM-A100" comes before "DQCOM-B200".
        ''' </summary>
        Public Overrides Function GetPortNames() As List(Of String)
            Dim ftdiDevices As SortedList(Of String, String) = GetFtdiDevices()
            Dim ret As New List(Of String)
            Dim i As Integer
            For i = 0 To ftdiDevices.Count - 1
                ret.Add(QUIQ_FTDI_COM + ftdiDevices.Keys.Item(i)) 'Add keys (serial numbers) to list.
            Next
            Return ret
        End Function

        'Returns all FTDI USB Serial port names as a SortedList of Names and Serial Numbers.
        Protected Overridable Function GetFtdiDevices() As SortedList(Of String, String)
            Dim numDevs As Integer
            Dim status As Integer
            Dim flags As Integer
            Dim type As Integer
            Dim locId As Integer
            Dim serialNumber As String
            Dim description As String
            Dim id As Integer
            Dim tmpHandle As Integer
            Dim tmpPortname As String

            ' Keys are the names from GetSerialNumber and values are the driver serial numbers
            ' used to open each device. A duplicate name, for example two adapters whose user-area
            ' reads both failed and returned "", keeps the last adapter.
            Dim ret As New SortedList(Of String, String) 'Alphabetically sorted dictionary.

            'Find all devices matching FTDI and QUIC electronics descriptions
            Try
                ' Without FTD2XX.DLL the list is simply empty. Other exceptions from the call
                ' propagate.
                status = FT_CreateDeviceInfoList(numDevs)
            Catch ex As System.DllNotFoundException
                Return ret
            End Try

            ' A failed list build is only logged. The loop then runs over whatever count numDevs
            ' holds, and runs not at all when it is 0.
            If status <> FT_OK Then
                log.WriteLine("Error {0} creating device info list.", status)
            End If

            For i As Integer = 0 To numDevs - 1
                ' The driver writes into these strings in place, so they must be preallocated; 64
                ' characters are reserved for each.
                serialNumber = Space(64)
                description = Space(64)
                status = FT_GetDeviceInfoDetail(i, flags, type, id, locId, serialNumber, description, tmpHandle)
                If status = FT_OK Then
                    'Remove trailing nulls
                    description = Left(description, InStr(1, description, vbNullChar) - 1)
                    ' The text ends at the first nul. With "FT1ABC" followed by a nul, InStr
                    ' returns 7 and Left keeps 6 characters. If no nul is present, InStr returns 0
                    ' and Left is called with -1, which throws.
                    serialNumber = Left(serialNumber, InStr(1, serialNumber, vbNullChar) - 1)
                    Select Case id
                        Case Is = QUIQ_FTDI_ID 'Add devices with correct IDs
                            ' FT_GetDeviceInfoDetail also wrote tmpHandle; FT_OpenEx overwrites it
                            ' with a new handle.
                            status = FT_OpenBySerialNumber(serialNumber, FT_OPEN_BY_SERIAL_NUMBER, tmpHandle)
                            If status = FT_OK Then
                                ' The user area can only be read through an open handle, so each
                                ' matching device is opened, read and closed here.
                                tmpPortname = GetSerialNumber(tmpHandle, serialNumber)
                                ret(tmpPortname) = serialNumber
                                ' The close status is ignored. The handle is released before the
                                ' next device is examined.
                                FT_Close(tmpHandle)
                            Else
                                log.WriteLine("Error {0} opening device '{1}' with handle {2}.", status, serialNumber, tmpHandle)
                            End If
                        Case Else
                            'IF DeviceID <> QUICID then DON'T ADD THE DEVICE.
                    End Select
                Else
                    log.WriteLine("Error {0} getting device {1} details.", status, i)
                End If
            Next

            Return ret
        End Function

        ''' <summary>
        ''' ftHandle must be open. Returns "" when the user area is smaller than SER_NUM_SIZE or
        ''' fewer than SER_NUM_SIZE bytes can be read.
        ''' </summary>
        Protected Function GetSerialNumber(ByVal ftHandle As Integer, ByVal tmpusbSerialNumber As String) As String
            'Return the serial number stored in the EEPROM user area or an empty string on failure.
            'If no serial number is stored there, one is constructed from 
            ' the given serial number tmpusbSerialNumber.

            Dim tmpStatus As Integer
            Dim lpdwSize As Integer
            Dim lpucData As Byte()
            Dim lpdwBytesRead As Integer

            Dim serialNumber As String = ""

            '-----

            'max size 4096 but only need first couple of bytes
            lpdwSize = 0
            tmpStatus = FT_EE_UASize(ftHandle, lpdwSize)

            'Bail out and return that the serial number could not be read.
            If (tmpStatus <> FT_OK) Or (lpdwSize < SER_NUM_SIZE) Then
                log.WriteLine("Error {0} getting EEPROM User Area size.", tmpStatus)
                Return serialNumber
            End If

            ' ReDim sets the upper bound, so the array has SER_NUM_SIZE + 1 = 11 elements, and the
            ' read fills only the first 10.
            ReDim lpucData(SER_NUM_SIZE)
            lpdwBytesRead = 0

            ' The driver fills consecutive bytes starting at lpucData(0). A short read counts as a
            ' failure.
            tmpStatus = FT_EE_UARead(ftHandle, lpucData(0), SER_NUM_SIZE, lpdwBytesRead)
            'Bail out and return that the serial number could not be read.
            If (tmpStatus <> FT_OK) Or (lpdwBytesRead <> SER_NUM_SIZE) Then
                log.WriteLine("Error {0} reading EEPROM User Area.", tmpStatus)
                Return serialNumber
            End If

            'If the eeprom user area does not contain a serial number then return a default name that maintains backwards compatibility.
            If lpucData(0) = 0 Then 'First byte is zero therefore there is no serial number stored in the USER area.
                ' With a driver serial of "FT1ABC", the name becomes "XXFT1ABC".
                serialNumber = OLD_DONGLE_PREFIX + tmpusbSerialNumber
            Else : serialNumber = Utilities.CBytesToStr(lpucData, SER_NUM_SIZE)
            End If

            Return serialNumber

        End Function

        ''' <summary>
        ''' Callers must pass a length of at most 512, the size of pvBuffer, because the driver
        ''' writes up to length bytes into it. If both reads fail, the result is Failure. If the port
        ''' is closed, message is left untouched and PortNotConfigured is returned.
        ''' </summary>
        Public Overrides Function ReceiveMessage(ByRef message() As Byte, ByVal length As Integer) As ErrorCodes
            Dim ret As ErrorCodes = ErrorCodes.Success
            SyncLock Me
                If IsOpen Then 'If a port is selected, the device is open.

                    Dim numBytesRead As Integer = 0
                    Dim tmpStatus As Integer

                    'The main transmit-receive loop must always obey the protocol, checking received data
                    ' against expected data and must not request more receive data than the next block.
                    ' If the requested receive data isn't received then an error is flagged.

                    'There is no guarantee that the requested number of bytes will be returned.

                    Dim tmpBufferSize As Integer = 512 '512 bytes.
                    Dim pvBuffer(tmpBufferSize - 1) As Byte 'FT_Read takes buffer of bytes as input param.
                    Dim i As Integer

                    'Zero receive buffer.
                    For i = 0 To tmpBufferSize - 1
                        pvBuffer.SetValue(CByte(0), i)
                    Next

                    numBytesRead = 0
                    Dim mes As String = ""

                    'Read from port here.
                    'Read exactly the number of bytes requested.
                    tmpStatus = FT_Read_Bytes(handle, pvBuffer(0), length, numBytesRead)
                    If tmpStatus <> FT_OK Then
                        mes = String.Format("RX: Error {0} reading from device, trying again...", tmpStatus)
                        log.WriteLine(mes)
                        Trace.WriteLine(mes)
                        ' The 100 ms pause happens inside SyncLock Me, so a SendMessage on another
                        ' thread waits for it too.
                        System.Threading.Thread.Sleep(100)
                        ' The retry starts again at pvBuffer(0) and replaces numBytesRead, so only
                        ' the count from the second attempt is used.
                        tmpStatus = FT_Read_Bytes(handle, pvBuffer(0), length, numBytesRead)
                        If tmpStatus <> FT_OK Then
                            mes = String.Format("RX: Error {0} reading from device, failed after second try!", tmpStatus)
                        Else
                            mes = String.Format("RX: OK after second try.", tmpStatus)

                        End If
                        log.WriteLine(mes)
                        Trace.WriteLine(mes)
                    End If

                    'Output number of bytes received to the log file.
                    Dim numBytes As Integer = 1 'MUST be at least 1 in order to size buffer to allocate - even in the absence of response!

                    ' The returned array is never empty. When nothing arrives, message is a single
                    ' zero byte from the cleared buffer. For example, a length of 4 with 3 bytes
                    ' received gives a 3-byte message, and 0 bytes received gives {0}, so callers
                    ' must check the content themselves.
                    If numBytesRead > numBytes Then numBytes = numBytesRead
                    'Copy the no. of bytes received.
                    Dim databuffer(numBytes - 1) As Byte

                    Array.Copy(pvBuffer, databuffer, numBytes)
                    log.WriteLine("RX: {0}", Utilities.CBytesToHex(databuffer))

                    If tmpStatus <> FT_OK Then
                        log.WriteLine("RX: Error {0} reading from device.", tmpStatus)
                        ret = ErrorCodes.Failure
                    End If

                    message = databuffer

                Else : log.WriteLine("RX: Port not configured") : ret = ErrorCodes.PortNotConfigured
                End If
            End SyncLock
            Return ret
        End Function

        ''' <summary>
        ''' message must hold at least one byte, because message(0) is passed by reference as the
        ''' start of the data. A driver error or a short write is logged and returns Failure.
        ''' </summary>
        Public Overrides Function SendMessage(ByVal message() As Byte) As ErrorCodes
            Dim ret As ErrorCodes = ErrorCodes.Success
            SyncLock Me

                If IsOpen Then 'If a port is selected, the device is open.

                    log.WriteLine("TX: {0}", Utilities.CBytesToHex(message))

                    Dim tmpNumBytes As Integer = 0
                    Dim tmpStatus As Integer = FT_Write_Bytes(handle, message(0), message.Length, tmpNumBytes)
                    If tmpStatus <> FT_OK Then
                        log.WriteLine("TX: Error {0} writing to device.", tmpStatus)
                        ret = ErrorCodes.Failure
                    ElseIf tmpNumBytes <> message.Length Then
                        log.WriteLine("TX: Only wrote {0} of {1} bytes to device.", tmpNumBytes, message.Length)
                        ret = ErrorCodes.Failure
                    End If

                Else : log.WriteLine("TX: Port not configured.") : ret = ErrorCodes.PortNotConfigured
                End If
            End SyncLock
            Return ret
        End Function
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Nothing is opened here. The device is opened only when Configure runs Open.
        ''' </summary>
        Public Sub New()
            MyBase.New("QuiqFtdiPort") 'No Plugins on constructor
        End Sub

#End Region

    End Class


End Namespace

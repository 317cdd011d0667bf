' Wraps a .NET serial port as one of the program's ports, driven by string settings from a
' ConfigureDictionary. Configure closes the port, applies whichever keys are present and reopens
' it, and GetConfiguration turns the live settings back into the same keys and text forms.
' SendMessage and ReceiveMessage both lock on the instance, so they never overlap. They share
' lastSentLen: a send records its length, and on a single-wire link the next receive reads that
' many extra bytes before clearing it.
Imports System.IO.Ports
Imports System.Threading

Namespace Communications
Public Class SerialPort
    Inherits AbstractPort

    'Configuration keys
    Public Const SERIAL_PORT_PREFIX As String = "COM"

    Public Const CFG_BAUDRATE As String = "BAUDRATE"   'Bits per Second
    Public Const CFG_DATABITS As String = "DATABITS"
    Public Const CFG_PARITY As String = "PARITY"       'None, Odd, Even, Mark, or Space
    Public Const CFG_READ_TIMEOUT As String = "READTIMEOUT"     'milliseconds
    Public Const CFG_SEND_DELAY_MS As String = "SENDDELAY"  'milliseconds
    Public Const CFG_SINGLE_WIRE As String = "SINGLEWIRE"  'True or False
    Public Const CFG_STOPBITS As String = "STOPBITS"           '0, 1, 1.5, or 2
    Public Const CFG_WRITE_TIMEOUT As String = "WRITETIMEOUT"  'milliseconds

#Region "Variables"
    ''' <summary>
    ''' Until Configure runs, the port is COM1 at 9600 baud, 8 data bits, even parity and one stop
    ''' bit; any key missing from the dictionary keeps the value already set here.
    ''' </summary>
    Protected sp As IO.Ports.SerialPort = New IO.Ports.SerialPort("COM1", 9600, Parity.Even, 8, StopBits.One)
    ''' <summary>
    ''' Set by SendMessage and reset to 0 at the end of every ReceiveMessage, so it only counts the
    ''' most recent send.
    ''' </summary>
    Protected lastSentLen As Integer = 0
    ''' <summary>
    ''' Slept at the start of every SendMessage call.
    ''' </summary>
    Protected sendDelayMs As Integer = 5    'ms to wait between line-turnarounds
    Protected singleWire As Boolean = True
#End Region

#Region "Inherited Methods"
    Public Sub New()
        MyBase.New("SerialPort")

        ' Raises the RTS and DTR lines and sets 200 ms timeouts; Configure can override both
        ' timeouts.
        sp.RtsEnable = True
        sp.DtrEnable = True
        sp.ReadTimeout = 200
        sp.WriteTimeout = 200
    End Sub

    Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
        Dim ec As ErrorCodes = ErrorCodes.Success
        Try
            ' SerialPort will not accept a new PortName while open, so the port is closed first
            ' and reopened once all settings are applied.
            If sp.IsOpen Then sp.Close()

            Dim baudrateStr As String = "", databitsStr As String = "", sendDelayStr As String = "", paritystr As String = "", _
                portNameStr As String = "", readTimeoutStr As String = "", _
                singleWireStr As String = "", stopBitsStr As String = "", writeTimeoutStr As String = ""

            'Get the settings from the configuration dictionary
            If config.TryGetValue(CFG_BAUDRATE, baudrateStr) Then sp.BaudRate = CType(baudrateStr, Integer)
            ' CType throws on text that is not a number, and the Catch turns that into
            ' BadConfiguration; settings applied before the bad key stay in effect and the port
            ' stays closed.
            If config.TryGetValue(CFG_DATABITS, databitsStr) Then sp.DataBits = CType(databitsStr, Byte)
            If config.TryGetValue(CFG_PARITY, paritystr) Then
                ' Only the first letter counts, in any case, so "even", "Even" and "E" all select
                ' Parity.Even.
                Select Case CChar(UCase(Left(paritystr, 1)))
                    Case "E"c : sp.Parity = Parity.Even
                    Case "M"c : sp.Parity = Parity.Mark
                    Case "N"c : sp.Parity = Parity.None
                    Case "O"c : sp.Parity = Parity.Odd
                    Case "S"c : sp.Parity = Parity.Space
                    ' An unknown letter is only logged; the parity keeps its previous value and
                    ' Configure can still succeed.
                    Case Else : log.WriteLine("Unsupported parity '{0}'.", paritystr)
                End Select
            End If
            If config.TryGetValue(CFG_PORTNAME, portNameStr) Then sp.PortName = portNameStr
            If config.TryGetValue(CFG_READ_TIMEOUT, readTimeoutStr) Then sp.ReadTimeout = CType(readTimeoutStr, Integer)
            If config.TryGetValue(CFG_SINGLE_WIRE, singleWireStr) Then SingleWireLink = CType(singleWireStr, Boolean)
            If config.TryGetValue(CFG_SEND_DELAY_MS, sendDelayStr) Then sendDelayMs = CType(sendDelayStr, Integer)
            If config.TryGetValue(CFG_STOPBITS, stopBitsStr) Then
                ' Needs an exact match, so text such as "1.0" is ignored without any log entry.
                Select Case stopBitsStr
                    Case "0" : sp.StopBits = StopBits.None
                    Case "1" : sp.StopBits = StopBits.One
                    Case "1.5" : sp.StopBits = StopBits.OnePointFive
                    Case "2" : sp.StopBits = StopBits.Two
                End Select
            End If
            If config.TryGetValue(CFG_WRITE_TIMEOUT, writeTimeoutStr) Then sp.WriteTimeout = CType(writeTimeoutStr, Integer)

            ' If Open fails it throws, which gives BadConfiguration rather than PortNotConfigured.
            sp.Open()
            If Not sp.IsOpen Then ec = ErrorCodes.PortNotConfigured
        Catch ex As Exception
            log.WriteLine("Configure({0}) exception: {1}", config, ex.ToString)
            ec = ErrorCodes.BadConfiguration
        End Try
        Return ec
    End Function

    Protected Friend Overrides Sub DiscardInBuffer()
        If sp.IsOpen Then sp.DiscardInBuffer()
    End Sub

    ''' <summary>
    ''' Produces the same keys and text forms that Configure reads, so the result can be passed
    ''' straight back to Configure.
    ''' </summary>
    Public Overrides Function GetConfiguration() As ConfigureDictionary
        Dim sParity As String = ""
        Select Case sp.Parity
            Case Parity.Even : sParity = "E"
            Case Parity.Mark : sParity = "M"
            Case Parity.None : sParity = "N"
            Case Parity.Odd : sParity = "O"
            Case Parity.Space : sParity = "S"
        End Select

        Dim sStopBits As String = ""
        Select Case sp.StopBits
            Case StopBits.None : sStopBits = "0"
            Case StopBits.One : sStopBits = "1"
            Case StopBits.OnePointFive : sStopBits = "1.5"
            Case StopBits.Two : sStopBits = "2"
        End Select

        Dim cd As New ConfigureDictionary
        With cd
            .Item(CFG_BAUDRATE) = CStr(sp.BaudRate)
            .Item(CFG_DATABITS) = CStr(sp.DataBits)
            .Item(CFG_PARITY) = sParity
            .Item(CFG_PORTNAME) = sp.PortName
            .Item(CFG_READ_TIMEOUT) = CStr(sp.ReadTimeout)
            .Item(CFG_SEND_DELAY_MS) = CStr(sendDelayMs)
            .Item(CFG_STOPBITS) = sStopBits
            .Item(CFG_SINGLE_WIRE) = CStr(SingleWireLink)
            .Item(CFG_WRITE_TIMEOUT) = CStr(sp.WriteTimeout)
        End With
        Return cd
    End Function

    Public Overrides Function GetPortNames() As List(Of String)
        Dim portNames As New List(Of String)
        portNames.AddRange(IO.Ports.SerialPort.GetPortNames)
        Return portNames
    End Function

    Public Overrides Function ReceiveMessage(ByRef message() As Byte, ByVal length As Integer) As ErrorCodes
        SyncLock Me
            If SingleWireLink Then
                If length = 0 Then
                    ' A zero length on a single-wire link means "whatever arrives": it waits one
                    ' read timeout and then takes every buffered byte, e.g. ReadTimeout 200 with 7
                    ' bytes buffered gives length 7.
                    Thread.Sleep(sp.ReadTimeout)
                    length += sp.BytesToRead
                Else
                    ' The sent bytes come back first on a shared wire, so they are read as well: a
                    ' 4-byte send and a 6-byte reply make length 10.
                    length += lastSentLen
                End If
            End If
            Dim tempData(0 To length - 1) As Byte
            Dim i As Integer
            Try
                i = 0
                Do
                    ' Read can return fewer bytes than requested, so the loop keeps reading until
                    ' length bytes arrive. A timeout throws out of the loop, and the bytes already
                    ' read are kept.
                    i += sp.Read(tempData, i, length - i)
                Loop While i < length
            Catch ex As Exception
                log.WriteLine("RX: {0}", ex.Message)
            End Try
            ' Shrinks the buffer to the bytes actually read, so a timeout returns shorter data
            ' while the method still returns Success.
            ReDim Preserve tempData(0 To i - 1)
            message = tempData

            log.WriteLine("RX: {0}", Utilities.CBytesToHex(tempData))
            lastSentLen = 0
        End SyncLock
        Return ErrorCodes.Success
    End Function

    Public Overrides Function SendMessage(ByVal message As Byte()) As ErrorCodes
        Dim ec As ErrorCodes = ErrorCodes.Failure
        SyncLock Me
            If sp.IsOpen Then
                ' Recorded before the write, so it is set even if the write then throws.
                lastSentLen = message.Length
                ' Waits sendDelayMs before every write to give the line time to turn around.
                Thread.Sleep(sendDelayMs)
                Dim tempData() As Byte = message
                log.WriteLine("TX: {0}", Utilities.CBytesToHex(tempData))
                Try
                    sp.Write(tempData, 0, tempData.Length)
                    ec = ErrorCodes.Success
                Catch ex As Exception
                    log.WriteLine("TX: {0}", ex.Message)
                    ec = ErrorCodes.Failure
                End Try
            End If
        End SyncLock
        Return ec
    End Function

    Protected Overrides Sub FreeUnmanagedResources()
        log.WriteLine("Disposing...")
        If sp.IsOpen Then sp.Close()
        log.WriteLine("Disposed.")
    End Sub
#End Region
End Class
End Namespace

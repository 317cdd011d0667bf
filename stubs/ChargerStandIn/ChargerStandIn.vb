' Stand-in for the chargers themselves: one QuiQ charger (single-wire Modbus RTU slave 37 on a
' loopback TCP port, reached through the FTDI stand-in or a COM pty) and one Qmax charger (CAN
' frames in UDP datagrams on a loopback port, reached through the CANLight stand-in). Started as
' a console program (ChargerStandIn.exe STATEFILE [TCPPORT] [UDPPORT], 5020 and 5021 by default)
' or in-process through this class. State is read from the file and kept in memory.
'
' State file, one item a line, numbers in hex, '#' starts a comment:
'   reg AAAA VVVV          QuiQ register AAAA holds VVVV (only listed registers exist)
'   factory OO HEX..       factory (calibration) block bytes from offset OO (128 bytes, else 0)
'   mem AAAA HEX..         debug memory (special file 4) bytes from address AAAA
'   event F NNNN HEX..     record NNNN of event queue F (5 charge, 6 system, 7 program), clear
'   greeting TEXT          the key-check greeting, record 270F of file 5 (rest of the line)
'   can RR VVVV            Qmax register RR holds VVVV
'
' Rules (the library's wire format):
' - Every request byte is sent back first (single wire), then the reply; a request ends at a
'   quiet gap and needs a good CRC and slave 37, else only the echo goes back.
' - Exception reply [slave, fc+80, code, crc]; an unknown register, record or address is code 2.
' - 17 read/write: writes first, in address order, then reads. 1110 written on a charger with no
'   1110 gives code 2 (boot loader). 1C20/1C22/1C24 written with the erase code (0 charge,
'   C0DE system and program) empty their queue; first/last (1C20..1C25) come from the queues,
'   0 and 0 when empty. 1441 written after 1440 = 4451 makes that id current (1102); 1441 reads
'   1102. 2000 = 4451 unlocks one factory packet write (45).
' - Programming: 1601 written after 1600 = 4451 with FF01 (software or loader) or FF02..FF0B
'   (slots 0..9) starts it; 41 packets in order from 0 are appended; 1602 reads the running CRC
'   of what came, as (crc[0] << 8) | crc[1] of its wire bytes; 0FF0 leaves programming. The
'   image counts only when its last packet was its own CRC (the CRC of all received bytes is 0).
'   Then slot n shows id = image bytes 0-1 low byte first at 1180+2n and version = bytes 2, 3
'   (Hi, Lo) at 1181+2n; software shows image bytes 0..3 at 1111..1114.
' - 46 read special: file 4 gives cnt bytes at address rec; files 5, 6, 7 give whole records;
'   47 write special (files 5, 6), record 0 appends a record numbered by its bytes 0-1 (low
'   first). Records go out, and come in, through the event cipher while 1C30 = 1.
' - 44/45 factory data: 64-byte packets 0 and 1.  08 echo: the reply is the request.
' - CAN: id = 12345 << 12 | slave 1 << 8 | direction << 7 | register. Len 0 reads ([exc, hi, lo]),
'   Len 2 writes ([exc]); DATA (34) frames carry up to 8 bytes while programming. 31 takes
'   0100/0101 (enter/leave disabled mode, after 30 = 4441), 1101/1201 (program CAN/main
'   software, in disabled mode) and 1000 (end programming); 32 reads the running CRC, and
'   writing it with that CRC accepts the image.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ChargerStandIn
    Implements IDisposable

    Private Const SLAVE As Byte = 37
    Private Const PASSWORD As Integer = &H4451
    Private Const GREETING_RECORD As Integer = &H270F
    Private Const FRAME_GAP_MS As Integer = 20

    Private ReadOnly registers As New Dictionary(Of Integer, Integer)
    Private ReadOnly factory(127) As Byte
    Private ReadOnly memory As New Dictionary(Of Integer, Byte)
    Private ReadOnly queues As New Dictionary(Of Integer, SortedDictionary(Of Integer, Byte()))
    Private greeting As Byte() = New Byte() {}
    Private ReadOnly canRegisters As New Dictionary(Of Integer, Integer)

    ' programming and unlock state
    Private pgmPassword, algPassword, calPassword, canPassword As Integer
    Private pgmMode As Integer = -1
    Private pgmNextPacket As Integer
    Private ReadOnly pgmData As New List(Of Byte)
    Private canMode As Integer = &H101

    Private tcp As TcpListener
    Private udp As UdpClient
    Private running As Boolean

    Public Sub New(ByVal stateFile As String)
        For Each file As Integer In New Integer() {5, 6, 7}
            queues(file) = New SortedDictionary(Of Integer, Byte())
        Next
        For Each raw As String In IO.File.ReadAllLines(stateFile)
            Dim line As String = raw.Split("#"c)(0).Trim()
            If line = "" Then Continue For
            Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Select Case f(0).ToLowerInvariant()
                Case "reg" : registers(Hex(f(1))) = Hex(f(2))
                Case "can" : canRegisters(Hex(f(1))) = Hex(f(2))
                Case "factory" : HexBytes(f(2)).CopyTo(factory, Hex(f(1)))
                Case "mem"
                    Dim bytes As Byte() = HexBytes(f(2))
                    For i As Integer = 0 To bytes.Length - 1
                        memory(Hex(f(1)) + i) = bytes(i)
                    Next
                Case "event" : queues(Hex(f(1)))(Hex(f(2))) = HexBytes(f(3))
                Case "greeting" : greeting = Text.Encoding.ASCII.GetBytes(line.Substring(f(0).Length).Trim())
                Case Else : Throw New InvalidDataException("Unknown state line: " & raw)
            End Select
        Next
    End Sub

    Private Shared Function Hex(ByVal text As String) As Integer
        Return Convert.ToInt32(text, 16)
    End Function

    Private Shared Function HexBytes(ByVal text As String) As Byte()
        Dim bytes(text.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(text.Substring(2 * i, 2), 16)
        Next
        Return bytes
    End Function

    Public ReadOnly Property QuiqPort As Integer
        Get
            Return CType(tcp.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property QmaxPort As Integer
        Get
            Return CType(udp.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Starts serving on loopback; port 0 takes a free port.</summary>
    Public Sub Start(ByVal tcpPort As Integer, ByVal udpPort As Integer)
        running = True
        tcp = New TcpListener(IPAddress.Loopback, tcpPort)
        tcp.Start()
        udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, udpPort))
        StartThread(AddressOf AcceptLoop)
        StartThread(AddressOf CanLoop)
    End Sub

    Private Shared Sub StartThread(ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
        tcp.Stop()
        udp.Close()
    End Sub

#Region " QuiQ: Modbus RTU over the single-wire line "

    Private Sub AcceptLoop()
        Try
            Do While running
                Dim client As Socket = tcp.AcceptSocket()
                StartThread(Sub() ServeLine(client))
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub ServeLine(ByVal client As Socket)
        client.NoDelay = True
        Dim buffer(4095) As Byte
        Try
            Do While running
                Dim frame As New List(Of Byte)
                Do
                    Dim n As Integer = client.Receive(buffer)
                    If n = 0 Then Exit Sub
                    frame.AddRange(buffer.Take(n))
                Loop While client.Poll(FRAME_GAP_MS * 1000, SelectMode.SelectRead)
                Dim request As Byte() = frame.ToArray()
                Dim reply As New List(Of Byte)(request)
                Dim answer As Byte() = Nothing
                If request.Length >= 4 AndAlso request(0) = SLAVE AndAlso Crc(request) = 0 Then
                    SyncLock Me
                        answer = Modbus(request.Take(request.Length - 2).ToArray())
                    End SyncLock
                End If
                If answer IsNot Nothing Then
                    reply.AddRange(answer)
                    Dim c As Integer = Crc(answer)
                    reply.Add(CByte(c And &HFF))
                    reply.Add(CByte(c >> 8))
                End If
                client.Send(reply.ToArray())
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Modbus CRC16 (polynomial A001, seed FFFF); low byte goes first on the wire.</summary>
    Public Shared Function Crc(ByVal data As IEnumerable(Of Byte)) As Integer
        Dim value As Integer = &HFFFF
        For Each b As Byte In data
            value = value Xor b
            For bit As Integer = 1 To 8
                value = If((value And 1) <> 0, (value >> 1) Xor &HA001, value >> 1)
            Next
        Next
        Return value
    End Function

    ''' <summary>The CRC of the programmed bytes so far, its wire bytes high byte first.</summary>
    Private Function RunningCrc() As Integer
        Dim c As Integer = Crc(pgmData)
        Return ((c And &HFF) << 8) Or (c >> 8)
    End Function

    Private Class ModbusException
        Inherits Exception
        Public ReadOnly Code As Byte
        Public Sub New(ByVal code As Byte)
            Me.Code = code
        End Sub
    End Class

    Private Shared Function Word(ByVal data As Byte(), ByVal index As Integer) As Integer
        Return data(index) * 256 + data(index + 1)
    End Function

    ''' <summary>Answers one request (without its CRC); Nothing means no reply.</summary>
    Private Function Modbus(ByVal req As Byte()) As Byte()
        Dim fc As Byte = req(1)
        Try
            Select Case fc
                Case &H8 : Return req
                Case &H17 : Return ReadWrite(req)
                Case &H41 : Return ProgramPacket(req)
                Case &H44 : Return ReadFactory(req)
                Case &H45 : Return WriteFactory(req)
                Case &H46 : Return ReadSpecial(req)
                Case &H47 : Return WriteSpecial(req)
                Case Else : Throw New ModbusException(1)
            End Select
        Catch ex As ModbusException
            Return New Byte() {SLAVE, CByte(fc Or &H80), ex.Code}
        Catch ex As IndexOutOfRangeException
            Return New Byte() {SLAVE, CByte(fc Or &H80), 3}
        End Try
    End Function

    Private Function ReadWrite(ByVal req As Byte()) As Byte()
        Dim rdAddr As Integer = Word(req, 2), rdCnt As Integer = Word(req, 4)
        Dim wrAddr As Integer = Word(req, 6), wrCnt As Integer = Word(req, 8)
        For i As Integer = 0 To wrCnt - 1
            WriteRegister(wrAddr + i, Word(req, 11 + 2 * i))
        Next
        Dim reply As New List(Of Byte) From {SLAVE, &H17, CByte(2 * rdCnt)}
        For i As Integer = 0 To rdCnt - 1
            Dim value As Integer = ReadRegister(rdAddr + i)
            reply.Add(CByte((value >> 8) And &HFF))
            reply.Add(CByte(value And &HFF))
        Next
        Return reply.ToArray()
    End Function

    ''' <summary>The event queue whose first/last registers (1C20..1C25) hold this address.</summary>
    Private Function QueueOf(ByVal address As Integer) As SortedDictionary(Of Integer, Byte())
        Return queues(5 + (address - &H1C20) \ 2)
    End Function

    Private Function QueueBound(ByVal address As Integer) As Integer
        Dim queue As SortedDictionary(Of Integer, Byte()) = QueueOf(address)
        If queue.Count = 0 Then Return 0
        Return If((address And 1) = 0, queue.Keys.First(), queue.Keys.Last())
    End Function

    Private Function ReadRegister(ByVal address As Integer) As Integer
        Select Case address
            Case &H1C20 To &H1C25 : Return QueueBound(address)
            Case &H1602 : Return RunningCrc()
            Case &H1441 : Return ReadRegister(&H1102)
        End Select
        If Not registers.ContainsKey(address) Then Throw New ModbusException(2)
        Return registers(address)
    End Function

    Private Sub WriteRegister(ByVal address As Integer, ByVal value As Integer)
        Select Case address
            Case &H1600 : pgmPassword = value
            Case &H1601
                If pgmPassword <> PASSWORD Then Throw New ModbusException(3)
                If value = &HFF0 Then
                    CommitImage()
                ElseIf value >= &HFF01 AndAlso value <= &HFF0B Then
                    pgmMode = value
                    pgmNextPacket = 0
                    pgmData.Clear()
                Else
                    Throw New ModbusException(3)
                End If
            Case &H1440 : algPassword = value
            Case &H1441
                If algPassword <> PASSWORD Then Throw New ModbusException(3)
                registers(&H1102) = value
            Case &H2000 : calPassword = value
            Case &H1C20, &H1C22, &H1C24
                If value <> If(address = &H1C20, 0, &HC0DE) Then Throw New ModbusException(3)
                QueueOf(address).Clear()
            Case Else
                If Not registers.ContainsKey(address) Then Throw New ModbusException(2)
                registers(address) = value
        End Select
    End Sub

    Private Function ProgramPacket(ByVal req As Byte()) As Byte()
        If pgmMode < 0 Then Throw New ModbusException(4)
        If Word(req, 2) <> pgmNextPacket Then Throw New ModbusException(3)
        pgmData.AddRange(req.Skip(5).Take(req(4)))
        pgmNextPacket += 1
        Return req.Take(5).ToArray()
    End Function

    Private Sub CommitImage()
        Dim image As Byte() = pgmData.ToArray()
        If pgmMode >= 0 AndAlso image.Length > 2 AndAlso Crc(image) = 0 Then
            If pgmMode = &HFF01 Then
                For i As Integer = 0 To 3
                    registers(&H1111 + i) = image(i)
                Next
            Else
                Dim slot As Integer = pgmMode - &HFF02
                registers(&H1180 + 2 * slot) = image(0) + image(1) * 256
                registers(&H1181 + 2 * slot) = image(2) * 256 + image(3)
            End If
        End If
        pgmMode = -1
        pgmData.Clear()
    End Sub

    Private Function ReadFactory(ByVal req As Byte()) As Byte()
        Dim offset As Integer = req(2) * 64, length As Integer = req(3)
        If offset + length > factory.Length Then Throw New ModbusException(3)
        Return req.Take(4).Concat(factory.Skip(offset).Take(length)).ToArray()
    End Function

    Private Function WriteFactory(ByVal req As Byte()) As Byte()
        Dim offset As Integer = req(2) * 64, length As Integer = req(3)
        If calPassword <> PASSWORD Then Throw New ModbusException(3)
        If offset + length > factory.Length Then Throw New ModbusException(3)
        Array.Copy(req, 4, factory, offset, length)
        calPassword = 0
        Return req.Take(4).ToArray()
    End Function

    Private ReadOnly Property Encrypted As Boolean
        Get
            Return registers.ContainsKey(&H1C30) AndAlso registers(&H1C30) = 1
        End Get
    End Property

    ''' <summary>The event cipher: the same self-inverse transform as stubs/encryptlib.c.</summary>
    Private Function Cipher(ByVal data As Byte()) As Byte()
        If Not Encrypted Then Return data
        Dim out(data.Length - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            out(i) = CByte(data(i) Xor ((&HA5 + 31 * i) And &HFF))
        Next
        Return out
    End Function

    Private Function ReadSpecial(ByVal req As Byte()) As Byte()
        Dim file As Integer = Word(req, 2)
        Dim body As New List(Of Byte)
        For pos As Integer = 5 To 5 + req(4) - 1 Step 3
            Dim record As Integer = Word(req, pos), count As Integer = req(pos + 2)
            Dim data As Byte()
            If file = 4 Then
                ReDim data(count - 1)
                For i As Integer = 0 To count - 1
                    If Not memory.TryGetValue(record + i, data(i)) Then Throw New ModbusException(2)
                Next
            ElseIf file = 5 AndAlso record = GREETING_RECORD AndAlso greeting.Length > 0 Then
                data = Cipher(greeting)
            ElseIf queues.ContainsKey(file) AndAlso queues(file).ContainsKey(record) Then
                data = Cipher(queues(file)(record))
            Else
                Throw New ModbusException(2)
            End If
            body.AddRange(New Byte() {req(pos), req(pos + 1), CByte(data.Length)})
            body.AddRange(data)
        Next
        Return req.Take(4).Concat({CByte(body.Count)}).Concat(body).ToArray()
    End Function

    Private Function WriteSpecial(ByVal req As Byte()) As Byte()
        Dim file As Integer = Word(req, 2)
        If file <> 5 AndAlso file <> 6 Then Throw New ModbusException(2)
        Dim body As New List(Of Byte)
        Dim pos As Integer = 5
        Do While pos < 5 + req(4)
            Dim length As Integer = req(pos + 2)
            If Word(req, pos) <> 0 Then Throw New ModbusException(2)
            Dim record As Byte() = Cipher(req.Skip(pos + 3).Take(length).ToArray())
            queues(file)(record(0) + record(1) * 256) = record
            body.AddRange(req.Skip(pos).Take(3))
            pos += 3 + length
        Loop
        Return req.Take(4).Concat({CByte(body.Count)}).Concat(body).ToArray()
    End Function

#End Region

#Region " Qmax: CAN frames in UDP datagrams "

    Private Sub CanLoop()
        Try
            Do While running
                Dim sender As New IPEndPoint(IPAddress.Any, 0)
                Dim frame As Byte() = udp.Receive(sender)
                If frame.Length <> 14 Then Continue Do
                Dim id As Integer = BitConverter.ToInt32(frame, 0)
                ' only requests (direction 0) to slave 1 of this charger
                If (id >> 12) <> &H12345 OrElse ((id >> 8) And &HF) <> 1 OrElse (id And &H80) <> 0 Then Continue Do
                Dim data As Byte()
                SyncLock Me
                    data = CanRequest(id And &H7F, frame.Skip(6).Take(frame(5)).ToArray())
                End SyncLock
                Dim reply(13) As Byte
                BitConverter.GetBytes(id Or &H80).CopyTo(reply, 0)
                reply(4) = frame(4)
                reply(5) = CByte(data.Length)
                data.CopyTo(reply, 6)
                udp.Send(reply, reply.Length, sender)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Function CanRequest(ByVal register As Integer, ByVal data As Byte()) As Byte()
        Try
            If register = &H34 Then
                If pgmMode < 0 Then Throw New ModbusException(4)
                pgmData.AddRange(data)
                Return New Byte() {0}
            End If
            If data.Length = 0 Then
                Dim value As Integer
                Select Case register
                    Case &H30 : value = canPassword
                    Case &H31 : value = canMode
                    Case &H32 : value = RunningCrc()
                    Case Else
                        If Not canRegisters.TryGetValue(register, value) Then Throw New ModbusException(2)
                End Select
                Return New Byte() {0, CByte((value >> 8) And &HFF), CByte(value And &HFF)}
            End If
            Dim written As Integer = Word(data, 0)
            Select Case register
                Case &H30 : canPassword = written
                Case &H31
                    Select Case written
                        Case &H100, &H101
                            If canPassword <> &H4441 Then Throw New ModbusException(3)
                        Case &H1101, &H1201
                            If canMode <> &H100 Then Throw New ModbusException(4)
                            pgmMode = written
                            pgmData.Clear()
                            Return New Byte() {0}
                        Case &H1000
                            pgmMode = -1
                            Return New Byte() {0}
                        Case Else
                            Throw New ModbusException(3)
                    End Select
                    canMode = written
                Case &H32
                    If pgmMode < 0 OrElse written <> RunningCrc() Then Throw New ModbusException(4)
                Case Else
                    Throw New ModbusException(2)
            End Select
            Return New Byte() {0}
        Catch ex As ModbusException
            Return New Byte() {ex.Code}
        End Try
    End Function

#End Region

End Class

Public Module Program
    Public Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: ChargerStandIn STATEFILE [TCPPORT] [UDPPORT]")
            Environment.Exit(2)
        End If
        Dim standIn As New ChargerStandIn(args(0))
        standIn.Start(If(args.Length > 1, CInt(args(1)), 5020), If(args.Length > 2, CInt(args(2)), 5021))
        Console.WriteLine("QuiQ charger on 127.0.0.1:{0} (TCP), Qmax charger on 127.0.0.1:{1} (UDP)", standIn.QuiqPort, standIn.QmaxPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

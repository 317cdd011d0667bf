Imports System

Imports System.Data
Imports System.IO

Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Partial Public Class EncFile
    Inherits DataSet
    ''' <summary>
    ''' Path of the last file loaded successfully through ReadENC(filename). GetEncData reopens this
    ''' path for each lookup, so lookups return False until a named file has been read. Loading from
    ''' a bare stream leaves it unchanged.
    ''' </summary>
    Private m_fileName As String = ""

    ''' <summary>
    ''' Length in code units of the longest entity ParseChunk decodes (&amp;#xHH; and &amp;quot;).
    ''' The constants after it are character codes compared against the text while recognizing
    ''' entities.
    ''' </summary>
    Const MAX_DEFN_SIZE = 6
    Const POUNDSIGN_VAL = 35
    Const AMPERSAND_VAL = 38
    Const SEMICOLON_VAL = 59
    Const CHAR_q_VAL = 113
    Const CHAR_u_VAL = 117
    Const CHAR_o_VAL = 111
    Const CHAR_t_VAL = 116

    Const CHAR_l_VAL = 108
    Const CHAR_g_VAL = 103
    Const CHAR_a_VAL = 97
    Const CHAR_m_VAL = 109
    Const CHAR_p_VAL = 112
    Const CHAR_x_VAL = 120

    ' Note: if you are making any changes in this file parseData code
    ' make sure to synchronize it with TorvaNoApp\lib\Utilities.cs file

    ' Placeholder key; the real file key goes here.
    ReadOnly key() As Byte = {&H11, &H22, &H33, &H44, &H55, &H66, &H77, &H88}
    ''' <summary>
    ''' Passed together with key to every DES decryptor. Key and iv are each eight bytes, which is
    ''' the DES key and block size.
    ''' </summary>
    ReadOnly iv() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Receives exception text from ReadENC and GetEncData; the parsing helpers write to Trace
    ''' instead.
    ''' </summary>
    Private log As New ErrorLog("EncFile")

    ''' <summary>
    ''' Stores the path only when the stream was recognized and loaded, so later GetSWData-style
    ''' calls reopen a file with a recognized header.
    ''' </summary>
    Public Function ReadENC(ByVal filename As String) As Boolean
        Dim fReturn As Boolean = False
        Try
            Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            fReturn = Me.ReadENC(fs)
            If fReturn Then
                m_fileName = filename
            End If
        Catch e As Exception
            log.WriteLine(e.ToString)
        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' The first two bytes act as a format tag and are consumed before decoding, so the cipher or
    ''' gzip data begins at the third byte. A match with the first two key bytes means DES-encrypted
    ''' gzip, and the fixed pair in the ElseIf means plain gzip. Either way the decompressed XML is
    ''' loaded into this DataSet. Unknown tags and exceptions dispose the stream and return False.
    ''' </summary>
    Public Function ReadENC(ByVal inFile As Stream) As Boolean
        Dim fReturn As Boolean = False
        Try
            Dim nFirstByte As Integer = inFile.ReadByte()
            Dim nSecondByte As Integer = inFile.ReadByte()

            If nFirstByte = key(0) And nSecondByte = key(1) Then
                Dim cs As CryptoStream
                Dim DES As DESCryptoServiceProvider
                DES = New DESCryptoServiceProvider

                ' Decryption runs first and decompression reads its output, so the file holds gzip
                ' data that was then encrypted.
                cs = New CryptoStream(inFile, _
                    DES.CreateDecryptor(key, iv), _
                    CryptoStreamMode.Read)

                Dim objstream As New GZipStream(cs, CompressionMode.Decompress, False)
                Me.ReadXml(objstream)
                objstream.Dispose()

                fReturn = True
            ElseIf nFirstByte = &H47 And nSecondByte = &H31 Then
                Dim objstream As New GZipStream(inFile, CompressionMode.Decompress, False)
                Me.ReadXml(objstream)
                objstream.Dispose()

                fReturn = True
            Else
                inFile.Dispose()
            End If
        Catch ex As Exception
            log.WriteLine(ex.ToString())
            inFile.Dispose()
        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' Builds the byte prefix that opens the wanted element, and GetEncData cuts the payload out of
    ''' the raw text after it. For example, version 1.2 gives the bytes of Software version="1.2",
    ''' quotes included.
    ''' </summary>
    Public Function GetSWData(ByVal strVerSW As String, ByRef bufData() As Byte) As Boolean
        bufData = Nothing
        Dim startBuf() As Byte
        startBuf = GenerateSWStartSearch(strVerSW)
        Return GetEncData(bufData, startBuf)
    End Function

    ''' <summary>
    ''' Same lookup as GetSWData, with a CanSoftware prefix built inline.
    ''' </summary>
    Public Function GetCanSWData(ByVal strVerSW As String, ByRef bufData() As Byte) As Boolean
        bufData = Nothing
        Return GetEncData(bufData, Utilities.CStrToBytes(String.Format("CanSoftware version={0}{1}{0}", Chr(&H22), strVerSW)))
    End Function

    ''' <summary>
    ''' Same lookup, keyed on a SoftwareLow element's loaderVersion attribute.
    ''' </summary>
    Public Function GetSWLowData(ByVal strLoaderVerSW As String, ByRef bufData() As Byte) As Boolean
        bufData = Nothing
        Dim startBuf() As Byte
        startBuf = GenerateSWLowStartSearch(strLoaderVerSW)
        Return GetEncData(bufData, startBuf)
    End Function

    ''' <summary>
    ''' Same lookup, keyed on both the algorithm id and the version of the given row.
    ''' </summary>
    Public Function GetAlgData(ByVal algFile As AlgorithmRow, ByRef bufData() As Byte) As Boolean
        bufData = Nothing
        Dim startBuf() As Byte
        startBuf = GenerateAlgStartSearch(algFile.algId, algFile.algVersion)
        Return GetEncData(bufData, startBuf)
    End Function

    ''' <summary>
    ''' Works on the raw decompressed text rather than the loaded DataSet. It reopens m_fileName,
    ''' repeats ReadENC's header test, turns the text into an array of UTF-16 code units and has
    ''' ExtractData decode the value after startBuf. Returns False when no file is stored, on an
    ''' unknown header, or when either step fails.
    ''' </summary>
    Private Function GetEncData(ByRef bufData() As Byte, ByVal startBuf() As Byte) As Boolean
        Dim fReturn As Boolean = False
        If m_fileName = "" OrElse Not (File.Exists(m_fileName)) Then
            Return False
        End If

        Try
            Dim fs As New FileStream(m_fileName, FileMode.Open, FileAccess.Read)
            Dim nFirstByte As Integer = fs.ReadByte()
            Dim nSecondByte As Integer = fs.ReadByte()

            If nFirstByte = key(0) And nSecondByte = key(1) Then
                Dim cs As CryptoStream
                Dim DES As DESCryptoServiceProvider
                DES = New DESCryptoServiceProvider

                cs = New CryptoStream(fs, _
                    DES.CreateDecryptor(key, iv), _
                    CryptoStreamMode.Read)

                Dim objstream As New GZipStream(cs, CompressionMode.Decompress, False)

                ' Placeholder only; ReadIntoBuffer replaces it through its ByRef parameter, and
                ' AndAlso skips ExtractData when reading fails.
                Dim nBufArray(0) As Integer
                fReturn = ReadIntoBuffer(objstream, nBufArray) AndAlso ExtractData(nBufArray, bufData, startBuf)

                objstream.Dispose()
            ElseIf nFirstByte = &H47 And nSecondByte = &H31 Then
                Dim objstream As New GZipStream(fs, CompressionMode.Decompress, False)

                Dim nBufArray(0) As Integer
                fReturn = ReadIntoBuffer(objstream, nBufArray) AndAlso ExtractData(nBufArray, bufData, startBuf)

                objstream.Dispose()
            Else
                fs.Dispose()
            End If
        Catch ex As Exception
            log.WriteLine(ex.ToString())
        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' Produces a 512-byte image filled with 0xFF except for the fixed 42-byte prefix from
    ''' tmpBufAlg, plus a fixed two-byte crcArr. It reads no file and does not need ReadENC first.
    ''' </summary>
    Public Function GetBlankAlgData(ByRef bufData() As Byte, ByRef crcArr() As Byte) As Boolean
        Dim fReturn As Boolean = False
        Const BUF_SIZE = 512
        Dim tmpBufAlg() As Byte = {&HE7, &H3, &H0, &H1, &H1, &H5, &H0, &H0, &H5, &H0,
           &H1, &H0, &H9, &HE, &H0, &H0, &H0, &H0, &H47, &HCC,
           &HD3, &H69, &H5C, &H54, &H24, &HFB, &H53, &HA8, &HBE, &HAE,
           &HFA, &HAD, &H60, &H8, &H0, &H10, &HA2, &H10, &H5, &H0,
           &H81, &H10}

        Try
            Dim cDefSize As Integer = BUF_SIZE
            ReDim bufData(0 To cDefSize - 1)

            For i = 0 To cDefSize - 1
                bufData.SetValue(CByte(&HFF), i)
            Next
            ' GetUpperBound(0) + 1 is the element count, 42 here, so only the prefix is
            ' overwritten and the remaining 470 bytes stay 0xFF.
            Array.Copy(tmpBufAlg, 0, bufData, 0, tmpBufAlg.GetUpperBound(0) + 1)

            For i = 0 To cDefSize - 1
                ' Dumps the whole buffer as hex for diagnostics only; it does not affect the
                ' result.
                Trace.Write(Utilities.CByteToHex(bufData.GetValue(i)) + ",")
            Next

            ReDim crcArr(1)
            crcArr.SetValue(CByte(&HAB), 0)
            crcArr.SetValue(CByte(&HB2), 1)

            fReturn = True
        Catch ex As Exception
            Trace.WriteLine("Failed GetBlankAlgData")
        End Try
        Return fReturn
    End Function

    Private Function GenerateSWLowStartSearch(ByVal strVerSW As String) As Byte()
        Dim bufData() As Byte
        Dim strData As String
        Dim lenBuf As Integer

        ' With loader version 3 this yields SoftwareLow loaderVersion="3". Chr(&H22) supplies the
        ' quotation marks so the prefix matches the attribute as written in the text.
        strData = String.Format("SoftwareLow loaderVersion={0}{1}{0}", Chr(&H22), strVerSW)
        lenBuf = strData.Length()
        bufData = Utilities.CStrToBytes(strData)

        Return bufData
    End Function

    Private Function GenerateSWStartSearch(ByVal strVerSW As String) As Byte()
        Dim bufData() As Byte
        Dim strData As String
        Dim lenBuf As Integer

        strData = String.Format("Software version={0}{1}{0}", Chr(&H22), strVerSW)
        lenBuf = strData.Length()
        bufData = Utilities.CStrToBytes(strData)

        Return bufData
    End Function

    Private Function GenerateAlgStartSearch(ByVal nAlgId As Integer, ByVal strAlgVersion As String) As Byte()
        Dim bufData() As Byte
        Dim lenBuf As Integer
        Dim strData As String

        ' For algId 5 and version 2 this gives Algorithm algId="5" algVersion="2". Both attributes
        ' must appear in this order with single spaces for FindIdx to match.
        strData = String.Format("Algorithm algId={0}{1}{0} algVersion={0}{2}{0}", Chr(&H22), nAlgId, strAlgVersion)
        lenBuf = strData.Length()
        bufData = Utilities.CStrToBytes(strData)

        Return bufData
    End Function

    ''' <summary>
    ''' Decodes the stream as UTF-8 text and returns one Integer per UTF-16 code unit, so the search
    ''' helpers can compare character codes directly. Characters are copied through their in-memory
    ''' bytes and reassembled from low/high byte pairs. Returns False if decoding throws.
    ''' </summary>
    Private Function ReadIntoBuffer(ByVal stream As GZipStream, ByRef nBuf() As Integer) As Boolean
        Dim reader As New StreamReader(stream, System.Text.Encoding.UTF8)
        Dim nChrRead As Integer = 0 ' Number of characters read from the XML file each time
        Dim nTotalRead As Integer = 0
        Dim nBufIdx As Integer
        Const nBufferSize As Integer = 512
        Dim charBuffer(0 To nBufferSize) As Char
        ' Holds one block of chars as bytes: 512 chars need 1024 bytes, which fits in its 1025
        ' elements.
        Dim buffer(0 To nBufferSize * 2) As Byte
        Dim binBuffer(0 To 200000) As Byte
        Dim bSuccess As Boolean = False

        Try
            'Read data from file
            Do
                nChrRead = reader.ReadBlock(charBuffer, 0, nBufferSize)
                If nChrRead > 0 Then
                    ' Growth to twice the length plus one always exceeds the 1024 bytes a single
                    ' block can add, so one ReDim per block is enough.
                    If nTotalRead + nChrRead * 2 > binBuffer.Length Then ReDim Preserve binBuffer(binBuffer.Length * 2)
                    System.Buffer.BlockCopy(charBuffer, 0, buffer, 0, nChrRead * 2)
                    Dim n As Byte
                    For nBufIdx = 0 To nChrRead * 2 - 1
                        n = buffer(nBufIdx)
                        binBuffer.SetValue(n, nTotalRead + nBufIdx)
                    Next
                    nTotalRead = nTotalRead + nChrRead * 2
                End If
            Loop Until nChrRead < 1 ' No more data to read, we are done
            Dim nBufSz, i As Integer
            Dim highByte, lowByte As Byte
            Dim nValue As Integer

            ' nTotalRead is always even, so this is the upper bound for nTotalRead / 2 elements.
            ' For example, 3 chars give 6 bytes and bound 2, so elements 0 to 2. Empty text gives
            ' bound -1 and an empty array.
            nBufSz = (nTotalRead - 2) \ 2
            ReDim nBuf(nBufSz)
            For i = 0 To nBufSz
                lowByte = binBuffer.GetValue(i * 2)
                highByte = binBuffer.GetValue(i * 2 + 1)
                ' Rebuilds the code unit as low + high * 256; for example, bytes 0xAC and 0x20
                ' give 0x20AC.
                nValue = CInt(lowByte + CInt(highByte) * 256)
                nBuf.SetValue(nValue, i)
            Next

            bSuccess = True
        Catch e As Exception
            Trace.WriteLine("Failed")
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Locates the element by startBuf, then the arrConfig marker after it. The value taken lies
    ''' between the first arrData code after that marker and the last arrData code before the
    ''' closing-marker match that precedes the first arrChar sequence. ParseArray unescapes the
    ''' codes from nIdx3 to nIdx5 inclusive into dataBuf.
    ''' </summary>
    Private Function ExtractData(ByVal nBuf() As Integer, ByRef dataBuf() As Byte, ByRef startBuf() As Byte) As Boolean
        Dim fReturn As Boolean = False
        Try
            Dim arrEncFileStart() As Integer
            Dim arr() As Integer
            Dim nIdx1, nIdx2, nIdx3, nIdx4, nIdx5, nIdx6 As Integer
            'Read the code sequence for encription file start.

            ReDim arrEncFileStart(startBuf.Length - 1)
            Dim idx As Integer
            Dim n As Integer
            For idx = 0 To startBuf.Length - 1
                n = CInt(startBuf.GetValue(idx))
                arrEncFileStart.SetValue(n, idx)
            Next

            Dim arrConfig() As Integer = {&H64, &H61, &H74, &H61}
            Dim arrData() As Integer = {&H22}
            Dim arrChar() As Integer = {&H2F, &H3E}
            Dim arrConfigClosingChar() As Integer = {&H63, &H72, &H63}

            ' Each search starts where the previous match was found, so the markers must appear in
            ' this order after the element prefix. FindIdx returns -1 when a sequence is absent.
            nIdx1 = FindIdx(nBuf, arrEncFileStart, 0)
            nIdx2 = FindIdx(nBuf, arrConfig, nIdx1)
            ' The +1 steps past the opening arrData code itself, so nIdx3 is the first payload
            ' code.
            nIdx3 = FindIdx(nBuf, arrData, nIdx2 + arrConfig.GetUpperBound(0) + 1) + 1

            nIdx4 = FindIdx(nBuf, arrChar, nIdx3)

            ' Find End index for configuration file - Search from the end 
            nIdx6 = ReverseFindIdx(nBuf, arrConfigClosingChar, nIdx4) - 1

            'Find End index for configuration file data.
            nIdx5 = ReverseFindIdx(nBuf, arrData, nIdx6) - 1

            ' The payload length is nIdx5 - nIdx3 + 1; for example, nIdx3 = 40 and nIdx5 = 49 copy
            ' ten codes. Exceptions from these calls are caught below and give False.
            ReDim arr(nIdx5 - nIdx3)
            Array.Copy(nBuf, nIdx3, arr, 0, (nIdx5 - nIdx3 + 1))
            fReturn = ParseArray(arr, (nIdx5 - nIdx3 + 1), dataBuf)

        Catch ex As Exception
            Trace.WriteLine("Failed ExtractData")
        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' Walks the codes left to right, letting ParseChunk decode one entity or one character at a
    ''' time and appending each result as a byte. nConsumed is at least 1 on every call, so the loop
    ''' always advances. A negative result is traced and skipped while decoding continues, and the
    ''' flag reports it at the end. If nSize is 0, arrBytes stays Nothing and the result is True.
    ''' </summary>
    Private Function ParseArray(ByVal nBuf() As Integer, ByVal nSize As Integer, ByRef arrBytes() As Byte) As Boolean
        Dim fSuccess As Boolean = True
        Dim nTotalRead As Integer = 0
        Dim nRead As Integer = 0
        Dim nConsumed As Integer
        Dim nResult As Integer
        Dim nRemain As Integer
        Dim wRetVal As Byte
        arrBytes = Nothing

        Do While nTotalRead < nSize
            nRemain = nSize - nTotalRead
            nResult = ParseChunk(nBuf, nTotalRead, nRemain, nConsumed)
            nTotalRead = nTotalRead + nConsumed
            If nResult < 0 Then
                fSuccess = False
                Trace.WriteLine("Error in position " + nTotalRead.ToString)
            Else
                ' Keeps the low eight bits, so a code unit above 0xFF that the table does not
                ' handle, such as 0x141, becomes 0x41.
                wRetVal = CByte(nResult And &HFF)
                AddByte(arrBytes, wRetVal)
            End If
        Loop
        Return fSuccess
    End Function

    ''' <summary>
    ''' Tries entity forms five, then six, then four codes long, and otherwise takes a single code.
    ''' Each stage runs only if the earlier ones found nothing and enough codes remain. nConsumed is
    ''' overwritten by each stage tried, so it ends as the length of the matching form, or 1. For
    ''' example, &amp;#x41; fails the five-code test because its fifth code is not a semicolon, then
    ''' matches six codes and returns 0x41.
    ''' </summary>
    Private Function ParseChunk(ByRef nBuf() As Integer, ByVal nPos As Integer, ByVal nRemain As Integer, ByRef nConsumed As Integer) As Integer
        Dim dwRetVal As Integer = -1
        Dim nLastVal As Integer
        nLastVal = nBuf.GetValue(nPos)

        ' Five codes cover &#xH; with one hex digit, and &amp;.
        If nRemain >= 5 Then
            nConsumed = 5
            Dim n1, n2, n3, n4 As Integer
            n1 = nBuf.GetValue(nPos + 1)
            n2 = nBuf.GetValue(nPos + 2)
            n3 = nBuf.GetValue(nPos + 3)
            n4 = nBuf.GetValue(nPos + 4)
            If nLastVal = AMPERSAND_VAL Then
                If n1 = POUNDSIGN_VAL Then
                    If n2 = CHAR_x_VAL Then
                        If n4 = SEMICOLON_VAL Then
                            dwRetVal = Me.GetNumberVal(n3)
                        End If
                    End If
                ElseIf n1 = CHAR_a_VAL AndAlso n2 = CHAR_m_VAL AndAlso n3 = CHAR_p_VAL AndAlso n4 = SEMICOLON_VAL Then
                    dwRetVal = AMPERSAND_VAL
                End If
            End If
        End If

        ' Six codes cover &#xHH; with two hex digits, and &quot;, which yields 0x22.
        If dwRetVal = -1 AndAlso nRemain >= MAX_DEFN_SIZE Then
            nConsumed = MAX_DEFN_SIZE
            Dim n1, n2, n3, n4, n5 As Integer
            n1 = nBuf.GetValue(nPos + 1)
            n2 = nBuf.GetValue(nPos + 2)
            n3 = nBuf.GetValue(nPos + 3)
            n4 = nBuf.GetValue(nPos + 4)
            n5 = nBuf.GetValue(nPos + 5)
            If nLastVal = AMPERSAND_VAL Then
                If n1 = POUNDSIGN_VAL Then
                    If n2 = CHAR_x_VAL Then
                        If n5 = SEMICOLON_VAL Then
                            dwRetVal = Me.GetNumberVal(n3, n4)
                        End If
                    End If
                ElseIf n1 = CHAR_q_VAL AndAlso n2 = CHAR_u_VAL AndAlso n3 = CHAR_o_VAL AndAlso n4 = CHAR_t_VAL AndAlso n5 = SEMICOLON_VAL Then
                    dwRetVal = &H22
                End If
            End If
        End If

        ' Four codes cover &lt; and &gt;.
        If dwRetVal = -1 AndAlso nRemain >= 4 Then
            nConsumed = 4
            Dim n1, n2, n3 As Integer
            n1 = nBuf.GetValue(nPos + 1)
            n2 = nBuf.GetValue(nPos + 2)
            n3 = nBuf.GetValue(nPos + 3)
            If nLastVal = AMPERSAND_VAL Then
                If n1 = CHAR_l_VAL AndAlso n2 = CHAR_t_VAL AndAlso n3 = SEMICOLON_VAL Then
                    dwRetVal = &H3C ' Character "<"
                ElseIf n1 = CHAR_g_VAL AndAlso n2 = CHAR_t_VAL AndAlso n3 = SEMICOLON_VAL Then
                    dwRetVal = &H3E 'Character  ">"
                End If
            End If
        End If

        ' Plain character: the code points listed below map back to single-byte values from 0x80
        ' to 0x9F, undoing how those byte values appear as Unicode characters in the text. Any
        ' other code is returned unchanged, and ParseArray truncates it to a byte.
        If dwRetVal = -1 Then
            nConsumed = 1

            ' &H80 = &H20AC   &H20AC ==> &#8364;

            Select Case nLastVal
                Case &H20AC
                    dwRetVal = &H80
                Case &H201A
                    dwRetVal = &H82
                Case &H192
                    dwRetVal = &H83
                Case &H201E
                    dwRetVal = &H84
                Case &H2026
                    dwRetVal = &H85
                Case &H2020
                    dwRetVal = &H86
                Case &H2021
                    dwRetVal = &H87
                Case &H2C6
                    dwRetVal = &H88
                Case &H2030
                    dwRetVal = &H89
                Case &H160
                    dwRetVal = &H8A
                Case &H2039
                    dwRetVal = &H8B
                Case &H152
                    dwRetVal = &H8C
                Case &H17D
                    dwRetVal = &H8E
                Case &H2018
                    dwRetVal = &H91
                Case &H2019
                    dwRetVal = &H92
                Case &H201C
                    dwRetVal = &H93
                Case &H201D
                    dwRetVal = &H94
                Case &H2022
                    dwRetVal = &H95
                Case &H2013
                    dwRetVal = &H96
                Case &H2014
                    dwRetVal = &H97
                Case &H2DC
                    dwRetVal = &H98
                Case &H2122
                    dwRetVal = &H99
                Case &H161
                    dwRetVal = &H9A
                Case &H203A
                    dwRetVal = &H9B
                Case &H153
                    dwRetVal = &H9C
                Case &H17E
                    dwRetVal = &H9E
                Case &H178
                    dwRetVal = &H9F
                Case Else
                    dwRetVal = nLastVal
            End Select
        End If
        Return dwRetVal
    End Function

    ''' <summary>
    ''' Converts the code of one hex digit to its value. Only 0 to 9 and uppercase A to F are
    ''' recognized; anything else, lowercase included, is traced and counts as 0.
    ''' </summary>
    Private Function GetNumberVal(ByVal nVal As Integer) As Integer
        Dim fReturn As Integer = 0

        If nVal >= &H30 AndAlso nVal <= &H39 Then
            ' 0-9
            fReturn = nVal - &H30
        ElseIf nVal >= &H41 AndAlso nVal <= &H46 Then
            ' A-F
            fReturn = nVal - &H41 + &HA
        Else
            Trace.WriteLine("There was an error in conversion!")
        End If
        Return fReturn
    End Function

    ''' <summary>
    ''' Combines two digits as high * 16 + low; for example, the codes for F and F give 255.
    ''' </summary>
    Private Function GetNumberVal(ByVal nHighVal As Integer, ByVal nLowVal As Integer) As Integer
        Dim fReturn As Integer = 0

        fReturn = GetNumberVal(nHighVal) * &H10 + GetNumberVal(nLowVal)

        Return fReturn
    End Function

    ''' <summary>
    ''' Grows the array by one element per byte with ReDim Preserve. Nothing is treated as empty, so
    ''' the first call creates a one-element array.
    ''' </summary>
    Private Sub AddByte(ByRef arrBytes() As Byte, ByVal byteVal As Byte)
        If IsNothing(arrBytes) Then
            ReDim arrBytes(0)
            arrBytes.SetValue(byteVal, 0)
        Else
            Dim nASize As Integer = arrBytes.GetUpperBound(0) + 1
            ReDim Preserve arrBytes(nASize)
            arrBytes.SetValue(byteVal, nASize)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first start index at or after nStart where all of arrData matches consecutively,
    ''' or -1. The outer loop's last start is nBuf's upper bound minus the pattern length. bMatch is
    ''' set only after the last pattern element compares equal.
    ''' </summary>
    Private Function FindIdx(ByVal nBuf() As Integer, ByRef arrData() As Integer, ByVal nStart As Integer) As Integer
        Dim bMatch As Boolean = False
        Dim i As Integer
        Dim nRetIdx As Integer = -1
        Dim nSize As Integer = arrData.GetUpperBound(0) + 1


        For idxSearchStart As Integer = nStart To nBuf.GetUpperBound(0) - nSize
            For CompIdx As Integer = 0 To nSize - 1
                i = CInt(arrData.GetValue(CompIdx))
                If i <> CInt(nBuf.GetValue(idxSearchStart + CompIdx)) Then Exit For
                If CompIdx = (nSize - 1) Then
                    bMatch = True
                    Exit For
                End If
            Next
            If bMatch Then
                nRetIdx = idxSearchStart
                Exit For
            End If
        Next

        Return nRetIdx
    End Function

    ''' <summary>
    ''' Scans start positions downward from nStart and returns the highest one at or below nStart
    ''' where arrData matches, or -1. Start positions below the pattern length are never examined.
    ''' </summary>
    Private Function ReverseFindIdx(ByVal nBuf() As Integer, ByRef arrData() As Integer, ByVal nStart As Integer) As Integer
        Dim bMatch As Boolean = False
        Dim i As Integer
        Dim nSmallSize As Integer = arrData.GetUpperBound(0) + 1
        Dim nRetIdx As Integer = -1

        For idxSearchStart As Integer = nStart To nSmallSize Step -1
            For CompIdx As Integer = 0 To nSmallSize - 1
                i = CInt(arrData.GetValue(CompIdx))
                If i <> CInt(nBuf.GetValue(idxSearchStart + CompIdx)) Then Exit For
                If CompIdx = (nSmallSize - 1) Then
                    bMatch = True
                    Exit For
                End If
            Next
            If bMatch Then
                nRetIdx = idxSearchStart
                Exit For
            End If
        Next

        Return nRetIdx
    End Function
End Class

' Shared, stateless conversion helpers: clamping and min/max, moves between byte arrays,
' space-separated hex text and strings that carry one byte per character, big-endian packing of
' 16- and 32-bit values, fixed-point (Q-format) to double, FAT date/time packing, and timestamp
' text. CHexToInt is the core hex parser; CHexToBytes and CHexToChr route through it, so its 65535
' error value becomes 255 in their output. Many converters saturate out-of-range input instead of
' throwing. The 16-bit helpers mostly use big-endian order (high byte first); C4BytesToLong is the
' little-endian exception.
Imports System.Text

Public Module Utilities

    ''' <summary>
    ''' These are mutable public fields rather than constants, so any code can reassign them; 86400
    ''' is 24 times 3600.
    ''' </summary>
    Public NUMSECSINDAY As Integer = 86400
    Public NUMSECSINHOUR As Integer = 3600
    Public EARLIEST_YEAR As Integer = 2001

    ''' <summary>
    ''' Clamps into [min, max], for example Saturate(300, 0, 255) gives 255; if min exceeds max,
    ''' values below min return min and all others return max.
    ''' </summary>
    Public Function Saturate(ByVal value As Integer, ByVal min As Integer, ByVal max As Integer) As Integer
        If (value < min) Then
            Return min
        ElseIf (value > max) Then
            Return max
        End If

        Return value
    End Function

    Public Function MinVal(ByVal value1 As Integer, ByVal value2 As Integer) As Integer
        If (value1 < value2) Then
            Return value1
        Else
            Return value2
        End If
    End Function

    Public Function MinVal(ByVal value1 As UInt32, ByVal value2 As UInt32) As UInt32
        If (value1 < value2) Then
            Return value1
        Else
            Return value2
        End If
    End Function

    Public Function MaxVal(ByVal value1 As Integer, ByVal value2 As Integer) As Integer
        If (value1 > value2) Then
            Return value1
        Else
            Return value2
        End If
    End Function

    Public Function MaxVal(ByVal value1 As UInt32, ByVal value2 As UInt32) As UInt32
        If (value1 > value2) Then
            Return value1
        Else
            Return value2
        End If
    End Function


    ''' <summary>
    ''' Splits on spaces, dropping empty entries, then parses each token with CHexToInt and clamps
    ''' it to a byte; "0A ff 1FF" gives {10, 255, 255}, and a bad token such as "ZZ" also becomes
    ''' 255 because CHexToInt returns 65535. Input with no tokens returns Nothing, not an empty
    ''' array.
    ''' </summary>
    Public Function CHexToBytes(ByVal hexStr As String) As Byte()

        Dim hexBytes() As Byte = Nothing
        Dim hexSplit() As String = Nothing
        Dim del(0) As Char
        del(0) = CChar(" ")
        hexSplit = hexStr.Split(del, System.StringSplitOptions.RemoveEmptyEntries)

        Dim lenBytes As Integer = hexSplit.Length
        If (lenBytes > 0) Then
            hexBytes = New Byte(lenBytes - 1) {}

            Dim intTest As Integer
            Dim byteTest As Byte

            For idx As Integer = 0 To hexSplit.Length - 1
                Dim str1 As String = CStr(hexSplit.GetValue(idx))
                intTest = CHexToInt(str1)
                If intTest < 0 Then
                    intTest = 0
                ElseIf intTest > 255 Then
                    intTest = 255
                End If

                byteTest = Convert.ToByte(intTest)
                hexBytes.SetValue(byteTest, idx)
            Next

            Return hexBytes
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, with single spaces between bytes; {1, 171} gives
    ''' "01 AB", and Nothing or an empty array gives "".
    ''' </summary>
    Public Function CBytesToHex(ByVal buffer() As Byte) As String

        Dim hexStr As String = ""

        If (Not buffer Is Nothing) Then
            For idx As Integer = 0 To buffer.Length - 1
                'if the byte can be represented by a single hex char, prepend a zero
                If buffer(idx) < 16 Then
                    hexStr &= "0"
                End If
                hexStr &= Hex(buffer(idx)) & " "
            Next
        End If

        Return Trim(hexStr)

    End Function

    ''' <summary>
    ''' Only the first length bytes are converted, one Chr per byte; a null buffer or one shorter
    ''' than length returns "" rather than a partial string.
    ''' </summary>
    Public Function CBytesToStr(ByVal buffer() As Byte, ByVal length As Integer) As String

        Dim str As String = ""

        If (Not buffer Is Nothing _
        AndAlso buffer.Length >= length) Then

            For idx As Integer = 0 To length - 1
                ' Chr maps codes 0 to 127 directly and codes 128 to 255 through the current
                ' thread's ANSI code page.
                str &= Chr(CInt(buffer(idx)))
            Next
        End If

        Return str

    End Function

    ''' <summary>
    ''' Converts the whole array, one character per byte, with the same Chr mapping as the overload
    ''' above.
    ''' </summary>
    Public Function CBytesToStr(ByVal buffer() As Byte) As String

        Dim str As String = ""

        If ((Not buffer Is Nothing) AndAlso (buffer.Length > 0)) Then
            For idx As Integer = 0 To buffer.Length - 1
                str &= Chr(CInt(buffer(idx)))
            Next
        End If

        Return str

    End Function

    ''' <summary>
    ''' Each space-separated token goes through CHexToChr, so "41 42" gives "AB" and tokens above FF
    ''' collapse to Chr(255).
    ''' </summary>
    Public Function CHexToStr(ByVal HexText As String) As String
        Dim sw As New System.IO.StringWriter
        Dim del(0) As Char
        del(0) = CChar(" ")
        Dim Str() As String = HexText.Split(del, System.StringSplitOptions.RemoveEmptyEntries)
        For Each s As String In Str
            sw.Write(CHexToChr(s))
        Next
        Return sw.ToString
    End Function

    ''' <summary>
    ''' Always two digits: 5 gives "05" and 200 gives "C8".
    ''' </summary>
    Public Function CByteToHex(ByVal value As Byte) As String

        Dim hexStr As String = ""

        'if the byte can be represented by a single hex char, prepend a zero
        If value < 16 Then
            hexStr &= "0"
        End If

        hexStr &= Hex(value)

        Return hexStr

    End Function

    ''' <summary>
    ''' Saturates to 0..65535, then writes the high byte and the low byte as two-digit hex; 4660
    ''' gives "12 34" and 10 gives "00 0A".
    ''' </summary>
    Public Function CIntToHex(ByVal value As Integer) As String

        Dim hexStr As String

        Select Case value
            Case Is < 0
                hexStr = "00 00"

            Case Is > 65535
                hexStr = "FF FF"

            Case Else
                If (value \ 256) < 16 Then
                    hexStr = "0" & Hex(value \ 256) & " "
                Else
                    hexStr = Hex(value \ 256) & " "
                End If

                If (value And &HFF) < 16 Then
                    hexStr &= "0" & Hex(value And &HFF)
                Else
                    hexStr &= Hex(value And &HFF)
                End If
        End Select

        Return Trim(hexStr)
    End Function

    Public Function CUInt32ToHex(ByVal value As UInteger) As String
        Dim hexStr As New StringBuilder

        ' Walks bytes from most to least significant by dividing by 256^idx, so &H12345678 gives
        ' "12 34 56 78".
        For idx As Integer = 3 To 0 Step -1
            Dim byteVal As UInteger = (value \ CUInt(256 ^ idx)) And &HFFUI

            If byteVal < 16 Then
                hexStr.Append("0" & Hex(byteVal) & " ")
            Else
                hexStr.Append(Hex(byteVal) & " ")
            End If
        Next

        Return Trim(hexStr.ToString)

    End Function

    ''' <summary>
    ''' Returns two bytes in big-endian order, saturating to 0..65535; 4660 gives {&amp;H12,
    ''' &amp;H34}.
    ''' </summary>
    Public Function CIntToBytes(ByVal value As Integer) As Byte()

        Dim toRet(1) As Byte
        Dim b0 As Byte = 0
        Dim b1 As Byte = 0

        If (value > 65535) Then
            b0 = 255
            b1 = 255
        ElseIf (value < 0) Then
            b0 = 0
            b1 = 0
        Else
            b0 = CByte(value And &HFF)
            ' Integer division binds tighter than And, so this is (value \ 256) And &HFF, the high
            ' byte.
            b1 = CByte(value \ 256 And &HFF)
        End If


        ' Index 0 holds the high byte, so the array reads in big-endian order.
        toRet.SetValue(b1, 0)
        toRet.SetValue(b0, 1)

        Return toRet
    End Function

    ''' <summary>
    ''' Same saturation and big-endian order as CIntToBytes, but returned as two characters; 300
    ''' gives Chr(1) &amp; Chr(44), which CStrToInt16 turns back into 300.
    ''' </summary>
    Public Function CIntToStr(ByVal value As Integer) As String

        Dim hexStr As String

        Select Case value
            Case Is > 65535
                hexStr = Chr(255) & Chr(255)

            Case Is < 0
                hexStr = Chr(0) & Chr(0)

            Case Else
                'Take MSB and then LSB
                hexStr = Chr(value \ 256) & Chr(value And &HFF)

        End Select

        Return hexStr
    End Function

    ''' <summary>
    ''' Unsigned input cannot be negative, so only the upper bound needs saturating.
    ''' </summary>
    Public Function CIntToStr(ByVal value As UInteger) As String

        Dim hexStr As String

        Select Case value
            Case Is > 65535
                hexStr = Chr(255) & Chr(255)

            Case Else
                'Take MSB and then LSB
                hexStr = Chr(CInt(value \ 256)) & Chr(CInt(value And &HFF))

        End Select

        Return hexStr
    End Function


    Public Function CHexToChr(ByVal HexText As String) As Char
        ' Values above 255, including CHexToInt's 65535 error result, become Chr(255).
        Dim i As Integer = CHexToInt(HexText)
        If (i > 255) Then Return Chr(&HFF)
        Return Chr(i)
    End Function


    ''' <summary>
    ''' Parses up to four hex digits into 0..65535, digit by digit; an empty string yields 0.
    ''' </summary>
    Public Function CHexToInt(ByVal HexText As String) As Integer

        Dim intVal As Integer = 0
        Dim strCh As Char

        HexText = UCase(Trim(HexText))
        'Error checking: remove all characters before and including
        '                and "0x"
        '                and any spaces

        HexText = HexText.Replace("0X", "")
        ' Replace removes every occurrence, not just a leading prefix, so "&H12 34" becomes
        ' "1234", which is 4660.
        HexText = HexText.Replace("&H", "")
        HexText = HexText.Replace(" ", "")

        ' Limiting to four digits keeps the result within 16 bits; "12345" returns 65535 without
        ' parsing.
        If HexText.Length <= 4 Then
            For idx As Integer = 0 To HexText.Length - 1
                ' Each digit shifts the total left by one hex place: "1A" gives 0*16+1 = 1, then
                ' 1*16+10 = 26.
                intVal *= 16

                strCh = HexText.Chars(idx)

                Select Case strCh
                    Case "0"c To "9"c
                        intVal += Asc(strCh) - Asc("0"c)

                    Case "A"c To "F"c
                        intVal += (Asc(strCh) - Asc("A"c)) + 10

                    Case Else
                        ' Any non-hex character gives 65535, the same as "FFFF", so callers cannot
                        ' tell a parse error from that value.
                        intVal = 65535
                        Exit For
                End Select

            Next
        Else
            intVal = 65535
        End If

        Return intVal

    End Function

    ''' <summary>
    ''' Same cleanup and four-digit limit as CHexToInt, accumulating in UInteger; 65535 again
    ''' doubles as the error result.
    ''' </summary>
    Public Function CHexToUInt16(ByVal HexText As String) As UInteger

        Dim intVal As UInteger = 0
        Dim strCh As Char

        HexText = UCase(Trim(HexText))
        'Error checking: remove all characters before and including
        '                and "0x"
        '                and any spaces

        HexText = HexText.Replace("0X", "")
        HexText = HexText.Replace("&H", "")
        HexText = HexText.Replace(" ", "")

        If HexText.Length <= 4 Then
            For idx As Integer = 0 To HexText.Length - 1
                intVal *= CUInt(16)

                strCh = HexText.Chars(idx)

                Select Case strCh
                    Case "0"c To "9"c
                        intVal += CUInt(Asc(strCh) - Asc("0"c))
                    Case "A"c To "F"c
                        intVal += CUInt((Asc(strCh) - Asc("A"c)) + 10)
                    Case Else
                        intVal = 65535
                        Exit For
                End Select

            Next
        Else
            intVal = 65535
        End If

        Return intVal

    End Function

    Public Function CHexToUInt32(ByVal HexText As String) As UInt32

        Dim intVal As UInt32 = 0
        Dim strCh As Char

        HexText = UCase(Trim(HexText))
        'Error checking: remove all characters before and including
        '                and "0x"
        '                and any spaces

        HexText = HexText.Replace("0X", "")
        HexText = HexText.Replace("&H", "")
        HexText = HexText.Replace(" ", "")

        ' Up to eight digits fit in 32 bits without overflow, because the total before the last
        ' multiply is at most &H0FFFFFFF; "12345678" gives 305419896.
        If HexText.Length <= 8 Then
            For idx As Integer = 0 To HexText.Length - 1
                intVal *= CUInt(16)

                strCh = HexText.Chars(idx)

                Select Case strCh
                    Case "0"c To "9"c
                        intVal += CUInt(Asc(strCh) - Asc("0"c))
                    Case "A"c To "F"c
                        intVal += CUInt((Asc(strCh) - Asc("A"c)) + 10)
                    Case Else
                        ' Bad characters and over-long input both return UInt32.MaxValue, which
                        ' cannot be told apart from "FFFFFFFF".
                        intVal = UInt32.MaxValue
                        Exit For
                End Select

            Next
        Else
            intVal = UInt32.MaxValue
        End If

        Return intVal

    End Function


    Public Function CStrToBytes(ByVal message As String) As Byte()

        ' An empty message makes data(-1), an empty array, so the loop guard below only skips the
        ' work.
        Dim data(message.Length - 1) As Byte

        If message.Length > 0 Then
            For idx As Integer = 0 To message.Length - 1
                ' Keeps the low 8 bits of each character's code, the inverse of CBytesToStr for
                ' codes up to 255.
                data(idx) = CByte(Asc(message(idx)) And &HFF)
            Next
        End If

        Return data

    End Function

    ''' <summary>
    ''' Character counterpart of CBytesToHex: "AB" gives "41 42", using the same low-byte masking as
    ''' CStrToBytes.
    ''' </summary>
    Public Function CStrToHex(ByVal Data As String) As String
        Dim hexStr As String = ""
        Dim byteHex As Byte

        For ctr As Integer = 0 To Data.Length - 1
            'get the 8 bit value
            byteHex = CByte(Asc(Data.Chars(ctr)) And &HFF)

            If byteHex < 16 Then hexStr &= "0"

            hexStr += Hex(byteHex) + " "
        Next

        Return Trim(hexStr)
    End Function

    ''' <summary>
    ''' Reads up to two characters as a big-endian 16-bit value after stripping leading Chr(0)s:
    ''' Chr(1) &amp; Chr(44) gives 300. Chr(0) &amp; Chr(5) trims to one character and still gives
    ''' 5.
    ''' </summary>
    Public Function CStrToInt16(ByVal integerString As String) As Integer

        Dim toRet As Integer = 0

        If Not integerString Is Nothing Then

            Dim intStr As String = integerString.TrimStart(New Char() {Chr(0)})
            Dim lenStr As Integer = intStr.Length

            ' Null, empty or all-Chr(0) input leaves 0; the &HFFFF literal below is the Integer
            ' 65535.
            If lenStr > 2 Then
                'more than 2 ASCII characters means we overflowed an Integer
                toRet = &HFFFF
            ElseIf lenStr = 2 Then
                toRet = (Asc(intStr.Chars(0)) * 256) + Asc(intStr.Chars(1))
            ElseIf lenStr = 1 Then
                toRet = Asc(intStr.Chars(0))
            End If
        End If

        Return toRet

    End Function

    ''' <summary>
    ''' Reorders the arguments for C2BytesToInt, so high=&amp;H12 and low=&amp;H34 give 4660.
    ''' </summary>
    Public Function C2BytesToIntBE(ByVal high As Byte, ByVal low As Byte) As Integer

        Return C2BytesToInt(low, high)

    End Function

    Public Function C2BytesToInt(ByVal low As Byte, ByVal high As Byte) As Integer

        ' Byte times an Integer literal widens to Integer, so 255*256 cannot overflow.
        Dim i As Integer = (high * 256)

        Return i + low

    End Function

    ''' <summary>
    ''' Unlike the (low, high) overload, this reads input(startIdx) as the high byte and the next
    ''' element as the low byte. It returns 0 when input is Nothing or startIdx+1 is past the last
    ''' index.
    ''' </summary>
    Public Function C2BytesToInt(ByVal input() As Byte, ByVal startIdx As Integer) As Integer

        Dim toRet As Integer = 0

        If (Not IsNothing(input)) Then

            If (startIdx + 1) <= input.GetUpperBound(0) Then

                Dim high As Integer = CByte(input.GetValue(startIdx))
                Dim low As Integer = CByte(input.GetValue(startIdx + 1))

                toRet = (high * 256) + low

            End If

        End If

        Return toRet
    End Function

    ''' <summary>
    ''' Tracing the reorder: arguments &amp;H12, &amp;H34, &amp;H56, &amp;H78 reach C4BytesToLong as
    ''' (&amp;H34, &amp;H12, &amp;H78, &amp;H56) and give &amp;H56781234.
    ''' </summary>
    Public Function C4BytesToLongBE(ByVal low2 As Byte, ByVal low1 As Byte, ByVal high2 As Byte, ByVal high1 As Byte) As Long

        Return C4BytesToLong(low1, low2, high1, high2)

    End Function

    Public Function C4BytesToLong(ByVal low1 As Byte, ByVal low2 As Byte, ByVal high1 As Byte, ByVal high2 As Byte) As Long

        ' Little-endian, with low1 as bits 0-7 and high2 as bits 24-31. Widening each byte to
        ' ULong before shifting matters, because shifting a Byte masks the count to 3 bits, so a
        ' Byte << 8 would not shift at all. The result lies in 0..4294967295.
        Dim l As Long = CLng(CULng(low1)) + CLng(CULng(low2) << 8) + CLng(CULng(high1) << 16) + CLng(CULng(high2) << 24)

        Return l

    End Function

    ''' <summary>
    ''' Big-endian from one or two bytes: {&amp;H12, &amp;H34} gives 4660 and {7} gives 7. More than
    ''' two bytes saturate to 65535, and Nothing or an empty array gives 0.
    ''' </summary>
    Public Function C2BytesToUShort(ByVal crc16() As Byte) As UInt16

        Dim toRet As UInt16 = 0

        If Not crc16 Is Nothing Then

            Select Case crc16.Length
                Case Is > 2
                    'more than 2 ASCII characters means we overflowed a 16 bit
                    toRet = &HFFFF
                Case Is = 2
                    toRet = CUShort(CByte(crc16.GetValue(0)) * 256 + CByte(crc16.GetValue(1)))
                Case Is = 1
                    toRet = CByte(crc16.GetValue(0))
            End Select

        End If

        Return toRet

    End Function

    ''' <summary>
    ''' UInt16 version of CStrToInt16, with the same leading-Chr(0) trim, big-endian order and 65535
    ''' saturation above two characters.
    ''' </summary>
    Public Function CStrToUShort(ByVal integerString As String) As UInt16

        Dim toRet As UInt16 = 0

        If Not integerString Is Nothing Then

            Dim intStr As String = integerString.TrimStart(New Char() {Chr(0)})
            Dim lenStr As Integer = intStr.Length

            If lenStr > 2 Then
                'more than 2 ASCII characters means we overflowed a 16 bit
                toRet = &HFFFF
            ElseIf lenStr = 2 Then
                toRet = CUShort(CInt(Asc(intStr.Chars(0))) * 256 + Asc(intStr.Chars(1)))
            ElseIf lenStr = 1 Then
                toRet = CUShort(CInt(Asc(intStr.Chars(0))))
            End If

        End If

        Return toRet

    End Function

    Public Function CStrToUInt32(ByVal integerString As String) As ULong

        Dim toRet As ULong = 0

        If Not integerString Is Nothing Then

            Dim intStr As String = integerString.TrimStart(New Char() {Chr(0)})
            Dim lenStr As Integer = intStr.Length

            ' Up to four characters form a big-endian 32-bit value, and the Long literals keep the
            ' products from overflowing Integer. Chr(1) & Chr(0) & Chr(0) & Chr(0) gives 16777216,
            ' and more than four characters saturate to 4294967295.
            If lenStr > 4 Then
                'more than 4 ASCII characters means we overflowed a 32 bit
                toRet = &HFFFFFFFFL
            ElseIf lenStr = 4 Then
                toRet = CULng(Asc(intStr.Chars(0)) * 16777216L + Asc(intStr.Chars(1)) * 65536L + Asc(intStr.Chars(2)) * 256L + Asc(intStr.Chars(3)))
            ElseIf lenStr = 3 Then
                toRet = CULng(Asc(intStr.Chars(0)) * 65536L + Asc(intStr.Chars(1)) * 256L + Asc(intStr.Chars(2)))
            ElseIf lenStr = 2 Then
                toRet = CULng(Asc(intStr.Chars(0)) * 256L + Asc(intStr.Chars(1)))
            ElseIf lenStr = 1 Then
                toRet = CULng(Asc(intStr.Chars(0)))
            End If

        End If

        Return toRet

    End Function


    ''' <summary>
    ''' Reinterprets a signed 16-bit value as unsigned: -1 gives 65535 and -32768 gives 32768.
    ''' Values below -32768 clamp to 0, values above 65535 clamp to 65535, and 0..65535 pass through
    ''' unchanged.
    ''' </summary>
    Public Function CToUInt(ByVal SignedInt As Integer) As Integer
        Select Case SignedInt
            Case Is < -32768
                Return 0
            Case Is < 0
                Return 65536 + SignedInt
            Case Is > 65535
                Return 65535
        End Select

        Return SignedInt And &HFFFF
    End Function

    'this function converts an integer-encoded 2-bit fraction number
    '(IE a Q2 number) into its floating point counterpart
    Public Function Q2(ByVal nVal As Long) As Double

        ' Two fraction bits means dividing by 4: 10 gives 2.5.
        Return nVal / 4.0
    End Function

    Public Function Q2(ByVal nVal As Integer) As Double

        Return nVal / 4.0
    End Function

    'this function takes an unsigned 16-bit number which represents
    'a signed Q2 number and returns the double value of that number
    Public Function SignedQ2(ByVal nVal As Integer) As Double
        ' Bit 15 set marks a negative 16-bit two's-complement value, so subtracting 65536 restores
        ' the sign: 65534 gives -2 and then -0.5.
        If (nVal And &H8000) > 0 Then nVal -= 65536

        Dim retVal As Double = nVal / 4.0

        Return retVal
    End Function


    'this function converts an integer-encoded 5-bit fraction number
    '(IE a Q5 number) into its floating point counterpart
    Public Function Q5(ByVal nVal As Integer) As Double

        ' Five fraction bits means dividing by 32: 48 gives 1.5.
        Return nVal / 32.0
    End Function

    'this function takes an unsigned 16-bit number which represents
    'a signed Q5 number and returns the double value of that number
    Public Function SignedQ5(ByVal nVal As Integer) As Double
        ' Same sign restoration as SignedQ2: 65504 gives -32 and then -1.0.
        If (nVal And &H8000) > 0 Then nVal -= 65536

        Dim retVal As Double = nVal / 32.0

        Return retVal
    End Function

    'this function converts an integer-encoded 10-bit fraction number
    '(IE a Q10 number) into its floating point counterpart
    Public Function Q10(ByVal nVal As Integer) As Double

        ' Ten fraction bits means dividing by 1024: 1536 gives 1.5.
        Return nVal / 1024.0
    End Function

    'this function takes an unsigned 16-bit number which represents
    'a signed Q10 number and returns the double value of that number
    Public Function SignedQ10(ByVal nVal As Integer) As Double
        ' Same sign restoration as SignedQ2: 64512 gives -1024 and then -1.0.
        If (nVal And &H8000) > 0 Then nVal -= 65536

        Dim retVal As Double = nVal / 1024.0

        Return retVal
    End Function

    ''' <summary>
    ''' High byte is the major number and low byte is the two-digit minor number, so 261 gives an
    ''' equals sign followed by "1.05" in double quotes (Chr(34)).
    ''' </summary>
    Public Function GetVerString(ByVal nVer As Integer) As String
        Dim nMajor As Integer = nVer \ 256
        Dim nMinor As Integer = nVer And 255

        Return String.Format("={0}{1:D}.{2:D2}{0}", Chr(34), nMajor, nMinor)
    End Function

    ''' <summary>
    ''' True when twoBytes(0) is the high byte and twoBytes(1) the low byte of nVal's low 16 bits:
    ''' {&amp;H12, &amp;H34} matches 4660. The array needs at least two elements, or GetValue
    ''' throws.
    ''' </summary>
    Public Function BACompare(ByVal twoBytes() As Byte, ByVal nVal As Integer) As Boolean
        Dim b1 As Byte = CByte(nVal And 255)
        Dim b2 As Byte = CByte(nVal \ 256 And 255)

        If b1 = CByte(twoBytes.GetValue(1)) AndAlso b2 = CByte(twoBytes.GetValue(0)) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' With nCount &gt; 0, only the first nCount elements are compared and lengths are not checked,
    ''' so both arrays must hold that many elements or GetValue throws. Otherwise the lengths must
    ''' match, and two empty arrays compare equal.
    ''' </summary>
    Public Function BACompare(ByVal first() As Byte, ByVal second() As Byte, Optional ByVal nCount As Integer = 0) As Boolean
        Dim nNum As Integer = 0

        If nCount > 0 Then
            nNum = nCount
        Else
            If first.Length <> second.Length Then Return False

            nNum = first.Length
        End If

        For idx As Integer = 0 To nNum - 1
            Dim check1 As Byte = CByte(first.GetValue(idx))
            Dim check2 As Byte = CByte(second.GetValue(idx))
            If check1 <> check2 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Appends big-endian; a null input becomes a new two-byte array. Array.Resize replaces the
    ''' caller's reference through ByRef, so {&amp;HAA} plus &amp;H1234 becomes {&amp;HAA, &amp;H12,
    ''' &amp;H34}.
    ''' </summary>
    Public Sub BAAdd(ByRef input() As Byte, ByVal addShort As UInt16)
        Dim nStart As Integer = 0

        If Not IsNothing(input) Then nStart = input.Length

        Array.Resize(input, nStart + 2)

        Dim b1 As Byte = CByte(addShort And 255)
        Dim b2 As Byte = CByte(addShort \ 256 And 255)

        input.SetValue(b2, nStart)
        input.SetValue(b1, nStart + 1)
    End Sub

    ''' <summary>
    ''' Only the low 16 bits are appended: 70000 (&amp;H11170) adds &amp;H11 then &amp;H70.
    ''' </summary>
    Public Sub BAAdd(ByRef input() As Byte, ByVal addInt As Integer)
        Dim nStart As Integer = 0

        If Not IsNothing(input) Then nStart = input.Length

        Array.Resize(input, nStart + 2)

        Dim b1 As Byte = CByte(addInt And 255)
        Dim b2 As Byte = CByte(addInt \ 256 And 255)

        input.SetValue(b2, nStart)
        input.SetValue(b1, nStart + 1)
    End Sub

    ''' <summary>
    ''' Grows the array by one element, creating it when input is Nothing.
    ''' </summary>
    Public Sub BAAdd(ByRef input() As Byte, ByVal addOne As Byte)
        Dim nStart As Integer = 0

        If Not IsNothing(input) Then nStart = input.Length

        Array.Resize(input, nStart + 1)

        input.SetValue(addOne, nStart)
    End Sub

    ''' <summary>
    ''' Appends addThis, capped at nMaxCopy bytes when nMaxCopy &gt; 0; a 10-byte addThis with
    ''' nMaxCopy 4 appends only its first 4. A null or empty addThis returns early, leaving input
    ''' untouched, even if it is Nothing.
    ''' </summary>
    Public Sub BAAdd(ByRef input() As Byte, ByVal addThis() As Byte, Optional ByVal nMaxCopy As Integer = 0)
        Dim nStart As Integer = 0, nEnd As Integer = 0

        If Not IsNothing(input) Then nStart = input.Length

        If Not IsNothing(addThis) Then nEnd = addThis.Length

        If nEnd < 1 Then Exit Sub

        If nMaxCopy > 0 AndAlso nEnd > nMaxCopy Then
            nEnd = nMaxCopy
        End If

        Array.Resize(Of Byte)(input, nStart + nEnd)
        Array.ConstrainedCopy(addThis, 0, input, nStart, nEnd)
    End Sub

    ''' <summary>
    ''' Packs FAT date fields as year-1980 in bits 15-9, month in 8-5 and day in 4-0, and time
    ''' fields as hour in 15-11, minute in 10-5 and seconds/2 in 4-0. For 13:45:31 that is 26624 +
    ''' 1440 + 15 = 28079; odd seconds round down. If an exception occurs, the ByRef outputs keep
    ''' the values the caller passed in.
    ''' </summary>
    Public Sub GetDosTime(ByVal dt As Date, ByRef nDateFAT As Integer, ByRef nTimeFAT As Integer)
        Try
            Dim nYear As Integer = (dt.Year - 1980) << 9
            Dim nMonth As Integer = dt.Month << 5
            Dim nDay As Integer = dt.Day

            nDateFAT = (nYear + nMonth + nDay) And &HFFFF

            Dim nHour As Integer = dt.Hour << 11
            Dim nMinute As Integer = dt.Minute << 5
            Dim nSecond As Integer = dt.Second >> 1

            nTimeFAT = (nHour + nMinute + nSecond) And &HFFFF
        Catch ex As Exception
            Trace.WriteLine("Failed on GetDosTime call")
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the layout written by GetDosTime, so years span 1980..2107 and seconds come back
    ''' even (15 gives 30). Invalid fields, such as month or day 0 from an all-zero date word, make
    ''' the Date constructor throw, and the fallback built above is returned instead.
    ''' </summary>
    Public Function GetDateTime(ByVal nDateFAT As Integer, ByVal nTimeFAT As Integer) As Date
        Dim dtVal As New Date(2000, 1, 1, 12, 0, 0)

        Try
            Dim nYear As Integer = ((nDateFAT And &HFFFF) >> 9) + 1980
            Dim nMonth As Integer = (nDateFAT And &H1E0) >> 5
            Dim nDay As Integer = (nDateFAT And &H1F)

            Dim nHour As Integer = ((nTimeFAT And &HFFFF) >> 11)
            Dim nMinute As Integer = (nTimeFAT And &H7E0) >> 5
            Dim nSecond As Integer = (nTimeFAT And &H1F) * 2

            dtVal = New Date(nYear, nMonth, nDay, nHour, nMinute, nSecond)
        Catch ex As Exception
            Trace.WriteLine("Failed on GetDateTime call")
            Trace.WriteLine(ex.Message)
        End Try

        Return dtVal
    End Function

    Public Function CreateTimeString(ByVal dt As Date) As String
        Dim strDT As String

        ' Produces yyyyMMdd-HHmmss on a 24-hour clock with zero padding, so the strings sort in
        ' time order for four-digit years.
        strDT = String.Format("{0:D4}{1:D2}{2:D2}-{3:D2}{4:D2}{5:D2}", dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)

        Return strDT
    End Function

    Public Function CreateOutputTimeString(ByVal dt As Date) As String
        Dim strDT As String

        ' Same fields as CreateTimeString, on a 24-hour clock, with slash date and colon time
        ' separators.
        strDT = String.Format("{0:D4}/{1:D2}/{2:D2} {3:D2}:{4:D2}:{5:D2}", dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)

        Return strDT
    End Function

End Module

Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Builds ENC files the way the format implies: the typed DataSet's XML, gzipped,
''' behind "G1", or DES-encrypted behind the first two bytes of EncFile's key.</summary>
Public Module EncFiles
    ''' <summary>
    ''' The first two bytes go in front of encrypted files, and all eight bytes are the DES key.
    ''' </summary>
    Private ReadOnly Key As Byte() = {&H11, &H22, &H33, &H44, &H55, &H66, &H77, &H88}
    Private ReadOnly Cp1252 As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>The data attribute's text for an image, as ExtractData/ParseArray read it.</summary>
    Public Function DataText(ByVal image As Byte()) As String
        Dim sb As New StringBuilder
        For Each b As Byte In image
            ' Select Case takes the first match, so the four XML-special bytes are escaped before
            ' the range cases apply. Control bytes become character references because a raw tab
            ' or newline in an attribute would be normalized to a space when parsed.
            Select Case b
                Case &H26 : sb.Append("&amp;")
                Case &H22 : sb.Append("&quot;")
                Case &H3C : sb.Append("&lt;")
                Case &H3E : sb.Append("&gt;")
                Case Is < &H20 : sb.AppendFormat("&#x{0:X};", b)
                ' Code page 1252 gives 0xA0 to 0xFF the same code points, which ChrW covers. It
                ' maps 0x80 to 0x9F to other characters, so those bytes are written as their
                ' cp1252 characters.
                Case &H80 To &H9F : sb.Append(Cp1252.GetString({b}))
                Case Else : sb.Append(ChrW(b))
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The wire CRC of an image as the ENC crc attribute holds it.</summary>
    Public Function CrcOf(ByVal image As Byte()) As Integer
        Dim wire As Byte() = Communications.ModbusProtocol.GenerateCrc(image)
        ' The first wire byte becomes the high byte: wire bytes &H12 and &H34 give &H1234, which
        ' is 4660.
        Return wire(0) * 256 + wire(1)
    End Function

    Public Function SoftwareRow(ByVal version As String, ByVal image As Byte(), Optional ByVal crc As Integer = -1) As String
        Return String.Format("<Software version=""{0}"" parserVersion=""1.0"" data=""{1}"" crc=""{2}"" />", version, DataText(image), If(crc < 0, CrcOf(image), crc))
    End Function

    Public Function SoftwareLowRow(ByVal version As String, ByVal image As Byte()) As String
        Return String.Format("<SoftwareLow loaderVersion=""{0}"" data=""{1}"" crc=""{2}"" />", version, DataText(image), CrcOf(image))
    End Function

    Public Function AlgorithmRow(ByVal image As Byte(), Optional ByVal crc As Integer = -1) As String
        ' The id is read little-endian from bytes 0 and 1, and the version from bytes 2 and 3. So
        ' AlgorithmImage(42, 1, 7) yields algId 42 and algVersion 1.7.
        Return String.Format("<Algorithm algId=""{0}"" algVersion=""{1}.{2}"" minParserVersion=""1.0"" data=""{3}"" crc=""{4}"" />", image(0) + image(1) * 256, image(2), image(3), DataText(image), If(crc < 0, CrcOf(image), crc))
    End Function

    ''' <summary>An algorithm image that the charger stand-in shows as id and version hi.lo.</summary>
    Public Function AlgorithmImage(ByVal id As Integer, ByVal hi As Byte, ByVal lo As Byte, Optional ByVal size As Integer = 200) As Byte()
        Dim image(size - 1) As Byte
        ' An id above 65535 or below 0 makes CByte(id >> 8) throw, and size must be at least 4.
        image(0) = CByte(id And &HFF) : image(1) = CByte(id >> 8) : image(2) = hi : image(3) = lo
        For i As Integer = 4 To size - 1
            image(i) = CByte((i * 7) And &HFF)
        Next
        Return image
    End Function

    Public Function EncXml(ByVal ParamArray rows As String()) As String
        Return "<?xml version=""1.0"" standalone=""yes""?>" & vbLf &
               "<EncFile xmlns=""http://www.firmware-vendor.example/EncFile.xsd"">" & vbLf &
               String.Join(vbLf, rows) & vbLf & "</EncFile>" & vbLf
    End Function

    ''' <summary>Writes the ENC file and returns its path.</summary>
    Public Function WriteEnc(ByVal xml As String, Optional ByVal encrypted As Boolean = False) As String
        Dim zipped As New MemoryStream
        ' The stream is left open and disposed before ToArray, so the gzip trailer is in the
        ' buffer.
        Using gz As New GZipStream(zipped, CompressionMode.Compress, True)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(xml)
            gz.Write(bytes, 0, bytes.Length)
        End Using
        Dim body As Byte() = zipped.ToArray()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".enc")
        Using fs As New FileStream(path, FileMode.Create)
            If encrypted Then
                fs.Write(Key, 0, 2)
                ' Disposing the CryptoStream writes the last padded block. The two header bytes
                ' were written before it, outside the cipher.
                Using des As New DESCryptoServiceProvider, cs As New CryptoStream(fs, des.CreateEncryptor(Key, New Byte(7) {}), CryptoStreamMode.Write)
                    cs.Write(body, 0, body.Length)
                End Using
            Else
                fs.Write({&H47, &H31}, 0, 2)
                fs.Write(body, 0, body.Length)
            End If
        End Using
        Return path
    End Function

    Public Function ReadEnc(ByVal path As String) As EncFile
        Dim enc As New EncFile
        ' Asserting here makes the test fail at the read if the file does not parse.
        Xunit.Assert.True(enc.ReadENC(path))
        Return enc
    End Function
End Module

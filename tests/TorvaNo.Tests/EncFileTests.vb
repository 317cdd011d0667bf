Imports System.IO
Imports Xunit

Public Class EncFileTests

    ''' <summary>
    ''' Holds every byte value from 0 to 255 plus two more, 258 bytes in all, so each branch of
    ''' DataText is exercised.
    ''' </summary>
    Private Shared Function AllBytes() As Byte()
        Return Enumerable.Range(0, 256).Select(Function(i) CByte(i)).Concat({CByte(&H5A), CByte(&HA5)}).ToArray()
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ReadENC_FillsTablesAndGivesBackEveryImageByte(ByVal encrypted As Boolean)
        Dim image As Byte() = AllBytes()
        ' Reversed so the low table differs from the main one, and a mix-up between them would
        ' show.
        Dim low As Byte() = image.Reverse().ToArray()
        Dim alg As Byte() = EncFiles.AlgorithmImage(42, 1, 7)
        ' The rows come in the order SoftwareLow, Software, two Algorithm rows, then
        ' SetDefaultAlg. The same XML is written plain or encrypted.
        Dim path As String = EncFiles.WriteEnc(EncFiles.EncXml(
            EncFiles.SoftwareLowRow("1.02", low), EncFiles.SoftwareRow("2.14", image),
            EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(5, 2, 0)), EncFiles.AlgorithmRow(alg),
            "<SetDefaultAlg algId=""42"" />"), encrypted)

        Dim enc As EncFile = EncFiles.ReadEnc(path)

        Assert.Equal(1, enc.Software.Count)
        Assert.Equal("2.14", enc.Software(0).version)
        Assert.Equal(CUShort(EncFiles.CrcOf(image)), enc.Software(0).crc)
        Assert.Equal(2, enc.Algorithm.Count)
        Assert.Equal(42, CInt(enc.SetDefaultAlg(0).algId))
        Dim data As Byte() = Nothing
        Assert.True(enc.GetSWData("2.14", data))
        Assert.Equal(image, data)
        Assert.True(enc.GetSWLowData("1.02", data))
        Assert.Equal(low, data)
        ' Algorithm(1) is the second row, id 42, so its bytes must equal alg and not the id 5
        ' image.
        Assert.True(enc.GetAlgData(enc.Algorithm(1), data))
        Assert.Equal(alg, data)
    End Sub

    <Fact>
    Public Sub GetSWData_ReadsPastALargeRowAndIsFalseForAMissingVersion()
        Dim image As Byte() = AllBytes()
        ' The 150000-byte algorithm row comes first, so finding version 2.14 means reading past
        ' it.
        Dim enc As EncFile = EncFiles.ReadEnc(EncFiles.WriteEnc(EncFiles.EncXml(
            EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(5, 2, 0, 150000)), EncFiles.SoftwareRow("2.14", image))))
        Dim data As Byte() = Nothing
        Assert.True(enc.GetSWData("2.14", data))
        Assert.Equal(image, data)
        Assert.False(enc.GetSWData("9.99", data))
    End Sub

    <Fact>
    Public Sub ReadENC_RejectsFilesOfNeitherFormAndMissingFiles()
        Dim path As String = IO.Path.GetTempFileName()
        ' The first two bytes match neither the plain marker nor the key bytes that EncFiles
        ' writes in front of the body.
        File.WriteAllBytes(path, {&H50, &H4B, 3, 4, 0, 0})
        Assert.False(New EncFile().ReadENC(path))
        Assert.False(New EncFile().ReadENC(path & ".missing"))
    End Sub

    <Fact>
    Public Sub ReadENCs_IsFalseWithOneBadFileAndStillReadsTheOthers()
        Dim good As String = EncFiles.WriteEnc(EncFiles.EncXml(EncFiles.AlgorithmRow(EncFiles.AlgorithmImage(5, 2, 0))))
        Dim list As New EncFileList
        Assert.False(list.ReadENCs(New List(Of String) From {good, good & ".missing", good}))
        ' The missing file still adds an entry, so the count is 3 and index 2 is the last good
        ' file.
        Assert.Equal(3, list.Count)
        Assert.Equal(5, CInt(list(2).Algorithm(0).algId))
    End Sub
End Class

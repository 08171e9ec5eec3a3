Public Class ImportTests
    Inherits DatabaseTest

    Public Sub New()
        strImportedFileReadPath = Path.Combine(Path.GetTempPath(), "talribex-test-import")
        If Directory.Exists(strImportedFileReadPath) Then Directory.Delete(strImportedFileReadPath, True)
        Directory.CreateDirectory(strImportedFileReadPath)
    End Sub

    <Fact>
    Public Sub ImportStoresGoodLinesNamesTheBadOneAndRenamesTheFile()
        Dim intParameterID As Integer = Sql("INSERT INTO Parameter (InstrumentID, ParameterName, Address, LowLimit, HighLimit) VALUES (@p0, @p1, @p0, @p0, @p0); SELECT LAST_INSERT_ID()", 1, "Level")
        File.WriteAllLines(Path.Combine(strImportedFileReadPath, "values.csv"), {intParameterID & ",1.5,2026-01-02 03:04:05", "oops,2,2026-01-02 03:04:06", intParameterID & ",-7,2026-01-02 03:04:07"})
        Dim xmlNode As XmlElement = RunPass(AddressOf New Worker(3).ImportFiles, "ImportFiles")
        Assert.Equal("ERROR", xmlNode.GetAttribute("Status"))
        Assert.Contains("values.csv: oops,2,2026-01-02 03:04:06", xmlNode.GetAttribute("Error"))
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM ParameterValue WHERE ParameterID = @p0", intParameterID))
        Assert.Equal(1.5, Sql("SELECT Value FROM ParameterValue WHERE ValueDateTime = @p0", New DateTime(2026, 1, 2, 3, 4, 5)))
        Assert.Equal(-7.0, Sql("SELECT Value FROM Parameter WHERE ParameterID = @p0", intParameterID))
        Assert.Equal({"values.imported"}, Directory.GetFiles(strImportedFileReadPath).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub MovingFileMovesImportedFilesIntoImported()
        File.WriteAllText(Path.Combine(strImportedFileReadPath, "values.imported"), "")
        File.WriteAllText(Path.Combine(strImportedFileReadPath, "new.csv"), "")
        Assert.Equal("OK", RunPass(AddressOf New Worker(2).MovingFile, "MovingFile").GetAttribute("Status"))
        Assert.True(File.Exists(Path.Combine(strImportedFileReadPath, "Imported", "values.imported")))
        Assert.Equal({"new.csv"}, Directory.GetFiles(strImportedFileReadPath).Select(AddressOf Path.GetFileName))
    End Sub
End Class

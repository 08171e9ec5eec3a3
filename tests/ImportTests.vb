''' <summary>
''' Tests the file passes on a fresh temporary folder set as the module's read path: first a CSV
''' with one bad line between two good ones, then the move of renamed files into Imported.
''' </summary>
Public Class ImportTests
    Inherits DatabaseTest

    Public Sub New()
        strImportedFileReadPath = Path.Combine(Path.GetTempPath(), "talribex-test-import")
        ' The folder is deleted and recreated so that no file from an earlier test is imported or
        ' moved.
        If Directory.Exists(strImportedFileReadPath) Then Directory.Delete(strImportedFileReadPath, True)
        Directory.CreateDirectory(strImportedFileReadPath)
    End Sub

    <Fact>
    Public Sub ImportStoresGoodLinesNamesTheBadOneAndRenamesTheFile()
        File.WriteAllLines(Path.Combine(strImportedFileReadPath, "values.csv"), {"7,1.5,2026-01-02 03:04:05", "oops,2,2026-01-02 03:04:06", "7,-7,2026-01-02 03:04:07"})
        Dim xmlNode As XmlElement = RunPass(AddressOf New Worker(3).ImportFiles, "ImportFiles")
        Assert.Equal("ERROR", xmlNode.GetAttribute("Status"))
        Assert.Contains("values.csv: oops,2,2026-01-02 03:04:06;", xmlNode.GetAttribute("Error"))
        Assert.Equal("1.5 2026-01-02 03:04:05,-7 2026-01-02 03:04:07", Sql("SELECT GROUP_CONCAT(Value, ' ', ValueDateTime) FROM ParameterValue WHERE ParameterID = @p0", 7))
        ' The CSV is renamed even though it held a bad line.
        Assert.Equal({"values.imported"}, Directory.GetFiles(strImportedFileReadPath).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub MovingFileMovesImportedFilesIntoImported()
        File.WriteAllText(Path.Combine(strImportedFileReadPath, "values.imported"), "")
        File.WriteAllText(Path.Combine(strImportedFileReadPath, "new.csv"), "")
        RunPass(AddressOf New Worker(2).MovingFile, "MovingFile")
        Assert.True(File.Exists(Path.Combine(strImportedFileReadPath, "Imported", "values.imported")))
        ' The .csv is left for ImportFiles, and GetFiles lists no folders, so the new Imported
        ' folder does not show here.
        Assert.Equal({"new.csv"}, Directory.GetFiles(strImportedFileReadPath).Select(AddressOf Path.GetFileName))
    End Sub
End Class

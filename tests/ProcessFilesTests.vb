Imports System.IO
Imports WelleRia.My

Public Class ProcessFilesTests

    <Fact>
    Public Sub TheCycleImportsDataWorkbooksAndMovesThem()
        ' The tag has to exist before the run, or no scan could match T-1.
        DatabaseTests.EmptyTables()
        DatabaseTests.Sql("INSERT INTO SiteTags (ID, [Tag system id]) VALUES (@p0, @p1)", "T-1", "TS-1")
        ' Imported and Broken sit beside the Imports folder under one fresh root, where the
        ' asserts below expect moved workbooks.
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim importFolder As String = Path.Combine(root, "Imports")
        For Each folder As String In {importFolder, Path.Combine(root, "Imported"), Path.Combine(root, "Broken")}
            Directory.CreateDirectory(folder)
        Next
        For Each book As String In {"data.xlsx", "extended.xlsx", "other.xlsx", "baddate.xlsx"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", book), Path.Combine(importFolder, book))
        Next
        MySettings.Default("ConnectionString") = DatabaseTests.Server
        MySettings.Default("SqlConnectionString") = DatabaseTests.SqlClientServer
        ' DataFolder names the Imports folder itself.
        MySettings.Default("DataFolder") = importFolder

        'A workbook that another program holds open waits
        Dim held As String = Path.Combine(importFolder, "held.xlsx")
        File.Copy(Path.Combine(importFolder, "data.xlsx"), held)
        ' The stream is opened with FileShare.Read, so the workbook can be read but not moved
        ' while it is open.
        Using File.Open(held, FileMode.Open, FileAccess.Read, FileShare.Read)
            NodeTests.Node.Show()
            ' Of the five workbooks, only held.xlsx and baddate.xlsx should be left.
            Assert.True(NodeTests.Pump(Function() Directory.GetFiles(importFolder).Length = 2 AndAlso DatabaseTests.Sql("SELECT LastData FROM Timing") IsNot DBNull.Value))
        End Using
        Assert.True(File.Exists(held))
        'A workbook whose rows the bulk copy refuses stays too
        Assert.True(File.Exists(Path.Combine(importFolder, "baddate.xlsx")))

        Assert.True(File.Exists(Path.Combine(root, "Imported", "data.xlsx")))
        Assert.True(File.Exists(Path.Combine(root, "Imported", "extended.xlsx")))
        ' other.xlsx is moved to Broken rather than Imported.
        Assert.True(File.Exists(Path.Combine(root, "Broken", "other.xlsx")))
        'Two data rows with a site id (the one without is dropped) and the extended row
        Assert.Equal(3, CInt(DatabaseTests.Sql("SELECT COUNT(*) FROM StagingArchive")))
        ' The imported reads carry the same time as the staged rows in the other tests.
        Assert.Equal(2, CInt(DatabaseTests.Sql("SELECT COUNT(*) FROM Scans WHERE TagNumber = 'T-1' AND Scanned = @p0", #12/1/2026 08:30#)))
        ' The longitude is read back as a Double.
        Assert.Equal(18.4241, DatabaseTests.Sql("SELECT [GPS data longitude] FROM StagingArchive WHERE Name = 'PATROL START' AND [Site id] = 501"))
    End Sub

End Class

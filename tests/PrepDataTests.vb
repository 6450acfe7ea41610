Imports System.IO
Imports WelleRia.My

Public Class PrepDataTests

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with the test server, a
        ' data folder under a random name that no earlier run has used, and emptied tables, so
        ' that the counts asserted below start from zero.
        MySettings.Default("ConnectionString") = DatabaseTests.Server
        MySettings.Default("DataFolder") = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        DatabaseTests.EmptyTables()
    End Sub

    Shared Sub Stage(table As String, name As String, role As String, siteId As Object, Optional id As String = Nothing)
        DatabaseTests.Sql("INSERT INTO " & table & If(id Is Nothing, " (", " (Id, ") & "[Occurrence date], [Entry date], Name, Role, [Site name], [Site id], [Device id], [Tag system id], [Event alarm tag physical id])
                           VALUES (" & If(id Is Nothing, "", "@p8, ") & "@p0, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                          #12/1/2026 08:30#, name, role, "North Gate", siteId, "D-1", "TS-1", "T-1", If(id, ""))
    End Sub

    <Fact>
    Public Sub TheCyclePrepsStagedRowsIntoScansAlertsAndTheArchive()
        ' Sites, Assets and SiteTags are the rows that the staged rows point to by site name,
        ' device id and tag id, and EventTypes maps PANIC BUTTON to the PANIC alert type.
        DatabaseTests.Sql("INSERT INTO Sites (Site) VALUES (@p0)", "North Gate")
        DatabaseTests.Sql("INSERT INTO Assets (Serial) VALUES (@p0); INSERT INTO StagingAssets (Serial, DeviceID) VALUES (@p0, @p1)", "SN-1", "D-1")
        DatabaseTests.Sql("INSERT INTO SiteTags (ID) VALUES (@p0); INSERT INTO StagingTags (ID, [Tag system id]) VALUES (@p0, @p1)", "T-1", "TS-1")
        DatabaseTests.Sql("INSERT INTO EventTypes (EventType, BaseType) VALUES (@p0, @p1); INSERT INTO AlertType (AlertType) VALUES (@p1)", "PANIC BUTTON", "PANIC")
        ' Five rows are staged: two READs at site 501 (one here, one extended), one PANIC_BUTTON,
        ' one TEST and one READ with no site id.
        Stage("Staging", "READ", "GUARD", 501)
        Stage("Staging", "PANIC_BUTTON", "ALARM", 501)
        Stage("Staging", "TEST", "GUARD", 501)
        Stage("Staging", "READ", "GUARD", DBNull.Value)
        Stage("StagingExtended", "READ", "GUARD", 501, "9")

        NodeTests.Node.Show()
        ' The cycle has run once Timing.LastData holds a value.
        Assert.True(NodeTests.Pump(Function() DatabaseTests.Sql("SELECT LastData FROM Timing") IsNot DBNull.Value))

        Dim idAsset As Object = DatabaseTests.Sql("SELECT IDAsset FROM Assets")
        Dim idTag As Object = DatabaseTests.Sql("SELECT IDTag FROM SiteTags")
        ' Only the two READs at site 501 become scans.
        Assert.Equal(2, DatabaseTests.Sql("SELECT COUNT(*) FROM Scans WHERE IDTag = @p0 AND IDAsset = @p1 AND TagNumber = 'T-1'", idTag, idAsset))
        Assert.Equal(1, DatabaseTests.Sql("SELECT COUNT(*) FROM Alerts WHERE IDAsset = @p0 AND IDAlertType = @p1", idAsset, DatabaseTests.Sql("SELECT IDAlertType FROM AlertType")))
        ' The two READs and the panic row are archived as processed, and the TEST row is not among
        ' them.
        Assert.Equal(3, DatabaseTests.Sql("SELECT COUNT(*) FROM StagingArchive WHERE Processed = 1 AND Name <> 'TEST' AND [Site id] = 501"))
        ' The panic row is archived under the event type name, with a space where the staged name
        ' had an underscore.
        Assert.Equal(1, DatabaseTests.Sql("SELECT COUNT(*) FROM StagingArchive WHERE Name = 'PANIC BUTTON'"))
        ' The Sites, Assets and SiteTags rows take the ids that the staged rows carry.
        Assert.Equal(501.0, DatabaseTests.Sql("SELECT [Site id] FROM Sites"))
        Assert.Equal("D-1", DatabaseTests.Sql("SELECT [Device id] FROM Assets"))
        Assert.Equal("TS-1", DatabaseTests.Sql("SELECT [Tag system id] FROM SiteTags"))
        Assert.Equal(0, DatabaseTests.Sql("SELECT COUNT(*) FROM Staging") + DatabaseTests.Sql("SELECT COUNT(*) FROM StagingExtended"))
        Assert.IsType(Of Date)(DatabaseTests.Sql("SELECT LastBatch FROM Timing"))
    End Sub

    <Fact>
    Public Sub CleanStringMakesTextSafeForSql()
        ' Surrounding spaces are trimmed, the apostrophe is doubled, & becomes "and", and % and ?
        ' are dropped.
        Assert.Equal("O''Brien and Sons 5.", CleanString("  O'Brien & Sons 5%? "))
        Assert.Equal("guard@site.com?", CleanString("guard@site.com?", IsMail:=True))
        ' With Script, % and & stay as they are and the double quotes go.
        Assert.Equal("50% & more", CleanString("50% & ""more""", Script:=True))
        ' bCapture drops the hyphen, which the default keeps.
        Assert.Equal("AB12", CleanString("AB-12", bCapture:=True))
        Assert.Equal("AB-12", CleanString("AB-12"))
    End Sub

End Class

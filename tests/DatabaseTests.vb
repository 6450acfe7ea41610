Imports System.Data.SqlClient
Imports WelleRia.My

Public Class DatabaseTests

    'The SQL Server stand-in that tests/run starts
    Friend Const SqlClientServer As String = "Data Source=127.0.0.1,14331;Initial Catalog=ActiveCloud;User ID=sa;Password=node"
    Friend Const Server As String = "Provider=SQLOLEDB.1;" & SqlClientServer

    Public Sub New()
        MySettings.Default("ConnectionString") = Server
    End Sub

    'Runs SQL on the stand-in over SqlClient, its values as parameters @p0, @p1, ...
    Friend Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using c As New SqlConnection(SqlClientServer), cmd As New SqlCommand(text, c)
            c.Open()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Friend Shared Sub EmptyTables()
        Sql("DELETE FROM Staging; DELETE FROM StagingExtended; DELETE FROM StagingArchive; DELETE FROM Sites; DELETE FROM Assets; DELETE FROM StagingAssets;
             DELETE FROM SiteTags; DELETE FROM StagingTags; DELETE FROM EventTypes; DELETE FROM AlertType; DELETE FROM Scans; DELETE FROM Alerts;
             UPDATE Timing SET LastBatch = NULL, LastData = NULL")
    End Sub

    <Fact>
    Public Sub ConnectServerOpensTheDatabaseThatTheSettingNames()
        Assert.True(ConnectServer())
        MySettings.Default("ConnectionString") = Server.Replace("14331", "14339") & ";Connect Timeout=2"
        Assert.False(ConnectServer())
    End Sub

    <Fact>
    Public Sub LookUpsReadWhatExecuteCommandWrites()
        Assert.True(ConnectServer())
        Assert.Equal("OK", ExecuteCommand("Insert Into Sites (Site, [Site id]) Values ('Harbour', 77)"))
        Dim id As String = RetrieveValue("Sites", "Site", "IDSite", "Harbour")
        Assert.NotEqual("0", id)
        Assert.Equal("77", RetrieveData("Select [Site id] FROM Sites WHERE IDSite = " & id, "Site id"))
        Assert.Equal("0", RetrieveValue("Sites", "Site", "IDSite", "Nowhere"))
        Assert.Equal("0", RetrieveData("Select IDSite FROM Sites WHERE Site = 'Nowhere'", "IDSite"))
        Assert.NotEqual("OK", ExecuteCommand("Insert Into Nowhere (Site) Values ('Harbour')"))
    End Sub

End Class

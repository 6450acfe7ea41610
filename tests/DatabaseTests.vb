Imports WelleRia.My

Public Class DatabaseTests

    'The SQL Server stand-in that tests/run starts
    Friend Const Server As String = "Provider=SQLOLEDB.1;Data Source=127.0.0.1,14331;Initial Catalog=ActiveCloud;User ID=sa;Password=node"

    Public Sub New()
        MySettings.Default("ConnectionString") = Server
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

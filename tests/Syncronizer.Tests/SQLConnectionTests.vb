Imports System.IO
Imports Microsoft.Win32
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports Syncronizer.Data
Imports Syncronizer.Windows

' Data.SQLConnection against the SQL Server stand-in that .ci/run starts (stubs/sqlserver).
Public Class SQLConnectionTests

    Private Shared ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SYNC_SQLSERVER_PORT"), "1433")

    ' The first login of the stand-in's logins file: {name, password}.
    Private Shared Function Login() As String()
        Dim line As String = IO.File.ReadAllLines(Environment.GetEnvironmentVariable("SYNC_SQLSERVER_LOGINS")).First(Function(l) l.Trim() <> "" AndAlso Not l.TrimStart().StartsWith("#"))
        Return line.Trim().Split(New Char() {" "c, vbTab}, 2).Select(Function(x) x.Trim()).ToArray()
    End Function

    <Fact>
    Public Sub ConnectsWithSqlLoginAndDisconnects()
        Dim l As String() = Login()
        Dim sql As New SQLConnection(Server, "", False, l(0), l(1), 2)
        Dim cn As SqlClient.SqlConnection = sql.Connect()
        Assert.NotNull(cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Same(cn, sql.CurrentSQLConnection)
        Assert.True(sql.Disconnect())
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.Null(sql.CurrentSQLConnection)
    End Sub

    <Fact>
    Public Sub ListsSystemDatabasesAndThoseOfTheDataFolder()
        Dim l As String() = Login()
        Dim db As String = "SqlList" & Guid.NewGuid().ToString("N")
        Dim file As String = Path.Combine(Environment.GetEnvironmentVariable("SYNCRONIZER_DATA_DIR"), db & ".xpodb")
        IO.File.WriteAllText(file, "")
        Try
            Dim sql As New SQLConnection()
            Assert.NotNull(sql.Connect(Server, l(0), l(1), "", False, False))
            Dim names As String() = sql.GetDatabaseList()
            Assert.Equal({"master", "tempdb", "model", "msdb"}, names.Take(4))
            Assert.Contains(db, names)
            sql.Disconnect()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ' A wrong password and an unreachable server: Nothing after the retries, the exception kept, and with
    ' LogEvents one "create" entry per try and one "retry" entry.
    <Fact>
    Public Sub FailedConnectGivesNothingKeepsExceptionAndLogsEvents()
        Dim l As String() = Login()
        For Each c In {New With {.Server = Server, .Retries = 2}, New With {.Server = "127.0.0.1,1", .Retries = 1}}
            Dim marker As String = "SqlFail" & Guid.NewGuid().ToString("N")
            Dim sql As New SQLConnection(c.Server, marker, False, l(0), l(1) & "-wrong", c.Retries)
            sql.LogEvents = True
            Assert.Null(sql.Connect())
            Assert.IsType(Of SqlClient.SqlException)(sql.LastException)
            If c.Retries = 2 Then Assert.Equal(18456, DirectCast(sql.LastException, SqlClient.SqlException).Number)
            Dim ids As New List(Of Long)
            Using log As New EventLog("Application")
                For Each e As EventLogEntry In log.Entries
                    If e.Message.Contains(marker) Then ids.Add(e.InstanceId)
                Next
            End Using
            ids.Sort()
            Dim expected As New List(Of Long)(Enumerable.Repeat(CLng(EventLogMessages.Syncronizer_SQL_Server_Connection_Create_Error), c.Retries))
            expected.Add(EventLogMessages.Syncronizer_SQL_Server_Connection_Retry_Error)
            Assert.Equal(expected, ids)
        Next
    End Sub

    <Fact>
    Public Sub SettingsRoundTripThroughHashtableAndRegistry()
        Dim sql As New SQLConnection("srv1", "Repo", False, "user1", "pw1", 3)
        Dim ht As New Hashtable
        Assert.True(sql.SaveConfiguration(ht))
        Assert.NotEqual("pw1", ht("SQLDBPassword"))
        Dim key As String = "SqlSettings" & Guid.NewGuid().ToString("N")
        Assert.True(sql.SaveConfiguration(RegistryHive.LocalMachine, key))
        Assert.NotEqual("pw1", Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key).GetValue("SQLDBPassword"))
        Dim fromTable As New SQLConnection(), fromRegistry As New SQLConnection()
        Assert.True(fromTable.GetConfiguration(ht))
        Assert.True(fromRegistry.GetConfiguration(RegistryHive.LocalMachine, key))
        For Each loaded As SQLConnection In {fromTable, fromRegistry}
            Assert.Equal({"srv1", "Repo", "user1", "pw1"}, {loaded.SQLDBServer, loaded.SQLDBName, loaded.SQLDBUserID, loaded.SQLDBPassword})
            Assert.Equal(3, loaded.SQLConnectionRetry)
            Assert.False(loaded.SQLDbUseDefaultCredentials)
            Assert.Equal("Data Source=srv1;Initial Catalog=Repo;User=user1;Password=pw1;", loaded.ConnectionString)
        Next
        Assert.True(New SQLConnection().GetConfiguration("srv1", "Repo", False, "user1", "pw1", 3))
    End Sub

    ' XPOUtilities: a session over a SQL login whose saved objects a later session reads back. The server holds only
    ' the databases made before (here through XPO); a wrong password gives Nothing.
    <Fact>
    Public Sub XpoConnectionSavesAndReadsBackObjects()
        Dim l As String() = Login()
        Dim db As String = "SqlXpo" & Guid.NewGuid().ToString("N")
        XpoDefault.GetDataLayer(MSSqlConnectionProvider.GetConnectionString(Server, l(0), l(1), db), AutoCreateOption.DatabaseAndSchema).UpdateSchema(False)
        Dim s As Session = New XPOUtilities().GetXPOConnection(Server, l(0), l(1), db)
        Assert.True(s.IsConnected)
        Dim state As New Common.ApplicationUserState(s) With {.ApplicationName = "Sync", .UserId = "jdoe", .WindowWidth = 640}
        state.Save()
        Dim back As Common.ApplicationUserState = New XPCollection(Of Common.ApplicationUserState)(New XPOUtilities().GetXPOConnection(Server, l(0), l(1), db)).Single()
        Assert.Equal({"Sync", "jdoe", "640"}, {back.ApplicationName, back.UserId, CStr(back.WindowWidth)})
        Assert.Null(New XPOUtilities().GetXPOConnection(Server, l(0), l(1) & "-wrong", db))
    End Sub

    ' WindowsShellex: the connection data kept in the directory (AD stand-in) opens a connection. The kept data drops
    ' commas, so the server has no port: the stand-in's default 1433.
    <Fact>
    Public Sub DirectoryConnectionDataOpensAConnection()
        Dim l As String() = Login()
        Dim shellex As New WindowsShellex With {.AdministratorUserID = "EXAMPLE\Administrator", .AdministratorPassword = "Passw0rd!", .ActiveDirectoryDomain = "example.com"}
        Assert.True(shellex.SetActiveDirectorySQLConnectionData("127.0.0.1", l(0), l(1), "master"))
        Dim cn As SqlClient.SqlConnection = shellex.GetActiveDirectorySQLConnection()
        Assert.Equal(ConnectionState.Open, cn.State)
        cn.Close()
        cn = shellex.GetActiveDirectorySQLConnection(True)
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.DoesNotContain("Pooling=False", cn.ConnectionString)
        Assert.EndsWith("Pooling=True;", shellex.SQLConnectionString)
        cn.Close()
        Assert.True(shellex.SetActiveDirectorySQLConnectionData("127.0.0.1", l(0), l(1) & "-wrong", "master"))
        Assert.Null(shellex.GetActiveDirectorySQLConnection())
        Assert.IsType(Of SqlClient.SqlException)(shellex.GetLastException())
    End Sub

End Class

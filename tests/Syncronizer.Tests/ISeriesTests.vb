Imports System.Data.Odbc
Imports Syncronizer.Data
Imports Syncronizer.Target

' iSeriesConnection, iSeriesUser and RVIUser against the stand-in in stubs/iseries (started by .ci/run; settings SYNC_ISERIES_*).
Public Class ISeriesTests

    Private Shared ReadOnly Host As String = Environment.GetEnvironmentVariable("SYNC_ISERIES_HOST")
    Private Shared ReadOnly User As String = Environment.GetEnvironmentVariable("SYNC_ISERIES_USER")
    Private Shared ReadOnly Password As String = Environment.GetEnvironmentVariable("SYNC_ISERIES_PASSWORD")
    Private Shared ReadOnly Library As String = Environment.GetEnvironmentVariable("SYNC_ISERIES_LIBRARY")
    ' Profile and user names unique to this run, so reruns against the same database don't collide.
    Private Shared ReadOnly Run As String = (Environment.TickCount And &HFFFF).ToString("X4")

    Private Shared Function Connect() As iSeriesConnection
        Dim c As New iSeriesConnection(Host, User, Password)
        c.ISeriesLibrary = Library
        c.ISeriesUseLibraryDefault = True
        Assert.True(c.Connect(), If(c.LastException Is Nothing, "", c.LastException.Message))
        Return c
    End Function

    ' First row of a parameterised query, trimmed; Nothing when there is no row.
    Private Shared Function Row(c As iSeriesConnection, sql As String, ParamArray values As String()) As String()
        Using cmd As New OdbcCommand(sql.Replace("LIB.", Library & "."), c.DBConnection)
            For Each v As String In values
                cmd.Parameters.AddWithValue("p", v)
            Next
            Using r As OdbcDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Dim result(r.FieldCount - 1) As String
                For i As Integer = 0 To r.FieldCount - 1
                    result(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i).ToString().Trim())
                Next
                Return result
            End Using
        End Using
    End Function

    Private Shared Function Profile(c As iSeriesConnection, name As String) As String()
        Return Row(c, "SELECT status, password, text, lmtcpb, inlpgm, jobd, outq, inlmnu, spcaut, eimassoc FROM starsql.usrprf WHERE usrprf = ?", name)
    End Function

    <Fact>
    Public Sub ConnectionRunsSqlAndCommands()
        Dim c As New iSeriesConnection(Host, User, Password)
        Assert.True(c.Connect())
        Assert.True(c.Connected)
        ' Without the default library the statement is run as written.
        Dim r As OdbcDataReader = c.ExecuteSQL("SELECT * FROM SYSIBM.SYSDUMMY1")
        Assert.True(r.Read())
        Assert.Equal("Y", r.GetString(0))
        r.Close()
        ' With it, the table is taken from the library.
        c.ISeriesLibrary = Library
        c.ISeriesUseLibraryDefault = True
        Assert.Equal(1, c.ExecuteSQL("INSERT INTO RVSYSVPF (RVSYS, RVINDX, RVVALU) VALUES ('Q', '01', 'C" & Run & "')").RecordsAffected)
        r = c.ExecuteSQL("SELECT * FROM OTHERLIB.RVSYSVPF WHERE trim(RVVALU)='C" & Run & "'")
        Assert.True(r.Read())
        Assert.Equal("01", r.GetString(1))
        r.Close()

        Dim prf As String = "TC" & Run
        Assert.True(c.ExecuteCommand("CRTUSRPRF USRPRF(" & prf & ") TEXT('Connection test')"))
        Assert.Equal("Connection test", Profile(c, prf)(2))
        Assert.False(c.ExecuteCommand("CRTUSRPRF USRPRF(" & prf & ")"))      ' already exists
        Assert.False(c.ExecuteCommand("WRKACTJOB"))                          ' not carried out
        Assert.Throws(Of ArgumentException)(Function() c.ExecuteCommand("RUNSQL SQL('SELECT 1')"))

        ' The function can't be created or dropped by this user; both report True, the connection
        ' comes back and commands still run.
        Assert.True(c.CreateISeriesStoredProcedures())
        Assert.True(c.RemoveISeriesStoredProcedures())
        Assert.True(c.ExecuteCommand("DLTUSRPRF USRPRF(" & prf & ")"))
        Assert.Null(Profile(c, prf))
        Assert.True(c.Disconnect())
        Assert.False(c.Connected)
    End Sub

    <Fact>
    Public Sub WrongPasswordDoesNotConnect()
        Dim c As New iSeriesConnection(Host, User, Password & "x")
        Assert.False(c.Connect())
        Assert.Contains("password authentication failed", c.LastException.Message)
        Assert.Null(c.ExecuteSQL("SELECT * FROM SYSIBM.SYSDUMMY1"))
    End Sub

    <Fact>
    Public Sub ConfigurationSavesAndLoads()
        Dim c As New iSeriesConnection(Host, User, Password)
        c.ISeriesLibrary = Library
        c.ISeriesUseLibraryDefault = True
        Dim config As New Hashtable()
        Assert.True(c.SaveConfiguration(config))
        Assert.Equal(6, config.Count)
        Assert.NotEqual(Password, config("iSeriesPassword"))

        Dim loaded As New iSeriesConnection()
        Assert.True(loaded.LoadConfiguration(config))
        Assert.Equal(Password, loaded.ISeriesPassword)
        Assert.True(loaded.Connect())
        Assert.NotNull(loaded.ExecuteSQL("SELECT * FROM RVSYSVPF"))
        loaded.Disconnect()

        Dim copy As New iSeriesConnection()
        Assert.True(copy.LoadConfiguration(loaded))
        Assert.Equal(Library, copy.ISeriesLibrary)
        Assert.True(copy.ISeriesUseLibraryDefault)
        Assert.True(copy.Connect())
        copy.Disconnect()

        Dim six As New iSeriesConnection()
        Assert.True(six.LoadConfiguration(Host, Library, False, User, "wrong", iSeriesConnection.ISeriesConnectionMethod.ODBC))
        Assert.Equal(iSeriesConnection.ISeriesConnectionMethod.ODBC, six.ISeriesConnectionType)
        Assert.False(six.Connect())
    End Sub

    <Fact>
    Public Sub ISeriesUserManagesProfile()
        Dim c As iSeriesConnection = Connect()
        Dim u As New iSeriesUser(c, " tu" & Run & " ")
        Assert.False(u.Exists)
        Assert.True(u.Create("first1"))
        Assert.True(u.Exists)
        Assert.Equal({"*DISABLED", "FIRST1", "Created via Active Directory", "*YES"}, Profile(c, u.Id.ToUpper()).Take(4))
        Assert.True(u.Enable())
        Assert.Equal("*ENABLED", Profile(c, u.Id.ToUpper())(0))
        Assert.True(u.Disable())
        Assert.Equal("*DISABLED", Profile(c, u.Id.ToUpper())(0))
        Assert.True(u.ChangePassword("second2"))
        Assert.Equal("SECOND2", Profile(c, u.Id.ToUpper())(1))
        ' A value that would end its parameter is refused before anything is sent; a quote in the text stays text.
        Assert.Throws(Of ArgumentException)(Function() u.ChangePassword("two words"))
        Assert.Throws(Of ArgumentException)(Function() u.UpdateUser("third3", True, "START", "MYLIB", "QDFTJOBD", "QGPL", "*USRPRF", "*NONE", "*BLANK",
                                 "PRT01", "QUSRSYS", "Jane Roe", "MAIN", "*LIBL", "*PARTIAL", "*SYSVAL", "", "*JOBCTL;*SPLCTL)"))
        Assert.True(u.UpdateUser("third3", True, "START", "MYLIB", "QDFTJOBD", "QGPL", "*USRPRF", "*NONE", "*BLANK",
                                 "PRT01", "QUSRSYS", "Jane O'Roe", "MAIN", "*LIBL", "*PARTIAL", "*SYSVAL", "", "*JOBCTL;*SPLCTL"))
        Assert.Equal({"*ENABLED", "THIRD3", "Jane O'Roe", "*PARTIAL", "MYLIB/START", "QGPL/QDFTJOBD", "QUSRSYS/PRT01",
                      "*LIBL/MAIN", "*JOBCTL *SPLCTL", Nothing}, Profile(c, u.Id.ToUpper()))
        Assert.True(u.AddEimAssoc())
        Assert.Equal("*TGTSRC", Profile(c, u.Id.ToUpper())(9))
        Assert.True(u.RemoveEimAssoc())
        Assert.Null(Profile(c, u.Id.ToUpper())(9))
        Assert.True(u.Delete())
        Assert.False(u.Exists)
        Assert.False(u.Delete())

        Dim full As New iSeriesUser(c, "TF" & Run)
        Assert.True(full.Create("pw4", "*NONE", "", "QDFTJOBD", "QGPL", "*USRPRF", "*NONE", "*BLANK", "*WRKSTN", "",
                                "John Doe", "MAIN", "*LIBL", "*NO", "*NONE", "", "*SAVSYS"))
        Assert.Equal({"*ENABLED", "PW4", "John Doe", "*NO", "*NONE", "QGPL/QDFTJOBD", "*WRKSTN", "*LIBL/MAIN", "*SAVSYS", Nothing},
                     Profile(c, full.Id))
        Assert.False(full.Create("pw4"))
        Assert.True(full.Delete())
        Assert.Throws(Of ArgumentException)(Function() New iSeriesUser(c, "ELEVENCHARS"))
        Assert.Throws(Of ArgumentException)(Function() full.ChangePassword(""))
    End Sub

    <Fact>
    Public Sub RVIUserKeepsImagingUser()
        Dim c As iSeriesConnection = Connect()
        Dim id As String = "RV" & Run
        Dim u As New RVIUser(c, id.ToLower(), "Staff")
        Assert.False(u.Exists)
        Assert.True(u.Create("secret-password"))
        Assert.True(u.Exists)
        Assert.Equal({id, "secret-pas", ""}, Row(c, "SELECT * FROM LIB.rviinspf WHERE rvusr = ?", id))
        Assert.NotNull(Row(c, "SELECT 1 FROM LIB.rvwcmupf WHERE rgusr = '*STAFF' AND rggrp = ''"))
        Assert.NotNull(Row(c, "SELECT 1 FROM LIB.rvwcmupf WHERE rggrp = '*STAFF' AND rgusr = ?", id))

        Assert.True(u.ChangePassword("other", False))
        Assert.Equal("other", Row(c, "SELECT rvpwr FROM LIB.rviinspf WHERE rvusr = ?", id)(0))
        Assert.True(u.ChangePassword("x", True))
        Assert.Equal("*SYSVAL", Row(c, "SELECT rvpwr FROM LIB.rviinspf WHERE rvusr = ?", id)(0))
        Assert.True(u.UpdateDelivery("email"))
        Assert.Equal("EMAIL", Row(c, "SELECT rvtyp FROM LIB.rviinspf WHERE rvusr = ?", id)(0))
        Assert.True(u.Disable())
        Assert.False(u.Exists)
        Assert.True(u.Enable("back", False))
        Assert.Equal("back", Row(c, "SELECT rvpwr FROM LIB.rviinspf WHERE rvusr = ?", id)(0))

        Assert.True(u.AddUserToGroup(Nothing, "Sales"))
        Assert.NotNull(Row(c, "SELECT 1 FROM LIB.rvwcmupf WHERE rggrp = '*SALES' AND rgusr = ?", id))
        Assert.True(u.RemoveUserFromGroup(Nothing, "*sales"))
        Assert.Null(Row(c, "SELECT 1 FROM LIB.rvwcmupf WHERE rggrp = '*SALES' AND rgusr = ?", id))

        Assert.False(u.HasSystemAccess("A"))
        Assert.True(u.AddSystemAccess("A"))
        Assert.True(u.HasSystemAccess("A"))

        ' Index 2 with a value, hidden: the value row, the label and flags, and the flag strings.
        Assert.True(u.ChangeIndex("A", 2, "Invoice", "INV-1", False))
        Assert.Equal({"A", "02", "INV-1", id, "I"}, Row(c, "SELECT * FROM LIB.rvdsec3f WHERE ""ILUSR#"" = ?", id))
        Assert.Equal({"Invoice", "N", "Y"}, Row(c, "SELECT nmixd2, nmixv2, nmixc2 FROM LIB.rvnetmpf WHERE nmuser = ? AND nmsys = 'A'", id))
        Assert.Equal({".Y.....", ".Y.....", ".Y....."}, Row(c, "SELECT replace(rpad(wsview, 7), ' ', '.'), replace(rpad(wscons, 7), ' ', '.'), replace(rpad(wsprot, 7), ' ', '.') FROM LIB.rvwsecpf WHERE wsuser = ?", id))
        ' Index 2 again, visible and with no value: the value row goes, the flag strings are cleared.
        Assert.True(u.ChangeIndex("A", 2, "Invoice", "", True))
        Assert.Null(Row(c, "SELECT * FROM LIB.rvdsec3f WHERE ""ILUSR#"" = ?", id))
        Assert.Equal({".......", ".......", "......."}, Row(c, "SELECT replace(rpad(wsview, 7), ' ', '.'), replace(rpad(wscons, 7), ' ', '.'), replace(rpad(wsprot, 7), ' ', '.') FROM LIB.rvwsecpf WHERE wsuser = ?", id))
        Assert.Equal("Y", Row(c, "SELECT nmixv2 FROM LIB.rvnetmpf WHERE nmuser = ?", id)(0))

        Assert.True(u.RemoveSystemAccess("A"))
        Assert.False(u.HasSystemAccess("A"))
        Assert.Null(Row(c, "SELECT 1 FROM LIB.rvnetmpf WHERE nmuser = ?", id))
        ' Access to a system whose indexes were never changed: no RVNETMPF row to delete.
        Assert.True(u.AddSystemAccess("B"))
        Assert.True(u.RemoveSystemAccess("B"))
        Assert.False(u.HasSystemAccess("B"))
        Assert.True(u.Delete())
        Assert.False(u.Exists)
    End Sub

    <Fact>
    Public Sub RemoveStoredProceduresSendsTheDropWhenConnected()
        Dim log As String = IO.Path.Combine(Environment.GetEnvironmentVariable("SYNC_ISERIES_DIR"), "postgres.log")
        Dim drops As Func(Of Integer) = Function() IO.File.ReadAllText(log).Split({"DROP FUNCTION STARSQL.DOCMD"}, StringSplitOptions.None).Length
        Dim c As iSeriesConnection = Connect()
        Dim before As Integer = drops()
        Assert.True(c.RemoveISeriesStoredProcedures())
        Assert.True(drops() > before)
        Assert.False(c.Connected)
    End Sub

    <Fact>
    Public Sub DefaultLibraryLeavesQuotedTextAndQualifiesEachTable()
        Dim c As iSeriesConnection = Connect()
        Dim id As String = "RQ" & Run
        Dim u As New RVIUser(c, id, "Staff")
        Assert.True(u.Create("pw"))
        u.ChangeIndex("B", 2, "Received from vendor", "V2", True)
        Assert.Equal("Received from vendor", Row(c, "SELECT nmixd2 FROM LIB.rvnetmpf WHERE nmuser = ? AND nmsys = 'B'", id)(0))
        Dim r As OdbcDataReader = c.ExecuteSQL("SELECT rggrp FROM RVIINSPF JOIN RVWCMUPF ON rgusr = rvusr WHERE trim(rvusr) = '" & id & "'")
        Assert.True(r.Read())
        Assert.Equal("*STAFF", r.GetString(0).Trim())
        r.Close()
    End Sub

    <Fact>
    Public Sub RVIUserCreatedAgainAfterDelete()
        Dim c As iSeriesConnection = Connect()
        Dim u As New RVIUser(c, "RD" & Run, "Staff")
        Assert.True(u.Create("pw"))
        Assert.True(u.Delete())
        Assert.True(u.Create("pw"))
        Assert.True(u.Exists)
    End Sub

    <Fact>
    Public Sub RVIUserRefusesBadArguments()
        Dim c As iSeriesConnection = Connect()
        Assert.Throws(Of ArgumentException)(Function() New RVIUser(c, "ELEVENCHARS", "Staff"))
        Dim nobody As New RVIUser(c, "  ", "Staff")
        Assert.False(nobody.Exists)
        Assert.Throws(Of ArgumentException)(Function() nobody.ChangePassword("pw", False))
        Assert.Throws(Of ArgumentException)(Function() nobody.Disable())
        Dim u As New RVIUser(c, "RX" & Run, "Staff")
        Assert.Throws(Of ArgumentException)(Function() u.ChangeIndex("A", 0, "Label", "v", True))
        Assert.Throws(Of ArgumentException)(Function() u.AddSystemAccess(""))
    End Sub

End Class

Imports System.Data.Odbc
Imports Microsoft.Win32
Imports DevExpress.Xpo
Imports Syncronizer.Cryptography
Imports Syncronizer.Repository
Imports Syncronizer.Target

' The iSeries plug-in (003 PluginiSeries) and its imaging caches against the IBM i stand-in, configured through
' the product's registry folder.
Public Class PluginiSeriesTests
    Private Const Folder As String = "Software\Bradelin\Syncronizer"
    Private Shared ReadOnly Run As String = (Environment.TickCount And &HFFFF).ToString("X4")
    ' Users and transactions live in one repository session; profile names are unique to this run.
    Private Shared ReadOnly Store As Session = RepositoryTests.Open(RepositoryTests.NewDatabase())

    ''' <summary>Writes the values GetIseriesConnection reads (the password encrypted as it decrypts it).</summary>
    Private Shared Sub Configure(ParamArray leaveOut As String())
        Dim values As New Hashtable From {
            {"IseriesServer", Environment.GetEnvironmentVariable("SYNC_ISERIES_HOST")},
            {"IseriesUserid", Environment.GetEnvironmentVariable("SYNC_ISERIES_USER")},
            {"IseriesPassword", Encryptor.Encrypt(Environment.GetEnvironmentVariable("SYNC_ISERIES_PASSWORD"), "<encryption-key>")},
            {"IseriesRVIDBName", Environment.GetEnvironmentVariable("SYNC_ISERIES_LIBRARY")}}
        Registry.LocalMachine.DeleteSubKeyTree(Folder, False)
        Registry.LocalMachine.CreateSubKey(Folder).Close()
        For Each name As String In leaveOut
            values.Remove(name)
        Next
        Assert.True(New Syncronizer.Windows.WindowsRegistry().SetRegistryFolderValues(RegistryHive.LocalMachine, Folder, values, True))
    End Sub

    ''' <summary>Runs a parameterised statement on the stand-in; returns the first row, trimmed (Nothing when none).</summary>
    Private Shared Function Host(sql As String, ParamArray values As Object()) As String()
        Dim c As Syncronizer.Data.iSeriesConnection = New PluginiSeries().GetIseriesConnection()
        Try
            Using cmd As New OdbcCommand(sql.Replace("LIB.", c.ISeriesLibrary & "."), c.DBConnection)
                For Each v As Object In values
                    cmd.Parameters.AddWithValue("p", v)
                Next
                Using r As OdbcDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing
                    Return Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetValue(i).ToString().Trim()).ToArray()
                End Using
            End Using
        Finally
            c.Disconnect()
        End Try
    End Function

    Private Shared Function Profile(id As String) As String()
        Return Host("SELECT status, password, text, lmtcpb FROM starsql.usrprf WHERE usrprf = ?", id.ToUpper())
    End Function

    Private Shared Function NewUser(id As String, Optional password As String = "first1", Optional enabled As Boolean = False,
                                    Optional sync As Boolean = False, Optional manual As String = Nothing) As User
        Return New User(Store) With {.ID = id, .Windows = True, .iSeries = enabled, .iSeriesSyncPassword = sync,
            .Password = Encryptor.Encrypt(password, id), .ManualPassword = If(manual Is Nothing, Nothing, Encryptor.Encrypt(manual, id))}
    End Function

    Private Shared Function Apply(u As User, type As TransactionType, Optional target As TargetType = TargetType.iSeries) As Boolean
        Dim p As New PluginiSeries()
        p.Initialize(New Transaction(Store) With {.Type = type, .Target = target}, u)
        Return p.Process()
    End Function

    <Fact>
    Public Sub CreateMakesADisabledProfileEnabledOnlyWhenUserOrGroupHasIseries()
        Configure()
        Dim u As User = NewUser("pc" & Run)
        u.Groups.Add(New Group(Store) With {.ID = "ops", .iSeries = True, .iSeriesSyncPassword = True})
        Assert.True(Apply(u, TransactionType.CreateUser))
        Assert.Equal({"*ENABLED", "FIRST1", "Created via Active Directory", "*YES"}, Profile(u.ID))
        Assert.NotEqual(Date.MinValue, u.iSeriesUpdated)
        Assert.Contains("STATUS(*DISABLED)", Host("SELECT command FROM starsql.cmdlog WHERE command LIKE 'CRTUSRPRF USRPRF(' || ? || ')%'", u.ID)(0))

        Dim plain As User = NewUser("pd" & Run)
        Assert.True(Apply(plain, TransactionType.CreateUser))
        Assert.Equal("*DISABLED", Profile(plain.ID)(0))
    End Sub

    <Fact>
    Public Sub EnableAndUnlockEnableTheProfileAndSetThePassword()
        Configure()
        Dim u As User = NewUser("pe" & Run, sync:=True)
        Assert.True(Apply(u, TransactionType.EnableUser))
        Assert.Equal({"*ENABLED", "FIRST1"}, Profile(u.ID).Take(2))
        Assert.True(u.iSeries)
        Dim m As User = NewUser("pu" & Run, manual:="manual2")
        Assert.True(Apply(m, TransactionType.UnlockUser))
        Assert.Equal({"*ENABLED", "MANUAL2"}, Profile(m.ID).Take(2))
    End Sub

    <Fact>
    Public Sub DisableAndLockDisableUnlessAGroupStillGrantsIseries()
        Configure()
        Dim u As User = NewUser("pl" & Run, enabled:=True)
        Assert.True(Apply(u, TransactionType.EnableUser))
        u.Windows = False
        Assert.True(Apply(u, TransactionType.LockUser))
        Assert.Equal("*DISABLED", Profile(u.ID)(0))
        Assert.False(u.iSeries)

        Dim g As User = NewUser("pg" & Run)
        g.Groups.Add(New Group(Store) With {.ID = "ops", .iSeries = True})
        Assert.True(Apply(g, TransactionType.EnableUser))
        g.iSeries = False
        Assert.True(Apply(g, TransactionType.DisableUser))      ' the group still grants access: nothing changes
        Assert.Equal("*ENABLED", Profile(g.ID)(0))
    End Sub

    <Fact>
    Public Sub UpdateAndGroupChangesFollowIseriesAccess()
        Configure()
        Dim u As User = NewUser("pa" & Run, manual:="manual3")
        Assert.True(Apply(u, TransactionType.AddGroup))
        Assert.Equal({"*DISABLED", "MANUAL3"}, Profile(u.ID).Take(2))
        u.Groups.Add(New Group(Store) With {.ID = "ops", .iSeries = True, .iSeriesSyncPassword = True})
        Assert.True(Apply(u, TransactionType.UpdateUser))
        Assert.Equal({"*ENABLED", "FIRST1"}, Profile(u.ID).Take(2))
    End Sub

    <Fact>
    Public Sub ResetPasswordPushesTheSyncedOrManualPassword()
        Configure()
        Dim u As User = NewUser("pr" & Run, sync:=True, manual:="manual4")
        Dim sessions As Func(Of String) = Function() Host("SELECT count(*) FROM pg_stat_activity WHERE usename = current_user")(0)
        Dim before As String = sessions()
        Assert.True(Apply(u, TransactionType.CreateUser))
        ' Each transaction's connection is closed when Process ends.
        Threading.Thread.Sleep(200)
        Assert.Equal(before, sessions())
        u.Password = Encryptor.Encrypt("second2", u.ID)
        Assert.True(Apply(u, TransactionType.ResetPassword))
        Assert.Equal("SECOND2", Profile(u.ID)(1))
        u.iSeriesSyncPassword = False
        Assert.True(Apply(u, TransactionType.ResetPassword))
        Assert.Equal("MANUAL4", Profile(u.ID)(1))
    End Sub

    <Fact>
    Public Sub RemoveDeletesTheProfileAndAMissingOneCountsAsSuccess()
        Configure()
        Dim u As User = NewUser("px" & Run, enabled:=True)
        Assert.True(Apply(u, TransactionType.CreateUser))
        Assert.True(Apply(u, TransactionType.RemoveUser))
        Assert.Null(Profile(u.ID))
        Assert.False(u.iSeries)
        Assert.True(Apply(u, TransactionType.RemoveUser))
    End Sub

    <Fact>
    Public Sub LongIdIsCutAndBadPasswordOrOtherTargetSendsNothing()
        Configure()
        Dim u As User = NewUser("pt" & Run & "longer", enabled:=True)
        Assert.True(Apply(u, TransactionType.CreateUser))
        Assert.Equal("*ENABLED", Profile(u.ID.Substring(0, 10))(0))

        For Each bad As String In {"pa ss", "pa(ss"}
            Dim b As User = NewUser("pb" & Run, bad, enabled:=True)
            Assert.False(Apply(b, TransactionType.CreateUser))
            Assert.Null(Host("SELECT command FROM starsql.cmdlog WHERE command LIKE 'CRTUSRPRF USRPRF(' || ? || ')%'", b.ID))
        Next
        Dim w As User = NewUser("pw" & Run, enabled:=True)
        Assert.False(Apply(w, TransactionType.CreateUser, TargetType.Windows))
        Assert.Null(Host("SELECT command FROM starsql.cmdlog WHERE command LIKE '%(' || ? || ')%'", w.ID))
        Assert.Equal(Date.MinValue, w.iSeriesUpdated)
    End Sub

    <Fact>
    Public Sub MissingOrIncompleteConfigurationGivesNoConnection()
        Registry.LocalMachine.DeleteSubKeyTree(Folder, False)
        Dim c As Syncronizer.Data.iSeriesConnection = Nothing
        Assert.Contains("not configured for iSeries", TracingTests.Capture(Sub() c = New PluginiSeries().GetIseriesConnection()))
        Assert.Null(c)
        Configure("IseriesRVIDBName")
        Assert.Contains("Missing iSeries library", TracingTests.Capture(Sub() c = New PluginiSeries().GetIseriesConnection()))
        Assert.Null(c)
    End Sub

    <Fact>
    Public Sub SynchronizeFillsTheImagingDataAndASecondRunUpdates()
        Configure()
        Dim usr As String = "SU" & Run
        For Each sql As String In {"DELETE FROM LIB.rvaarel1 WHERE aaaacd IN ('M', 'N')", "DELETE FROM LIB.rvsysvpf WHERE rvsys = 'M'",
                                   "DELETE FROM LIB.rvdoctpf WHERE dtcode IN ('INV', 'MEMO')",
                                   "INSERT INTO LIB.rvaarel1 VALUES ('M', 'Invoice', 'Main files', '', 'Date', '', '', '', 'Seven', 'Y')",
                                   "INSERT INTO LIB.rvaarel1 (aaaacd, aaix1, aadesc) VALUES ('N', 'Customer', 'Notes')",
                                   "INSERT INTO LIB.rvdoctpf VALUES ('INV', 'Invoices', 'Y'), ('MEMO', 'Memos', '')",
                                   "INSERT INTO LIB.rvsysvpf VALUES ('M', '1', 'V1'), ('M', '1', 'V2'), ('M', '1', '<DEF>')"}
            Host(sql)
        Next
        Host("INSERT INTO LIB.rviinspf (rvusr, rvpwr) VALUES (?, 'hostpw')", usr)
        Host("INSERT INTO LIB.rvnetmpf (nmixv1, nmsys, nmuser) VALUES ('Y', 'M', ?), ('', 'N', ?)", usr, usr)

        Dim db As String = RepositoryTests.NewDatabase()
        Dim repo As Session = New RepositorySession("127.0.0.1", "sa", "pw", db)
        Call New PluginiSeries().Synchronize(repo)
        Host("UPDATE LIB.rvaarel1 SET aadesc = 'Main', aaix1 = 'Bill', aaix2 = 'Second', aaix3 = '' WHERE aaaacd = 'M'")
        Host("DELETE FROM LIB.rvsysvpf WHERE rvvalu = 'V2'")
        Host("UPDATE LIB.rvnetmpf SET nmixv1 = CASE nmsys WHEN 'M' THEN '' ELSE 'Y' END WHERE nmuser = ?", usr)
        Call New PluginiSeries().Synchronize(repo)

        Dim s As Session = RepositoryTests.Open(db)
        Assert.Equal({"M Main True", "N Notes False"}, New XPCollection(Of ImageSystem)(s).Where(Function(x) "MN".Contains(x.ID)).
                     Select(Function(x) $"{x.ID} {x.Description} {x.Active}").OrderBy(Function(x) x))
        Assert.Equal({"INV Invoices True", "MEMO Memos False"}, New XPCollection(Of DocumentType)(s).
                     Select(Function(x) $"{x.ID} {x.Description} {x.Active}").OrderBy(Function(x) x))
        Assert.Equal({"M1 Bill", "M2 Second", "M7 Seven", "N1 Customer"}, New XPCollection(Of Index)(s).Where(Function(x) "MN".Contains(x.System)).
                     Select(Function(x) $"{x.System}{x.Index} {x.Description}").OrderBy(Function(x) x))
        Assert.Equal({"M1V1"}, New XPCollection(Of IndexValue)(s).Where(Function(x) x.System = "M").Select(Function(x) $"{x.System}{x.Index}{x.Value}"))
        Dim u As User = New XPCollection(Of User)(s).Single(Function(x) x.ID = usr)
        Assert.True(u.Imaging)
        Assert.Equal("hostpw", Encryptor.Decrypt(u.Password, usr))
        Assert.Equal({"M False", "N True"}, u.Permissions.Cast(Of ImageSystemPermission).
                     Select(Function(p) $"{p.System.ID} {p.Index1Visible}").OrderBy(Function(x) x))
    End Sub

End Class

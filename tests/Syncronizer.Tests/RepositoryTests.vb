Imports System.IO
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports Syncronizer.Repository

' The repository data model (002) stored through the XPO stand-in, queried the way the caches query it.
Public Class RepositoryTests

    Friend Shared Function NewDatabase() As String
        Return "T" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>A session on the named repository (made when missing), with a new data layer each time.</summary>
    Friend Shared Function Open(ByVal db As String) As Session
        Return New RepositorySession("127.0.0.1", "sa", "pw", db)
    End Function

    Friend Shared Function Query(Of T)(ByVal s As Session, ByVal criteria As CriteriaOperator, ByVal ParamArray sortBy As String()) As List(Of T)
        Dim sorting As New SortingCollection
        For Each p As String In sortBy
            sorting.Add(New SortProperty(p, SortingDirection.Ascending))
        Next
        Return s.GetObjects(s.GetClassInfo(GetType(T)), criteria, sorting, 0, False, True).Cast(Of T).ToList()
    End Function

    Private Shared Function Eq(ByVal name As String, ByVal value As Object) As CriteriaOperator
        Return New BinaryOperator(name, value, BinaryOperatorType.Equal)
    End Function

    <Fact>
    Public Sub UserWithGroupsAndPermissionsIsReadBackAndDeletedWithItsPermissions()
        Dim db As String = NewDatabase()
        Dim s As Session = Open(db)
        Dim u As New User(s) With {.ID = "jdoe", .Password = "", .ImageDelivery = User.ImageDeliveryTypes.Spooler}
        For Each name As String In {"staff", "admins"}
            u.Groups.Add(New Group(s) With {.ID = name})
        Next
        u.Permissions.Add(New ImageSystemPermission(s) With {.System = New ImageSystem(s) With {.ID = "A"}, .Index1Visible = True})
        u.Save()

        Dim s2 As Session = Open(db)
        Dim back As User = Query(Of User)(s2, Eq("ID", "jdoe")).Single()
        Assert.Equal("", back.Password)
        Assert.Null(back.Domain)
        Assert.Equal(User.ImageDeliveryTypes.Spooler, back.ImageDelivery)
        Assert.Equal({"admins", "staff"}, back.Groups.Cast(Of Group).Select(Function(g) g.ID).OrderBy(Function(x) x))
        Dim p As ImageSystemPermission = back.Permissions(0)
        Assert.Same(back, p.User)
        Assert.Equal("A", p.System.ID)
        Assert.True(p.Index1Visible)
        Assert.Same(back, Query(Of Group)(s2, Eq("ID", "staff")).Single().Users(0))

        back.Delete()
        Dim s3 As Session = Open(db)
        Assert.Empty(Query(Of User)(s3, Nothing))
        Assert.Empty(Query(Of ImageSystemPermission)(s3, Nothing))
        Dim groups As List(Of Group) = Query(Of Group)(s3, Nothing, "ID")
        Assert.Equal({"admins", "staff"}, groups.Select(Function(g) g.ID))
        Assert.Equal(0, groups(1).Users.Count)
    End Sub

    <Fact>
    Public Sub ImagingReferenceDataIsFoundByCriteriaAndSorting()
        Dim s As Session = Open(NewDatabase())
        For Each id As String In {"B", "A"}
            Dim system As New ImageSystem(s) With {.ID = id, .Active = True}
            system.Save()
            Dim type As New DocumentType(s) With {.ID = id & "1", .Description = "Invoices " & id}
            type.Save()
        Next
        For Each r In {("A", 2, "Branch"), ("A", 1, "Account"), ("B", 1, "Batch")}
            Dim index As New Index(s) With {.System = r.Item1, .Index = r.Item2, .Description = r.Item3}
            index.Save()
            Dim value As New IndexValue(s) With {.System = r.Item1, .Index = r.Item2 + 2, .Value = "O'NEIL"}
            value.Save()
        Next

        Assert.Equal("A", Query(Of ImageSystem)(s, Eq("ID", "A"), "ID").Single().ID)
        Assert.Equal("Invoices B", Query(Of DocumentType)(s, Eq("ID", "B1")).Single().Description)
        Assert.Equal({"Account", "Branch"}, Query(Of Index)(s, Eq("System", "A"), "System", "Index").Select(Function(i) i.Description))
        Dim found As ICollection = s.GetObjects(s.GetClassInfo(GetType(IndexValue)), CriteriaOperator.Parse("System='A' AND Index=3 AND Value='O''NEIL'"), Nothing, 1, False, True)
        Assert.Equal(3, CType(found(0), IndexValue).Index)
        Assert.Empty(Query(Of IndexValue)(s, CriteriaOperator.Parse("System='B' AND Index=4 AND Value='O''NEIL'")))

        ' The caches' clean-up: walk the collection backwards and delete.
        Dim all As New XPCollection(Of Index)(s)
        For i As Integer = all.Count - 1 To 0 Step -1
            all(i).Delete()
        Next
        Assert.Equal(0, New XPCollection(Of Index)(s).Count)
    End Sub

    <Fact>
    Public Sub TransactionStartsUnprocessedAndIsFoundAgainByItsKey()
        Dim db As String = NewDatabase()
        Dim s As Session = Open(db)
        Dim t As New Transaction(s)
        Assert.False(t.Processed)
        Assert.Equal(DateTime.MinValue, t.ProcessedOn)
        t.Key = New TransactionKey With {.TimeStamp = "20261218120000", .User = "jdoe"}
        t.Type = TransactionType.UpdateUser
        t.Target = TargetType.Windows Or TargetType.iSeries
        t.RetryCount = 2
        t.RelativeID = "S-1-5-21"
        t.Payload = New UserPayload(s) With {.ManualPassword = "pw"}
        t.Save()
        Dim twin As New Transaction(s) With {.Key = t.Key}
        Assert.ThrowsAny(Of Exception)(Sub() twin.Save())

        Dim back As Transaction = Query(Of Transaction)(Open(db), CriteriaOperator.Parse("Key.TimeStamp = ? and Key.User = ?", "20261218120000", "jdoe")).Single()
        Assert.Equal("jdoe", back.User)
        Assert.Equal(TargetType.Windows Or TargetType.iSeries, back.Target)
        Assert.Equal(2, back.RetryCount)
        Assert.Equal("S-1-5-21", back.RelativeID)
        Assert.Equal("pw", Assert.IsType(Of UserPayload)(back.Payload).ManualPassword)
        Assert.False(back.Processed)
        Assert.Equal(DateTime.MinValue, back.ProcessedOn)
    End Sub

    <Fact>
    Public Sub SettingGetsAGuidKeyAndUserStateNeedsAnApplicationName()
        Dim db As String = NewDatabase()
        Dim s As Session = Open(db)
        Dim setting As New ConfigurationSetting(s) With {.AssemblyName = "", .SettingName = "ProxyPort", .Value = "8080"}
        setting.Save()
        Assert.NotEqual(Guid.Empty, setting.Oid)
        Dim state As New Common.ApplicationUserState(s) With {.UserId = "jdoe", .WindowHeight = 480}
        Assert.Equal("Mandatory value missing: ApplicationName", Assert.ThrowsAny(Of Exception)(Sub() state.Save()).Message)
        state.ApplicationName = "Console"
        state.Save()

        Dim s2 As Session = Open(db)
        Assert.Equal(setting.Oid, Query(Of ConfigurationSetting)(s2, Nothing).Single().Oid)
        Assert.Equal(480, Query(Of Common.ApplicationUserState)(s2, Eq("ApplicationName", "Console")).Single().WindowHeight)
    End Sub

    <Fact>
    Public Sub MissingDatabaseOpenedWithSchemaAlreadyExistsFailsToConnect()
        Dim db As String = NewDatabase()
        ' As the configured RepositorySession opens it.
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(MSSqlConnectionProvider.GetConnectionString("127.0.0.1", "sa", "pw", db), AutoCreateOption.SchemaAlreadyExists)
        Dim s As New Session
        Assert.Throws(Of InvalidOperationException)(Sub() s.Connect())
        Assert.False(s.IsConnected)
        Assert.False(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("SYNCRONIZER_DATA_DIR"), db & ".xpodb")))
    End Sub

End Class

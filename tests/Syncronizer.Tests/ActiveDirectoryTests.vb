Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports Syncronizer.Windows

' The directory utilities against the AD stand-in (stubs/ad) that .ci/run starts: domain example.com, process account
' EXAMPLE\Administrator (SYNC_AD_USER).
Public Class ActiveDirectoryTests

    Private Const Domain As String = "DC=example,DC=com"
    Private Const Users As String = "CN=Users," & Domain

    Private Shared Function Ad() As ActiveDirectoryUtilities
        Dim utils As New ActiveDirectoryUtilities With {.ADAdminUser = "EXAMPLE\Administrator", .ADAdminPassword = "Passw0rd!", .ADFullPath = "LDAP://example.com"}
        utils.ADDomain = "example.com"
        Return utils
    End Function

    Private Shared Function Names(ByVal entries As Collection) As String()
        Return entries.Cast(Of DirectoryEntry).Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub NamingContextsComeFromRootDseAndDomain()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Assert.Equal(Domain, utils.GetCurrentDomainDN())
        Assert.Equal("CN=Configuration," & Domain, utils.GetConfigurationNamingContext())
        Assert.Equal("example", utils.ADDomain)
        Assert.Equal(Domain, utils.ADDomainDN)
    End Sub

    <Fact>
    Public Sub LookupsFindObjectsByNameGuidAndSid()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim jdoe As DirectoryEntry = utils.GetUser("jdoe")
        Assert.Equal("CN=jdoe," & Users, utils.GetProperty(jdoe, "distinguishedName"))
        Assert.Equal("CN=jdoe", utils.GetUser(New Guid(jdoe.NativeGuid)).Name)
        Assert.Equal("CN=jdoe", utils.GetUserBySid(CType(jdoe.Properties("objectSid").Value, Byte())).Name)
        Assert.Equal("1104", utils.GetUserRID(jdoe))
        Assert.Equal("1110", utils.GetGroupRID(New DirectoryEntry("LDAP://CN=Sales," & Users)))
        Assert.Equal("0000", utils.GetContactRID(New DirectoryEntry("LDAP://CN=Carol White,OU=Sales," & Domain)))
        Assert.Equal("jdoe@example.com", utils.GetUPNbyGuid(jdoe.NativeGuid))
        Assert.Equal("jdoe@example.com", utils.GetUPNbyAccount("jdoe"))
        Assert.Null(utils.GetUser("nobody"))
        Dim sales As DirectoryEntry = utils.GetOU("OU=Sales," & Domain)
        Assert.Equal("OU=Sales", sales.Name)
        Assert.Equal("OU=Sales", utils.GetOU(New Guid(sales.NativeGuid)).Name)
        Dim group As New DirectoryEntry("LDAP://CN=Sales," & Users)
        Assert.Equal("CN=Sales", utils.GetGroup(New Guid(group.NativeGuid)).Name)
        Dim deleted As New DirectoryEntry("LDAP://CN=olduser DEL,CN=Deleted Objects," & Domain)
        Assert.Null(utils.GetUser("olduser DEL"))
        Assert.Equal("CN=olduser DEL", utils.GetDeletedDirectoryObjectByGuid(deleted.NativeGuid).Name)
    End Sub

    <Fact>
    Public Sub IsTestsClassifyObjects()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Assert.True(utils.isUser("CN=jdoe," & Users))
        Assert.True(utils.isGroup("CN=Sales," & Users))
        Assert.True(utils.isContact("CN=Carol White,OU=Sales," & Domain))
        Assert.True(utils.isComputerAccount("CN=WS01,OU=Workstations," & Domain))
        Assert.False(utils.isUser("CN=Sales," & Users))
        Assert.False(utils.isUser("CN=nobody," & Users))
    End Sub

    <Fact>
    Public Sub ListingsReturnTheDomainsObjects()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Assert.Contains("CN=jdoe", Names(utils.ListAllADUsers()))
        Assert.Contains("CN=WS01", Names(utils.ListAllADUsers()))
        Assert.Contains("CN=Sales Managers", Names(utils.ListAllADGroups()))
        Assert.Equal({"CN=DC01", "CN=WS01"}, Names(utils.ListAllADComputers()))
        Assert.Equal({"CN=Carol White"}, Names(utils.ListAllADContacts()))
        Assert.Equal({"OU=Domain Controllers", "OU=Sales", "OU=Workstations"}, Names(utils.ListAllADOrganizationalUnits()))
        Assert.Equal({"CN=DC01"}, Names(utils.ListAllADDomainControllers()))
        Assert.Equal({"CN=EXAMPLE"}, Names(utils.GetAllDomains()))
        Dim sales As String = "OU=Sales," & Domain
        Assert.Equal({"CN=mlee", "CN=ppan"}, Names(utils.ListAllADUsers(sales, "jdoe", "Jdoe-Pass1")))
        Assert.Equal({"CN=ppan"}, Names(utils.ListAllADinetOrgPersons(sales, "jdoe", "Jdoe-Pass1")))
        Assert.Equal({"CN=Carol White"}, Names(utils.ListAllADContacts(sales, "jdoe", "Jdoe-Pass1")))
        Assert.Contains("CN=Domain Admins", Names(utils.ListAllADGroups(Users, "jdoe", "Jdoe-Pass1")))
        Assert.Equal({"CN=DC01", "CN=WS01"}, Names(utils.ListAllADComputers(Domain, "jdoe", "Jdoe-Pass1")))
        Assert.Equal({"OU=Sales"}, Names(utils.ListAllADOrganizationalUnits(sales, "jdoe", "Jdoe-Pass1")))
        Assert.Equal({"CN=DC01"}, Names(utils.ListAllADDomainControllers(Domain, "jdoe", "Jdoe-Pass1")))
    End Sub

    <Fact>
    Public Sub MembershipListsFollowMemberAndMemberOf()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim sales As DirectoryEntry = utils.GetDirectoryEntry("CN=Sales," & Users)
        Assert.Equal({"CN=asmith," & Users, "CN=jdoe," & Users}, utils.GetGroupUsers(sales).Where(Function(m) m IsNot Nothing).OrderBy(Function(m) m))
        Assert.Equal({"CN=Carol White,OU=Sales," & Domain}, utils.GetGroupContacts(sales).Where(Function(m) m IsNot Nothing))
        Assert.Equal({"CN=Sales Managers," & Users}, utils.GetGroupGroups(sales).Where(Function(m) m IsNot Nothing))
        Assert.Equal({"CN=Domain Users," & Users, "CN=Sales Managers," & Users, "CN=Sales," & Users},
                     utils.GetUserGroups(utils.GetUser("asmith")).OrderBy(Function(m) m))
        Assert.Equal({"CN=Sales," & Users}, utils.GetContactGroups(utils.GetDirectoryEntry("CN=Carol White,OU=Sales," & Domain)))
        Dim table As DataTable = utils.GetUsersinGroup("Sales Managers").Tables("Users")
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal({"asmith", "Alice Smith", "asmith@example.com"}, table.Rows(1).ItemArray.Cast(Of String))
    End Sub

    <Fact>
    Public Sub AddAndRemoveUserInGroup()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim bjones As DirectoryEntry = utils.GetUser("bjones")
        utils.AddUserToGroup(utils.GetDirectoryEntry(), bjones, "Imaging Users")
        utils.AddUserToGroup(utils.GetDirectoryEntry(), bjones, "Imaging Users")
        Assert.Single(utils.GetGroupUsers(utils.GetDirectoryEntry("CN=Imaging Users," & Users)), "CN=bjones," & Users)
        utils.RemoveUserFromGroup("bjones", "Imaging Users")
        Assert.DoesNotContain("CN=Imaging Users," & Users, utils.GetUserGroups(utils.GetUser("bjones")))
    End Sub

    <Fact>
    Public Sub CreateDisableAndUpdateAccounts()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim name As String = Unique("t")
        utils.CreateAdAccount(name, "New-Pass1")
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_OK, utils.Login(name, "New-Pass1"))
        Assert.Equal(512, CInt(utils.GetUser(name).Properties("userAccountControl").Value))
        Dim second As String = Unique("u")
        utils.CreateAdAccount(second, "New-Pass2", "Ann", "Other", "Domain Users")
        Assert.Equal("Ann", utils.GetProperty(utils.GetUser(second), "givenName"))
        Assert.Contains("CN=Domain Users," & Users, utils.GetUserGroups(utils.GetUser(second)))
        utils.DisableAccount(second)
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_USER_DOESNT_EXIST, utils.Login(second, "New-Pass2"))
        utils.UpdateUserADAccount(second, "Imaging", "Clerk", "4711")
        Dim updated As DirectoryEntry = utils.GetUser(second)
        Assert.Equal({"Imaging", "Clerk", "4711"}, {"department", "title", "telephoneNumber"}.Select(Function(p) utils.GetProperty(updated, p)))
    End Sub

    <Fact>
    Public Sub LoginChecksPasswordAndAccount()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_OK, utils.Login("jdoe", "Jdoe-Pass1"))
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_USER_DOESNT_EXIST, utils.Login("jdoe", "wrong"))
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_USER_DOESNT_EXIST, utils.Login("nobody", "Jdoe-Pass1"))
        ' A disabled account does not bind, as with a wrong password.
        Assert.Equal(ActiveDirectoryUtilities.LoginResult.LOGIN_USER_DOESNT_EXIST, utils.Login("bjones", "Bjones-Pass1"))
        Assert.True(utils.IsUserValid("jdoe", "Jdoe-Pass1"))
        Assert.False(utils.IsUserValid("jdoe", ""))
        Assert.True(utils.IsValidADLogin("EXAMPLE\jdoe", "John", "Doe"))
        Assert.False(utils.IsValidADLogin("EXAMPLE\jdoe", "John", "Smith"))
        Assert.True(utils.AuthenticateUser("LDAP://" & Users, "jdoe@example.com", "Jdoe-Pass1"))
        Assert.Throws(Of COMException)(Function() utils.AuthenticateUser("LDAP://" & Users, "jdoe@example.com", "wrong"))
        Assert.Throws(Of COMException)(Function() utils.AuthenticateUser("LDAP://" & Users, "bjones@example.com", "Bjones-Pass1"))
    End Sub

    <Fact>
    Public Sub PropertyHelpersReadAndWriteAttributes()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim mlee As DirectoryEntry = utils.GetDirectoryEntry("CN=mlee,OU=Sales," & Domain)
        Assert.Equal("Mary", utils.GetProperty(mlee, "givenName"))
        Assert.Equal("", utils.GetProperty(mlee, "description"))
        Assert.Null(utils.GetProperty(mlee, "description", ""))
        Dim title As String = Unique("title ")
        utils.SetProperty(mlee, "title", title)
        mlee.CommitChanges()
        Dim search As New DirectorySearcher(utils.GetDirectoryEntry()) With {.Filter = "(sAMAccountName=mlee)"}
        Dim found As SearchResult = search.FindOne()
        Assert.Equal(title, utils.GetProperty(found, "title"))
        utils.SetProperty(mlee, "title", CType(Nothing, String))
        Assert.Equal(title, utils.GetProperty(mlee, "title"))
        ' A collection copied to an attribute the entry lacks gives its values, not itself.
        mlee.Properties("department").Value = Nothing
        utils.SetProperty(mlee, "department", mlee.Properties("title"))
        mlee.CommitChanges()
        Assert.Equal(title, utils.GetProperty(search.FindOne(), "department"))
    End Sub

    Private Shared Function NewShellex() As WindowsShellex
        Return New WindowsShellex With {.AdministratorUserID = "EXAMPLE\Administrator", .AdministratorPassword = "Passw0rd!", .ActiveDirectoryDomain = "example.com"}
    End Function

    <Fact>
    Public Sub AdminPropertyPageIsAddedFoundAndRemoved()
        Dim shellex As WindowsShellex = NewShellex()
        Dim page As Guid = Guid.NewGuid()
        Dim display As New DirectoryEntry("LDAP://CN=group-Display,CN=409,CN=DisplaySpecifiers,CN=Configuration," & Domain)
        Assert.False(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.Group, page))
        Assert.True(shellex.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, page, True))
        Assert.True(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.Group, page))
        Assert.Contains("3,{" & page.ToString() & "}", display.Properties("adminPropertyPages").Cast(Of String))
        Using log As New StreamWriter(New MemoryStream())
            Assert.True(shellex.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, page, False, log))
        End Using
        Assert.False(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.Group, page))
        display.Path = display.Path
        Assert.Equal(2, display.Properties("adminPropertyPages").Count)
        ' jdoe may read the display specifier, not write it.
        Dim reader As New WindowsShellex With {.AdministratorUserID = "EXAMPLE\jdoe", .AdministratorPassword = "Jdoe-Pass1", .ActiveDirectoryDomain = "example.com"}
        Assert.False(reader.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, page, True))
        Using log As New StreamWriter(New MemoryStream())
            Assert.False(reader.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, page, True, log))
        End Using
        Assert.False(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.Group, page))
    End Sub

    <Fact>
    Public Sub SqlConnectionDataIsKeptEncryptedInTheDirectory()
        Dim shellex As WindowsShellex = NewShellex()
        Dim specifiers As New DirectoryEntry("LDAP://CN=DisplaySpecifiers,CN=Configuration," & Domain)
        specifiers.Properties("wWWHomePage").Value = Nothing
        specifiers.CommitChanges()
        Assert.False(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.SQLServerConnection, Guid.Empty))
        Assert.True(shellex.SetActiveDirectorySQLConnectionData(" sql01 ", "sa", "p,w", "syncdb"))
        Assert.Equal("sql01,sa,pw,syncdb", shellex.GetActiveDirectorySQLConnectionData())
        Assert.Equal({"sql01", "sa", "pw", "syncdb"}, shellex.GetActiveDirectorySQLParams())
        specifiers.Path = specifiers.Path
        Assert.DoesNotContain("sql01", CStr(specifiers.Properties("wWWHomePage").Value))
        Assert.True(shellex.isActiveDirectoryShellPropertyPageInstalled(WindowsShellex.ADObjectTypes.SQLServerConnection, Guid.Empty))
        Using log As New StreamWriter(New MemoryStream())
            Assert.True(shellex.SetActiveDirectorySQLConnectionData("sql02", "sa", "pw", "db2", log))
            Assert.Equal("sql02,sa,pw,db2", shellex.GetActiveDirectorySQLConnectionData(log))
        End Using
    End Sub

    <Fact>
    Public Sub DnHelpersAndDates()
        Dim utils As ActiveDirectoryUtilities = Ad()
        Dim path As String = "LDAP://CN=mlee,OU=Sales," & Domain
        Assert.Equal(Domain, utils.GetLDAPDomain(path))
        Assert.Equal("DC=corp,DC=local", utils.GetLDAPDomain("LDAP://CN=x,OU=Sales,DC=corp,DC=local"))
        Assert.Equal("CN=mlee,OU=Sales," & Domain, utils.ParseLDAPObjectContextForDN(path))
        Assert.Equal("OU=Sales," & Domain, utils.ParseLDAPObjectContextForDN("LDAP://OU=Sales," & Domain))
        Assert.Equal("jdoe", utils.ExtractUserName("EXAMPLE\jdoe"))
        ' ADServer unset (nothing sets it): the DN given is read; the domain's only when none is given.
        Assert.Equal("OU=Sales," & Domain, utils.GetLDAPOU("CN=mlee,OU=Sales," & Domain))
        Assert.Equal("OU=Sub,OU=Top," & Domain, utils.GetObjectOU("CN=x,OU=Sub,OU=Top," & Domain))
        Assert.Equal(Domain, utils.GetObjectOU(Nothing))
        Assert.Equal(#1/2/2024#, CDate(utils.ADDateToDate(#1/2/2024#.ToFileTimeUtc())))
        Assert.Equal(#7/15/2023#, CDate(utils.ADDateToDate(New Date(2023, 7, 15, 18, 45, 0, DateTimeKind.Utc).ToFileTimeUtc())))
    End Sub

End Class

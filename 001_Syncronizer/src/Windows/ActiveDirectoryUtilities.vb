' Wraps System.DirectoryServices to find, create, change and list Active Directory users, groups,
' contacts, computers and organizational units. Callers set ADAdminUser and ADAdminPassword first,
' then ADServer, ADFullPath or ADDomain, because the ADDomain setter binds to the directory at
' once and fills both the short domain name and ADDomainDN. Binds come from two families:
' GetDirectoryEntry picks an explicit path, then ADServer plus domain, then the domain DN;
' GetDirectoryObject starts from ADFullPath or from a DN built by GetLDAPDomain, always with
' secure authentication. Name-based search filters pass their values through
' EscapeLdapFilterValue, GUID searches go through formatGuid, and single-object lookups return
' Nothing when nothing matches. Writes are staged on a DirectoryEntry and reach the directory only
' on CommitChanges.
Imports System.DirectoryServices
Imports System.Globalization
Imports System.Security.Principal
Imports System.Threading
Imports System.IO
Imports System.Text

Namespace Windows

''' <summary>
''' Connection settings live in plain instance fields with no locking, and every method reads them
''' at call time, so changing a property between calls changes where later binds go and which
''' account they use.
''' </summary>
Public Class ActiveDirectoryUtilities

#Region " Properties "

    ''' <summary>
    ''' When this writer is set before ADDomain is assigned, the ADDomain setter logs each step and
    ''' rethrows lookup failures; when it is Nothing the setter runs the same lookups silently and
    ''' lets exceptions surface unlogged.
    ''' </summary>
    Public ADDomainSetterLog As StreamWriter

    Private _ADAdminPassword As String = String.Empty
    ''' <summary>
    ''' Paired with ADAdminUser for nearly every bind in the class; it is only applied when
    ''' ADAdminUser is non-empty in the GetDirectoryEntry family, but GetDirectoryObject passes it
    ''' through regardless.
    ''' </summary>
    Public Property ADAdminPassword() As String
        Get
            Return _ADAdminPassword
        End Get
        Set(ByVal value As String)
            _ADAdminPassword = value
        End Set
    End Property

    Private _AdAdminUser As String = String.Empty
    ''' <summary>
    ''' An empty or Nothing value makes the GetDirectoryEntry family bind with Nothing credentials,
    ''' so those binds run under the process identity; the ADDomain setter and GetDirectoryObject
    ''' still pass the value as it stands.
    ''' </summary>
    Public Property ADAdminUser() As String
        Get
            Return _AdAdminUser
        End Get
        Set(ByVal Value As String)
            _AdAdminUser = Value
        End Set
    End Property

    Private _AdFullPath As String
    Public Property ADFullPath() As String
        Get
            Return _AdFullPath
        End Get
        Set(ByVal value As String)
            _AdFullPath = value
        End Set
    End Property

    Private _ADServer As String
    Public Property ADServer() As String
        Get
            Return _ADServer
        End Get
        Set(ByVal Value As String)
            _ADServer = Value
        End Set
    End Property

    Private _Addomain As String = String.Empty
    Public Property ADDomain() As String
        Get
            Return _Addomain
        End Get
        Set(ByVal Value As String)
            ' Both branches do the same lookups; this one only adds log lines and rethrows through
            ' explicit handlers.
            If (Not ADDomainSetterLog Is Nothing) Then
                ' The raw value is stored before any directory access, so if the dc lookup throws,
                ' ADDomain keeps the text the caller passed rather than the resolved name.
                _Addomain = Value
                ADDomainSetterLog.WriteLine("Querying LDAP for domain. Query: LDAP://" + Value)
                ' Credentials are copied from the fields at this moment, which is why the admin
                ' user and password must be assigned before ADDomain.
                Dim rootDSE As DirectoryEntry = New DirectoryEntry("LDAP://" + Value)
                rootDSE.Username = _AdAdminUser
                rootDSE.Password = _ADAdminPassword
                Try
                    ADDomainSetterLog.WriteLine("Getting dc property from 'LDAP://" + Value + "' directory entry")
                    ' Properties are loaded on first access, so this line is where the bind and
                    ' network call actually happen; a missing dc value also fails here on the
                    ' index.
                    _Addomain = rootDSE.Properties("dc").Item(0).ToString
                    ADDomainSetterLog.WriteLine("dc is " + _Addomain)
                Catch ex As Exception
                    ADDomainSetterLog.WriteLine("Failed to get dc property from 'LDAP://" + Value + "' directory entry. Exception: " + ex.Message)
                    Throw ex
                End Try
                Try
                    ADDomainSetterLog.WriteLine("Getting distinguishedName propery from 'LDAP://" + Value + "' directory entry")
                    ' Overwrites ADDomainDN as a side effect, so any DN set earlier through
                    ' ADDomainDN is lost once ADDomain is assigned.
                    _AddomainDN = rootDSE.Properties("distinguishedName").Item(0).ToString
                    ADDomainSetterLog.WriteLine("distinguishedName is " + _AddomainDN)
                Catch ex As Exception
                    ADDomainSetterLog.WriteLine("Failed to get distinguishedName propery from 'LDAP://" + Value + "' directory entry. Exception: " + ex.Message)
                    Throw ex
                End Try
                rootDSE = Nothing
            Else
                ' Without a log writer, any bind or missing-property exception propagates straight
                ' to the caller of the setter.
                _Addomain = Value
                Dim rootDSE As DirectoryEntry = New DirectoryEntry("LDAP://" + Value)
                rootDSE.Username = _AdAdminUser
                rootDSE.Password = _ADAdminPassword
                _Addomain = rootDSE.Properties("dc").Item(0).ToString
                _AddomainDN = rootDSE.Properties("distinguishedName").Item(0).ToString
                rootDSE = Nothing
            End If
        End Set
    End Property

    Private _AddomainDN As String = String.Empty
    ''' <summary>
    ''' Used by the GetDirectoryEntry family as the last-resort path when neither an explicit path
    ''' nor ADServer is available; ADDomain's setter rewrites it.
    ''' </summary>
    Public Property ADDomainDN() As String
        Get
            Return _AddomainDN
        End Get
        Set(ByVal Value As String)
            _AddomainDN = Value
        End Set
    End Property

#End Region
#Region " Public AD functions "

    ''' <summary>
    ''' Values follow implicit numbering, so LOGIN_USER_DOESNT_EXIST is 1 and
    ''' LOGIN_USER_ACCOUNT_INACTIVE is 2.
    ''' </summary>
    Public Enum LoginResult
        LOGIN_OK = 0
        LOGIN_USER_DOESNT_EXIST
        LOGIN_USER_ACCOUNT_INACTIVE
    End Enum
    ''' <summary>
    ''' These are bit flags of the userAccountControl attribute and are combined with Or and cleared
    ''' with And Not, as EnableAccount and DisableAccount do.
    ''' </summary>
    Public Enum ADAccountOptions
        UF_TEMP_DUPLICATE_ACCOUNT = &H100
        UF_NORMAL_ACCOUNT = &H200
        UF_INTERDOMAIN_TRUST_ACCOUNT = &H800
        UF_WORKSTATION_TRUST_ACCOUNT = &H1000
        UF_SERVER_TRUST_ACCOUNT = &H2000
        UF_DONT_EXPIRE_PASSWD = &H10000
        UF_SCRIPT = &H1
        UF_ACCOUNTDISABLE = &H2
        UF_HOMEDIR_REQUIRED = &H8
        UF_LOCKOUT = &H10
        UF_PASSWD_NOTREQD = &H20
        UF_PASSWD_CANT_CHANGE = &H40
        ''' <summary>
        ''' Shares the value &amp;H10 with UF_LOCKOUT, so either name tests or sets the same bit.
        ''' </summary>
        UF_ACCOUNT_LOCKOUT = &H10
        UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = &H80
    End Enum

    ' Escapes a value for use inside an LDAP search filter
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
        ' Nothing passes through unchanged; when that result is formatted or concatenated into a
        ' filter it contributes an empty value, such as (cn=).
        If value Is Nothing Then Return Nothing
        Dim sb As New System.Text.StringBuilder
        ' Each character is handled once, so a backslash in the input is never escaped twice; for
        ' example a*(b) becomes a\2a\28b\29.
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Binds the chosen entry and checks its multi-valued objectClass for computer; every failure,
    ''' including a failed bind or a missing objectClass, is reported as False rather than thrown.
    ''' </summary>
    Public Function isComputerAccount(ByVal adpath As String) As Boolean
        Dim de As DirectoryEntry = New DirectoryEntry
        Try
            de.Path = "LDAP://" & _ADServer
            ' In Visual Basic a Nothing string compares equal to an empty one, so this test is
            ' True only for a non-empty user name.
            If _AdAdminUser > String.Empty Then
                de.Username = _AdAdminUser
                de.Password = _ADAdminPassword
                de.AuthenticationType = AuthenticationTypes.Secure
            Else
                de.Username = Nothing
                de.Password = Nothing
                de.AuthenticationType = AuthenticationTypes.Secure
            End If
            If adpath IsNot Nothing AndAlso adpath > String.Empty Then
                de.Path = "LDAP://" & adpath
            ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
                de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
            Else
                de.Path = "LDAP://" & _AddomainDN
            End If

            ' Reading Properties forces the bind, so a wrong path or bad credentials raise here
            ' and land in the catch below.
            If de.Properties("objectClass").Contains("computer") Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same bind and path rules as isComputerAccount; computer objects also carry user in
    ''' objectClass, so they pass this test too.
    ''' </summary>
    Public Function isUser(ByVal adpath As String) As Boolean
        Dim de As DirectoryEntry = New DirectoryEntry
        Try
            de.Path = "LDAP://" & _ADServer
            If _AdAdminUser > String.Empty Then
                de.Username = _AdAdminUser
                de.Password = _ADAdminPassword
                de.AuthenticationType = AuthenticationTypes.Secure
            Else
                de.Username = Nothing
                de.Password = Nothing
                de.AuthenticationType = AuthenticationTypes.Secure
            End If
            If adpath IsNot Nothing AndAlso adpath > String.Empty Then
                de.Path = "LDAP://" & adpath
            ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
                de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
            Else
                de.Path = "LDAP://" & _AddomainDN
            End If

            If de.Properties("objectClass").Contains("user") Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same bind, path and failure rules as isComputerAccount, testing objectClass for contact;
    ''' GetGroupContacts calls it once per member DN.
    ''' </summary>
    Public Function isContact(ByVal adpath As String) As Boolean
        Dim de As DirectoryEntry = New DirectoryEntry
        Try
            de.Path = "LDAP://" & _ADServer
            If _AdAdminUser > String.Empty Then
                de.Username = _AdAdminUser
                de.Password = _ADAdminPassword
                de.AuthenticationType = AuthenticationTypes.Secure
            Else
                de.Username = Nothing
                de.Password = Nothing
                de.AuthenticationType = AuthenticationTypes.Secure
            End If
            If adpath IsNot Nothing AndAlso adpath > String.Empty Then
                de.Path = "LDAP://" & adpath
            ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
                de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
            Else
                de.Path = "LDAP://" & _AddomainDN
            End If

            If de.Properties("objectClass").Contains("contact") Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same bind, path and failure rules as isComputerAccount, testing objectClass for group;
    ''' GetGroupGroups calls it once per member DN.
    ''' </summary>
    Public Function isGroup(ByVal adpath As String) As Boolean
        Dim de As DirectoryEntry = New DirectoryEntry
        Try
            de.Path = "LDAP://" & _ADServer
            If _AdAdminUser > String.Empty Then
                de.Username = _AdAdminUser
                de.Password = _ADAdminPassword
                de.AuthenticationType = AuthenticationTypes.Secure
            Else
                de.Username = Nothing
                de.Password = Nothing
                de.AuthenticationType = AuthenticationTypes.Secure
            End If
            If adpath IsNot Nothing AndAlso adpath > String.Empty Then
                de.Path = "LDAP://" & adpath
            ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
                de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
            Else
                de.Path = "LDAP://" & _AddomainDN
            End If

            If de.Properties("objectClass").Contains("group") Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passing an empty string makes the overload below skip the explicit-path branch and fall back
    ''' to ADServer or ADDomainDN.
    ''' </summary>
    Public Function GetDirectoryEntry() As DirectoryEntry
        Return GetDirectoryEntry(String.Empty)
    End Function

    ''' <summary>
    ''' Only builds and configures the entry; nothing is contacted until a property, child or search
    ''' touches it, so bind errors appear at the caller's first use.
    ''' </summary>
    Public Function GetDirectoryEntry(ByVal adpath As String) As DirectoryEntry
        Dim de As DirectoryEntry = New DirectoryEntry
        de.Path = "LDAP://" & _ADServer
        If _AdAdminUser > String.Empty Then
            de.Username = _AdAdminUser
            de.Password = _ADAdminPassword
            de.AuthenticationType = AuthenticationTypes.Secure
        Else
            de.Username = Nothing
            de.Password = Nothing
            de.AuthenticationType = AuthenticationTypes.Secure
        End If
        If adpath IsNot Nothing AndAlso adpath > String.Empty Then
            de.Path = "LDAP://" & adpath
        ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
            de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
        Else
            de.Path = "LDAP://" & _AddomainDN
        End If
        Return de
    End Function

    ''' <summary>
    ''' Identical path and credential choice to GetDirectoryEntry(adpath), with the final path
    ''' written to logwriter, which must not be Nothing.
    ''' </summary>
    Public Function GetDirectoryEntryWLogging(ByVal adpath As String, ByRef logwriter As StreamWriter) As DirectoryEntry
        Dim de As DirectoryEntry = New DirectoryEntry
        de.Path = "LDAP://" & _ADServer
        If _AdAdminUser > String.Empty Then
            de.Username = _AdAdminUser
            de.Password = _ADAdminPassword
            de.AuthenticationType = AuthenticationTypes.Secure
        Else
            de.Username = Nothing
            de.Password = Nothing
            de.AuthenticationType = AuthenticationTypes.Secure
        End If
        If adpath IsNot Nothing AndAlso adpath > String.Empty Then
            de.Path = "LDAP://" & adpath
        ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
            de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
        Else
            de.Path = "LDAP://" & _AddomainDN
        End If
        logwriter.WriteLine("Getting LDAP path: " & de.Path)
        Return de
    End Function

    ''' <summary>
    ''' Uses the caller's credentials and authentication type instead of the admin fields; leaving
    ''' UserName and password as Nothing binds under the process identity.
    ''' </summary>
    Public Function GetDirectoryEntry(ByVal adpath As String, ByVal AuthType As DirectoryServices.AuthenticationTypes, Optional ByVal UserName As String = Nothing, Optional ByVal password As String = Nothing) As DirectoryEntry
        Dim de As DirectoryEntry = New DirectoryEntry
        de.Path = "LDAP://" & _ADServer
        de.Username = UserName
        de.Password = password
        de.AuthenticationType = AuthType
        If adpath IsNot Nothing AndAlso adpath > String.Empty Then
            de.Path = "LDAP://" & adpath
        ElseIf _ADServer IsNot Nothing AndAlso _ADServer <> String.Empty Then
            de.Path = "LDAP://" & _ADServer & "/DC=" & _Addomain
        Else
            de.Path = "LDAP://" & _AddomainDN
        End If
        Return de
    End Function

    ''' <summary>
    ''' The relative identifier: the last sub-authority of objectSid, a little-endian 32-bit unsigned number.
    ''' </summary>
    Public Function GetUserRID(ByVal UserDirectoryEntry As DirectoryEntry) As String
        Dim sid() As Byte = UserDirectoryEntry.Properties("objectSid").Value
        ' For example a SID ending in the bytes F4 01 00 00 gives 500, returned as the text 500; a
        ' missing objectSid or one shorter than four bytes fails here.
        Return BitConverter.ToUInt32(sid, sid.Length - 4).ToString
    End Function

    ''' <summary>
    ''' Groups carry objectSid in the same layout as users, so the user routine is reused unchanged.
    ''' </summary>
    Public Function GetGroupRID(ByVal GroupDirectoryEntry As DirectoryEntry) As String
        Return GetUserRID(GroupDirectoryEntry)
    End Function

    Public Function GetContactRID(ByVal ContactDirectoryEntry As DirectoryEntry) As String
        ' Returns the fixed text 0000 for every contact; the argument is not read.
        Return "0000"
    End Function

    ''' <summary>
    ''' Keeps the text after the last backslash, so CORP\jdoe gives jdoe and a name without a
    ''' backslash is returned whole; a Nothing path throws.
    ''' </summary>
    Public Function ExtractUserName(ByVal path As String) As String
        Dim arrpath() As String = path.Split("\"c)
        Return arrpath(arrpath.Length - 1)
    End Function

    ''' <summary>
    ''' Changes are only staged on the entry and need CommitChanges from the caller; a Nothing value
    ''' leaves the attribute untouched, an existing attribute has its whole value replaced, and an
    ''' absent one receives every value of the collection.
    ''' </summary>
    Public Sub SetProperty(ByVal de As DirectoryEntry, ByVal pName As String, ByVal pValue As System.DirectoryServices.PropertyValueCollection)
        If pValue IsNot Nothing Then
            If de.Properties.Contains(pName) Then
                de.Properties(pName).Value = pValue.Value
            Else
                de.Properties(pName).AddRange(pValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces only the first value of an existing attribute, so any further values stay; a
    ''' Nothing value is skipped, which lets callers pass Nothing to mean no change.
    ''' </summary>
    Public Sub SetProperty(ByVal de As DirectoryEntry, ByVal pName As String, ByVal pValue As String)
        If pValue IsNot Nothing Then
            If de.Properties.Contains(pName) Then
                de.Properties(pName)(0) = pValue
            Else
                de.Properties(pName).Add(pValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same staging and skip rules as the plain string overload, with one log line per write naming
    ''' the property and the value written.
    ''' </summary>
    Public Sub SetProperty(ByVal de As DirectoryEntry, ByVal pName As String, ByVal pValue As String, ByRef logwriter As StreamWriter)
        If pValue IsNot Nothing Then
            If de.Properties.Contains(pName) Then
                logwriter.WriteLine("Setting " + pName + " property to " + pValue)
                de.Properties(pName)(0) = pValue
            Else
                logwriter.WriteLine("Adding property " + pName + " and setting to " + pValue)
                de.Properties(pName).Add(pValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when one object matches all three of SAMAccountName, givenName and sn; the login
    ''' may include a domain prefix, which ExtractUserName strips. On any exception a message box is
    ''' shown and the function ends without a Return, so Visual Basic yields False.
    ''' </summary>
    Public Function IsValidADLogin(ByVal loginName As String, ByVal givenName As String, ByVal surName As String) As Boolean
        Try
            Dim de As DirectoryEntry
            ' No SearchRoot is set, so the searcher uses its default root and the process
            ' identity, not ADServer or the admin credentials.
            Dim ds As New DirectorySearcher()
            Dim srSearchResult As SearchResult
            ds.Filter = String.Format("(&(SAMAccountName={0})(givenName={1})(sn={2}))", EscapeLdapFilterValue(ExtractUserName(loginName)), EscapeLdapFilterValue(givenName), EscapeLdapFilterValue(surName))
            ds.PropertiesToLoad.Add("cn")
            ds.PropertiesToLoad.Add("SAMAccountName")
            ds.PropertiesToLoad.Add("givenName")
            ds.PropertiesToLoad.Add("sn")
            srSearchResult = ds.FindOne()
            If srSearchResult Is Nothing Then Return False
            Return True
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "Active Directory Error.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button1)
        End Try
    End Function

    ''' <summary>
    ''' Looks the group up by cn beneath de and adds the user only when not already a member; if no
    ''' group matches, the call does nothing and raises no error.
    ''' </summary>
    Public Sub AddUserToGroup(ByVal de As DirectoryEntry, ByVal deUser As DirectoryEntry, ByVal GroupName As String)
        Dim sdsGroups As New DirectorySearcher
        sdsGroups.SearchRoot = de
        sdsGroups.Filter = "(&(objectClass=group) (cn=" & EscapeLdapFilterValue(GroupName) & "))"
        Dim srcResults As SearchResultCollection = sdsGroups.FindAll
        Dim resultFound As Boolean = False
        If srcResults.Count > 0 Then
            ' Only the first match is used, and it is opened from its path alone, so that bind
            ' runs under the process identity.
            Dim adGroup As DirectoryEntry = New DirectoryEntry(srcResults(0).Path)
            Dim colMembers As Object = adGroup.Invoke("Members", Nothing)
            ' Membership is read through the ADSI Members method and compared by entry Name, which
            ' is the relative name such as CN=Bob, so a member with the same CN in another
            ' container counts as present.
            For Each objMember As Object In colMembers
                Dim subMember As New DirectoryEntry(objMember)
                If subMember.Name <> deUser.Name Then
                    resultFound = False
                Else
                    resultFound = True
                    Exit For
                End If
            Next
            If resultFound = False Then
                ' The ADSI Add method takes the user's full LDAP path.
                adGroup.Invoke("Add", deUser.Path.ToString())
            End If
            adGroup.Close()
        End If
    End Sub

    ''' <summary>
    ''' Searches the default root for a user with the given objectGUID; an unparsable guid string
    ''' throws FormatException, no match ends without a Return so the result is Nothing, and a match
    ''' without a userPrincipalName fails on the index.
    ''' </summary>
    Public Function GetUPNbyGuid(ByVal guid As String) As String
        Dim ds As New DirectorySearcher()
        Dim srSearchResult As SearchResult
        Dim g As New Guid(guid)
        ds.Filter = "(&(objectClass=user)(objectGUID=" + formatGuid(g) + "))"
        srSearchResult = ds.FindOne
        If Not srSearchResult Is Nothing Then
            Return srSearchResult.Properties("UserPrincipalName")(0).ToString
        End If
    End Function

    ''' <summary>
    ''' Matches on cn, not on SAMAccountName, and uses the searcher's default root; the not-found
    ''' and missing-value behaviour is the same as GetUPNbyGuid.
    ''' </summary>
    Public Function GetUPNbyAccount(ByVal id As String) As String
        Dim ds As New DirectorySearcher()
        ds.Filter = "(&(objectClass=user)(cn=" + EscapeLdapFilterValue(id) + "))"
        Dim srSearchResult As SearchResult = ds.FindOne
        If Not srSearchResult Is Nothing Then
            Return srSearchResult.Properties("UserPrincipalName")(0).ToString
        End If
    End Function

    ''' <summary>
    ''' Finds a deleted object by GUID and returns a DirectoryEntry for it, or Nothing when no
    ''' tombstone matches.
    ''' </summary>
    Public Function GetDeletedDirectoryObjectByGuid(ByVal Guid As String) As DirectoryEntry
        Dim ds As New DirectorySearcher()
        ' Without Tombstone the directory hides deleted objects, so the isDeleted=TRUE filter
        ' could never match.
        ds.Tombstone = True
        Dim srSearchResult As SearchResult
        Dim g As New Guid(Guid)
        ds.Filter = "(&(isDeleted=TRUE)(objectGUID=" + formatGuid(g) + "))"
        srSearchResult = ds.FindOne
        If Not srSearchResult Is Nothing Then
            Return srSearchResult.GetDirectoryEntry
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the user directly under the entry GetDirectoryEntry picks, then sets the password
    ''' and enables it; each of those steps commits separately.
    ''' </summary>
    Public Sub CreateAdAccount(ByVal sUserName As String, ByVal sPassword As String)
        Dim dChildren As DirectoryEntries
        Dim dTarget As DirectoryEntry

        Dim dTargetName As String = "CN=" & sUserName
        Dim dCurrent As DirectoryEntry = GetDirectoryEntry()
        dChildren = dCurrent.Children
        dTarget = dChildren.Add(dTargetName, "user")

        dTarget.Properties("SAMAccountName").Add(sUserName)
        ' The object has to exist in the directory before SetPassword can be invoked on it, so
        ' this commit must precede the password and enable steps.
        dTarget.CommitChanges()
        SetPassword(dTarget, sPassword)
        EnableAccount(dTarget)

    End Sub

    ''' <summary>
    ''' Calls the ADSI SetPassword method on an existing, committed user entry; any directory
    ''' rejection surfaces as an exception from Invoke.
    ''' </summary>
    Private Shared Sub SetPassword(ByVal dEntry As DirectoryEntry, ByVal sPassword As String)
        Dim oPassword As Object()
        oPassword = New Object() {sPassword}

        Dim oRet As Object = dEntry.Invoke("SetPassword", oPassword)
        dEntry.CommitChanges()
    End Sub

    ''' <summary>
    ''' Two commits: first the normal-account bit is set, then the value is read back and the
    ''' disable bit cleared. For example 0x222 stays 0x222 after the Or with 0x200, then And Not 0x2
    ''' gives 0x220.
    ''' </summary>
    Private Shared Sub EnableAccount(ByVal de As DirectoryEntry)
        Dim exp As Integer = de.Properties("userAccountControl").Value
        de.Properties("userAccountControl").Value = exp Or ADAccountOptions.UF_NORMAL_ACCOUNT
        de.CommitChanges()

        '// UF_ACCOUNTDISABLE 0x0002
        Dim val As Integer = de.Properties("userAccountControl").Value
        de.Properties("userAccountControl").Value = val And Not ADAccountOptions.UF_ACCOUNTDISABLE
        de.CommitChanges()
    End Sub

    ''' <summary>
    ''' Order matters: attributes are committed to create the object, then the password is set, then
    ''' the user is added to the group, then the account is enabled, and finally both entries are
    ''' closed.
    ''' </summary>
    Public Sub CreateAdAccount(ByVal sUserName As String, ByVal sPassword As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal sGroupName As String)

        ' This entry has no path and no credentials, so the new user's container and the group
        ' search root use neither ADServer nor the admin fields.
        Dim domain As New DirectoryEntry
        Dim children As DirectoryEntries = domain.Children
        Dim newUser As DirectoryEntry = children.Add("CN=" & sUserName, "user")
        SetProperty(newUser, "givenname", sFirstName)
        SetProperty(newUser, "sn", sLastName)
        SetProperty(newUser, "SAMAccountName", sUserName)
        ' userPrincipalName receives the bare user name with no suffix added.
        SetProperty(newUser, "userPrincipalName", sUserName)
        newUser.CommitChanges()
        SetPassword(newUser, sPassword)
        ' The group is looked up by cn beneath the same entry that holds the new user; an unknown
        ' group name skips the add without error.
        AddUserToGroup(domain, newUser, sGroupName)

        EnableAccount(newUser)
        newUser.Close()

        domain.Close()
    End Sub

    ''' <summary>
    ''' Finds the user by SAMAccountName under the GetDirectoryEntry root, sets the disable flag and
    ''' hides it from address lists in a single commit; an unknown login does nothing.
    ''' </summary>
    Public Sub DisableAccount(ByVal sLogin As String)

        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim deSearch As New DirectorySearcher(de)
        deSearch.Filter = "(&(objectCategory=Person)(objectClass=user)(SAMAccountName=" & EscapeLdapFilterValue(sLogin) & "))"
        deSearch.SearchScope = SearchScope.Subtree

        Dim results As SearchResult = deSearch.FindOne
        If Not (results Is Nothing) Then
            Dim deUser As DirectoryEntry = New DirectoryEntry(results.Path)
            Dim exp As Integer = deUser.Properties("userAccountControl").Value
            ' Or only ever sets the bit, so an already disabled account stays disabled; for
            ' example 0x200 becomes 0x202.
            deUser.Properties("userAccountControl").Value = exp Or ADAccountOptions.UF_ACCOUNTDISABLE
            ' msExchHideFromAddressLists is an Exchange schema attribute; the commit below fails
            ' if the directory does not define it.
            deUser.Properties("msExchHideFromAddressLists").Value = "TRUE"
            deUser.CommitChanges()
            deUser.Close()
        End If
        de.Close()
    End Sub

    ''' <summary>
    ''' Sets the AppDomain principal policy so Thread.CurrentPrincipal is a WindowsPrincipal, then
    ''' fixes the current thread's culture to en-US, which affects formatting such as the date text
    ''' from ADDateToDate.
    ''' </summary>
    Public Sub SetCultureAndIdentity()
        AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
        Dim wp As WindowsPrincipal = Thread.CurrentPrincipal
        Dim wi As WindowsIdentity = wp.Identity
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
    End Sub

    ''' <summary>
    ''' Finds the user by SAMAccountName beneath the GetDirectoryEntry root and writes department,
    ''' title and telephoneNumber in one commit; an unknown login changes nothing.
    ''' </summary>
    Public Sub UpdateUserADAccount(ByVal userLogin As String, ByVal userDepartment As String, ByVal userTitle As String, ByVal userPhoneExt As String)

        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim deSearch As New DirectorySearcher(de)
        deSearch.Filter = "(&(objectCategory=Person)(objectClass=user)(SAMAccountName=" & EscapeLdapFilterValue(userLogin) & "))"
        deSearch.SearchScope = SearchScope.Subtree

        Dim results As SearchResult = deSearch.FindOne
        If Not (results Is Nothing) Then
            Dim deUser As DirectoryEntry = New DirectoryEntry(results.Path)
            ' SetProperty skips Nothing, so passing Nothing for any of the three values keeps the
            ' stored attribute as it is.
            SetProperty(deUser, "department", userDepartment)
            SetProperty(deUser, "title", userTitle)
            SetProperty(deUser, "telephoneNumber", userPhoneExt)
            deUser.CommitChanges()
            deUser.Close()
        End If
        de.Close()
    End Sub

    ''' <summary>
    ''' Subtree search beneath the GetDirectoryEntry root; no page size is set, so the server's
    ''' result limit caps how many computers come back.
    ''' </summary>
    Public Function ListAllADComputers() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.Filter = "(objectClass=computer)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        ' Each hit is turned into its own DirectoryEntry; the VB Collection is 1-based and the
        ' Contains test looks up keys, while items are added without a key.
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        ' Disposing the result collection releases the search; the DirectoryEntry objects already
        ' added stay usable.
        results.Dispose()
        Return cReturn
    End Function

    Public Function ListAllADGroups() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.Filter = "(objectClass=group)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Setting any PageSize switches the search to paged retrieval, so all users are returned
    ''' beyond the server's single-page limit.
    ''' </summary>
    Public Function ListAllADUsers() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=user)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Paged like ListAllADUsers, so the full set of contacts beneath the root is returned.
    ''' </summary>
    Public Function ListAllADContacts() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=contact)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Subtree search for organizational units without a page size, so the server's result limit
    ''' applies.
    ''' </summary>
    Public Function ListAllADOrganizationalUnits() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.Filter = "(objectClass=organizationalunit)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Binds with the given path and credentials, reads that same account's memberOf and returns
    ''' the first RDN value of each group DN. When FindOne finds nothing, reading its properties
    ''' raises NullReferenceException, which is reported in a message box and the function returns
    ''' the empty collection.
    ''' </summary>
    Private Function GetGroups(ByVal _path As String, ByVal username As String, ByVal password As String) As Collection
        Dim cReturn As New Collection
        Dim de As New DirectoryEntry(_path, username, password)
        Dim deSearch As New DirectorySearcher(de)
        deSearch.Filter = String.Format("(sAMAccountName={0})", EscapeLdapFilterValue(username))
        deSearch.PropertiesToLoad.Add("memberOf")
        Try
            Dim results As SearchResult
            Dim propertycount As Integer
            results = deSearch.FindOne()
            propertycount = results.Properties("memberOf").Count
            Dim dn As String
            Dim equalsindex, commaindex As Integer
            For propertycounter As Integer = 0 To propertycount - 1
                dn = CStr(results.Properties("memberOf")(propertycounter))
                ' Worked example: CN=Admins,OU=Groups,DC=corp gives equalsindex 2 and commaindex
                ' 9, so Substring(3, 6) yields Admins.
                equalsindex = dn.IndexOf("=", 1)
                commaindex = dn.IndexOf(",", 1)
                ' A DN with no equals sign after its first character abandons the whole list and
                ' returns Nothing instead of the names gathered so far.
                If equalsindex = -1 Then
                    Return Nothing
                End If
                If Not cReturn.Contains(dn.Substring((equalsindex + 1), (commaindex - equalsindex) - 1)) Then
                    cReturn.Add(dn.Substring((equalsindex + 1), (commaindex - equalsindex) - 1))
                End If
            Next
            Return cReturn
        Catch ex As Exception
            ' The null-reference case is what a missing account produces, so it gets its own
            ' message; any other failure shows its own message text.
            If ex.GetType Is GetType(System.NullReferenceException) Then
                MessageBox.Show("does not have a group", "No groups listed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show(ex.Message, "Search Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
        Return cReturn
    End Function

    Public Function GetGroup(ByVal guid As System.Guid) As System.DirectoryServices.DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=group)(objectGUID=" & formatGuid(guid) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            ' COM failures are replaced with a plain Exception whose text carries the HRESULT in
            ' hex, for example -1 becomes FFFFFFFF; the original exception is not attached.
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Only the UF_ACCOUNTDISABLE bit decides the result: 0x202 And 0x2 gives 2, so False; 0x200
    ''' gives 0, so True.
    ''' </summary>
    Public Function IsAccountActive(ByVal userAccountControl As Int32) As Boolean
        Dim flagExists As Int32 = Convert.ToInt32(ADAccountOptions.UF_ACCOUNTDISABLE)
        Dim reply As Int32 = userAccountControl And flagExists
        If (reply > 0) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub RemoveUserFromGroup(ByVal UserName As String, ByVal GroupName As String)
        Dim sPattern As String = "/CN=" & GroupName & ",CN=Users," & GetLDAPDomain
        Dim de As DirectoryEntry = GetDirectoryObject(sPattern, ADAdminUser, ADAdminPassword)
        sPattern = "/CN=" & UserName & ",CN=Users," & GetLDAPDomain
        Dim tde As DirectoryEntry = GetDirectoryObject(sPattern, ADAdminUser, ADAdminPassword)
        de.Invoke("Remove", tde.Path.ToString)
        de.Close()
        tde.Close()
    End Sub

    ''' <summary>
    ''' First binds as the user with the given password, then reopens the account with the admin
    ''' credentials to read userAccountControl. A wrong password and an unknown name both return
    ''' LOGIN_USER_DOESNT_EXIST, so callers cannot tell them apart.
    ''' </summary>
    Public Function Login(ByVal UserName As String, ByVal Password As String) As LoginResult
        If IsUserValid(UserName, Password) Then
            Dim de As DirectoryEntry = GetUser(UserName)
            If Not de Is Nothing Then
                Dim account As Int32
                account = Convert.ToInt32(de.Properties("userAccountControl")(0))
                de.Close()
                If Not IsAccountActive(account) Then
                    Return (LoginResult.LOGIN_USER_ACCOUNT_INACTIVE)
                End If
                Return (LoginResult.LOGIN_OK)
            Else
                Return (LoginResult.LOGIN_USER_DOESNT_EXIST)
            End If
        Else
            Return (LoginResult.LOGIN_USER_DOESNT_EXIST)
        End If
    End Function

    ''' <summary>
    ''' A failed bind or search with the user's own credentials throws and gives False; when the
    ''' search finds nothing, GetUser returns Nothing, Close then raises, and that also gives False.
    ''' </summary>
    Public Function IsUserValid(ByVal UserName As String, ByVal Password As String) As Boolean
        Try
            Dim de As DirectoryEntry = GetUser(UserName, Password)
            de.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet with one Users table whose first row is always a placeholder, followed by
    ''' one row per member of the first group whose cn matches; an unknown group yields only the
    ''' placeholder row.
    ''' </summary>
    Public Function GetUsersinGroup(ByVal GroupName As String) As DataSet
        Dim ds As New DataSet
        Dim de As DirectoryEntry
        Dim dsearch As DirectorySearcher
        de = GetDirectoryObject()
        dsearch = New DirectorySearcher

        dsearch.SearchRoot() = de
        dsearch.Filter = "(&(objectClass=group)(cn=" & EscapeLdapFilterValue(GroupName) & "))"
        Dim dsr As SearchResult = dsearch.FindOne()

        Dim dt As DataTable = ds.Tables.Add("Users")
        dt.Columns.Add("UserName")
        dt.Columns.Add("DisplayName")
        dt.Columns.Add("EMailAddress")

        ' The placeholder uses UserName 0 and (Not Specified) texts, which lets a bound list show
        ' a no-selection entry at index 0.
        Dim drempty As DataRow = dt.NewRow
        drempty("UserName") = "0"
        drempty("DisplayName") = "(Not Specified)"
        drempty("EMailAddress") = "(Not Specified)"
        dt.Rows.Add(drempty)

        If Not dsr Is Nothing Then

            Dim de2 As DirectoryEntry = New DirectoryEntry(dsr.Path, _
                        ADAdminUser, _
                        ADAdminPassword, _
                        DirectoryServices.AuthenticationTypes.Secure)

            Dim collusers As DirectoryServices.PropertyCollection
            Dim propcount As Integer

            collusers = de2.Properties
            propcount = collusers.Item("member").Count

            For c As Integer = 0 To propcount - 1
                Dim dsEntry As New DirectoryEntry(ADFullPath & "/" & collusers.Item("member").Item(c).ToString, _
                    ADAdminUser, _
                    ADAdminPassword, _
                    DirectoryServices.AuthenticationTypes.Secure)
                Dim dr As DataRow = dt.NewRow

                dr.Item("UserName") = GetProperty(dsEntry, "cn")
                ' GetProperty returns empty strings for absent values, so a member without
                ' givenName still gets a display name starting with a space.
                dr.Item("DisplayName") = GetProperty(dsEntry, "givenName") & " " & GetProperty(dsEntry, "sn")
                dr.Item("EMailAddress") = GetProperty(dsEntry, "mail")
                dt.Rows.Add(dr)
                dsEntry.Close()
            Next c
            de.Close()
            de2.Close()

        End If


        Return ds

    End Function

    ''' <summary>
    ''' Returns member DNs of the group. Below 1500 values only members that pass isUser are kept,
    ''' one bind per member; at 1500 or more every member from the ADSI Members method is returned
    ''' unfiltered. Nothing is returned when the group has no member attribute.
    ''' </summary>
    Public Function GetGroupUsers(ByVal GroupDirectoryEntry As DirectoryEntry) As String()
        Dim members As System.DirectoryServices.PropertyValueCollection = GetProperty(GroupDirectoryEntry, "member", "")
        If (members Is Nothing) Then
            Return Nothing
        End If
        If members.Count < 1500 Then
            ' The array is sized for all members but filled from index 0 only with users, so
            ' entries after the last user stay Nothing whenever other kinds of member are present.
            Dim arrReturn(members.Count - 1) As String
            Dim index As Integer = -1
            For Each member As String In members
                If (isUser(member)) Then
                    index += 1
                    arrReturn(index) = member
                End If
            Next
            Return arrReturn
        End If
        Dim users As New List(Of DirectoryEntry)
        Dim names As New List(Of String)
        ' The Using block disposes the caller's group entry when it ends, so that entry cannot be
        ' used after this branch runs.
        Using (GroupDirectoryEntry)
            For Each groupMember As Object In GroupDirectoryEntry.Invoke("Members")
                Dim de As DirectoryEntry = New DirectoryEntry(groupMember)
                users.Add(de)
                names.Add(GetProperty(de, "distinguishedName"))
            Next
        End Using
        Return names.ToArray()
    End Function

    ''' <summary>
    ''' Same two branches and sizing as GetGroupUsers, with isContact as the filter in the small
    ''' branch; the large branch returns every member regardless of type.
    ''' </summary>
    Public Function GetGroupContacts(ByVal GroupDirectoryEntry As DirectoryEntry) As String()
        Dim members As System.DirectoryServices.PropertyValueCollection = GetProperty(GroupDirectoryEntry, "member", "")
        If (members Is Nothing) Then
            Return Nothing
        End If
        If members.Count < 1500 Then
            Dim arrReturn(members.Count - 1) As String
            Dim index As Integer = -1
            For Each member As String In members
                If (isContact(member)) Then
                    index += 1
                    arrReturn(index) = member
                End If
            Next
            Return arrReturn
        End If
        Dim users As New List(Of DirectoryEntry)
        Dim names As New List(Of String)
        Using (GroupDirectoryEntry)
            For Each groupMember As Object In GroupDirectoryEntry.Invoke("Members")
                Dim de As DirectoryEntry = New DirectoryEntry(groupMember)
                users.Add(de)
                names.Add(GetProperty(de, "distinguishedName"))
            Next
        End Using
        Return names.ToArray()
    End Function

    ''' <summary>
    ''' Same two branches and sizing as GetGroupUsers, with isGroup as the filter in the small
    ''' branch; the large branch returns every member regardless of type.
    ''' </summary>
    Public Function GetGroupGroups(ByVal GroupDirectoryEntry As DirectoryEntry) As String()
        Dim members As System.DirectoryServices.PropertyValueCollection = GetProperty(GroupDirectoryEntry, "member", "")
        If (members Is Nothing) Then
            Return Nothing
        End If
        If members.Count < 1500 Then
            Dim arrReturn(members.Count - 1) As String
            Dim index As Integer = -1
            For Each member As String In members
                If (isGroup(member)) Then
                    index += 1
                    arrReturn(index) = member
                End If
            Next
            Return arrReturn
        End If
        Dim users As New List(Of DirectoryEntry)
        Dim names As New List(Of String)
        Using (GroupDirectoryEntry)
            For Each groupMember As Object In GroupDirectoryEntry.Invoke("Members")
                Dim de As DirectoryEntry = New DirectoryEntry(groupMember)
                users.Add(de)
                names.Add(GetProperty(de, "distinguishedName"))
            Next
        End Using
        Return names.ToArray()
    End Function

    ''' <summary>
    ''' Copies every memberOf DN into an array in stored order; Nothing when the attribute is
    ''' absent. memberOf does not list the primary group, so that group never appears here.
    ''' </summary>
    Public Function GetUserGroups(ByVal UserDirectoryEntry As DirectoryEntry) As String()
        Dim members As System.DirectoryServices.PropertyValueCollection = GetProperty(UserDirectoryEntry, "memberOf", "")
        If (members Is Nothing) Then Return Nothing
        Dim arrReturn(members.Count - 1) As String
        Dim index As Integer = -1
        For Each member As String In members
            index += 1
            arrReturn(index) = member
        Next
        Return arrReturn
    End Function

    ''' <summary>
    ''' Same copy as GetUserGroups applied to a contact's memberOf; Nothing when the contact belongs
    ''' to no group.
    ''' </summary>
    Public Function GetContactGroups(ByVal ContactDirectoryEntry As DirectoryEntry) As String()
        Dim members As System.DirectoryServices.PropertyValueCollection = GetProperty(ContactDirectoryEntry, "memberOf", "")
        If (members Is Nothing) Then Return Nothing
        Dim arrReturn(members.Count - 1) As String
        Dim index As Integer = -1
        For Each member As String In members
            index += 1
            arrReturn(index) = member
        Next
        Return arrReturn
    End Function

    ''' <summary>
    ''' The second argument only selects this overload, which hands back the raw memberOf
    ''' collection, or Nothing, instead of a copied array.
    ''' </summary>
    Public Function GetUserGroups(ByVal UserDirectoryEntry As DirectoryEntry, ByVal x As String) As System.DirectoryServices.PropertyValueCollection
        Return GetProperty(UserDirectoryEntry, "memberOf", "")
    End Function

    ''' <summary>
    ''' Searches the whole domain subtree by cn, not SAMAccountName, using the admin credentials;
    ''' the first match is returned, or Nothing.
    ''' </summary>
    Public Function GetUser(ByVal UserName As String) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=user)(cn=" & EscapeLdapFilterValue(UserName) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same bind and error handling as GetUser by name, matching objectGUID through the byte order
    ''' produced by formatGuid.
    ''' </summary>
    Public Function GetUser(ByVal guid As System.Guid) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=user)(objectGUID=" & formatGuid(guid) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Turns the binary SID into a filter of escaped hex bytes and searches the domain subtree with
    ''' the admin credentials, returning the first matching user or Nothing.
    ''' </summary>
    Public Function GetUserBySid(ByVal sid() As Byte) As DirectoryEntry
        Dim si As String
        Dim by As Byte

        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        Dim results As SearchResult


        ' Every byte is written as a backslash plus two lowercase hex digits, so bytes 01 05 00
        ' become \01\05\00; the Nothing start value of si concatenates as empty.
        For Each by In sid
            si &= "\" & by.ToString("x2")
        Next

        dSearch.Filter = "(&(objectClass=user)(objectSID=" & si & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Escapes the GUID bytes in exactly ToByteArray order, without the reordering that formatGuid
    ''' applies.
    ''' </summary>
    Private Function Guid2OctetString(ByVal objectGuid As Guid) As String

        Dim byteGuid As Byte() = objectGuid.ToByteArray()
        Dim objectGuidOctet As String = String.Empty

        For Each b As Byte In byteGuid
            objectGuidOctet &= "\" & b.ToString("x2")
        Next

        Return objectGuidOctet

    End Function
    ''' <summary>
    ''' The search binds ADFullPath with the supplied credentials, so a wrong password throws here;
    ''' a match is reopened with the admin credentials rather than the user's own, and no match
    ''' returns Nothing.
    ''' </summary>
    Public Function GetUser(ByVal UserName As String, ByVal Password As String) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject(UserName, Password)

        Dim ds As New DirectorySearcher()
        ds.SearchRoot() = de
        ds.Filter = "(&(objectClass=user)(cn=" & EscapeLdapFilterValue(UserName) & "))"
        ds.SearchScope = SearchScope.Subtree

        Dim srSearchResult As SearchResult = ds.FindOne

        If Not srSearchResult Is Nothing Then
            ' If found then update directoryentry to found entry.
            de = New DirectoryEntry(srSearchResult.Path, _
                    ADAdminUser, _
                    ADAdminPassword, _
                    DirectoryServices.AuthenticationTypes.Secure)
            Return de
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Searches the domain subtree for a user by objectGUID with the admin credentials and rewraps
    ''' COM errors with the hex code, returning Nothing when nothing matches.
    ''' </summary>
    Public Function GetUserx(ByVal guid As System.Guid) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=user)(objectGUID=" & formatGuid(guid) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the escaped filter form of a GUID by reversing the first three fields of ToByteArray
    ''' output and keeping the last eight bytes in order.
    ''' </summary>
    Private Function formatGuid(ByVal objectGuid As Guid) As String

        Dim byteGuid As Byte() = objectGuid.ToByteArray()
        Dim objectGuidString As String = String.Empty


        ' Worked example: if ToByteArray gives 00 01 02 through 0F, the result is
        ' \03\02\01\00\05\04\07\06 followed by \08 through \0f.
        objectGuidString &= "\" & byteGuid(3).ToString("x2")
        objectGuidString &= "\" & byteGuid(2).ToString("x2")
        objectGuidString &= "\" & byteGuid(1).ToString("x2")
        objectGuidString &= "\" & byteGuid(0).ToString("x2")

        objectGuidString &= "\" & byteGuid(5).ToString("x2")
        objectGuidString &= "\" & byteGuid(4).ToString("x2")

        objectGuidString &= "\" & byteGuid(7).ToString("x2")
        objectGuidString &= "\" & byteGuid(6).ToString("x2")

        objectGuidString &= "\" & byteGuid(8).ToString("x2")
        objectGuidString &= "\" & byteGuid(9).ToString("x2")
        objectGuidString &= "\" & byteGuid(10).ToString("x2")
        objectGuidString &= "\" & byteGuid(11).ToString("x2")
        objectGuidString &= "\" & byteGuid(12).ToString("x2")
        objectGuidString &= "\" & byteGuid(13).ToString("x2")
        objectGuidString &= "\" & byteGuid(14).ToString("x2")
        objectGuidString &= "\" & byteGuid(15).ToString("x2")


        Return objectGuidString

    End Function

    Public Function ParseLDAPObjectContextForDN(ByVal ObjectContext As String) As String
        If ObjectContext.ToUpper.Trim.Contains("LDAP://") Then
            ObjectContext = System.Text.RegularExpressions.Regex.Match(ObjectContext, "(CN|OU|DC)=.*", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value
        End If
        Return ObjectContext
    End Function

    ''' <summary>
    ''' OUName must be a full distinguished name, because the filter tests equality with
    ''' distinguishedName rather than the OU's own name.
    ''' </summary>
    Public Function GetOU(ByVal OUName As String) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=organizationalunit)(distinguishedName=" & EscapeLdapFilterValue(OUName) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same bind and error handling as the by-name lookup, matching the OU by objectGUID through
    ''' formatGuid.
    ''' </summary>
    Public Function GetOU(ByVal guid As System.Guid) As DirectoryEntry
        Dim de As DirectoryEntry = GetDirectoryObject("LDAP://" & GetLDAPDomain)
        de.AuthenticationType = AuthenticationTypes.Secure

        Dim dSearch As New DirectorySearcher(de)
        dSearch.Filter = "(&(objectClass=organizationalunit)(objectGUID=" & formatGuid(guid) & "))"
        dSearch.SearchScope = SearchScope.Subtree
        dSearch.SearchRoot = de

        Dim results As SearchResult
        Try
            results = dSearch.FindOne
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New Exception("Active Directory Error " & Hex(ex.ErrorCode))
        End Try
        If Not results Is Nothing Then
            Return results.GetDirectoryEntry

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' ADFullPath itself with the admin credentials and secure authentication.
    ''' </summary>
    Private Function GetDirectoryObject() As DirectoryEntry
        Return New DirectoryEntry(ADFullPath, _
            ADAdminUser, _
            ADAdminPassword, _
            DirectoryServices.AuthenticationTypes.Secure)
    End Function

    ''' <summary>
    ''' ADFullPath with caller-supplied credentials; used where the bind itself is the credential
    ''' check, as in GetUser with a password.
    ''' </summary>
    Private Function GetDirectoryObject(ByVal UserName As String, ByVal Password As String) As DirectoryEntry
        Return New DirectoryEntry(ADFullPath, _
            UserName, _
            Password, _
            DirectoryServices.AuthenticationTypes.Secure)
    End Function

    Private Function GetDirectoryObject(ByVal DomainReference As String) As DirectoryEntry
        Return New DirectoryEntry(DomainReference, _
            ADAdminUser, _
            ADAdminPassword, _
            DirectoryServices.AuthenticationTypes.Secure)

    End Function

    ''' <summary>
    ''' The argument is appended directly to ADFullPath, so it must begin with a slash, as the paths
    ''' built by RemoveUserFromGroup do.
    ''' </summary>
    Private Function GetDirectoryObject(ByVal DomainReference As String, ByVal UserName As String, ByVal Password As String) As DirectoryEntry
        Return New DirectoryEntry(_AdFullPath + DomainReference, _
                UserName, _
                Password, _
                DirectoryServices.AuthenticationTypes.Secure)
    End Function

    Public Function GetLDAPDomain(Optional ByVal ADContextDN As String = Nothing) As String
        Dim sb As New System.Text.StringBuilder
        Try
            If ADContextDN Is Nothing Then ADContextDN = ADServer
            If ADContextDN Is Nothing Then ADContextDN = GetCurrentDomainDN()
            ' The prefix test ignores case, and the cut starts at the first DC= found in
            ' upper-cased text, dropping the server and any CN or OU parts before it.
            If ADContextDN.ToUpper.Trim.Contains("LDAP://") Then
                ADContextDN = ADContextDN.Substring(ADContextDN.ToUpper.IndexOf("DC="))
            End If
            ' Pieces are split on every comma, so the test below looks at each RDN separately.
            Dim tArray() As String = ADContextDN.Split(","c)
            For c As Integer = 0 To tArray.GetUpperBound(0)
                If tArray(c).Contains("DC=") Then
                    sb.Append(tArray(c))
                    If c < tArray.GetUpperBound(0) Then sb.Append(",")
                End If
            Next c
        Catch ex As Exception
            Throw ex
        End Try
        Return sb.ToString
    End Function

    Public Function GetLDAPOU(Optional ByVal ADContextDN As String = Nothing) As String
        Dim sb As New System.Text.StringBuilder
        If ADContextDN Is Nothing Then ADContextDN = ADServer
        If ADContextDN Is Nothing Then ADContextDN = GetCurrentDomainDN()
        If ADContextDN.ToUpper.Trim.Contains("LDAP://") Then
            ADContextDN = ADContextDN.Substring(ADContextDN.ToUpper.IndexOf("DC="))
        End If
        Dim tArray() As String = ADContextDN.Split(","c)
        For c As Integer = 0 To tArray.GetUpperBound(0)
            If tArray(c).Contains("DC=") Or tArray(c).Contains("OU=") Then
                sb.Append(tArray(c))
                If c < tArray.GetUpperBound(0) Then sb.Append(",")
            End If
        Next c
        Return sb.ToString
    End Function

    Public Function GetObjectOU(ByVal ADCN As String) As String
        Dim sb As New System.Text.StringBuilder
        If ADCN Is Nothing Then ADCN = ADServer
        If ADCN Is Nothing Then ADCN = GetCurrentDomainDN()
        If ADCN.ToUpper.Trim.Contains("LDAP://") Then
            ADCN = ADCN.Substring(ADCN.ToUpper.IndexOf("OU="))
        End If
        Dim tArray() As String = ADCN.Split(","c)
        For c As Integer = 0 To tArray.GetUpperBound(0)
            If tArray(c).Contains("DC=") Or tArray(c).Contains("OU=") Then
                sb.Append(tArray(c))
                If c < tArray.GetUpperBound(0) Then sb.Append(",")
            End If
        Next c
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads defaultNamingContext from RootDSE under the process identity, ignoring ADServer and
    ''' the admin credentials; any failure is rethrown to the caller.
    ''' </summary>
    Public Function GetCurrentDomainDN() As String
        Try
            Dim oRoot As DirectoryEntry
            oRoot = New DirectoryEntry("LDAP://RootDSE")
            Return oRoot.Properties("defaultNamingContext")(0).ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Logs whether RootDSE offers defaultNamingContext before returning it; when absent, the log
    ''' line is written and the index below still throws.
    ''' </summary>
    Public Function GetCurrentDomainDN(ByRef logwriter As StreamWriter) As String
        Try
            logwriter.WriteLine("Getting current domain name. Query: LDAP://RootDSE")
            Dim oRoot As DirectoryEntry
            oRoot = New DirectoryEntry("LDAP://RootDSE")
            If oRoot.Properties.Contains("defaultNamingContext") Then
                logwriter.WriteLine("Default naming context is - " + oRoot.Properties("defaultNamingContext")(0).ToString)
            Else
                logwriter.WriteLine("Default naming context proprety not found")
            End If
            Return oRoot.Properties("defaultNamingContext")(0).ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads the configuration naming context from RootDSE under the process identity; failures
    ''' propagate to the caller.
    ''' </summary>
    Public Function GetConfigurationNamingContext() As String
        Try
            Dim oRoot As DirectoryEntry
            oRoot = New DirectoryEntry("LDAP://RootDSE")
            Return oRoot.Properties("ConfigurationNamingContext")(0).ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Logs presence or absence of the value first; an absent value still throws on the final read.
    ''' </summary>
    Public Function GetConfigurationNamingContext(ByRef logwriter As StreamWriter) As String
        Try
            logwriter.WriteLine("Getting naming context. Query: LDAP://RootDSE")
            Dim oRoot As DirectoryEntry
            oRoot = New DirectoryEntry("LDAP://RootDSE")
            If oRoot.Properties.Contains("ConfigurationNamingContext") Then
                logwriter.WriteLine("Configuration naming context is - " + oRoot.Properties("ConfigurationNamingContext")(0).ToString)
            Else
                logwriter.WriteLine("Configuration naming context proprety not found.")
            End If
            Return oRoot.Properties("ConfigurationNamingContext")(0).ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The third argument only selects this overload, which returns the whole value collection, or
    ''' Nothing when the attribute is absent; the Get*Users, Get*Groups and Get*Contacts methods
    ''' rely on that Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal oDE As DirectoryEntry, ByVal PropertyName As String, ByVal j As String) As System.DirectoryServices.PropertyValueCollection
        If oDE.Properties.Contains(PropertyName) Then
            Return oDE.Properties(PropertyName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first value as text, or an empty string when the attribute is absent, so callers
    ''' cannot tell a missing attribute from an empty one.
    ''' </summary>
    Public Function GetProperty(ByVal oDE As DirectoryEntry, ByVal PropertyName As String) As String
        If oDE.Properties.Contains(PropertyName) Then
            Return oDE.Properties(PropertyName)(0).ToString
        Else
            Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' Same first-value rule for a SearchResult, which only holds the properties the search loaded.
    ''' </summary>
    Public Function GetProperty(ByVal searchResult As SearchResult, ByVal PropertyName As String) As String
        If searchResult.Properties.Contains(PropertyName) Then
            Return searchResult.Properties(PropertyName)(0).ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Environment.UserDomainName reports the domain of the account running the process, not
    ''' anything read from ADServer.
    ''' </summary>
    Public Shared Function GetDomain() As String
        Return Environment.UserDomainName
    End Function

    ''' <summary>
    ''' Two integer divisions drop the time of day, then that many whole days are added to the base
    ''' date in the code. For example 1,728,000,000,000 gives 2880, then 2, so the result is two
    ''' days after the base date, returned as text in the current culture.
    ''' </summary>
    Public Function ADDateToDate(ByVal InputDate As Long) As String
        Dim _timeSince1601 As Long
        _timeSince1601 = InputDate \ 600000000
        _timeSince1601 = _timeSince1601 \ 1440
        Return CDate("#1/1/1601#").AddDays(_timeSince1601)
    End Function

    ''' <summary>
    ''' Lists crossRef objects that carry a nETBIOSName, found under the configuration naming
    ''' context, and returns one DirectoryEntry per matching reference.
    ''' </summary>
    Public Function GetAllDomains() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        de.Username = _AdAdminUser
        de.Password = _ADAdminPassword
        Dim cReturn As New Collection
        Dim partitionsSearcher As New DirectorySearcher(de)
        partitionsSearcher.PageSize = 32000

        Dim rootDSE As String
        rootDSE = "LDAP://" & "RootDSE"
        ' RootDSE and the partitions entry are bound with Nothing credentials, so this part runs
        ' under the process identity rather than the admin account.
        Dim root As New DirectoryEntry(rootDSE, Nothing, Nothing, AuthenticationTypes.Secure)
        Dim configurationNamingContext As String = root.Properties("configurationNamingContext")(0).ToString

        Dim partitionsDSE As String
        partitionsDSE = "LDAP://" & configurationNamingContext
        Dim partitions As New DirectoryEntry(partitionsDSE, Nothing, Nothing, AuthenticationTypes.Secure)
        Dim partitionsSearch As New DirectorySearcher(partitions)
        ' The nETBIOSName presence test keeps only references that have a NetBIOS name; nCName and
        ' dnsRoot are loaded with each result.
        partitionsSearch.Filter = "(&(objectClass=crossRef)(nETBIOSName=*))"
        partitionsSearch.SearchScope = SearchScope.Subtree
        partitionsSearch.PropertiesToLoad.Add("nCName")
        partitionsSearch.PropertiesToLoad.Add("dnsRoot")
        Dim v_Search As SearchResult
        Dim results As SearchResultCollection = partitionsSearch.FindAll
        For Each v_Search In results
            If Not cReturn.Contains(v_Search.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(v_Search.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Paged subtree search beneath the GetDirectoryEntry root for objects whose primaryGroupID is
    ''' 516, bound with the admin credentials.
    ''' </summary>
    Public Function ListAllADDomainControllers() As Collection
        Dim de As DirectoryEntry = GetDirectoryEntry()
        de.Username = _AdAdminUser
        de.Password = _ADAdminPassword
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.PageSize = 32000
        searcher.Filter = "(primaryGroupID=516)"
        Dim v_Search As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each v_Search In results
            If Not cReturn.Contains(v_Search.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(v_Search.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Same primaryGroupID search as the parameterless overload, rooted at the given DN with the
    ''' given credentials instead of the class settings.
    ''' </summary>
    Public Function ListAllADDomainControllers(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        ' Chasing all referrals lets results come from other naming contexts or servers the
        ' directory refers the search to.
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.PageSize = 32000
        searcher.Filter = "(primaryGroupID=516)"
        Dim v_Search As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each v_Search In results
            If Not cReturn.Contains(v_Search.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(v_Search.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    Public Function GetDirectoryEntryByDN(ByVal DistinguishedName As String, ByVal User As String, ByVal password As String) As DirectoryEntry
        Dim de As DirectoryEntry = New DirectoryEntry
        de.Username = User
        de.Password = password
        de.AuthenticationType = AuthenticationTypes.Secure
        de.Path = "LDAP://" & DistinguishedName
        Return de
    End Function

    ''' <summary>
    ''' Subtree search for organizational units under the given DN, paged and following referrals.
    ''' </summary>
    Public Function ListAllADOrganizationalUnits(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=organizationalunit)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Subtree search for computers under the given DN, paged and following referrals.
    ''' </summary>
    Public Function ListAllADComputers(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=computer)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' OneLevel scope returns only users directly under the given DN, not those in nested OUs,
    ''' unlike the parameterless ListAllADUsers.
    ''' </summary>
    Public Function ListAllADUsers(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.SearchScope = SearchScope.OneLevel
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=user)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' OneLevel scope, so only contacts that are direct children of the given DN are returned.
    ''' </summary>
    Public Function ListAllADContacts(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.SearchScope = SearchScope.OneLevel
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=contact)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' OneLevel scope, so only groups that are direct children of the given DN are returned.
    ''' </summary>
    Public Function ListAllADGroups(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.SearchScope = SearchScope.OneLevel
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=group)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' OneLevel scope, paged and following referrals, listing inetOrgPerson objects directly under
    ''' the given DN.
    ''' </summary>
    Public Function ListAllADinetOrgPersons(ByVal path As String, ByVal user As String, ByVal password As String) As Collection
        ' search the specified domain
        Dim de As DirectoryEntry = GetDirectoryEntryByDN(path, user, password)
        Dim cReturn As New Collection
        Dim searcher As New DirectorySearcher(de)
        searcher.ReferralChasing = ReferralChasingOption.All
        searcher.SearchScope = SearchScope.OneLevel
        searcher.PageSize = 32000
        searcher.Filter = "(objectClass=inetOrgPerson)"
        Dim sr As SearchResult
        Dim results As SearchResultCollection = searcher.FindAll
        For Each sr In results
            If Not cReturn.Contains(sr.GetDirectoryEntry.Name.ToString) Then
                cReturn.Add(sr.GetDirectoryEntry)
            End If
        Next
        results.Dispose()
        Return cReturn
    End Function

    ''' <summary>
    ''' Never returns False: a bind failure throws out of this method, so callers have to treat an
    ''' exception as a failed authentication.
    ''' </summary>
    Public Function AuthenticateUser(ByVal path As String, ByVal UserName As String, ByVal Password As String) As Boolean
        Dim de As DirectoryEntry = New DirectoryEntry(path, UserName, Password)
        Dim obj As Object
        ' Reading NativeObject forces ADSI to bind with the supplied credentials, which is the
        ' actual credential check.
        obj = de.NativeObject

        Return True
    End Function

#End Region

End Class


End Namespace

' Stand-in for System.DirectoryServices.DirectoryEntry, DirectoryEntries and AuthenticationTypes: an object in
' the directory, bound on first use through Novell.Directory.Ldap (see Ldap.vb).
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    <Flags()>
    Public Enum AuthenticationTypes
        None = 0
        Secure = 1
        Encryption = 2
        SecureSocketsLayer = 2
        ReadonlyServer = 4
        Anonymous = 16
        FastBind = 32
        Signing = 64
        Sealing = 128
        Delegation = 256
        ServerBind = 512
    End Enum

    Public Class DirectoryEntry
        Implements IDisposable

        Private _path As String = ""
        Private _username As String
        Private _password As String
        Private _authenticationType As AuthenticationTypes = AuthenticationTypes.Secure
        Private _connection As LdapConnection
        Private _dn As String
        Private _properties As PropertyCollection
        Private _isNew As Boolean
        Private _schemaClass As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Me.New(path)
            _username = username
            _password = password
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As AuthenticationTypes)
            Me.New(path, username, password)
            _authenticationType = authenticationType
        End Sub

        ' ADSI only takes its own objects here (IADs), such as those Invoke("Members") yields.
        Public Sub New(ByVal adsObject As Object)
            Dim native As NativeDirectoryObject = TryCast(adsObject, NativeDirectoryObject)
            If native Is Nothing Then Throw New ArgumentException("The object is not a native directory object (IADs).", "adsObject")
            Path = native.Path
            _username = native.Username
            _password = native.Password
            _authenticationType = native.AuthenticationType
        End Sub

        Friend Shared Function CreateChild(ByVal parent As DirectoryEntry, ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Dim child As New DirectoryEntry(parent.PathPrefix & name & "," & parent.DistinguishedName, parent._username, parent._password, parent._authenticationType)
            child._isNew = True
            child._schemaClass = schemaClassName
            child._dn = name & "," & parent.DistinguishedName
            Return child
        End Function

        Public Property Path() As String
            Get
                Return _path
            End Get
            Set(ByVal value As String)
                Close()
                _path = If(value, "")
                _dn = Nothing
                _properties = Nothing
            End Set
        End Property

        Public Property Username() As String
            Get
                Return _username
            End Get
            Set(ByVal value As String)
                Close()
                _username = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                Close()
                _password = value
            End Set
        End Property

        Public Property AuthenticationType() As AuthenticationTypes
            Get
                Return _authenticationType
            End Get
            Set(ByVal value As AuthenticationTypes)
                _authenticationType = value
            End Set
        End Property

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                If _properties Is Nothing Then _properties = New PropertyCollection(Me)
                Return _properties
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        ' The RDN, e.g. "CN=jdoe".
        Public ReadOnly Property Name() As String
            Get
                Return Ldap.FirstRdn(DistinguishedName)
            End Get
        End Property

        Public ReadOnly Property Guid() As Guid
            Get
                Return New Guid(DirectCast(Properties("objectGUID").Value, Byte()))
            End Get
        End Property

        ' The objectGUID bytes as stored, in hex.
        Public ReadOnly Property NativeGuid() As String
            Get
                Return BitConverter.ToString(DirectCast(Properties("objectGUID").Value, Byte())).Replace("-", "").ToLowerInvariant()
            End Get
        End Property

        ' Binding to the object: bad credentials or a missing object fail here.
        Public ReadOnly Property NativeObject() As Object
            Get
                Properties.Load()
                Return New NativeDirectoryObject(_path, _username, _password, _authenticationType)
            End Get
        End Property

        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            Dim c As LdapConnection = Connection
            Try
                Select Case methodName.ToLowerInvariant()
                    Case "setpassword"
                        c.Modify(DistinguishedName, New LdapModification(LdapModification.REPLACE,
                            New LdapAttribute("userPassword", Ldap.PasswordHash(CStr(args(0))))))
                        Return Nothing
                    Case "members"
                        Dim members As New List(Of Object)
                        Dim attr As LdapAttribute = c.Read(DistinguishedName, New String() {"member"}).getAttribute("member")
                        If attr IsNot Nothing Then
                            For Each dn As String In attr.StringValueArray
                                members.Add(New NativeDirectoryObject(PathPrefix & Ldap.NormalizeDN(dn), _username, _password, _authenticationType))
                            Next
                        End If
                        Return members
                    Case "add", "remove"
                        Dim member As New DirectoryEntry(CStr(args(0)), _username, _password, _authenticationType)
                        c.Modify(DistinguishedName, New LdapModification(If(methodName.ToLowerInvariant() = "add", LdapModification.ADD, LdapModification.DELETE),
                            New LdapAttribute("member", member.DistinguishedName)))
                        member.Close()
                        Return Nothing
                    Case Else
                        Throw New COMException("Unknown name.", &H80020006)
                End Select
            Catch ex As LdapException
                Throw New TargetInvocationException(Ldap.ToCom(ex))
            Catch ex As COMException
                Throw New TargetInvocationException(ex)
            End Try
        End Function

        Public Sub CommitChanges()
            Try
                If _isNew Then
                    Dim attrs As New LdapAttributeSet()
                    Dim rdn() As String = Ldap.FirstRdn(DistinguishedName).Split(New Char() {"="c}, 2)
                    If Not Properties.Contains("objectClass") Then Properties("objectClass").Value = New String() {"top", _schemaClass}
                    If Not Properties.Contains(rdn(0)) Then Properties(rdn(0)).Add(rdn(1))
                    ' What AD gives every new object.
                    Properties("objectGUID").Value = System.Guid.NewGuid().ToByteArray()
                    If Ldap.HasCategory(_schemaClass) Then Properties("objectCategory").Value = Ldap.Category(Connection, _schemaClass)
                    For Each p As PropertyValueCollection In Properties.Changed()
                        If p.Count > 0 Then attrs.Add(Ldap.ToAttribute(p.PropertyName, p.Values))
                    Next
                    Connection.Add(New LdapEntry(DistinguishedName, attrs))
                    _isNew = False
                    _properties = Nothing
                Else
                    Dim mods As New List(Of LdapModification)
                    For Each p As PropertyValueCollection In Properties.Changed()
                        mods.Add(New LdapModification(LdapModification.REPLACE, Ldap.ToAttribute(p.PropertyName, p.Values)))
                    Next
                    If mods.Count > 0 Then Connection.Modify(DistinguishedName, mods.ToArray())
                    Properties.Committed()
                End If
            Catch ex As LdapException
                Throw Ldap.ToCom(ex)
            End Try
        End Sub

        Public Sub Close()
            If _connection IsNot Nothing AndAlso _connection.Connected Then _connection.Disconnect()
            _connection = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' As ADSI releases an object's connection when the object is collected.
        Protected Overrides Sub Finalize()
            Try
                Close()
            Catch
            End Try
        End Sub

        ' --- for the other stand-in classes ---

        Friend ReadOnly Property IsNew() As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Friend ReadOnly Property Connection() As LdapConnection
            Get
                If _connection Is Nothing Then _connection = Ldap.Connect(_username, _password)
                Return _connection
            End Get
        End Property

        ' "LDAP://server/" when the path names a server or domain, else "LDAP://".
        Friend ReadOnly Property PathPrefix() As String
            Get
                Dim server As String = Nothing
                SplitPath(server, Nothing)
                Return If(server = "", "LDAP://", "LDAP://" & server & "/")
            End Get
        End Property

        ' The object's DN: RootDSE gives "", a path naming only a server or domain (or no path) the domain object.
        Friend ReadOnly Property DistinguishedName() As String
            Get
                If _dn Is Nothing Then
                    Dim dn As String = Nothing
                    SplitPath(Nothing, dn)
                    If dn.Equals("RootDSE", StringComparison.OrdinalIgnoreCase) Then
                        _dn = ""
                    ElseIf dn = "" Then
                        _dn = Ldap.NormalizeDN(Ldap.RootDse(Connection, "defaultNamingContext"))
                    Else
                        _dn = dn.Replace("\/", "/")
                    End If
                End If
                Return _dn
            End Get
        End Property

        ' "LDAP://[server/]dn": the part before the first "/" is a server or domain name unless it holds "=";
        ' a path of one name that is neither a DN nor RootDSE names only a server or domain.
        Private Sub SplitPath(ByRef server As String, ByRef dn As String)
            Dim rest As String = ""
            If _path <> "" Then
                If Not _path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("Unknown error (0x80005000)", &H80005000)
                rest = _path.Substring("LDAP://".Length)
            End If
            Dim slash As Integer = rest.IndexOf("/"c)
            If slash > 0 AndAlso Not rest.Substring(0, slash).Contains("=") Then
                server = rest.Substring(0, slash)
                dn = rest.Substring(slash + 1)
            ElseIf rest.Contains("=") OrElse rest.Equals("RootDSE", StringComparison.OrdinalIgnoreCase) Then
                server = ""
                dn = rest
            Else
                server = rest
                dn = ""
            End If
        End Sub

    End Class

    ' What ADSI hands out as a native object (IADs): NativeObject, the items of Invoke("Members").
    Friend Class NativeDirectoryObject
        Friend ReadOnly Path, Username, Password As String
        Friend ReadOnly AuthenticationType As AuthenticationTypes

        Friend Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As AuthenticationTypes)
            Me.Path = path
            Me.Username = username
            Me.Password = password
            Me.AuthenticationType = authenticationType
        End Sub
    End Class

    Public Class DirectoryEntries
        Private ReadOnly _parent As DirectoryEntry

        Friend Sub New(ByVal parent As DirectoryEntry)
            _parent = parent
        End Sub

        ' A new object under the parent; it reaches the directory on CommitChanges.
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Return DirectoryEntry.CreateChild(_parent, name, schemaClassName)
        End Function
    End Class

End Namespace

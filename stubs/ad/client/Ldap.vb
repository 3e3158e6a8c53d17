' Stand-in for System.DirectoryServices (ADSI's LDAP provider): what ADSI does between the calls and the
' domain controller, spoken through Novell.Directory.Ldap. Every path, serverless or naming a server or
' domain, reaches the domain controller named by SYNC_AD_SERVER ("host[:port]", default localhost:389).
' A DirectoryEntry without a user name runs as the account in SYNC_AD_USER / SYNC_AD_PASSWORD (on Windows,
' the logged-on user), or anonymously when they are unset.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Friend NotInheritable Class Ldap

        Private Const OctetString As String = "1.3.6.1.4.1.1466.115.121.1.40"
        Private Const IntegerSyntax As String = "1.3.6.1.4.1.1466.115.121.1.27"
        Private Const BooleanSyntax As String = "1.3.6.1.4.1.1466.115.121.1.7"
        Private Const DNSyntax As String = "1.3.6.1.4.1.1466.115.121.1.12"

        ' The object category AD gives a new object of a class (and reads in a filter naming the class).
        Private Shared ReadOnly Categories As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"user", "Person"}, {"person", "Person"}, {"contact", "Person"}, {"inetOrgPerson", "Person"},
            {"computer", "Computer"}, {"group", "Group"}, {"organizationalUnit", "Organizational-Unit"},
            {"container", "Container"}}

        Private Shared _syntaxes As Dictionary(Of String, String)

        ' Connects to the domain controller and binds as the given account (DOMAIN\name, name@domain, a plain
        ' account name or a DN); no account: the process's account, else anonymous.
        Friend Shared Function Connect(ByVal user As String, ByVal password As String) As LdapConnection
            If String.IsNullOrEmpty(user) Then
                user = Environment.GetEnvironmentVariable("SYNC_AD_USER")
                password = Environment.GetEnvironmentVariable("SYNC_AD_PASSWORD")
            End If
            Dim server As String = Environment.GetEnvironmentVariable("SYNC_AD_SERVER")
            If String.IsNullOrEmpty(server) Then server = "localhost"
            Dim host() As String = server.Split(":"c)
            Dim c As New QuietLdapConnection()
            Try
                c.Connect(host(0), If(host.Length > 1, Integer.Parse(host(1)), 389))
                If Not String.IsNullOrEmpty(user) Then
                    Dim dn As String = AccountDN(c, user)
                    If dn Is Nothing OrElse String.IsNullOrEmpty(password) Then
                        Throw New LdapException("Invalid Credentials", LdapException.INVALID_CREDENTIALS, Nothing)
                    End If
                    c.Bind(LdapConnection.Ldap_V3, dn, password)
                    ' A domain controller refuses the bind of a disabled account (userAccountControl bit 2).
                    Dim uac As LdapAttribute = c.Read(dn, New String() {"userAccountControl"}).getAttribute("userAccountControl")
                    If uac IsNot Nothing AndAlso (Long.Parse(uac.StringValue) And 2) <> 0 Then
                        Throw New LdapException("Invalid Credentials", LdapException.INVALID_CREDENTIALS, Nothing)
                    End If
                End If
            Catch ex As LdapException
                If c.Connected Then c.Disconnect()
                Throw ToCom(ex)
            End Try
            Return c
        End Function

        Private Shared Function AccountDN(ByVal c As LdapConnection, ByVal user As String) As String
            If user.Contains("=") Then Return user
            Dim account As String = user.Substring(user.IndexOf("\"c) + 1)
            If account.Contains("@") Then account = account.Substring(0, account.IndexOf("@"c))
            Dim found As New List(Of String)
            Dim results As LdapSearchResults = c.Search(RootDse(c, "defaultNamingContext"), LdapConnection.SCOPE_SUB,
                String.Format("(&(objectClass=user)(|(sAMAccountName={0})(userPrincipalName={1})))", Escape(account), Escape(user)),
                New String() {"cn"}, False)
            While results.hasMore()
                found.Add(results.next().DN)
            End While
            Return If(found.Count = 1, found(0), Nothing)
        End Function

        Friend Shared Function RootDse(ByVal c As LdapConnection, ByVal name As String) As String
            Return c.Read("", New String() {name}).getAttribute(name).StringValue
        End Function

        Friend Shared Function Escape(ByVal value As String) As String
            Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
        End Function

        ' The filter as AD reads it: blanks between parts allowed, objectCategory by class or category name,
        ' distinguishedName as an attribute, deleted objects only when asked for.
        Friend Shared Function AdFilter(ByVal c As LdapConnection, ByVal filter As String, ByVal tombstone As Boolean) As String
            filter = Regex.Replace(filter.Trim(), "\)\s+(?=[()])", ")")
            filter = Regex.Replace(filter, "\(\s*distinguishedName(?=\s*[~<>:]?=)", "(entryDN", RegexOptions.IgnoreCase)
            filter = Regex.Replace(filter, "\(\s*objectCategory\s*=\s*([^=()*\\]+)\)",
                Function(m) "(objectCategory=" & Category(c, m.Groups(1).Value.Trim()) & ")", RegexOptions.IgnoreCase)
            If Not filter.StartsWith("(") Then filter = "(" & filter & ")"
            Return If(tombstone, filter, "(&" & filter & "(!(isDeleted=TRUE)))")
        End Function

        Friend Shared Function Category(ByVal c As LdapConnection, ByVal name As String) As String
            Dim cn As String = Nothing
            If Not Categories.TryGetValue(name, cn) Then cn = name
            Return "CN=" & cn & "," & RootDse(c, "schemaNamingContext")
        End Function

        Friend Shared Function HasCategory(ByVal schemaClass As String) As Boolean
            Return Categories.ContainsKey(schemaClass)
        End Function

        ' AD spells the attribute types of a DN in upper case (CN=, OU=, DC=); slapd gives them in lower case.
        Friend Shared Function NormalizeDN(ByVal dn As String) As String
            Dim sb As New StringBuilder(dn.Length)
            Dim inType As Boolean = True, escaped As Boolean = False
            For Each ch As Char In dn
                If inType Then
                    sb.Append(Char.ToUpperInvariant(ch))
                    If ch = "="c Then inType = False
                Else
                    sb.Append(ch)
                    If escaped Then
                        escaped = False
                    ElseIf ch = "\"c Then
                        escaped = True
                    ElseIf ch = ","c OrElse ch = "+"c Then
                        inType = True
                    End If
                End If
            Next
            Return sb.ToString()
        End Function

        ' The first RDN of a DN, e.g. "CN=jdoe" of "CN=jdoe,CN=Users,DC=example,DC=com".
        Friend Shared Function FirstRdn(ByVal dn As String) As String
            For i As Integer = 0 To dn.Length - 1
                If dn(i) = "\"c Then
                    i += 1
                ElseIf dn(i) = ","c Then
                    Return dn.Substring(0, i)
                End If
            Next
            Return dn
        End Function

        ' Values as ADSI hands them out, by the attribute's syntax in the server's schema.
        Friend Shared Function ToValues(ByVal c As LdapConnection, ByVal attr As LdapAttribute) As List(Of Object)
            Dim values As New List(Of Object)
            Dim syntax As String = Nothing
            Syntaxes(c).TryGetValue(attr.getBaseName(), syntax)
            If syntax = OctetString Then
                For Each v As SByte() In attr.ByteValueArray
                    Dim b(v.Length - 1) As Byte
                    Buffer.BlockCopy(v, 0, b, 0, v.Length)
                    values.Add(b)
                Next
                Return values
            End If
            For Each v As String In attr.StringValueArray
                Select Case syntax
                    Case IntegerSyntax
                        Dim n As Long = Long.Parse(v, CultureInfo.InvariantCulture)
                        values.Add(If(n >= Integer.MinValue AndAlso n <= Integer.MaxValue, CObj(CInt(n)), CObj(n)))
                    Case BooleanSyntax
                        values.Add(String.Equals(v, "TRUE", StringComparison.OrdinalIgnoreCase))
                    Case DNSyntax
                        values.Add(NormalizeDN(v))
                    Case Else
                        values.Add(v)
                End Select
            Next
            Return values
        End Function

        ' Values as ADSI writes them: strings, numbers, Boolean (TRUE/FALSE) and Byte() (binary).
        Friend Shared Function ToAttribute(ByVal name As String, ByVal values As IEnumerable(Of Object)) As LdapAttribute
            Dim attr As New LdapAttribute(name)
            For Each v As Object In values
                If TypeOf v Is Byte() Then
                    Dim b As Byte() = DirectCast(v, Byte())
                    Dim s(b.Length - 1) As SByte
                    Buffer.BlockCopy(b, 0, s, 0, b.Length)
                    attr.addValue(s)
                ElseIf TypeOf v Is Boolean Then
                    attr.addValue(If(CBool(v), "TRUE", "FALSE"))
                ElseIf TypeOf v Is String OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                    attr.addValue(Convert.ToString(v, CultureInfo.InvariantCulture))
                Else
                    Throw New COMException("The directory datatype cannot be converted to/from a native DS datatype", &H8000500C)
                End If
            Next
            Return attr
        End Function

        ' ADSI's SetPassword: slapd keeps a salted SHA-1 of the new password, against which it checks binds.
        Friend Shared Function PasswordHash(ByVal password As String) As String
            Dim salt(7) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(salt)
            End Using
            Dim pw() As Byte = Encoding.UTF8.GetBytes(password)
            Dim data(pw.Length + salt.Length - 1) As Byte
            pw.CopyTo(data, 0)
            salt.CopyTo(data, pw.Length)
            Dim digest() As Byte
            Using sha As SHA1 = SHA1.Create()
                digest = sha.ComputeHash(data)
            End Using
            Dim hashed(digest.Length + salt.Length - 1) As Byte
            digest.CopyTo(hashed, 0)
            salt.CopyTo(hashed, digest.Length)
            Return "{SSHA}" & Convert.ToBase64String(hashed)
        End Function

        ' LDAP errors as the COM errors ADSI raises for them.
        Friend Shared Function ToCom(ByVal ex As LdapException) As COMException
            Select Case ex.ResultCode
                Case LdapException.INVALID_CREDENTIALS
                    Return New COMException("The user name or password is incorrect.", &H8007052E)
                Case LdapException.NO_SUCH_OBJECT
                    Return New COMException("There is no such object on the server.", &H80072030)
                Case LdapException.CONNECT_ERROR, LdapException.SERVER_DOWN
                    Return New COMException("The server is not operational.", &H8007203A)
                Case LdapException.INSUFFICIENT_ACCESS_RIGHTS
                    Return New COMException("Access is denied.", &H80070005)
                Case Else
                    Return New COMException(ex.Message & If(String.IsNullOrEmpty(ex.LdapErrorMessage), "", ": " & ex.LdapErrorMessage), &H80004005)
            End Select
        End Function

        ' Attribute name -> syntax OID, read once from the server's subschema (an attribute with SUP takes its
        ' superior's syntax).
        Private Shared Function Syntaxes(ByVal c As LdapConnection) As Dictionary(Of String, String)
            If _syntaxes IsNot Nothing Then Return _syntaxes
            Dim syntax As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim superior As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim subschema As String = RootDse(c, "subschemaSubentry")
            For Each def As String In c.Read(subschema, New String() {"attributeTypes"}).getAttribute("attributeTypes").StringValueArray
                Dim names As Match = Regex.Match(def, "NAME\s+(?:\(([^)]*)\)|'([^']*)')")
                Dim syn As Match = Regex.Match(def, "SYNTAX\s+([0-9.]+)")
                Dim sup As Match = Regex.Match(def, "SUP\s+([\w-]+)")
                For Each n As Match In Regex.Matches(names.Groups(1).Value & " " & names.Groups(2).Value, "[\w-]+")
                    If syn.Success Then syntax(n.Value) = syn.Groups(1).Value
                    If sup.Success Then superior(n.Value) = sup.Groups(1).Value
                Next
            Next
            For Each name As String In superior.Keys
                Dim s As String = name
                While Not syntax.ContainsKey(s) AndAlso superior.ContainsKey(s)
                    s = superior(s)
                End While
                If syntax.ContainsKey(s) Then syntax(name) = syntax(s)
            Next
            _syntaxes = syntax
            Return syntax
        End Function

    End Class

    ' Novell's shutdown of a connection (Disconnect, the collector's finalizer) aborts the connection's reader
    ' thread while it is still reading, which under Mono 6.8 now and then ends the whole process. So before
    ' Novell's shutdown this class shuts the socket down beneath the reader and waits for the reader to end
    ' through its own end-of-stream path; Novell's shutdown then finds no reader to abort. A
    ' NullReferenceException from Novell's shutdown is dropped: the connection is closed by then.
    Friend Class QuietLdapConnection
        Inherits LdapConnection

        Private Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

        Public Overrides Sub Disconnect()
            EndReader()
            Try
                MyBase.Disconnect()
            Catch ex As NullReferenceException
            End Try
        End Sub

        Protected Overrides Sub Finalize()
            EndReader()
            Try
                MyBase.Finalize()
            Catch ex As NullReferenceException
            End Try
        End Sub

        Private Sub EndReader()
            Dim conn As Object = GetType(LdapConnection).GetField("conn", Hidden).GetValue(Me)
            If conn Is Nothing Then Return
            Dim reader As Threading.Thread = DirectCast(conn.GetType().GetField("reader", Hidden).GetValue(conn), Threading.Thread)
            Dim client As Net.Sockets.TcpClient = DirectCast(conn.GetType().GetField("socket", Hidden).GetValue(conn), Net.Sockets.TcpClient)
            Dim socket As Net.Sockets.Socket = If(client Is Nothing, Nothing, client.Client)
            If reader Is Nothing OrElse socket Is Nothing Then Return
            Try
                socket.Shutdown(Net.Sockets.SocketShutdown.Both)
            Catch ex As Net.Sockets.SocketException
            Catch ex As ObjectDisposedException
            End Try
            reader.Join(10000)
        End Sub

    End Class

End Namespace

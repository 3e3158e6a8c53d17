' Stand-in for System.DirectoryServices.DirectorySearcher and its results (SearchResult, SearchResultCollection,
' ResultPropertyCollection, ResultPropertyValueCollection, SearchScope, ReferralChasingOption): an LDAP search
' under the search root, with that root's credentials, through Novell.Directory.Ldap.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    Public Enum ReferralChasingOption
        None = 0
        Subordinate = 32
        External = 64
        All = 96
    End Enum

    Public Class DirectorySearcher
        Private ReadOnly _propertiesToLoad As New StringCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        ' No root: the domain of the process's account.
        Public Property SearchRoot() As DirectoryEntry
        Public Property Filter() As String = "(objectClass=*)"
        Public Property SearchScope() As SearchScope = SearchScope.Subtree
        Public Property PageSize() As Integer
        Public Property ReferralChasing() As ReferralChasingOption = ReferralChasingOption.External
        ' Deleted objects (isDeleted=TRUE) are found only when this is set.
        Public Property Tombstone() As Boolean

        ' Empty: every attribute.
        Public ReadOnly Property PropertiesToLoad() As StringCollection
            Get
                Return _propertiesToLoad
            End Get
        End Property

        Public Function FindOne() As SearchResult
            Dim found As List(Of SearchResult) = Search(1)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        Public Function FindAll() As SearchResultCollection
            Return New SearchResultCollection(Search(0))
        End Function

        ' The server has no size limit, so every match comes back whatever PageSize says.
        Private Function Search(ByVal max As Integer) As List(Of SearchResult)
            Dim root As DirectoryEntry = If(SearchRoot, New DirectoryEntry())
            Dim c As LdapConnection = root.Connection
            Dim attrs As New List(Of String)
            For Each name As String In _propertiesToLoad
                attrs.Add(name)
            Next
            If attrs.Count = 0 Then attrs.AddRange(New String() {"*", "memberOf"})
            Dim constraints As New LdapSearchConstraints()
            constraints.MaxResults = 0
            constraints.ReferralFollowing = ReferralChasing <> ReferralChasingOption.None
            Dim found As New List(Of SearchResult)
            Try
                Dim results As LdapSearchResults = c.Search(root.DistinguishedName, CInt(SearchScope),
                    Ldap.AdFilter(c, Filter, Tombstone), attrs.ToArray(), False, constraints)
                While results.hasMore()
                    Dim entry As LdapEntry
                    Try
                        entry = results.next()
                    Catch ex As LdapReferralException
                        Continue While
                    End Try
                    found.Add(New SearchResult(root, c, entry, attrs))
                    If found.Count = max Then
                        c.Abandon(results)
                        Exit While
                    End If
                End While
            Catch ex As LdapException
                Throw Ldap.ToCom(ex)
            End Try
            Return found
        End Function
    End Class

    Public Class SearchResult
        Private ReadOnly _root As DirectoryEntry
        Private ReadOnly _path As String
        Private ReadOnly _properties As New ResultPropertyCollection()

        Friend Sub New(ByVal root As DirectoryEntry, ByVal c As LdapConnection, ByVal entry As LdapEntry, ByVal attrs As List(Of String))
            _root = root
            Dim dn As String = Ldap.NormalizeDN(entry.DN)
            _path = root.PathPrefix & dn
            For Each attr As LdapAttribute In entry.getAttributeSet()
                _properties.Add(attr.Name, Ldap.ToValues(c, attr))
            Next
            If attrs.Contains("*") OrElse attrs.Exists(Function(a) a.Equals("distinguishedName", StringComparison.OrdinalIgnoreCase)) Then
                _properties.Add("distinguishedName", New List(Of Object) From {dn})
            End If
            _properties.Add("adspath", New List(Of Object) From {_path})
        End Sub

        Public ReadOnly Property Path() As String
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property Properties() As ResultPropertyCollection
            Get
                Return _properties
            End Get
        End Property

        ' The found object, bound with the search root's credentials.
        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(_path, _root.Username, _root.Password, _root.AuthenticationType)
        End Function
    End Class

    Public Class SearchResultCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _results As List(Of SearchResult)

        Friend Sub New(ByVal results As List(Of SearchResult))
            _results = results
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _results.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As SearchResult
            Get
                Return _results(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _results.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ResultPropertyCollection
        Private ReadOnly _values As New Dictionary(Of String, ResultPropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(ByVal name As String, ByVal values As List(Of Object))
            _values(name) = New ResultPropertyValueCollection(values)
        End Sub

        ' A property not in the result gives an empty collection.
        Default Public ReadOnly Property Item(ByVal name As String) As ResultPropertyValueCollection
            Get
                Dim values As ResultPropertyValueCollection = Nothing
                If _values.TryGetValue(name, values) Then Return values
                Return New ResultPropertyValueCollection(New List(Of Object))
            End Get
        End Property

        Public Function Contains(ByVal propertyName As String) As Boolean
            Return _values.ContainsKey(propertyName)
        End Function
    End Class

    Public Class ResultPropertyValueCollection
        Implements IEnumerable

        Private ReadOnly _values As List(Of Object)

        Friend Sub New(ByVal values As List(Of Object))
            _values = values
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return _values(index)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _values.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function
    End Class

End Namespace

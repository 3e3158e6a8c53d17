' Stand-in for System.DirectoryServices.PropertyCollection and PropertyValueCollection: a DirectoryEntry's
' property cache, read from the directory on first use and written back on CommitChanges.
Imports System.Collections
Imports System.Collections.Generic
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class PropertyCollection
        Private ReadOnly _entry As DirectoryEntry
        Private ReadOnly _values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)
        Private _loaded As Boolean

        Friend Sub New(ByVal entry As DirectoryEntry)
            _entry = entry
        End Sub

        ' An attribute the object lacks gives an empty collection; adding to it creates the attribute.
        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                Load()
                Dim values As PropertyValueCollection = Nothing
                If Not _values.TryGetValue(propertyName, values) Then
                    values = New PropertyValueCollection(propertyName, New List(Of Object))
                    _values(propertyName) = values
                End If
                Return values
            End Get
        End Property

        Public Function Contains(ByVal propertyName As String) As Boolean
            Load()
            Return _values.ContainsKey(propertyName) AndAlso _values(propertyName).Count > 0
        End Function

        ' Reads every attribute of the object (memberOf and distinguishedName as AD gives them too).
        Friend Sub Load()
            If _loaded OrElse _entry.IsNew Then Return
            Dim dn As String = _entry.DistinguishedName
            Dim found As LdapEntry
            Try
                found = _entry.Connection.Read(dn, If(dn = "", New String() {"*"}, New String() {"*", "memberOf"}))
            Catch ex As LdapException
                Throw Ldap.ToCom(ex)
            End Try
            For Each attr As LdapAttribute In found.getAttributeSet()
                _values(attr.Name) = New PropertyValueCollection(attr.Name, Ldap.ToValues(_entry.Connection, attr))
            Next
            If dn <> "" Then _values("distinguishedName") = New PropertyValueCollection("distinguishedName", New List(Of Object) From {Ldap.NormalizeDN(found.DN)})
            _loaded = True
        End Sub

        Friend Function Changed() As List(Of PropertyValueCollection)
            Dim list As New List(Of PropertyValueCollection)
            For Each values As PropertyValueCollection In _values.Values
                If values.Changed Then list.Add(values)
            Next
            Return list
        End Function

        Friend Sub Committed()
            For Each values As PropertyValueCollection In _values.Values
                values.Changed = False
            Next
        End Sub
    End Class

    Public Class PropertyValueCollection
        Implements IEnumerable

        Private ReadOnly _name As String
        Private ReadOnly _values As List(Of Object)
        Friend Changed As Boolean

        Friend Sub New(ByVal name As String, ByVal values As List(Of Object))
            _name = name
            _values = values
        End Sub

        Public ReadOnly Property PropertyName() As String
            Get
                Return _name
            End Get
        End Property

        ' Nothing, the one value, or an Object() of all values. Setting it replaces every value (an array
        ' other than Byte() gives one value per element; Nothing removes them all).
        Public Property Value() As Object
            Get
                Select Case _values.Count
                    Case 0
                        Return Nothing
                    Case 1
                        Return _values(0)
                    Case Else
                        Return _values.ToArray()
                End Select
            End Get
            Set(ByVal value As Object)
                _values.Clear()
                If TypeOf value Is Array AndAlso Not TypeOf value Is Byte() Then
                    For Each v As Object In DirectCast(value, Array)
                        _values.Add(v)
                    Next
                ElseIf value IsNot Nothing Then
                    _values.Add(value)
                End If
                Changed = True
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return _values(index)
            End Get
            Set(ByVal value As Object)
                _values(index) = value
                Changed = True
            End Set
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _values.Count
            End Get
        End Property

        Public Function Add(ByVal value As Object) As Integer
            _values.Add(value)
            Changed = True
            Return _values.Count - 1
        End Function

        Public Sub AddRange(ByVal value As PropertyValueCollection)
            _values.AddRange(value.Values)
            Changed = True
        End Sub

        Public Function Contains(ByVal value As Object) As Boolean
            Return _values.Contains(value)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function

        Friend ReadOnly Property Values() As List(Of Object)
            Get
                Return _values
            End Get
        End Property
    End Class

End Namespace

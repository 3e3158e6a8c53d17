' Stand-in for DevExpress XPO: persistent object bases, collections and sorting (DevExpress.Xpo).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    ''' <summary>A persistent object bound to a session. Save writes every persistent member as it is now.</summary>
    Public Class XPBaseObject
        Friend xpoSession As Session
        Friend xpoNew As Boolean = True
        Friend xpoDeleted As Boolean
        Friend ReadOnly xpoCollections As New Dictionary(Of String, XPCollection)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Binds to XpoDefault.Session.</summary>
        Public Sub New()
            Me.New(Nothing)
        End Sub

        ''' <summary>AfterConstruction runs here for a new object, not when the session loads one.</summary>
        Public Sub New(ByVal session As Session)
            xpoSession = If(session, XpoDefault.Session)
            If xpoSession.xpoLoading = 0 Then AfterConstruction()
        End Sub

        Public Sub New(ByVal session As Session, ByVal classInfo As XPClassInfo)
            Me.New(session)
        End Sub

        Public Overridable Sub AfterConstruction()
        End Sub

        ''' <summary>Runs first in Save; an exception stops the save.</summary>
        Protected Overridable Sub OnSaving()
        End Sub

        Friend Sub xpoOnSaving()
            OnSaving()
        End Sub

        ''' <summary>Assigns the field; returns whether the value changed. The name is not used.</summary>
        Protected Function SetPropertyValue(Of T)(ByVal propertyName As String, ByRef propertyValueHolder As T, ByVal newValue As T) As Boolean
            If Object.Equals(propertyValueHolder, newValue) Then Return False
            propertyValueHolder = newValue
            Return True
        End Function

        ''' <summary>The collection of the association property with this name; the same one on every call.</summary>
        Protected Function GetCollection(ByVal propertyName As String) As XPCollection
            Dim c As XPCollection = Nothing
            If Not xpoCollections.TryGetValue(propertyName, c) Then
                Dim a As XPAssociation = Nothing
                If Not XPClassInfo.Get(Me.GetType()).Associations.TryGetValue(propertyName, a) Then
                    Throw New ArgumentException(String.Format("{0} has no association property ""{1}"".", Me.GetType().Name, propertyName))
                End If
                c = New XPCollection(Me, a)
                xpoCollections(propertyName) = c
            End If
            Return c
        End Function

        Friend Function xpoGetCollection(ByVal propertyName As String) As XPCollection
            Return GetCollection(propertyName)
        End Function

        ''' <summary>Stores the object now, with new referenced objects and the association changes.</summary>
        Public Sub Save()
            xpoSession.SaveObject(Me)
        End Sub

        ''' <summary>Deletes the object now, with its aggregated objects and its many-to-many links.</summary>
        Public Sub Delete()
            xpoSession.DeleteObject(Me)
        End Sub
    End Class

    Public Class XPCustomObject
        Inherits XPBaseObject
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal session As Session)
            MyBase.New(session)
        End Sub
        Public Sub New(ByVal session As Session, ByVal classInfo As XPClassInfo)
            MyBase.New(session, classInfo)
        End Sub
    End Class

    ''' <summary>A persistent object with an integer key (column Oid), numbered on first save.</summary>
    Public Class XPObject
        Inherits XPCustomObject
        Friend xpoOid As Integer
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal session As Session)
            MyBase.New(session)
        End Sub
        Public Sub New(ByVal session As Session, ByVal classInfo As XPClassInfo)
            MyBase.New(session, classInfo)
        End Sub
    End Class

    ''' <summary>The objects of one association end of one owner, loaded from the store on first use.</summary>
    Public Class XPCollection
        Implements IEnumerable
        Private ReadOnly _owner As XPBaseObject
        Private ReadOnly _association As XPAssociation
        Private _items As List(Of Object)
        Private ReadOnly _added As New List(Of Object)
        Private ReadOnly _removed As New List(Of Object)

        Friend Sub New(ByVal owner As XPBaseObject, ByVal association As XPAssociation)
            _owner = owner
            _association = association
        End Sub

        Private Function Items() As List(Of Object)
            If _items Is Nothing Then
                _items = New List(Of Object)
                If Not _owner.xpoNew Then _items.AddRange(_owner.xpoSession.Associated(_association, _owner))
            End If
            Return _items
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return Items()(index)
            End Get
        End Property

        ''' <summary>Adds the object once; one-to-many sets its reference to the owner, many-to-many records a link.</summary>
        Public Function Add(ByVal newObject As Object) As Integer
            Dim i As Integer = Items().IndexOf(newObject)
            If i >= 0 Then Return i
            _items.Add(newObject)
            If _association.ManyToMany Then
                _removed.Remove(newObject)
                _added.Add(newObject)
                Dim other As XPCollection = Partner(newObject)
                If other IsNot Nothing AndAlso Not other._items.Contains(_owner) Then other._items.Add(_owner)
            Else
                _association.Partner.SetValue(newObject, _owner)
            End If
            Return _items.Count - 1
        End Function

        ''' <summary>Removes the object; one-to-many clears its reference, many-to-many drops the link on save.</summary>
        Public Sub Remove(ByVal theObject As Object)
            If Not Items().Remove(theObject) Then Return
            If _association.ManyToMany Then
                _added.Remove(theObject)
                _removed.Add(theObject)
                Dim other As XPCollection = Partner(theObject)
                If other IsNot Nothing Then other._items.Remove(_owner)
            ElseIf _association.Partner.GetValue(theObject) Is _owner Then
                _association.Partner.SetValue(theObject, Nothing)
                _removed.Add(theObject)
            End If
        End Sub

        ''' <summary>The element's loaded collection of owners (many-to-many), if any.</summary>
        Private Function Partner(ByVal element As Object) As XPCollection
            Dim other As XPCollection = Nothing
            DirectCast(element, XPBaseObject).xpoCollections.TryGetValue(_association.PartnerCollection, other)
            Return If(other IsNot Nothing AndAlso other._items IsNot Nothing, other, Nothing)
        End Function

        Friend ReadOnly Property Association As XPAssociation
            Get
                Return _association
            End Get
        End Property

        ''' <summary>Drops a deleted object from a loaded collection.</summary>
        Friend Sub Forget(ByVal element As Object)
            If _items IsNot Nothing Then _items.Remove(element)
        End Sub

        Friend Function Snapshot() As Object()
            Return Items().ToArray()
        End Function

        ''' <summary>Called after the owner is stored: saves the elements that need it and the link changes.</summary>
        Friend Sub SaveChanges()
            Dim session As Session = _owner.xpoSession
            If _association.ManyToMany Then
                For Each o As XPBaseObject In _added.ToArray()
                    If o.xpoNew Then o.Save()
                    session.Link(_association, _owner, o, True)
                Next
                For Each o As XPBaseObject In _removed.ToArray()
                    If Not o.xpoNew Then session.Link(_association, _owner, o, False)
                Next
                _added.Clear()
            Else
                If _items IsNot Nothing Then
                    For Each o As XPBaseObject In _items.ToArray()
                        If _association.Aggregated OrElse o.xpoNew Then o.Save()
                    Next
                End If
                For Each o As XPBaseObject In _removed.ToArray()
                    If Not o.xpoNew AndAlso Not o.xpoDeleted Then o.Save()
                Next
            End If
            _removed.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>Every stored object of a class (and its subclasses), loaded from the store on first use.</summary>
    Public Class XPCollection(Of T)
        Implements IEnumerable(Of T)
        Private ReadOnly _session As Session
        Private _items As List(Of T)

        Public Sub New(ByVal session As Session)
            _session = If(session, XpoDefault.Session)
        End Sub

        Private Function Items() As List(Of T)
            If _items Is Nothing Then _items = _session.Find(XPClassInfo.Get(GetType(T)), Nothing, Nothing, 0, False).Cast(Of T)().ToList()
            Return _items
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Items()(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Sort order for Session.GetObjects (ascending, in the order added).</summary>
    Public NotInheritable Class SortingCollection
        Friend ReadOnly Items As New List(Of SortProperty)
        Public Sub New()
        End Sub
        Public Sub Add(ByVal sortProperty As SortProperty)
            Items.Add(sortProperty)
        End Sub
    End Class

    Public NotInheritable Class SortProperty
        Friend ReadOnly PropertyName As String
        Public Sub New(ByVal propertyName As String, ByVal sortingDirection As DB.SortingDirection)
            Me.PropertyName = propertyName
        End Sub
    End Class

End Namespace

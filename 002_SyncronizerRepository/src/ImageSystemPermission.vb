' Persists one imaging-system permission entry. It is linked to a User and/or a Group through two
' association fields, and the code requires neither to be set. It holds a referenced ImageSystem
' and seven fixed index slots, each with a caption, a value and a visibility flag. Child
' ExtendedIndex and IndexValuePermission objects hang off it through aggregated one-to-many
' collections, so they are saved and deleted along with it. Every setter goes through
' SetPropertyValue, so the session tracks each change.
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering

Public Class ImageSystemPermission
    Inherits XPObject

    ''' <summary>
    ''' XPO persists public fields the same way as properties. This field is the single-object end
    ''' of the "UserPermissions" association, so User has to declare the collection end under the
    ''' same name.
    ''' </summary>
    <Association("UserPermissions")> _
    Public User As User
    ''' <summary>
    ''' This is the reference end of "GroupPermissions" and is paired by that name with a collection
    ''' declared in Group.
    ''' </summary>
    <Association("GroupPermissions", GetType(ImageSystemPermission))> _
    Public Group As Group


    Private _system As ImageSystem
    ''' <summary>
    ''' The caption, value and visible fields form seven parallel slots: slot N uses IndexNCaption,
    ''' IndexNValue and IndexNVisible. Nothing in this class ties a slot to a particular Index row.
    ''' </summary>
    Private _index1caption As String
    Private _index2caption As String
    Private _index3caption As String
    Private _index4caption As String
    Private _index5caption As String
    Private _index6caption As String
    Private _index7caption As String
    Private _index1value As String
    Private _index2value As String
    Private _index3value As String
    Private _index4value As String
    Private _index5value As String
    Private _index6value As String
    Private _index7value As String
    Private _index1visible As Boolean
    Private _index2visible As Boolean
    Private _index3visible As Boolean
    Private _index4visible As Boolean
    Private _index5visible As Boolean
    Private _index6visible As Boolean
    Private _index7visible As Boolean


    ''' <summary>
    ''' XPO uses this session constructor both for new objects and when it loads rows, so it carries
    ''' no initialization.
    ''' </summary>
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)

    End Sub

    Public Property System() As ImageSystem
        Get
            Return _system
        End Get
        Set(ByVal value As ImageSystem)
            ' The string passed to SetPropertyValue must match the property name exactly, because
            ' the change notification is keyed to that name.
            SetPropertyValue("System", _system, value)
        End Set
    End Property
    Public Property Index1Caption() As String
        Get
            Return _index1caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index1Caption", _index1caption, value)
        End Set
    End Property
    Public Property Index2Caption() As String
        Get
            Return _index2caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index2Caption", _index2caption, value)
        End Set
    End Property
    Public Property Index3Caption() As String
        Get
            Return _index3caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index3Caption", _index3caption, value)
        End Set
    End Property
    Public Property Index4Caption() As String
        Get
            Return _index4caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index4Caption", _index4caption, value)
        End Set
    End Property
    Public Property Index5Caption() As String
        Get
            Return _index5caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index5Caption", _index5caption, value)
        End Set
    End Property
    Public Property Index6Caption() As String
        Get
            Return _index6caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index6Caption", _index6caption, value)
        End Set
    End Property
    Public Property Index7Caption() As String
        Get
            Return _index7caption
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index7Caption", _index7caption, value)
        End Set
    End Property
    Public Property Index1Value() As String
        Get
            Return _index1value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index1Value", _index1value, value)
        End Set
    End Property
    Public Property Index2Value() As String
        Get
            Return _index2value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index2Value", _index2value, value)
        End Set
    End Property
    Public Property Index3Value() As String
        Get
            Return _index3value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index3Value", _index3value, value)
        End Set
    End Property
    Public Property Index4Value() As String
        Get
            Return _index4value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index4Value", _index4value, value)
        End Set
    End Property
    Public Property Index5Value() As String
        Get
            Return _index5value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index5Value", _index5value, value)
        End Set
    End Property
    Public Property Index6Value() As String
        Get
            Return _index6value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index6Value", _index6value, value)
        End Set
    End Property
    Public Property Index7Value() As String
        Get
            Return _index7value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Index7Value", _index7value, value)
        End Set
    End Property
    Public Property Index1Visible() As Boolean
        Get
            Return _index1visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index1Visible", _index1visible, value)
        End Set
    End Property
    Public Property Index2Visible() As Boolean
        Get
            Return _index2visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index2Visible", _index2visible, value)
        End Set
    End Property
    Public Property Index3Visible() As Boolean
        Get
            Return _index3visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index3Visible", _index3visible, value)
        End Set
    End Property
    Public Property Index4Visible() As Boolean
        Get
            Return _index4visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index4Visible", _index4visible, value)
        End Set
    End Property
    Public Property Index5Visible() As Boolean
        Get
            Return _index5visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index5Visible", _index5visible, value)
        End Set
    End Property
    Public Property Index6Visible() As Boolean
        Get
            Return _index6visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index6Visible", _index6visible, value)
        End Set
    End Property
    Public Property Index7Visible() As Boolean
        Get
            Return _index7visible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Index7Visible", _index7visible, value)
        End Set
    End Property

    ''' <summary>
    ''' Aggregated makes each ExtendedIndex child part of this object, so saving or deleting the
    ''' permission saves or deletes its children too. The name "ExtendedIndexes" has to match a
    ''' reference property declared in ExtendedIndex.
    ''' </summary>
    <Aggregated, Association("ExtendedIndexes", GetType(ExtendedIndex))> _
    Public ReadOnly Property ExtendedIndexes() As XPCollection
        Get

            ' GetCollection takes this property's name; the association name is read from the
            ' attribute above.
            Return GetCollection("ExtendedIndexes")

        End Get
    End Property

    ''' <summary>
    ''' This is the collection end of "IndexValuePermission" and pairs with the
    ''' ImageSystemPermission field of IndexValuePermission. Because it is aggregated, those value
    ''' permissions are deleted with this entry.
    ''' </summary>
    <Aggregated, Association("IndexValuePermission", GetType(IndexValuePermission))> _
    Public ReadOnly Property IndexValuePermission() As XPCollection
        Get

            ' Here the property name and the association name are the same. In PermissionPayload
            ' the same property name maps to "PayloadIndexValuePermission" instead.
            Return GetCollection("IndexValuePermission")

        End Get
    End Property

End Class

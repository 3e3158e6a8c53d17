' Persists a payload record with the same shape as ImageSystemPermission, plus an IsGroup flag.
' That shape is a referenced ImageSystem, seven index slots each with caption, value and
' visibility, and aggregated ExtendedIndex and IndexValuePermission children. The class derives
' from PayloadBase rather than ImageSystemPermission, so the fields are declared again and stored
' in a separate table. Its child collections use their own association names, so a child can point
' at a payload independently of a permission entry. All setters go through SetPropertyValue.
Imports DevExpress.Xpo

''' <summary>
''' This class represents the payload to be send to the services for triggering the permission request
''' </summary>
Public Class PermissionPayload
    Inherits PayloadBase

    ''' <summary>
    ''' This is the only constructor offered, so every payload is created in an explicitly supplied
    ''' session.
    ''' </summary>
    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub

#Region "ImageSystemPermission properties"
    ''' <summary>
    ''' IsGroup starts as False for a new payload; a loaded payload takes its stored value.
    ''' </summary>
    Private _isgroup As Boolean = False
    ''' <summary>
    ''' These fields match ImageSystemPermission one for one. Any code copying between the two has
    ''' to carry each of the seven caption, value and visibility triplets.
    ''' </summary>
    Private _system As ImageSystem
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

    Public Property IsGroup() As Boolean
        Get
            Return Me._isgroup
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("IsGroup", _isgroup, value)
        End Set
    End Property

    ''' <summary>
    ''' This holds a reference to an ImageSystem object, not a name. IndexValuePermission.System, by
    ''' contrast, is a plain string.
    ''' </summary>
    Public Property System() As ImageSystem
        Get
            Return _system
        End Get
        Set(ByVal value As ImageSystem)
            SetPropertyValue("System", _system, value)
        End Set
    End Property
    ''' <summary>
    ''' The slots are numbered 1 to 7 with no collection behind them. Adding an eighth slot means
    ''' new fields and properties here, and in ImageSystemPermission to keep the two matching.
    ''' </summary>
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
    ''' Aggregated children are saved and deleted together with the payload. The association name
    ''' "PayloadExtendedIndexes" differs from the "ExtendedIndexes" used in ImageSystemPermission,
    ''' so ExtendedIndex needs a separate reference property for each owner.
    ''' </summary>
    <Aggregated, Association("PayloadExtendedIndexes", GetType(ExtendedIndex))> _
    Public ReadOnly Property ExtendedIndexes() As XPCollection
        Get

            ' GetCollection uses the property name, which is the same as in ImageSystemPermission
            ' even though the association name differs.
            Return GetCollection("ExtendedIndexes")

        End Get
    End Property

    ''' <summary>
    ''' This pairs with the ImageSystemPermissionPayload field of IndexValuePermission. A child set
    ''' through that field appears here, not in any ImageSystemPermission collection.
    ''' </summary>
    <Aggregated, Association("PayloadIndexValuePermission", GetType(IndexValuePermission))> _
    Public ReadOnly Property IndexValuePermission() As XPCollection
        Get

            Return GetCollection("IndexValuePermission")

        End Get
    End Property
#End Region


End Class

' Two persistent XPO classes for extended indexes. ExtendedIndex describes one numbered index of a
' system, with caption, description, value and visibility, and can be linked both to a
' PermissionPayload and to an ImageSystemPermission through two named associations.
' ExtendedIndexValue stores only a system, an index number and a value and has no associations, so
' it relates to other rows only through matching field values.
Imports System
Public Class ExtendedIndex
    Inherits DevExpress.Xpo.XPObject
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub
    ''' <summary>
    ''' Public fields rather than properties: XPO persists them as the reference ends of the
    ''' PayloadExtendedIndexes and ExtendedIndexes associations, whose collection ends must use the
    ''' same names. Assigning them skips SetPropertyValue, so no property-change notification is
    ''' raised.
    ''' </summary>
    <DevExpress.Xpo.Association("PayloadExtendedIndexes")> _
    Public Payload As PermissionPayload


    <DevExpress.Xpo.Association("ExtendedIndexes")> Public ImageSystemPermission As ImageSystemPermission


    Private _system As String
    ''' <summary>
    ''' Inside this class the name System resolves to this property before the namespace, so
    ''' framework types need the Global.System prefix here.
    ''' </summary>
    Public Property System() As String
        Get
            Return _system
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("System", _system, value)
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so a new row starts at index 0.
    ''' </summary>
    Private _index As Integer
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            SetPropertyValue("Index", _index, value)
        End Set
    End Property
    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("Description", _description, value)
        End Set
    End Property
    Private _indexcaption As String
    Public Property IndexCaption() As String
        Get
            Return _indexcaption
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("IndexCaption", _indexcaption, value)
        End Set
    End Property
    Private _indexvalue As String
    Public Property IndexValue() As String
        Get
            Return _indexvalue
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("IndexValue", _indexvalue, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads False until set.
    ''' </summary>
    Private _indexvisible As Boolean
    Public Property IndexVisible() As Boolean
        Get
            Return _indexvisible
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("IndexVisible", _indexvisible, value)
        End Set
    End Property
End Class

''' <summary>
''' Free-standing value row: nothing here ties it to an ExtendedIndex or enforces a single value per
''' System and Index pair, so duplicates are stored as separate rows.
''' </summary>
Public Class ExtendedIndexValue
    Inherits DevExpress.Xpo.XPObject
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub
    Private _system As String
    Public Property System() As String
        Get
            Return _system
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("System", _system, value)
        End Set
    End Property
    Private _index As Integer
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            SetPropertyValue("Index", _index, value)
        End Set
    End Property
    Private _value As String
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("Value", _value, value)
        End Set
    End Property
End Class

' Persists one enabled or disabled value for a numbered index of a system. It attaches to an
' ImageSystemPermission, a PermissionPayload, or both, through two separate associations. Every
' setter uses SetPropertyValue, so the session tracks each change.
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering

Public Class IndexValuePermission
    Inherits XPObject

    ''' <summary>
    ''' This reference end matches the aggregated IndexValuePermission collection of
    ''' ImageSystemPermission, so deleting that owner also deletes this object.
    ''' </summary>
    <Association("IndexValuePermission")> _
    Public ImageSystemPermission As ImageSystemPermission
    ''' <summary>
    ''' This reference end serves PermissionPayload's aggregated collection. It uses its own
    ''' association name, so the two owners stay independent of each other.
    ''' </summary>
    <Association("PayloadIndexValuePermission")> _
    Public ImageSystemPermissionPayload As PermissionPayload


    Private _system As String
    Private _index As Integer
    Private _value As String
    Private _enabled As Boolean


    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub

     
    Public Property System() As String
        Get
            Return _system
        End Get
        Set(ByVal value As String)
            SetPropertyValue("System", _system, value)

        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            SetPropertyValue("Index", _index, value)

        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Value", _value, value)
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Enabled", _enabled, value)
        End Set
    End Property


End Class

''' <summary>
''' Persistent XPO lookup row for an image system, with a string ID, a description and an Active
''' flag, each set through SetPropertyValue so the session tracks changes;
''' DocumentRetentionRule.RuleImageSystem points at rows of this type, and only a session
''' constructor exists.
''' </summary>
Public Class ImageSystem
    Inherits DevExpress.Xpo.XPObject
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub
    Private _id As String
    Public Property ID() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("ID", _id, value)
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
    Private _active As Boolean
    Public Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("Active", _active, value)
        End Set
    End Property

End Class

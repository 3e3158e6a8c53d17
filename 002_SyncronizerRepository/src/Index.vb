Imports System.Linq
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering
Imports System

''' <summary>
''' Lookup of index descriptions per system and index number. No unique index is declared, so the
''' same System and Index pair can be stored more than once.
''' </summary>
Public Class Index
    Inherits XPObject
    ' Index represents the image folder index names 
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
        ' This constructor is used when an object is loaded from a persistent storage.
        ' Do not place any code here.
    End Sub

    Private _system As String
    Private _index As Integer
    Private _description As String


    Public Property System() As String
        Get
            Return _system
        End Get
        Set(ByVal value As String)
            SetPropertyValue("System", _system, value)
        End Set
    End Property
    ''' <summary>
    ''' Index is a plain integer. No range is enforced here, so any value can be stored.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            SetPropertyValue("Index", _index, value)
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Description", _description, value)
        End Set
    End Property

     
End Class

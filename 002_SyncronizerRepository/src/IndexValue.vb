Imports System.Linq
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering
Imports System

''' <summary>
''' Lookup of allowed values per system and index number. Many rows may share one System and Index
''' pair, one row per value.
''' </summary>
Public Class IndexValue
    Inherits XPObject
    ' IndexValue represents the lookups of values for the index objects
    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
        ' This constructor is used when an object is loaded from a persistent storage.
        ' Do not place any code here.
    End Sub

    Private _system As String
    Private _index As Integer
    Private _value As String


    Public Property System() As String
        Get
            Return _system
        End Get
        Set(ByVal value As String)
            SetPropertyValue("System", _system, value)
        End Set
    End Property
    ''' <summary>
    ''' Index is a plain integer with no range check, matched together with System to find the
    ''' values of one index.
    ''' </summary>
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


End Class

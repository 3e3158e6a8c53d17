' Persists an organizational unit as a set of string columns: relative ID, ADCN, ID, GUID,
' description, creation time and OU. Every public setter goes through SetPropertyValue. The
' creation time is kept as text, so no date parsing or time-zone handling happens here.
Imports System.Linq
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering
Imports System

Public Class OrganizationalUnit
    Inherits XPObject

    Public Sub New(ByVal session As Session)
        MyBase.New(session)
        ' This constructor is used when an object is loaded from a persistent storage.
        ' Do not place any code here.
    End Sub
    Private _ADRelativeID As String
    Private _ADCN As String
    Private _ID As String
    Private _guid As String
    ''' <summary>
    ''' _OID is read only by the private OrganizationalUnitOID property. It is separate from the
    ''' integer Oid key that XPObject supplies.
    ''' </summary>
    Private _OID As String
    Private _description As String
    Private _whenCreated As String
    Private _oU As String

    ''' <summary>
    ''' Size(SizeAttribute.Unlimited) maps to an unlimited-length column. Properties without it, such as ID, get
    ''' XPO's default string length of 100.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADRelativeID() As String
        Get
            Return _ADRelativeID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADRelativeID", _ADRelativeID, value)
            _ADRelativeID = value
        End Set
    End Property


    <Size(SizeAttribute.Unlimited)> _
    Public Property ADCN() As String
        Get
            Return _ADCN
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADCN", _ADCN, value)

        End Set
    End Property


    ''' <summary>
    ''' ID is the only string column in this class without Size(Unlimited).
    ''' </summary>
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ID", _ID, value)

        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property Guid() As String
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Guid", _guid, value)
            _guid = value
        End Set
    End Property


    ''' <summary>
    ''' This property is private and read-only, so XPO does not persist it and code outside the
    ''' class cannot reach it.
    ''' </summary>
    Private ReadOnly Property OrganizationalUnitOID() As String
        Get

            Return _OID

        End Get
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Description", _description, value)
        End Set
    End Property


    ''' <summary>
    ''' The value is kept as a string, so sorting or filtering on it compares text, not times.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property WhenCreated() As String
        Get
            Return _whenCreated
        End Get
        Set(ByVal value As String)
            SetPropertyValue("WhenCreated", _whenCreated, value)
        End Set
    End Property

    ''' <summary>
    ''' OU is stored alongside ADCN and ADRelativeID, and the class does not derive any one of them
    ''' from another.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property OU() As String
        Get
            Return _oU
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OU", _oU, value)

        End Set
    End Property

End Class

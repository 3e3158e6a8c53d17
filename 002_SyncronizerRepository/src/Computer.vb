' Persists one computer record through DevExpress XPO, keeping its identifiers, naming, domain,
' country code and creation data as text columns, keyed by the integer Oid that XPObject supplies.
' Each setter goes through SetPropertyValue, which stores the new value in the backing field and
' raises XPO's change notification so the owning Session can track the object before it is saved.
Imports DevExpress.Xpo

Public Class Computer
    Inherits XPObject

    ''' <summary>
    ''' XPO calls this Session-taking constructor when it loads rows, and new computers must be
    ''' created against the session that will save them.
    ''' </summary>
    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub
#Region "Attributes"
    Private _ADRelativeID As String
    ''' <summary>
    ''' Size(Unlimited) lifts XPO's default string length, so the column maps to the provider's
    ''' unbounded text type instead of a fixed-width one.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADRelativeID() As String
        Get
            Return _ADRelativeID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADRelativeID", _ADRelativeID, value)
            ' Writes the backing field again after SetPropertyValue has stored it by reference;
            ' ADRelativeID and Guid are the only Computer setters that do this.
            _ADRelativeID = value
        End Set
    End Property
    Private _ADCN As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADCN As String
        Get
            Return _ADCN
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADCN", _ADCN, value)
        End Set
    End Property
    Private _Domain As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Domain As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Domain", _Domain, value)
        End Set
    End Property
    Private _ID As String
    ''' <summary>
    ''' Without a Size attribute, this column keeps XPO's default string length of 100 characters,
    ''' unlike the unlimited columns around it, so longer IDs exceed the column.
    ''' </summary>
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ID", _ID, value)
        End Set
    End Property
    Private _guid As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Guid As String
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Guid", _guid, value)
            _guid = value
        End Set
    End Property
    Private _OID As String
    Private ReadOnly Property ComputerOID As String
        Get
            Return _OID
        End Get
    End Property
    Private _displayName As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            SetPropertyValue("DisplayName", _displayName, value)
        End Set
    End Property
    Private _whenCreated As String
    ''' <summary>
    ''' The creation time is kept as a string, so database sorting and filtering on it compare text,
    ''' not dates.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property WhenCreated As String
        Get
            Return _whenCreated
        End Get
        Set(ByVal value As String)
            SetPropertyValue("WhenCreated", _whenCreated, value)
        End Set
    End Property

    Private _countryCode As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property CountryCode As String
        Get
            Return _countryCode
        End Get
        Set(ByVal value As String)
            SetPropertyValue("CountryCode", _countryCode, value)
        End Set
    End Property

#End Region 'Attributes
End Class

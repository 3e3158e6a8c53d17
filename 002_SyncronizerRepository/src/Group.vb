' Persistent XPO record of a security group. It holds per-system state for Windows, iSeries and
' imaging: a membership flag, a sync-password flag and a last-updated timestamp for each. It also
' holds directory attributes such as ADCN, ADRelativeID, Domain, DisplayName, X500,
' LegacyExchangeDN and ProxyAddress. Three associations link the group to collections of User,
' Contact and ImageSystemPermission objects, and the image delivery choice comes from a nested
' enum.
Imports DevExpress.Xpo
Imports System

Public Class Group
    Inherits XPObject


    ''' <summary>
    ''' Only a session constructor is declared, so unlike the retention classes a Group is always
    ''' created inside an explicit Session.
    ''' </summary>
    Public Sub New(ByVal session As Session)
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

    Dim _ADCN As String
    ''' <summary>
    ''' Size(SizeAttribute.Unlimited) maps to an unlimited-length text column. String properties without Size get XPO's
    ''' default width of 100 characters.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> Public Property ADCN() As String
        Get
            Return _ADCN
        End Get
        Set(ByVal value As String)
            _ADCN = value
        End Set
    End Property

    ''' <summary>
    ''' WindowsSecurityGroup and Windows are separate flags; setting one does not change the other.
    ''' </summary>
    Private _WindowsSecurityGroup As Boolean
    Public Property WindowsSecurityGroup() As Boolean
        Get
            Return _WindowsSecurityGroup
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("WindowsSecurityGroup", _WindowsSecurityGroup, value)
        End Set
    End Property


    Private _Windows As Boolean
    Public Property Windows() As Boolean
        Get
            Return _Windows
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("Windows", _Windows, value)
        End Set
    End Property



    ''' <summary>
    ''' Members start at 1, so a group whose ImageDelivery was never assigned holds 0, which matches
    ''' neither PDF nor Spooler; a Select Case over it falls through to Case Else.
    ''' </summary>
    Public Enum ImageDeliveryTypes
        PDF = 1
        Spooler = 2
    End Enum
    Dim _ImageDelivery As Group.ImageDeliveryTypes
    Public Property ImageDelivery() As Group.ImageDeliveryTypes
        Get
            Return _ImageDelivery
        End Get
        Set(ByVal value As Group.ImageDeliveryTypes)
            _ImageDelivery = value
        End Set
    End Property


    Dim _ADRelativeID As String
    <Size(SizeAttribute.Unlimited)> Public Property ADRelativeID() As String
        Get
            Return _ADRelativeID
        End Get
        Set(ByVal value As String)
            _ADRelativeID = value
        End Set
    End Property

    Dim _description As String
    <Size(SizeAttribute.Unlimited)> Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    ''' <summary>
    ''' Each external system gets the same trio: a Boolean flag, a SyncPassword flag and an Updated
    ''' timestamp that stays DateTime.MinValue until assigned.
    ''' </summary>
    Public Property iSeries() As Boolean
        Get
            Return _iSeries
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("iSeries", _iSeries, value)
        End Set
    End Property
    Private _iSeries As Boolean

    Public Property iSeriesSyncPassword() As Boolean
        Get
            Return _iSeriesSyncPassword
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("iSeriesSyncPassword", _iSeriesSyncPassword, value)
        End Set
    End Property
    Private _iSeriesSyncPassword As Boolean

    Public Property iSeriesUpdated() As System.DateTime
        Get
            Return _iseriesupdated
        End Get
        Set(ByVal value As System.DateTime)
            SetPropertyValue(Of System.DateTime)("iSeriesUpdated", _iseriesupdated, value)
        End Set
    End Property
    Private _iseriesupdated As System.DateTime

    Public Property Imaging() As Boolean
        Get
            Return _imaging
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("Imaging", _imaging, value)
        End Set
    End Property
    Private _imaging As Boolean


    Public Property ImagingSyncPassword() As Boolean
        Get
            Return _imagingSyncPassword
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue(Of Boolean)("ImagingSyncPassword", _imagingSyncPassword, value)
        End Set
    End Property
    Private _imagingSyncPassword As Boolean

    Public Property ImagingUpdated() As System.DateTime
        Get
            Return _imagingupdated
        End Get
        Set(ByVal value As System.DateTime)
            SetPropertyValue(Of System.DateTime)("ImagingUpdated", _imagingupdated, value)
        End Set
    End Property
    Private _imagingupdated As System.DateTime

    ''' <summary>
    ''' An unlimited string rather than System.Guid, so the stored text is neither parsed nor
    ''' checked for format.
    ''' </summary>
    Private _guid As String
    <Size(SizeAttribute.Unlimited)> Public Property Guid() As String
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("Guid", _guid, value)
            _guid = value
        End Set
    End Property

    'Active Directory Sync
    Public Property WindowsUpdated() As System.DateTime
        Get
            Return _windowsupdated
        End Get
        Set(ByVal value As System.DateTime)
            SetPropertyValue(Of System.DateTime)("WindowsUpdated", _windowsupdated, value)
        End Set
    End Property
    Private _windowsupdated As System.DateTime

    ''' <summary>
    ''' Domain and the directory strings that follow are single unlimited strings with no
    ''' initializer, so each is Nothing until set.
    ''' </summary>
    Private _Domain As String
    <Size(SizeAttribute.Unlimited)> Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("Domain", _Domain, value)
        End Set
    End Property

    'Active Directory Synchronization Properties
    Private _displayName As String
    <Size(SizeAttribute.Unlimited)> Public Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("DisplayName", _displayName, value)
        End Set
    End Property

    Private _x500 As String
    <Size(SizeAttribute.Unlimited)> Public Property X500() As String
        Get
            Return _x500
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("X500", _x500, value)
        End Set
    End Property

    Private _legacyExchangeDN As String
    <Size(SizeAttribute.Unlimited)> Public Property LegacyExchangeDN() As String 'X500 Address
        Get
            Return _legacyExchangeDN
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("LegacyExchangeDN", _legacyExchangeDN, value)
        End Set
    End Property

    Private _proxyAddress As String
    <Size(SizeAttribute.Unlimited)> Public Property ProxyAddress() As String
        Get
            Return _proxyAddress
        End Get
        Set(ByVal value As String)
            SetPropertyValue(Of String)("ProxyAddress", _proxyAddress, value)
        End Set
    End Property


    ''' <summary>
    ''' GetCollection is passed the property name, not the association name, so renaming the
    ''' property means changing this string too. The association name must match the one declared on
    ''' User.
    ''' </summary>
    <Association("GroupUsers", GetType(User))> _
    Public ReadOnly Property Users() As XPCollection
        Get
            Return GetCollection("Users")
        End Get
    End Property
    <Association("GroupContacts", GetType(Contact))> _
    Public ReadOnly Property Contacts() As XPCollection
        Get
            Return GetCollection("Contacts")
        End Get
    End Property

    'ImageSystemPermissions
    <Association("GroupPermissions", GetType(ImageSystemPermission))> _
    Public ReadOnly Property Permissions() As XPCollection
        Get
            ' The returned collection is live: adding or removing items changes the association,
            ' and the change is persisted when the session commits.
            Return GetCollection("Permissions")
        End Get
    End Property



End Class

' Persists one contact record through DevExpress XPO. Its columns cover identity fields
' (ADRelativeID, Guid, ID, ADCN, Domain) plus name, phone, address, organization and mail-routing
' attributes. All of them are text except the Windows flag and its WindowsUpdated timestamp. Every
' setter routes through SetPropertyValue, which writes the backing field and raises XPO's change
' notification against the owning Session. Group membership is not a column: it comes through the
' GroupContacts association and is read through the Groups collection.
Imports DevExpress.Xpo

Public Class Contact
    Inherits XPObject

    ''' <summary>
    ''' XPO calls this Session-taking constructor when it loads rows, and new contacts must be
    ''' created against the session that will save them.
    ''' </summary>
    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub
#Region "Attributes"
    Private _ADRelativeID As String
    ''' <summary>
    ''' Unlimited size maps the column to the provider's unbounded text type; every string property
    ''' in this class carries it except ID.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADRelativeID() As String
        Get
            Return _ADRelativeID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADRelativeID", _ADRelativeID, value)
            _ADRelativeID = value ' 修复set时舍位带来的该属性丢失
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
    ''' Without a Size attribute, this column keeps XPO's default 100-character string length, so
    ''' longer IDs exceed it.
    ''' </summary>
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ID", _ID, value)
        End Set
    End Property
    ''' <summary>
    ''' A plain Boolean, so a contact whose flag was never assigned persists False.
    ''' </summary>
    Private _windows As Boolean
    Public Property Windows As Boolean
        Get
            Return _windows
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Windows", _windows, value)
        End Set
    End Property
    ''' <summary>
    ''' A never-assigned value is DateTime.MinValue, the structure default, not Nothing, so code
    ''' reading it sees MinValue for a contact that was never stamped.
    ''' </summary>
    Private _windowsupdated As DateTime
    Public Property WindowsUpdated As DateTime
        Get
            Return _windowsupdated
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("WindowsUpdated", _windowsupdated, value)
        End Set
    End Property
    Private _country As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Country As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Country", _country, value)
        End Set
    End Property
    Private _company As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Company As String
        Get
            Return _company
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Company", _company, value)
        End Set
    End Property
    Private _department As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Department As String
        Get
            Return _department
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Department", _department, value)
        End Set
    End Property
    Private _description As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Description", _description, value)
        End Set
    End Property
    Private _facsimilietelephonenumber As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property FacsimilieTelephoneNumber As String
        Get
            Return _facsimilietelephonenumber
        End Get
        Set(ByVal value As String)
            SetPropertyValue("FacsimilieTelephoneNumber", _facsimilietelephonenumber, value)
        End Set
    End Property
    ''' <summary>
    ''' Like its primary counterpart, this holds one string rather than a list, so several numbers
    ''' can only be kept here joined into that string.
    ''' </summary>
    Private _otherfacsimilietelephonenumber As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherFacsimilieTelephoneNumber As String
        Get
            Return _otherfacsimilietelephonenumber
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherFacsimilieTelephoneNumber", _otherfacsimilietelephonenumber, value)
        End Set
    End Property
    Private _givenname As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property givenName As String
        Get
            Return _givenname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("GivenName", _givenname, value)
        End Set
    End Property
    Private _surname As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property surname As String
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Surname", _surname, value)
        End Set
    End Property
    Private _telephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property telephone As String
        Get
            Return _telephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("telephone", _telephone, value)
        End Set
    End Property
    Private _othertelephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property othertelephone As String
        Get
            Return _othertelephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("othertelephone", _othertelephone, value)
        End Set
    End Property
    Private _homephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property homePhone As String
        Get
            Return _homephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("HomePhone", _homephone, value)
        End Set
    End Property
    Private _otherhomephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherhomePhone As String
        Get
            Return _otherhomephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherHomePhone", _otherhomephone, value)
        End Set
    End Property
    Private _ipphone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ipPhone As String
        Get
            Return _ipphone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("IPPhone", _ipphone, value)
        End Set
    End Property
    Private _otheripphone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otheripPhone As String
        Get
            Return _otheripphone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtheripPhone", _otheripphone, value)
        End Set
    End Property
    Private _info As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property info As String
        Get
            Return _info
        End Get
        Set(ByVal value As String)
            SetPropertyValue("info", _info, value)
        End Set
    End Property
    Private _city As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property city As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            SetPropertyValue("City", _city, value)
        End Set
    End Property
    Private _manager As String
    ''' <summary>
    ''' The manager is plain text, not a reference to another Contact, so XPO enforces no link or
    ''' referential check on it.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property manager As String
        Get
            Return _manager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Manager", _manager, value)
        End Set
    End Property
    Private _mobile As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property mobile As String
        Get
            Return _mobile
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Mobile", _mobile, value)
        End Set
    End Property
    Private _othermobile As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property othermobile As String
        Get
            Return _othermobile
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherMobile", _othermobile, value)
        End Set
    End Property
    Private _pager As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property pager As String
        Get
            Return _pager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Pager", _pager, value)
        End Set
    End Property
    Private _otherpager As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherPager As String
        Get
            Return _otherpager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherPager", _otherpager, value)
        End Set
    End Property
    Private _physicaldeliveryofficename As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property physicalDeliveryOfficeName As String
        Get
            Return _physicaldeliveryofficename
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PhysicalDeliveryOfficeName", _physicaldeliveryofficename, value)
        End Set
    End Property
    Private _postalcode As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property postalCode As String
        Get
            Return _postalcode
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PostalCode", _postalcode, value)
        End Set
    End Property
    Private _postofficebox As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property postOfficeBox As String
        Get
            Return _postofficebox
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PostOfficeBox", _postofficebox, value)
        End Set
    End Property
    Private _state As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property state As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            SetPropertyValue("State", _state, value)
        End Set
    End Property
    Private _streetaddress As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property streetAddress As String
        Get
            Return _streetaddress
        End Get
        Set(ByVal value As String)
            SetPropertyValue("StreetAddress", _streetaddress, value)
        End Set
    End Property
    Private _title As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Title", _title, value)
        End Set
    End Property
    Private _url As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property url As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            SetPropertyValue("URL", _url, value)
        End Set
    End Property
    Private _wwwhomepage As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property wwwHomepage As String
        Get
            Return _wwwhomepage
        End Get
        Set(ByVal value As String)
            SetPropertyValue("WWWHomepage", _wwwhomepage, value)
        End Set
    End Property
    Private _initials As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property initials As String
        Get
            Return _initials
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Initials", _initials, value)
        End Set
    End Property
    Private _mail As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property mail As String
        Get
            Return _mail
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Mail", _mail, value)
        End Set
    End Property
    Private _userPrincipalName As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property userPrincipalName As String
        Get
            Return _userPrincipalName
        End Get
        Set(ByVal value As String)
            SetPropertyValue("UserPrincipalName", _userPrincipalName, value)
        End Set
    End Property
    ''' <summary>
    ''' Expiry is kept as text in whatever form the caller supplies, so queries on it compare
    ''' strings, not dates or numbers.
    ''' </summary>
    Private _accountExpires As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property accountExpires As String
        Get
            Return _accountExpires
        End Get
        Set(ByVal value As String)
            SetPropertyValue("AccountExpires", _accountExpires, value)
        End Set
    End Property
    Private _guid As String
    ''' <summary>
    ''' Kept as a String, not System.Guid, so lookups must match the exact text form (case, braces,
    ''' hyphens) that was written.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property Guid As String
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Guid", _guid, value)
            _guid = value ' 修复set时舍位带来的该属性丢失
        End Set
    End Property
    Private _OID As String
    Private ReadOnly Property ContactOID As String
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
    Private _x500 As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property X500 As String
        Get
            Return _x500
        End Get
        Set(ByVal value As String)
            SetPropertyValue("X500", _x500, value)
        End Set
    End Property
    Private _legacyExchangeDN As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property LegacyExchangeDN As String
        Get
            Return _legacyExchangeDN
        End Get
        Set(ByVal value As String)
            SetPropertyValue("LegacyExchangeDN", _legacyExchangeDN, value)
        End Set
    End Property
    ''' <summary>
    ''' A single string column: several proxy addresses can only be stored here combined into one
    ''' value.
    ''' </summary>
    Private _proxyAddress As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ProxyAddress As String
        Get
            Return _proxyAddress
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ProxyAddress", _proxyAddress, value)
        End Set
    End Property

    ''' <summary>
    ''' XPO pairs this end with the member of Group that carries the same association name.
    ''' GetCollection loads the linked Group objects from the session. With no setter, links change
    ''' through Add and Remove on the returned collection and are written when the session saves.
    ''' </summary>
    <Association("GroupContacts", GetType(Group))> _
    Public ReadOnly Property Groups() As XPCollection
        Get
            Return GetCollection("Groups")
        End Get
    End Property
#End Region 'Attributes

End Class

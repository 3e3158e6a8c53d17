Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering

#Region "Core Objects"

''' <summary>
''' Keeps User Information. This is the root object from which other objects are related to by means of UserID
''' </summary>
''' <remarks>
''' The user broker is monitoring only changes in this object to react on user editing.
''' </remarks>
Public Class User
    Inherits XPObject
    ''' <summary>
    ''' XPO calls this constructor both for new objects and for rows it loads from the database, so
    ''' it must stay.
    ''' </summary>
    Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub
    ''' <summary>
    ''' The parameterless form attaches the object to XPO's default session, so it works only after
    ''' XpoDefault.Session has been set up.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Delivery choices are numbered from 1 and stored as their integer value, so the 0 a new User
    ''' starts with matches no member until ImageDelivery is assigned.
    ''' </summary>
    Public Enum ImageDeliveryTypes
        PDF = 1
        Spooler = 2
        EPN = 3
    End Enum
    Private _ImageDelivery As ImageDeliveryTypes
    Public Property ImageDelivery() As ImageDeliveryTypes
        Get
            Return _ImageDelivery
        End Get
        Set(ByVal value As ImageDeliveryTypes)
            ' SetPropertyValue compares the old and new values, writes the field through the ByRef
            ' argument and raises the change notification that marks the object modified; the
            ' string names the property for XPO.
            SetPropertyValue("ImageDelivery", _ImageDelivery, value)
        End Set
    End Property
    Private _ADRelativeID As String
    ''' <summary>
    ''' Unlimited size maps the column to an unbounded text type; without it, XPO caps string
    ''' columns at its default of 100 characters.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADRelativeID() As [String]
        Get
            Return _ADRelativeID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADRelativeID", _ADRelativeID, value)
            _ADRelativeID = value
        End Set
    End Property
    Private _ADCN As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADCN() As [String]
        Get
            Return _ADCN
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADCN", _ADCN, value)
        End Set
    End Property
    Private _Domain As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Domain() As [String]
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Domain", _Domain, value)
        End Set
    End Property
    Private _ID As String
    ''' <summary>
    ''' ID has no Size attribute, so it keeps XPO's default string length of 100 characters, and
    ''' longer values will not fit the column.
    ''' </summary>
    Public Property ID() As [String]
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ID", _ID, value)
        End Set
    End Property
    Private _password As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Password() As [String]
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Password", _password, value)
        End Set
    End Property
    '' Added on 20110615
    Private _manualpassword As String
    ''' <summary>
    ''' ManualPassword has its own column beside Password, and this class sets no rule linking the
    ''' two values.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ManualPassword() As [String]
        Get
            Return _manualpassword
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ManualPassword", _manualpassword, value)
        End Set
    End Property
    '''''''''''''''''''''''''''''''''''''''''''''''
    Private _windows As Boolean
    ''' <summary>
    ''' Windows, iSeries and Imaging each pair with an Updated timestamp. Nothing in this class
    ''' changes the timestamp when a flag changes, so callers must set both.
    ''' </summary>
    Public Property Windows() As [Boolean]
        Get
            Return _windows
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Windows", _windows, value)
        End Set
    End Property
    ''' <summary>
    ''' DateTime is a value type, so an unset timestamp reads as DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Private _windowsupdated As DateTime
    Public Property WindowsUpdated() As DateTime
        Get
            Return _windowsupdated
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("WindowsUpdated", _windowsupdated, value)
        End Set
    End Property
    Private _iSeries As Boolean
    Public Property iSeries() As [Boolean]
        Get
            Return _iSeries
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("iSeries", _iSeries, value)
        End Set
    End Property

    ''' <summary>
    ''' This flag is independent of iSeries. Both start as False on a new object, and either can be
    ''' set without the other.
    ''' </summary>
    Private _iSeriesSyncPassword As Boolean
    Public Property iSeriesSyncPassword() As [Boolean]
        Get
            Return _iSeriesSyncPassword
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("iSeriesSyncPassword", _iSeriesSyncPassword, value)
        End Set
    End Property

    Private _iseriesupdated As DateTime
    Public Property iSeriesUpdated() As DateTime
        Get
            Return _iseriesupdated
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("iSeriesUpdated", _iseriesupdated, value)
        End Set
    End Property
    Private _imaging As Boolean
    Public Property Imaging() As [Boolean]
        Get
            Return _imaging
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Imaging", _imaging, value)
        End Set
    End Property
    ''' <summary>
    ''' This is independent of Imaging in the same way iSeriesSyncPassword is independent of
    ''' iSeries; each has its own column and default of False.
    ''' </summary>
    Private _imagingSyncPassword As Boolean
    Public Property ImagingSyncPassword() As [Boolean]
        Get
            Return _imagingSyncPassword
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("ImagingSyncPassword", _imagingSyncPassword, value)
        End Set
    End Property

    Private _imagingupdated As DateTime
    Public Property ImagingUpdated() As DateTime
        Get
            Return _imagingupdated
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("ImagingUpdated", _imagingupdated, value)
        End Set
    End Property

    Private _country As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Country() As [String]
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Country", _country, value)
        End Set
    End Property
    Private _company As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Company() As [String]
        Get
            Return _company
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Company", _company, value)
        End Set
    End Property
    Private _department As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Department() As [String]
        Get
            Return _department
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Department", _department, value)
        End Set
    End Property
    Private _description As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Description() As [String]
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Description", _description, value)
        End Set
    End Property
    Private _facsimilietelephonenumber As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property FacsimilieTelephoneNumber() As [String]
        Get
            Return _facsimilietelephonenumber
        End Get
        Set(ByVal value As String)
            SetPropertyValue("FacsimilieTelephoneNumber", _facsimilietelephonenumber, value)
        End Set
    End Property
    Private _otherfacsimilietelephonenumber As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherFacsimilieTelephoneNumber() As [String]
        Get
            Return _otherfacsimilietelephonenumber
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherFacsimilieTelephoneNumber", _otherfacsimilietelephonenumber, value)
        End Set
    End Property
    Private _givenname As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property givenName() As [String]
        Get
            Return _givenname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("GivenName", _givenname, value)
        End Set
    End Property
    Private _surname As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property surname() As [String]
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Surname", _surname, value)
        End Set
    End Property
    Private _telephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property telephone() As [String]
        Get
            Return _telephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("telephone", _telephone, value)
        End Set
    End Property
    Private _othertelephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property othertelephone() As [String]
        Get
            Return _othertelephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("othertelephone", _othertelephone, value)
        End Set
    End Property
    Private _homephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property homePhone() As [String]
        Get
            Return _homephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("HomePhone", _homephone, value)
        End Set
    End Property
    Private _otherhomephone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherhomePhone() As [String]
        Get
            Return _otherhomephone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherHomePhone", _otherhomephone, value)
        End Set
    End Property
    Private _ipphone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ipPhone() As [String]
        Get
            Return _ipphone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("IPPhone", _ipphone, value)
        End Set
    End Property
    Private _otheripphone As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otheripPhone() As [String]
        Get
            Return _otheripphone
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtheripPhone", _otheripphone, value)
        End Set
    End Property
    Private _info As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property info() As [String]
        Get
            Return _info
        End Get
        Set(ByVal value As String)
            SetPropertyValue("info", _info, value)
        End Set
    End Property
    Private _city As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property city() As [String]
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            SetPropertyValue("City", _city, value)
        End Set
    End Property
    Private _manager As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property manager() As [String]
        Get
            Return _manager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Manager", _manager, value)
        End Set
    End Property
    Private _mobile As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property mobile() As [String]
        Get
            Return _mobile
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Mobile", _mobile, value)
        End Set
    End Property
    Private _othermobile As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property othermobile() As [String]
        Get
            Return _othermobile
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherMobile", _othermobile, value)
        End Set
    End Property
    Private _pager As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property pager() As [String]
        Get
            Return _pager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Pager", _pager, value)
        End Set
    End Property
    Private _otherpager As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property otherPager() As [String]
        Get
            Return _otherpager
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OtherPager", _otherpager, value)
        End Set
    End Property
    Private _physicaldeliveryofficename As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property physicalDeliveryOfficeName() As [String]
        Get
            Return _physicaldeliveryofficename
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PhysicalDeliveryOfficeName", _physicaldeliveryofficename, value)
        End Set
    End Property
    Private _postalcode As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property postalCode() As [String]
        Get
            Return _postalcode
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PostalCode", _postalcode, value)
        End Set
    End Property
    Private _postofficebox As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property postOfficeBox() As [String]
        Get
            Return _postofficebox
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PostOfficeBox", _postofficebox, value)
        End Set
    End Property
    Private _state As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property state() As [String]
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            SetPropertyValue("State", _state, value)
        End Set
    End Property
    Private _streetaddress As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property streetAddress() As [String]
        Get
            Return _streetaddress
        End Get
        Set(ByVal value As String)
            SetPropertyValue("StreetAddress", _streetaddress, value)
        End Set
    End Property
    Private _title As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property title() As [String]
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Title", _title, value)
        End Set
    End Property
    Private _url As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property url() As [String]
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            SetPropertyValue("URL", _url, value)
        End Set
    End Property
    Private _wwwhomepage As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property wwwHomepage() As [String]
        Get
            Return _wwwhomepage
        End Get
        Set(ByVal value As String)
            SetPropertyValue("WWWHomepage", _wwwhomepage, value)
        End Set
    End Property

    Private _initials As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property initials() As [String]
        Get
            Return _initials
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Initials", _initials, value)
        End Set
    End Property

    Private _mail As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property mail() As [String]
        Get
            Return _mail
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Mail", _mail, value)
        End Set
    End Property

    Private _userPrincipalName As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property userPrincipalName() As [String]
        Get
            Return _userPrincipalName
        End Get
        Set(ByVal value As String)
            SetPropertyValue("UserPrincipalName", _userPrincipalName, value)
        End Set
    End Property

    Private _accountExpires As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property accountExpires() As [String]
        Get
            Return _accountExpires
        End Get
        Set(ByVal value As String)
            SetPropertyValue("AccountExpires", _accountExpires, value)
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the property be named Guid even though that is also a framework type. The
    ''' value is kept as a plain string, so no GUID format is checked.
    ''' </summary>
    Private _guid As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property [Guid]() As [String]
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Guid", _guid, value)
            _guid = value
        End Set
    End Property

    Private _OID As String
    Private ReadOnly Property UserOID() As [String]
        Get
            Return _OID
        End Get
    End Property

    Private _displayName As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property DisplayName() As [String]
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            SetPropertyValue("DisplayName", _displayName, value)
        End Set
    End Property

    Private _x500 As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property X500() As [String]
        Get
            Return _x500
        End Get
        Set(ByVal value As String)
            SetPropertyValue("X500", _x500, value)
        End Set
    End Property

    Private _legacyExchangeDN As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property LegacyExchangeDN() As [String]
        Get
            Return _legacyExchangeDN
        End Get
        Set(ByVal value As String)
            SetPropertyValue("LegacyExchangeDN", _legacyExchangeDN, value)
        End Set
    End Property

    Private _proxyAddress As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ProxyAddress() As [String]
        Get
            Return _proxyAddress
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ProxyAddress", _proxyAddress, value)
        End Set
    End Property

    Private _thumbnailPhoto As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ThumbnailPhoto() As [String]
        Get
            Return _thumbnailPhoto
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ThumbnailPhoto", _thumbnailPhoto, value)
        End Set
    End Property

    ''' <summary>
    ''' Aggregated makes the permissions part of the user, so XPO deletes them together with it.
    ''' GetCollection loads the related ImageSystemPermission objects on first access, and the
    ''' association name must match the one declared on the permission side.
    ''' </summary>
    <Association("UserPermissions", GetType(ImageSystemPermission)), Aggregated()> _
    Public ReadOnly Property Permissions() As XPCollection
        Get
            Return GetCollection("Permissions")
        End Get
    End Property

    ''' <summary>
    ''' This association is not aggregated, so deleting a user leaves its Group objects in place.
    ''' The pairing relies on Group declaring the same GroupUsers association name.
    ''' </summary>
    <Association("GroupUsers", GetType(Group))> _
    Public ReadOnly Property Groups() As XPCollection
        Get
            Return GetCollection("Groups")
        End Get
    End Property

End Class

''' <summary>
''' This value type is the composite key of Transaction. Two transactions with the same TimeStamp
''' and User strings are the same record, so callers must keep that pair unique.
''' </summary>
Public Structure TransactionKey
    ''' <summary>
    ''' TimeStamp is a string, so key equality follows text comparison, not time. For example, the
    ''' same moment written in two different formats gives two different keys.
    ''' </summary>
    <Persistent("TimeStamp")> _
    Public TimeStamp As String
    <Persistent("User")> _
    Public User As String

End Structure

''' <summary>
''' Keeps User Information. This is the root object from which other objects are related to by means of UserID
''' </summary>
''' <remarks>
''' </remarks>
<OptimisticLocking(False)> _
<Persistent("Transaction")> _
Public Class [Transaction]
    Inherits XPBaseObject

    ''' <summary>
    ''' XPO calls this constructor both for new transactions and for rows it loads in the given
    ''' session.
    ''' </summary>
    Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub

    ''' <summary>
    ''' This constructor is protected, so outside code must pass a session. The classInfo overload
    ''' below lets XPO or a subclass build the object against specific class metadata.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub
    Protected Sub New(ByVal session As Session, ByVal classInfo As DevExpress.Xpo.Metadata.XPClassInfo)
        MyBase.New(session, classInfo)
    End Sub
    Private _key As TransactionKey
    ''' <summary>
    ''' This marks the struct as the primary key. As an XPBaseObject, nothing generates it, so Key
    ''' must be assigned a unique TimeStamp and User pair before the first save.
    ''' </summary>
    <Persistent(), DevExpress.Xpo.Key()> _
    Public Property Key() As TransactionKey
        Get
            Return _key
        End Get
        Set(ByVal value As TransactionKey)
            ' TransactionKey is a structure, so the getter returns a copy. To change one part,
            ' build a new TransactionKey and assign it here so SetPropertyValue records the
            ' change.
            SetPropertyValue("Key", _key, value)
        End Set
    End Property

    Public Property RelativeID As String

    Private _password As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Password() As [String]
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Password", _password, value)
        End Set
    End Property

    ''' <summary>
    ''' This property is not persisted and has no column. It reads the user part of the key, so it
    ''' always equals Key.User.
    ''' </summary>
    <NonPersistent()> _
    Public ReadOnly Property User As String
        Get
            Return Key.User
        End Get
    End Property
    Private _domaincomputername As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property DomainComputerName() As [String]
        Get
            Return _domaincomputername
        End Get
        Set(ByVal value As String)
            ' DomainComputerName is unbounded, like the other descriptive strings, so the column
            ' length never truncates it.
            SetPropertyValue("DomainComputerName", _domaincomputername, value)
        End Set
    End Property

    Private _domain As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Domain() As [String]
        Get
            Return _domain
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Domain", _domain, value)
        End Set
    End Property
    Private _adcn As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property ADCN() As [String]
        Get
            Return _adcn
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ADCN", _adcn, value)
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the property be named Type despite the keyword; the value goes through
    ''' SetPropertyValue like the other persistent fields.
    ''' </summary>
    Private _type As TransactionType
    Public Property [Type]() As TransactionType
        Get
            Return _type
        End Get
        Set(ByVal value As TransactionType)
            SetPropertyValue("Type", _type, value)
        End Set
    End Property

    ''' <summary>
    ''' TargetType values are powers of two, so one transaction can name several systems. For
    ''' example, Windows Or iSeries gives 3, and (Target And TargetType.iSeries) &lt;&gt; 0 tests
    ''' for one of them.
    ''' </summary>
    Private _target As TargetType
    Public Property Target() As TargetType
        Get
            Return _target
        End Get
        Set(ByVal value As TargetType)
            SetPropertyValue("Target", _target, value)
        End Set
    End Property

    Private _plugintarget As String
    ''' <summary>
    ''' PluginTarget has no Size attribute, so XPO's default 100-character column length applies to
    ''' it.
    ''' </summary>
    Public Property PluginTarget() As [String]
        Get
            Return _plugintarget
        End Get
        Set(ByVal value As String)
            SetPropertyValue("PluginTarget", _plugintarget, value)
        End Set
    End Property

    Private _payload As PayloadBase
    Public Property Payload() As PayloadBase
        Get
            Return _payload
        End Get
        Set(ByVal value As PayloadBase)
            SetPropertyValue("Payload", _payload, value)
        End Set
    End Property
    Private _processed As Boolean
    ''' <summary>
    ''' Processed is reset to False for every new transaction in AfterConstruction; loaded rows keep
    ''' their stored value.
    ''' </summary>
    Public Property Processed() As [Boolean]
        Get
            Return _processed
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Processed", _processed, value)
        End Set
    End Property

    Private _processedon As DateTime
    ''' <summary>
    ''' A value of DateTime.MinValue is what AfterConstruction writes for a new transaction, before
    ''' any processing time is recorded.
    ''' </summary>
    Public Property ProcessedOn() As DateTime
        Get
            Return _processedon
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("ProcessedOn", _processedon, value)
        End Set
    End Property

    Private _retryCount As Integer
    Public Property RetryCount() As Integer
        Get
            Return _retryCount
        End Get
        Set(ByVal value As Integer)
            _retryCount = value
        End Set
    End Property
    ''' <summary>
    ''' This field is unbounded, so long exception text is not cut off by the column size.
    ''' </summary>
    Private _lastException As String
    <Size(SizeAttribute.Unlimited)> _
   Public Property LastException() As [String]
        Get
            Return _lastException
        End Get
        Set(ByVal value As String)
            SetPropertyValue("LastException", _lastException, value)
        End Set
    End Property
    ''' <summary>
    ''' AfterConstruction runs when a transaction is created in code, not when one is loaded, so
    ''' stored Processed and ProcessedOn values survive loading. Calling MyBase first keeps XPO's
    ''' own initialisation ahead of these defaults.
    ''' </summary>
    Public Overrides Sub AfterConstruction()
        MyBase.AfterConstruction()
        ' These assignments go through the property setters, so XPO records them as changes on the
        ' new object.
        ProcessedOn = DateTime.MinValue
        Processed = False
    End Sub

End Class

''' <summary>
''' This class inherits XPObject, so each row gets its own integer key. Any number of error rows can
''' therefore share one TimeStamp and User pair; for example, three failed attempts on one
''' transaction give three rows.
''' </summary>
Public Class TransactionError
    Inherits XPObject

    Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub

    Protected Sub New()
        MyBase.New()
    End Sub
    Protected Sub New(ByVal session As Session, ByVal classInfo As DevExpress.Xpo.Metadata.XPClassInfo)
        MyBase.New(session, classInfo)
    End Sub
    Private _timeStamp As String
    ''' <summary>
    ''' TimeStamp uses the same string form as TransactionKey.TimeStamp, so an error can be matched
    ''' to its transaction by TimeStamp and User. No association enforces that match, so deleting a
    ''' transaction leaves its errors in place.
    ''' </summary>
    Public Property TimeStamp() As [String]
        Get
            Return _timeStamp
        End Get
        Set(ByVal value As String)
            SetPropertyValue("TimeStamp", _timeStamp, value)
        End Set
    End Property

    Private _user As String
    Public Property User() As [String]
        Get
            Return _user
        End Get
        Set(ByVal value As String)
            SetPropertyValue("User", _user, value)
        End Set
    End Property

    Private _retry As Integer
    ''' <summary>
    ''' Retry is an integer stored per error row, so each row keeps the count that was current when
    ''' it was written.
    ''' </summary>
    Public Property Retry() As Integer
        Get
            Return _retry
        End Get
        Set(ByVal value As Integer)
            SetPropertyValue("Retry", _retry, value)
        End Set
    End Property

    Private _plugin As String
    ''' <summary>
    ''' Plugin has no Size attribute, so the default 100-character length applies to the plugin
    ''' name.
    ''' </summary>
    Public Property Plugin() As [String]
        Get
            Return _plugin
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Plugin", _plugin, value)
        End Set
    End Property

    Private _errorText As String
    ''' <summary>
    ''' ErrorText is unbounded, so full error messages fit without truncation.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> _
    Public Property ErrorText() As [String]
        Get
            Return _errorText
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ErrorText", _errorText, value)
        End Set
    End Property

End Class


#End Region

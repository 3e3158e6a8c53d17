Imports DevExpress.Xpo

Public Class UserBase
    Inherits XPObject
    ' Fields...
    Sub New(ByVal session As Session)
        ' XPO calls this constructor when it loads rows, so it must stay.
        MyBase.New(session)
    End Sub
    Sub New()
        ' This form uses XPO's default session and requires XpoDefault.Session to be set first.
        MyBase.New()
    End Sub

    Private _ADRelativeID As String
    ''' <summary>
    ''' Unlimited size gives an unbounded text column instead of XPO's default 100-character limit.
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
    ''' ID has no Size attribute, so it keeps the default 100-character column.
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
    ''' Windows defaults to False on a new object.
    ''' </summary>
    Public Property Windows() As [Boolean]
        Get
            Return _windows
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("Windows", _windows, value)
        End Set
    End Property
    Private _windowsupdated As DateTime
    ''' <summary>
    ''' An unset WindowsUpdated reads as DateTime.MinValue because DateTime is a value type, and
    ''' nothing here changes it when Windows changes.
    ''' </summary>
    Public Property WindowsUpdated() As DateTime
        Get
            Return _windowsupdated
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("WindowsUpdated", _windowsupdated, value)
        End Set
    End Property

End Class

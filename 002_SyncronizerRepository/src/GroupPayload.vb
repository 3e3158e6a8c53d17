' Holds a persistent payload record for a group: a user ID, a group name and an ADCN string, plus
' a WindowsSecurityGroup flag and four enabled and password-sync flags. It inherits PayloadBase,
' so it is created inside an XPO session and saved through it. The string properties and the
' Boolean properties are set in two different ways, as noted below.
Imports DevExpress.Xpo

Public Class GroupPayload
    Inherits PayloadBase

    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub

    ''' <summary>
    ''' The UserID, Group and ADCN setters assign these fields directly instead of going through
    ''' SetPropertyValue. Changing them therefore raises no property-change notification, unlike the
    ''' Boolean properties further down.
    ''' </summary>
    Private _userID As String
    Private _Group As String
    Private _ADCN As String
    Private _WindowsSecurityGroup As Boolean
    ''' <summary>
    ''' These four flags start as False for a new object. An object loaded from storage gets its
    ''' stored values instead.
    ''' </summary>
    Private _iseriesenabled As Boolean = False
    Private _imagingenabled As Boolean = False
    Private _iseriespasswordsync As Boolean = False
    Private _imagingpasswordsync As Boolean = False

    Public Property UserID() As String
        Get
            Return _userID
        End Get
        Set(ByVal value As String)
            _userID = value
        End Set
    End Property

    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property

    Public Property ADCN() As String
        Get
            Return _ADCN
        End Get
        Set(ByVal value As String)
            _ADCN = value
        End Set
    End Property

    Public Property WindowsSecurityGroup As Boolean
        Get
            Return _WindowsSecurityGroup
        End Get
        Set(ByVal value As Boolean)
            ' SetPropertyValue stores the value and raises the change notification only when the
            ' new value differs from the current one.
            SetPropertyValue("WindowsSecurityGroup", _WindowsSecurityGroup, value)
        End Set
    End Property

    ''' <summary>
    ''' Creation and maintenance of iSeries users requires an account creation definition for existing accounts
    ''' </summary>
    Public Property iSeriesEnabled As Boolean
        Get
            Return _iseriesenabled
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("iSeriesEnabled", _iseriesenabled, value)
        End Set
    End Property

    Public Property ImagingEnabled As Boolean
        Get
            Return _imagingenabled
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("ImagingEnabled", _imagingenabled, value)
        End Set
    End Property

    Public Property iSeriesPasswordSync As Boolean
        Get
            Return _iseriespasswordsync
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("iSeriesPasswordSync", _iseriespasswordsync, value)
        End Set
    End Property

    Public Property ImagingPasswordSync As Boolean
        Get
            Return _imagingpasswordsync
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("ImagingPasswordSync", _imagingpasswordsync, value)
        End Set
    End Property
End Class

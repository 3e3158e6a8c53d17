''' <summary>
''' This class represents the payload to be send to the services for triggering the user creation / maintenance process
''' </summary>
Public Class UserPayload
    Inherits PayloadBase

    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub

    ''' <summary>
    ''' ManualPassword is optional and has no default. Every flag below starts False, so a new
    ''' payload enables no system and syncs no password until set.
    ''' </summary>
    Private _manualpassword As String
    Private _Windowsenabled As Boolean = False
    Private _iseriesenabled As Boolean = False
    Private _imagingenabled As Boolean = False
    Private _iseriespasswordsync As Boolean = False
    Private _imagingpasswordsync As Boolean = False
    ''' <summary>
    ''' Defaults to EPN, so a payload built without setting a delivery type still carries a defined
    ''' enum value.
    ''' </summary>
    Private _imageDeliveryType As User.ImageDeliveryTypes = User.ImageDeliveryTypes.EPN

    ''' <summary>
    ''' an optional manually assigned password for the user 
    ''' </summary>
    Public Property ManualPassword As String
        Get
            Return _manualpassword
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ManualPassword", _manualpassword, value)
        End Set
    End Property

    ''' <summary>
    ''' Creation and maintenance of Windows users requires an account creation definition for existing accounts
    ''' </summary>
    Public Property WindowsEnabled As Boolean
        Get
            Return _Windowsenabled
        End Get
        Set(ByVal value As Boolean)
            SetPropertyValue("WindowsEnabled", _Windowsenabled, value)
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

    ''' <summary>
    ''' As with the other flags, only a value that differs from the current one marks the payload
    ''' changed.
    ''' </summary>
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

    Public Property ImageDeliveryType As User.ImageDeliveryTypes
        Get
            Return _imageDeliveryType
        End Get
        Set(ByVal value As User.ImageDeliveryTypes)
            SetPropertyValue("ImageDeliveryType", _imageDeliveryType, value)
        End Set
    End Property

End Class

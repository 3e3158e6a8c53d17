' Persists one record for each machine and user pairing. It holds machine and user identifiers, a
' profile path, a SID string and the last activity time kept in UTC, and its string columns have
' unlimited length. LastActivity derives a local-time view of the stored UTC value and is not
' stored itself.
Imports DevExpress.Xpo

Public Class MachineLogin
    Inherits XPObject
    ' This is a Machine / User combination 

    Private _machineName As String
    Private _machineGuid As String
    Private _user As String
    Private _userGuid As String
    Private _profilePath As String
    Private _userSID As String
    Private _lastActivityUTC As DateTime


    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
    End Sub


    ''' <summary>
    ''' This parameterless constructor implicitly calls XPObject's parameterless constructor, which
    ''' attaches the object to XPO's default session instead of a caller-supplied one.
    ''' </summary>
    Public Sub New()
    End Sub

    <Size(SizeAttribute.Unlimited)> _
    Public Property MachineName() As String
        Get
            Return Me._machineName
        End Get
        Set(ByVal value As String)
            SetPropertyValue("MachineName", _machineName, value)
            _machineName = value
        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property MachineGuid() As String
        Get
            Return Me._machineGuid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("MachineGuid", _machineGuid, value)
            _machineGuid = value
        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property User() As String
        Get
            Return Me._user
        End Get
        Set(ByVal value As String)
            SetPropertyValue("User", _user, value)
        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property UserGuid() As String
        Get
            Return Me._userGuid
        End Get
        Set(ByVal value As String)
            SetPropertyValue("UserGuid", _userGuid, value)
        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property ProfilePath() As String
        Get
            Return _profilePath
        End Get
        Set(ByVal value As String)
            SetPropertyValue("ProfilePath", _profilePath, value)
        End Set
    End Property

    <Size(SizeAttribute.Unlimited)> _
    Public Property UserSID() As String
        Get
            Return Me._userSID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("UserSID", _userSID, value)
        End Set
    End Property

    ''' <summary>
    ''' LastActivity converts this value with ToLocalTime. That call treats Unspecified-kind values
    ''' as UTC and leaves Local-kind values unchanged.
    ''' </summary>
    Public Property LastActivityUTC() As DateTime
        Get
            Return Me._lastActivityUTC
        End Get
        Set(ByVal value As DateTime)
            SetPropertyValue("LastActivityUTC", _lastActivityUTC, value)
        End Set
    End Property

    ''' <summary>
    ''' This property has no setter, so XPO does not map it to a column. It is recomputed from
    ''' _lastActivityUTC on every read.
    ''' </summary>
    Public ReadOnly Property LastActivity() As DateTime
        Get
            Dim result As DateTime
            Try
                result = _lastActivityUTC.ToLocalTime
            Catch ex As Exception
                ' Assigning Nothing to a DateTime yields DateTime.MinValue, so a failed conversion
                ' reads back as the minimum date rather than raising an error.
                result = Nothing
            End Try

            Return result
        End Get
    End Property

End Class

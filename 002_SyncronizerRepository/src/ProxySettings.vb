' Reads proxy configuration from ConfigurationSetting rows through a caller-supplied XPO session.
' Plain, SOCKS4 and SOCKS5 groups each expose an enabled flag plus address, port, user, password
' and domain strings. Every property runs its own query through GetConfigurationValue, each time
' with an empty assembly name and a Nothing OUGuid. Only rows whose AssemblyName is empty and
' whose OUGuid is NULL are read, and nothing is cached between reads. A missing row or a query
' error comes back as an empty string.
Imports DevExpress.Xpo
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Data.Filtering
Imports System
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' This class is used to retrieve the relevant proxy settings from the ConfigurationSettings table
''' </summary>
Public Class ProxySettings


    ''' <summary>
    ''' The session is kept for later queries, so it has to stay usable for as long as the
    ''' properties are read.
    ''' </summary>
    Sub New(ByVal session As Session)
        _session = session
    End Sub

    Private _session As Session
    Private _xpConfigInfo As XPClassInfo
    ''' <summary>
    ''' This field holds only the result of the most recent lookup; each call to
    ''' GetConfigurationValue overwrites it.
    ''' </summary>
    Private _xpConfigurationSettings As ICollection

    Public ReadOnly Property Socks4ProxyEnabled As Boolean
        Get
            Dim result As Boolean
            Try
                ' CBool accepts "True" or "False" text and numeric strings: "1" gives True and "0"
                ' gives False. The empty string returned for a missing row makes CBool throw, and
                ' the catch turns that into False.
                result = CBool(GetConfigurationValue("", "EnableSocks4Proxy", Nothing))
            Catch ex As Exception
                result = False
            End Try
            Return result
        End Get
    End Property

    Public ReadOnly Property Socks4ProxyIP As String
        Get
            Return GetConfigurationValue("", "Socks4ProxyIP", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The port comes back as unvalidated text. A caller that needs a number must parse it and
    ''' handle the empty string returned for a missing row.
    ''' </summary>
    Public ReadOnly Property Socks4ProxyPort As String
        Get
            Return GetConfigurationValue("", "Socks4ProxyPort", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks4ProxyUser As String
        Get
            Return GetConfigurationValue("", "Socks4ProxyUser", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks4ProxyPassword As String
        Get
            Return GetConfigurationValue("", "Socks4ProxyPassword", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks4ProxyDomain As String
        Get
            Return GetConfigurationValue("", "Socks4ProxyDomain", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyEnabled As Boolean
        Get
            Dim result As Boolean
            Try
                result = CBool(GetConfigurationValue("", "EnableSocks5Proxy", Nothing))
            Catch ex As Exception
                result = False
            End Try
            Return result
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyIP As String
        Get
            Return GetConfigurationValue("", "Socks5ProxyIP", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyPort As String
        Get
            Return GetConfigurationValue("", "Socks5ProxyPort", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyUser As String
        Get
            Return GetConfigurationValue("", "Socks5ProxyUser", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyPassword As String
        Get
            Return GetConfigurationValue("", "Socks5ProxyPassword", Nothing)
        End Get
    End Property

    Public ReadOnly Property Socks5ProxyDomain As String
        Get
            Return GetConfigurationValue("", "Socks5ProxyDomain", Nothing)
        End Get
    End Property

    Public ReadOnly Property ProxyEnabled As Boolean
        Get
            Dim result As Boolean
            Try
                result = CBool(GetConfigurationValue("", "EnableProxy", Nothing))
            Catch ex As Exception
                result = False
            End Try
            Return result
        End Get
    End Property

    Public ReadOnly Property ProxyIP As String
        Get
            Return GetConfigurationValue("", "ProxyIP", Nothing)
        End Get
    End Property

    Public ReadOnly Property ProxyPort As String
        Get
            Return GetConfigurationValue("", "ProxyPort", Nothing)
        End Get
    End Property

    Public ReadOnly Property ProxyUser As String
        Get
            Return GetConfigurationValue("", "ProxyUser", Nothing)
        End Get
    End Property

    Public ReadOnly Property ProxyPassword As String
        Get
            Return GetConfigurationValue("", "ProxyPassword", Nothing)
        End Get
    End Property

    Public ReadOnly Property ProxyDomain As String
        Get
            Return GetConfigurationValue("", "ProxyDomain", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Looks up one ConfigurationSetting by assembly name, setting name and OUGuid and returns its
    ''' Value. It returns String.Empty when no row matches or when any exception occurs.
    ''' </summary>
    Private Function GetConfigurationValue(ByVal assembly As String, ByVal settingName As String, ByVal OUGuid As String, Optional ByVal decrypt As Boolean = False) As String
        Dim result As String = String.Empty
        Dim _xpConfigurationSetting As ConfigurationSetting = Nothing
        Dim _xpCriteriaOperator As CriteriaOperator

        Dim _xpCriteria As String = String.Empty
        Dim _xpCriteriaParameters As Object()

        _xpCriteriaOperator = Nothing
        _xpConfigInfo = _session.GetClassInfo(GetType(ConfigurationSetting))
        Try
            ' A Nothing OUGuid selects rows whose OUGuid column is NULL. Any other value,
            ' including an empty string, has to match exactly.
            If OUGuid Is Nothing Then
                _xpCriteria = "AssemblyName = ? and SettingName=? and OUGuid is NULL"
                _xpCriteriaParameters = New Object() {assembly, settingName}
            Else
                _xpCriteria = "AssemblyName = ? and SettingName=? and OUGuid=?"
                _xpCriteriaParameters = New Object() {assembly, settingName, OUGuid}
            End If
            _xpCriteriaOperator = CriteriaOperator.Parse(_xpCriteria, _xpCriteriaParameters)
            ' GetObjects runs with no sorting, no row limit (0) and deleted rows excluded. Force
            ' is True, so objects are reloaded from the data store instead of taken from cached
            ' ones.
            _xpConfigurationSettings = _session.GetObjects(_xpConfigInfo, _xpCriteriaOperator, Nothing, 0, False, True)
            ' When several rows match, the first one enumerated wins. No sort order is given, so
            ' which row that is depends on the data store.
            If _xpConfigurationSettings.Count >= 1 Then
                For Each _xpConfigurationSetting In _xpConfigurationSettings
                    result = _xpConfigurationSetting.Value
                    Exit For
                Next
            End If
            _xpCriteria = Nothing
        Catch ex As Exception
            ' Query and parse failures are swallowed here, which leaves result at String.Empty.
            _xpCriteria = Nothing
        End Try
        Return result
    End Function
End Class

''' <summary>
''' Loads the agent's repository database settings (server, user, password, database) from the product's
''' registry folder, through the framework's SQL connection settings reader.
''' </summary>
Public Class AgentHelper
    Private Const RegistryKeyPath As String = "Software\Bradelin\Syncronizer"
    Private ReadOnly _configuration As New Syncronizer.Data.SQLConnection

    ''' <param name="logEvents">whether the settings reader writes to the event log</param>
    Public Sub New(ByVal logEvents As Boolean)
        _configuration.LogEvents = logEvents
    End Sub

    ''' <summary>
    ''' False when the folder is missing or names no server or database (the agent is not configured).
    ''' </summary>
    Public Function LoadConfigurationFromRegistry() As Boolean
        Return _configuration.GetConfiguration(Microsoft.Win32.RegistryHive.LocalMachine, RegistryKeyPath)
    End Function

    Public ReadOnly Property AgentDBServer As String
        Get
            Return _configuration.SQLDBServer
        End Get
    End Property

    Public ReadOnly Property AgentUserID As String
        Get
            Return _configuration.SQLDBUserID
        End Get
    End Property

    ''' <summary>
    ''' Plain text: the reader has already decrypted it.
    ''' </summary>
    Public ReadOnly Property AgentPassword As String
        Get
            Return _configuration.SQLDBPassword
        End Get
    End Property

    Public ReadOnly Property AgentDBName As String
        Get
            Return _configuration.SQLDBName
        End Get
    End Property
End Class

Imports Syncronizer.Framework.Common
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering

''' <summary>
''' Data Store Wrapper
''' DataStore for tracking all changes to Data Source.
''' Use it to monitor changes coming from other sources
''' </summary>
''' 
Public Class RepositoryChangeTrackingWrapper
    Inherits DataStoreSerializedBase
    ''' <summary>
    ''' Source store for every call; it must also implement ICacheToCacheCommunicationCore,
    ''' because each operation casts to that and throws InvalidCastException otherwise.
    ''' </summary>
    Protected ReadOnly Root As ICachedDataStore
    ''' <summary>
    ''' Marks the last cache state this wrapper has seen. Each call passes it in and stores the
    ''' returned one, so each call reports only tables changed since the previous call.
    ''' </summary>
    Protected CurrentCookie As DevExpress.Xpo.DB.Helpers.DataCacheCookie = DevExpress.Xpo.DB.Helpers.DataCacheCookie.Empty
    Public Event CollectionChanged(ByVal name As String)
    ''' <summary>
    ''' The cookie is stored before any event is raised, so a handler that queries through this
    ''' wrapper starts from the new state.
    ''' </summary>
    Protected Sub ProcessChanges(ByVal result As DevExpress.Xpo.DB.Helpers.DataCacheResult)
        CurrentCookie = result.Cookie
        ' Nothing means the cache cannot list the changed tables, so everything is treated as
        ' changed.
        If result.UpdatedTableAges Is Nothing Then
            OnEverythingChanged()
        ElseIf result.UpdatedTableAges.Length > 0 Then
            OnTablesChanged(result.UpdatedTableAges)
        End If
    End Sub
    ''' <summary>
    ''' Does nothing here, so a full reset raises no CollectionChanged unless a subclass
    ''' overrides this.
    ''' </summary>
    Protected Overridable Sub OnEverythingChanged()
    End Sub
    ''' <summary>
    ''' Raises one event per updated table, in array order, with the entry's ToString as the
    ''' name.
    ''' </summary>
    Protected Overridable Sub OnTablesChanged(ByVal objects As System.Collections.ICollection)
        For i As Integer = 0 To objects.Count - 1
            RaiseEvent CollectionChanged(objects(i).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Keeps the store for the wrapper's lifetime and opens nothing itself.
    ''' </summary>
    Public Sub New(ByVal root As ICachedDataStore)
        Me.Root = root
    End Sub

    Public Overrides ReadOnly Property AutoCreateOption() As AutoCreateOption
        Get
            ' Schema creation policy is whatever the root store was built with.
            Return Root.AutoCreateOption
        End Get
    End Property
    Protected Overrides Function ProcessUpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult
        ' Schema updates go through the cache as well, so changes seen while updating the
        ' schema are reported too.
        Dim res As DevExpress.Xpo.DB.Helpers.DataCacheUpdateSchemaResult = CType(Root, ICacheToCacheCommunicationCore).UpdateSchema(CurrentCookie, tables, dontCreateIfFirstTableNotExist)
        ProcessChanges(res)
        Return res.UpdateSchemaResult
    End Function
    Protected Overrides Function ProcessSelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData
        Dim res = CType(Root, ICacheToCacheCommunicationCore).SelectData(CurrentCookie, selects)
        ' Change events are raised before the caller gets the rows back.
        ProcessChanges(res)
        Return res.SelectedData
    End Function
    Protected Overrides Function ProcessModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult
        Dim res As DevExpress.Xpo.DB.Helpers.DataCacheModificationResult = CType(Root, ICacheToCacheCommunicationCore).ModifyData(CurrentCookie, dmlStatements)
        ' Tables this call modifies may come back as changed and raise events here.
        ProcessChanges(res)
        Return res.ModificationResult
    End Function
    ''' <summary>
    ''' Passes an empty table list, so nothing is marked dirty. It only collects changes made
    ''' since the stored cookie.
    ''' </summary>
    Public Sub CatchUp()
        ProcessChanges(CType(Root, ICacheToCacheCommunicationCore).NotifyDirtyTables(CurrentCookie, New String(-1) {}))
    End Sub

    Public Overrides ReadOnly Property SyncRoot() As Object
        Get
            ' Calls through this wrapper are serialized on the wrapper instance itself.
            Return Me
        End Get
    End Property
End Class

''' <summary>
''' Simple toutine to query Tracking database.
''' </summary>
''' <remarks>To be used when updating other clients</remarks>
Public Class RepositoryTrackingSession
    Inherits Session
    ''' <summary>
    ''' Holds the only reference to the tracking store; Catchup goes through it.
    ''' </summary>
    Private WithEvents dsWrapper As RepositoryChangeTrackingWrapper
    Public Event CollectionChanged(ByVal ClassName As String)
    ''' <summary>
    ''' Replaces the process-wide XpoDefault data layer and session. The base Session
    ''' constructor runs before this body, before the data layer is swapped.
    ''' </summary>
    Public Sub New()
        ' OpenConnection
        Dim ah As New Agent.Common.AgentHelper(False)
        If Not ah.LoadConfigurationFromRegistry Then
            ' Thrown before anything in XpoDefault is changed.
            Throw New Exception("Syncronizer is not configured.")
        End If
        ' The CType fails if the provider is not a cached store, and every change report
        ' depends on that cache. DatabaseAndSchema lets the database and tables be created if
        ' missing.
        dsWrapper = New RepositoryChangeTrackingWrapper(CType(XpoDefault.GetConnectionProvider(MSSqlConnectionProvider.GetConnectionString2005WithCache(ah.AgentDBServer, ah.AgentUserID, ah.AgentPassword, ah.AgentDBName), AutoCreateOption.DatabaseAndSchema), ICachedDataStore))
        ' Every session using the default data layer now goes through the wrapper and its
        ' cookie.
        XpoDefault.DataLayer = New SimpleDataLayer(dsWrapper)
        ' Update has no Handles clause, so this line is its only subscription. Without it this
        ' session's CollectionChanged never fires.
        AddHandler dsWrapper.CollectionChanged, AddressOf Update
        ' Any code that later uses XpoDefault.Session talks to this tracking store until
        ' another session type replaces it.
        XpoDefault.Session = New Session
        ' Open the connection to the default Session
        If XpoDefault.Session IsNot Nothing Then
            If Not XpoDefault.Session.IsConnected Then
                ' Connects here, so a connection failure throws from the constructor.
                XpoDefault.Session.Connect()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Starts the notification process
    ''' </summary>
    ''' <param name="name">object class name</param>
    ''' <remarks></remarks>
    Public Sub Update(ByVal name As String)
        RaiseEvent CollectionChanged(name)
    End Sub
    ''' <summary>
    ''' Events are raised during this call, on the calling thread, before it returns.
    ''' </summary>
    Public Sub Catchup()
        ' throw to the dataStore the request to catch up with pending changes
        ' a new notification message will be started automatically.
        dsWrapper.CatchUp()
    End Sub
End Class

''' <summary>
''' Query the main database in the local server
''' </summary>
''' <remarks></remarks>
Public Class RepositorySession
    Inherits Session
    ''' <summary>
    ''' Uses a plain connection string with no cache, so no change tracking is available through
    ''' this session.
    ''' </summary>
    Public Sub New()
        Dim cs As String
        ' OpenConnection
        Dim ah As New Agent.Common.AgentHelper(False)
        If Not ah.LoadConfigurationFromRegistry Then
            Throw New Exception("Server Not Configured.")
        End If
        ' Credentials come from the registry settings loaded above.
        cs = MSSqlConnectionProvider.GetConnectionString(ah.AgentDBServer, ah.AgentUserID, ah.AgentPassword, ah.AgentDBName)
        ' SchemaAlreadyExists means no database or table is created, and this replaces the
        ' process-wide data layer; whichever session was constructed last wins.
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(cs, DB.AutoCreateOption.SchemaAlreadyExists)
        XpoDefault.Session = New Session
        ' Open the connection to the default Session
        If XpoDefault.Session IsNot Nothing Then
            If Not XpoDefault.Session.IsConnected Then
                XpoDefault.Session.Connect()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Query a specific database from a specific server
    ''' </summary>
    ''' <param name="dbserver"></param>
    ''' <param name="dbuser"></param>
    ''' <param name="dbpassword"></param>
    ''' <param name="dbname"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal dbserver As String, ByVal dbuser As String, ByVal dbpassword As String, ByVal dbname As String)
        Dim cs As String = MSSqlConnectionProvider.GetConnectionString(dbserver, dbuser, dbpassword, dbname)
        ' DatabaseAndSchema lets this constructor create the database and tables if missing,
        ' unlike the parameterless one.
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(cs, DB.AutoCreateOption.DatabaseAndSchema)
        XpoDefault.Session = New Session
        ' Open the connection to the default Session
        If XpoDefault.Session IsNot Nothing Then
            If Not XpoDefault.Session.IsConnected Then
                XpoDefault.Session.Connect()
            End If
        End If
    End Sub

End Class

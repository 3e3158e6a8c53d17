' Stand-in for DevExpress XPO: the data-store layer (DevExpress.Xpo.DB, DevExpress.Xpo.DB.Helpers).
' Sessions talk to a store only through the statements below, so a wrapper store really sits in the path.
Imports System.Collections.Generic
Imports System.Data.Common
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB.Helpers

Namespace DevExpress.Xpo.DB

    Public Enum AutoCreateOption
        DatabaseAndSchema
        SchemaAlreadyExists
    End Enum

    Public Enum SortingDirection
        Ascending
    End Enum

    Public Enum UpdateSchemaResult
        SchemaExists
        FirstTableNotExists
    End Enum

    ''' <summary>A table as a persistent class needs it: name and typed columns.</summary>
    Public NotInheritable Class DBTable
        Friend ReadOnly Name As String
        Friend ReadOnly Columns As New List(Of DBColumn)
        Friend ReadOnly Keys As New List(Of String)
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Friend Sub AddColumn(ByVal name As String, ByVal type As Type, Optional ByVal key As Boolean = False)
            If Columns.Exists(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) Then Return
            Columns.Add(New DBColumn(name, type))
            If key Then Keys.Add(name)
        End Sub
    End Class

    Friend NotInheritable Class DBColumn
        Friend ReadOnly Name As String
        Friend ReadOnly ColumnType As Type
        Friend Sub New(ByVal name As String, ByVal type As Type)
            Me.Name = name
            ColumnType = type
        End Sub
    End Class

    ''' <summary>Rows of one table that fit the condition and one of the object types, sorted ascending, at most Top (0 = all).</summary>
    Public NotInheritable Class SelectStatement
        Friend ReadOnly Table As String
        Friend ReadOnly Condition As CriteriaOperator
        Friend ReadOnly ObjectTypes As ICollection(Of String)
        Friend ReadOnly Sorting As IList(Of String)
        Friend ReadOnly Top As Integer
        Friend Sub New(ByVal table As String, ByVal condition As CriteriaOperator, ByVal objectTypes As ICollection(Of String), ByVal sorting As IList(Of String), ByVal top As Integer)
            Me.Table = table
            Me.Condition = condition
            Me.ObjectTypes = objectTypes
            Me.Sorting = sorting
            Me.Top = top
        End Sub
    End Class

    Public NotInheritable Class SelectedData
        ''' <summary>One list of rows (column name to value) per statement.</summary>
        Friend ReadOnly ResultSet As New List(Of List(Of Dictionary(Of String, Object)))
    End Class

    Public MustInherit Class ModificationStatement
        Friend ReadOnly Table As String
        ''' <summary>Insert: the new row. Update: the columns to set.</summary>
        Friend ReadOnly Values As Dictionary(Of String, Object)
        ''' <summary>Update and delete: the rows whose columns equal these.</summary>
        Friend ReadOnly Where As Dictionary(Of String, Object)
        Friend Sub New(ByVal table As String, ByVal values As Dictionary(Of String, Object), ByVal where As Dictionary(Of String, Object))
            Me.Table = table
            Me.Values = values
            Me.Where = where
        End Sub
    End Class

    Friend NotInheritable Class InsertStatement
        Inherits ModificationStatement
        ''' <summary>Column the store fills with the table's next identity, or Nothing.</summary>
        Friend ReadOnly IdentityColumn As String
        Friend Sub New(ByVal table As String, ByVal values As Dictionary(Of String, Object), ByVal identityColumn As String)
            MyBase.New(table, values, Nothing)
            Me.IdentityColumn = identityColumn
        End Sub
    End Class

    Friend NotInheritable Class UpdateStatement
        Inherits ModificationStatement
        Friend Sub New(ByVal table As String, ByVal values As Dictionary(Of String, Object), ByVal where As Dictionary(Of String, Object))
            MyBase.New(table, values, where)
        End Sub
    End Class

    Friend NotInheritable Class DeleteStatement
        Inherits ModificationStatement
        Friend Sub New(ByVal table As String, ByVal where As Dictionary(Of String, Object))
            MyBase.New(table, Nothing, where)
        End Sub
    End Class

    Public NotInheritable Class ModificationResult
        ''' <summary>The identities the inserts generated, in statement order.</summary>
        Friend ReadOnly Identities As New List(Of Object)
    End Class

    Public Interface IDataStore
        ReadOnly Property AutoCreateOption As AutoCreateOption
        Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult
        Function SelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData
        Function ModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult
    End Interface

    ''' <summary>A store whose calls are serialized on SyncRoot and handed to the Process functions.</summary>
    Public MustInherit Class DataStoreSerializedBase
        Implements IDataStore
        Private ReadOnly _lock As New Object

        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property AutoCreateOption As AutoCreateOption Implements IDataStore.AutoCreateOption

        Public Overridable ReadOnly Property SyncRoot As Object
            Get
                Return _lock
            End Get
        End Property

        Protected MustOverride Function ProcessUpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult
        Protected MustOverride Function ProcessSelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData
        Protected MustOverride Function ProcessModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult

        Private Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult Implements IDataStore.UpdateSchema
            SyncLock SyncRoot
                Return ProcessUpdateSchema(dontCreateIfFirstTableNotExist, tables)
            End SyncLock
        End Function

        Private Function SelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData Implements IDataStore.SelectData
            SyncLock SyncRoot
                Return ProcessSelectData(selects)
            End SyncLock
        End Function

        Private Function ModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult Implements IDataStore.ModifyData
            SyncLock SyncRoot
                Return ProcessModifyData(dmlStatements)
            End SyncLock
        End Function
    End Class

    ''' <summary>A store that can tell, for a cookie, which tables changed since (see ICacheToCacheCommunicationCore).</summary>
    Public Interface ICachedDataStore
        Inherits IDataStore
    End Interface

    ''' <summary>Each call takes the caller's last cookie and returns a new one with the tables changed since it.</summary>
    Public Interface ICacheToCacheCommunicationCore
        Function UpdateSchema(ByVal cookie As DataCacheCookie, ByVal tables As DBTable(), ByVal dontCreateIfFirstTableNotExist As Boolean) As DataCacheUpdateSchemaResult
        Function SelectData(ByVal cookie As DataCacheCookie, ByVal selects As SelectStatement()) As DataCacheSelectDataResult
        Function ModifyData(ByVal cookie As DataCacheCookie, ByVal dmlStatements As ModificationStatement()) As DataCacheModificationResult
        Function NotifyDirtyTables(ByVal cookie As DataCacheCookie, ByVal ParamArray dirtyTablesNames As String()) As DataCacheResult
    End Interface

    ''' <summary>Connection strings for the stand-in's stores; the catalog names the database file.</summary>
    Public NotInheritable Class MSSqlConnectionProvider
        Friend Const PlainProvider As String = "MSSqlServer"
        Friend Const CachedProvider As String = "MSSqlServer2005CacheRoot"

        Private Sub New()
        End Sub

        Public Shared Function GetConnectionString(ByVal server As String, ByVal userId As String, ByVal password As String, ByVal database As String) As String
            Return Build(PlainProvider, server, userId, password, database)
        End Function

        Public Shared Function GetConnectionString2005WithCache(ByVal server As String, ByVal userId As String, ByVal password As String, ByVal database As String) As String
            Return Build(CachedProvider, server, userId, password, database)
        End Function

        Private Shared Function Build(ByVal provider As String, ByVal server As String, ByVal userId As String, ByVal password As String, ByVal database As String) As String
            Dim b As New DbConnectionStringBuilder()
            b("XpoProvider") = provider
            b("data source") = server
            b("user id") = userId
            b("password") = password
            b("initial catalog") = database
            Return b.ConnectionString
        End Function
    End Class

End Namespace

Namespace DevExpress.Xpo.DB.Helpers

    ''' <summary>The database version a cache has seen; Empty has seen nothing.</summary>
    Public NotInheritable Class DataCacheCookie
        Public Shared ReadOnly Empty As New DataCacheCookie(-1)
        Friend ReadOnly Version As Long
        Friend Sub New(ByVal version As Long)
            Me.Version = version
        End Sub
    End Class

    Public Class DataCacheResult
        Public Cookie As DataCacheCookie
        ''' <summary>Tables changed since the caller's cookie; Nothing means unknown (everything).</summary>
        Public UpdatedTableAges As TableAge()
    End Class

    Public Class DataCacheUpdateSchemaResult
        Inherits DataCacheResult
        Public UpdateSchemaResult As Global.DevExpress.Xpo.DB.UpdateSchemaResult
    End Class

    Public Class DataCacheSelectDataResult
        Inherits DataCacheResult
        Public SelectedData As Global.DevExpress.Xpo.DB.SelectedData
    End Class

    Public Class DataCacheModificationResult
        Inherits DataCacheResult
        Public ModificationResult As Global.DevExpress.Xpo.DB.ModificationResult
    End Class

    ''' <summary>A changed table; ToString gives its name.</summary>
    Public NotInheritable Class TableAge
        Friend ReadOnly Name As String
        Friend ReadOnly Age As Long
        Friend Sub New(ByVal name As String, ByVal age As Long)
            Me.Name = name
            Me.Age = age
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace

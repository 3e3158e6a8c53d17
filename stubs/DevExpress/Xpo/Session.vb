' Stand-in for DevExpress XPO: sessions, data layers and defaults (DevExpress.Xpo). A session keeps an
' identity map, loads and stores objects through its data layer's statements, and saves at once (no units of work).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Linq
Imports System.Reflection
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Public Interface IDataLayer
        Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult
        Function SelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData
        Function ModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult
    End Interface

    ''' <summary>Hands every call to one store.</summary>
    Public Class SimpleDataLayer
        Implements IDataLayer
        Private ReadOnly _store As IDataStore

        Public Sub New(ByVal provider As IDataStore)
            _store = provider
        End Sub

        Private Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult Implements IDataLayer.UpdateSchema
            Return _store.UpdateSchema(dontCreateIfFirstTableNotExist, tables)
        End Function

        Private Function SelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData Implements IDataLayer.SelectData
            Return _store.SelectData(selects)
        End Function

        Private Function ModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult Implements IDataLayer.ModifyData
            Return _store.ModifyData(dmlStatements)
        End Function
    End Class

    Public NotInheritable Class XpoDefault
        Private Shared _dataLayer As IDataLayer
        Private Shared _session As Global.DevExpress.Xpo.Session

        Private Sub New()
        End Sub

        ''' <summary>The layer a session without a Connection takes when it first connects.</summary>
        Public Shared Property DataLayer As IDataLayer
            Get
                Return _dataLayer
            End Get
            Set(ByVal value As IDataLayer)
                _dataLayer = value
            End Set
        End Property

        ''' <summary>The session of objects made without one; a new Session when none was set.</summary>
        Public Shared Property Session As Global.DevExpress.Xpo.Session
            Get
                If _session Is Nothing Then _session = New Global.DevExpress.Xpo.Session()
                Return _session
            End Get
            Set(ByVal value As Global.DevExpress.Xpo.Session)
                _session = value
            End Set
        End Property

        Public Shared Function GetDataLayer(ByVal connectionString As String, ByVal defaultAutoCreateOption As AutoCreateOption) As IDataLayer
            Return New SimpleDataLayer(GetConnectionProvider(connectionString, defaultAutoCreateOption))
        End Function

        ''' <summary>The store of the database the connection string's catalog names (see MSSqlConnectionProvider).</summary>
        Public Shared Function GetConnectionProvider(ByVal connectionString As String, ByVal defaultAutoCreateOption As AutoCreateOption) As IDataStore
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim provider As Object = Nothing, catalog As Object = Nothing
            b.TryGetValue("XpoProvider", provider)
            b.TryGetValue("initial catalog", catalog)
            If Not {MSSqlConnectionProvider.PlainProvider, MSSqlConnectionProvider.CachedProvider}.Contains(CStr(provider)) Then
                Throw New ArgumentException("Unknown XpoProvider in the connection string: " & CStr(provider))
            End If
            Return New FileDataStore(CStr(catalog), defaultAutoCreateOption)
        End Function
    End Class

    Public Class Session
        Private _layer As IDataLayer
        Private _connection As IDbConnection
        Private _connected As Boolean
        Private ReadOnly _map As New Dictionary(Of String, XPBaseObject)
        Private ReadOnly _ensured As New HashSet(Of String)
        Private ReadOnly _saving As New HashSet(Of XPBaseObject)
        ''' <summary>Above 0 while the session builds objects from rows (no AfterConstruction then).</summary>
        Friend xpoLoading As Integer

        ''' <summary>Does not connect; the first use or Connect does.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A connection to the database to use instead of XpoDefault.DataLayer (its Database names it).</summary>
        Public WriteOnly Property Connection As IDbConnection
            Set(ByVal value As IDbConnection)
                _connection = value
                _layer = Nothing
                _connected = False
            End Set
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connected
            End Get
        End Property

        ''' <summary>Takes the Connection's database (made if missing) or XpoDefault.DataLayer, and opens it; throws when it cannot.</summary>
        Public Sub Connect()
            If _connected Then Return
            Dim layer As IDataLayer
            If _connection IsNot Nothing Then
                If _connection.State <> ConnectionState.Open Then _connection.Open()
                Dim database As Object = _connection.Database
                If String.IsNullOrEmpty(CStr(database)) Then
                    Dim b As New DbConnectionStringBuilder() With {.ConnectionString = _connection.ConnectionString}
                    If Not b.TryGetValue("initial catalog", database) Then b.TryGetValue("database", database)
                End If
                layer = New SimpleDataLayer(New FileDataStore(CStr(database), AutoCreateOption.DatabaseAndSchema))
            Else
                layer = XpoDefault.DataLayer
                If layer Is Nothing Then Throw New InvalidOperationException("No data layer: set XpoDefault.DataLayer or the session's Connection.")
            End If
            layer.UpdateSchema(False)
            _layer = layer
            _connected = True
            _ensured.Clear()
        End Sub

        Private Function Layer() As IDataLayer
            Connect()
            Return _layer
        End Function

        ''' <summary>Creates or extends the tables of every persistent class in the loaded assemblies.</summary>
        Public Sub UpdateSchema()
            Dim tables As New List(Of DBTable)
            For Each t As Type In XPClassInfo.PersistentTypes()
                Dim ci As XPClassInfo = XPClassInfo.Get(t)
                Merge(tables, ci.Table())
                For Each a As XPAssociation In ci.Associations.Values
                    If a.ManyToMany Then Merge(tables, a.LinkTable())
                Next
            Next
            Layer().UpdateSchema(False, tables.ToArray())
        End Sub

        Private Shared Sub Merge(ByVal tables As List(Of DBTable), ByVal t As DBTable)
            Dim found As DBTable = tables.Find(Function(x) String.Equals(x.Name, t.Name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then
                tables.Add(t)
            Else
                For Each c As DB.DBColumn In t.Columns
                    found.AddColumn(c.Name, c.ColumnType, t.Keys.Contains(c.Name))
                Next
            End If
        End Sub

        ''' <summary>Forgets the loaded objects; later queries build new ones from the store.</summary>
        Public Sub DropCache()
            _map.Clear()
        End Sub

        Public Function GetClassInfo(ByVal classType As Type) As XPClassInfo
            Return XPClassInfo.Get(classType)
        End Function

        ''' <summary>Stored objects of the class that fit the criteria, sorted, at most top (0 = all). force reloads loaded ones.</summary>
        Public Function GetObjects(ByVal classInfo As XPClassInfo, ByVal criteria As CriteriaOperator, ByVal sorting As SortingCollection, ByVal topReturnedObjects As Integer, ByVal selectDeleted As Boolean, ByVal force As Boolean) As ICollection
            Return Find(classInfo, criteria, If(sorting Is Nothing, Nothing, sorting.Items.Select(Function(s) s.PropertyName).ToList()), topReturnedObjects, force)
        End Function

        Private Sub Ensure(ByVal key As String, ByVal table As Func(Of DBTable))
            If _ensured.Contains(key) Then Return
            Layer().UpdateSchema(False, table())
            _ensured.Add(key)
        End Sub

        Friend Function Find(ByVal ci As XPClassInfo, ByVal criteria As CriteriaOperator, ByVal sorting As IList(Of String), ByVal top As Integer, ByVal force As Boolean) As List(Of Object)
            Ensure(ci.TypeName, AddressOf ci.Table)
            Dim condition As CriteriaOperator = If(criteria Is Nothing, Nothing, criteria.Rename(AddressOf ci.ColumnOf))
            Dim sort As IList(Of String) = If(sorting Is Nothing, Nothing, sorting.Select(AddressOf ci.ColumnOf).ToList())
            Dim data As SelectedData = Layer().SelectData(New SelectStatement(ci.TableName, condition, ci.TypeNames(), sort, top))
            Dim result As New List(Of Object)
            For Each row As Dictionary(Of String, Object) In data.ResultSet(0)
                result.Add(Materialize(ci, row, force))
            Next
            Return result
        End Function

        ''' <summary>The loaded object of the row (reloaded when force), or a new instance filled from it.</summary>
        Private Function Materialize(ByVal ci As XPClassInfo, ByVal row As Dictionary(Of String, Object), ByVal force As Boolean) As XPBaseObject
            Dim id As String = ci.Identity(row)
            Dim obj As XPBaseObject = Nothing
            If _map.TryGetValue(id, obj) Then
                If force Then Fill(obj, row)
                Return obj
            End If
            Dim typeName As Object = Nothing
            row.TryGetValue(FileDataStore.ObjectTypeColumn, typeName)
            Dim t As Type = If(typeName Is Nothing, Nothing, XPClassInfo.ResolveType(CStr(typeName)))
            If t Is Nothing Then t = ci.ClassType
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
            xpoLoading += 1
            Try
                Dim c As ConstructorInfo = t.GetConstructor(flags, Nothing, New Type() {GetType(Session)}, Nothing)
                If c IsNot Nothing Then
                    obj = DirectCast(c.Invoke(New Object() {Me}), XPBaseObject)
                Else
                    c = t.GetConstructor(flags, Nothing, New Type() {GetType(Session), GetType(XPClassInfo)}, Nothing)
                    If c Is Nothing Then Throw New InvalidOperationException(t.FullName & " has no constructor taking a Session.")
                    obj = DirectCast(c.Invoke(New Object() {Me, XPClassInfo.Get(t)}), XPBaseObject)
                End If
            Finally
                xpoLoading -= 1
            End Try
            obj.xpoNew = False
            _map(id) = obj
            Fill(obj, row)
            Return obj
        End Function

        Private Sub Fill(ByVal obj As XPBaseObject, ByVal row As Dictionary(Of String, Object))
            For Each m As XPMemberInfo In XPClassInfo.Get(obj.GetType()).Members
                m.Load(obj, row, Me)
            Next
        End Sub

        ''' <summary>The object of a class with this key (loaded one first), or Nothing when no row has it.</summary>
        Friend Function LoadByKey(ByVal t As Type, ByVal key As Object) As Object
            Dim ci As XPClassInfo = XPClassInfo.Get(t)
            Dim obj As XPBaseObject = Nothing
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{ci.Key.Column, key}}
            If _map.TryGetValue(ci.Identity(values), obj) Then Return obj
            Dim found As List(Of Object) = Find(ci, New BinaryOperator(ci.Key.Name, key, BinaryOperatorType.Equal), Nothing, 1, False)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        Friend Sub SaveObject(ByVal obj As XPBaseObject)
            If obj.xpoDeleted OrElse Not _saving.Add(obj) Then Return
            Try
                obj.xpoOnSaving()
                Dim ci As XPClassInfo = XPClassInfo.Get(obj.GetType())
                Ensure(ci.TypeName, AddressOf ci.Table)
                For Each m As XPMemberInfo In ci.Members
                    Dim target As XPBaseObject = If(m.IsReference, DirectCast(m.GetValue(obj), XPBaseObject), Nothing)
                    If target IsNot Nothing AndAlso target.xpoNew Then target.Save()
                Next
                If obj.xpoNew AndAlso ci.Key.AutoGenerate AndAlso Guid.Empty.Equals(ci.Key.GetValue(obj)) Then ci.Key.SetValue(obj, Guid.NewGuid())
                Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each m As XPMemberInfo In ci.Members
                    m.Store(obj, values)
                Next
                values(FileDataStore.ObjectTypeColumn) = ci.TypeName
                If obj.xpoNew Then
                    Dim identity As String = If(ci.Key.AutoGenerate AndAlso ci.Key.MemberType IsNot GetType(Guid), ci.Key.Column, Nothing)
                    If identity IsNot Nothing Then values.Remove(identity)
                    Dim res As ModificationResult = Layer().ModifyData(New InsertStatement(ci.TableName, values, identity))
                    If identity IsNot Nothing Then ci.Key.SetValue(obj, XPMemberInfo.FromStore(res.Identities(0), ci.Key.MemberType))
                    obj.xpoNew = False
                    _map(ci.Identity(ci.KeyValues(obj))) = obj
                Else
                    Layer().ModifyData(New UpdateStatement(ci.TableName, values, ci.KeyValues(obj)))
                End If
                For Each c As XPCollection In obj.xpoCollections.Values.ToArray()
                    c.SaveChanges()
                Next
            Finally
                _saving.Remove(obj)
            End Try
        End Sub

        Friend Sub DeleteObject(ByVal obj As XPBaseObject)
            If obj.xpoDeleted Then Return
            obj.xpoDeleted = True
            Dim ci As XPClassInfo = XPClassInfo.Get(obj.GetType())
            For Each a As XPAssociation In ci.Associations.Values
                If a.ManyToMany Then
                    If Not obj.xpoNew Then
                        Ensure("link " & a.Name, AddressOf a.LinkTable)
                        Layer().ModifyData(New DeleteStatement(a.Name, New Dictionary(Of String, Object) From {{a.PartnerCollection, ci.Key.GetValue(obj)}}))
                    End If
                ElseIf a.Aggregated Then
                    For Each child As XPBaseObject In obj.xpoGetCollection(a.PropertyName).Snapshot()
                        child.Delete()
                    Next
                End If
            Next
            If Not obj.xpoNew Then
                Layer().ModifyData(New DeleteStatement(ci.TableName, ci.KeyValues(obj)))
                _map.Remove(ci.Identity(ci.KeyValues(obj)))
            End If
            For Each m As XPMemberInfo In ci.Members
                Dim owner As XPBaseObject = If(m.IsReference AndAlso m.Association IsNot Nothing, DirectCast(m.GetValue(obj), XPBaseObject), Nothing)
                If owner Is Nothing Then Continue For
                For Each c As XPCollection In owner.xpoCollections.Values
                    If c.Association.Name = m.Association Then c.Forget(obj)
                Next
            Next
        End Sub

        ''' <summary>The stored objects of an owner's association end.</summary>
        Friend Function Associated(ByVal a As XPAssociation, ByVal owner As XPBaseObject) As List(Of Object)
            Dim ownerKey As Object = XPClassInfo.Get(owner.GetType()).Key.GetValue(owner)
            If Not a.ManyToMany Then
                Return Find(XPClassInfo.Get(a.ElementType), New BinaryOperator(a.Partner.Name, ownerKey, BinaryOperatorType.Equal), Nothing, 0, False)
            End If
            Ensure("link " & a.Name, AddressOf a.LinkTable)
            Dim data As SelectedData = Layer().SelectData(New SelectStatement(a.Name, New BinaryOperator(a.PartnerCollection, ownerKey, BinaryOperatorType.Equal), Nothing, Nothing, 0))
            Dim result As New List(Of Object)
            For Each row As Dictionary(Of String, Object) In data.ResultSet(0)
                Dim element As Object = If(row.ContainsKey(a.PropertyName), LoadByKey(a.ElementType, row(a.PropertyName)), Nothing)
                If element IsNot Nothing AndAlso Not result.Contains(element) Then result.Add(element)
            Next
            Return result
        End Function

        ''' <summary>Stores (add) or drops a many-to-many link between an owner and an element.</summary>
        Friend Sub Link(ByVal a As XPAssociation, ByVal owner As XPBaseObject, ByVal element As XPBaseObject, ByVal add As Boolean)
            Ensure("link " & a.Name, AddressOf a.LinkTable)
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {a.PropertyName, XPClassInfo.Get(element.GetType()).Key.GetValue(element)},
                {a.PartnerCollection, XPClassInfo.Get(owner.GetType()).Key.GetValue(owner)}}
            If Not add Then
                Layer().ModifyData(New DeleteStatement(a.Name, row))
                Return
            End If
            Dim both As New AndOperator
            For Each kv As KeyValuePair(Of String, Object) In row
                both.Operands.Add(New BinaryOperator(kv.Key, kv.Value, BinaryOperatorType.Equal))
            Next
            If Layer().SelectData(New SelectStatement(a.Name, both, Nothing, Nothing, 1)).ResultSet(0).Count = 0 Then
                Layer().ModifyData(New InsertStatement(a.Name, row, Nothing))
            End If
        End Sub
    End Class

End Namespace

' Stand-in for DevExpress XPO: SQL Server's storage. Each database is one XML file <name>.xpodb in the folder
' named by the setting SYNCRONIZER_DATA_DIR. A call re-reads the file when it changed on disk; a change rewrites
' it (temporary file, then replace) while holding <name>.xpodb.lock, so other sessions and processes see it.
' Format: <database name version><table name age identity><column name type key/>...<row column="value" .../>
' (a NULL column is left out of its row; values are invariant text, dates round-trip "o").
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB.Helpers

Namespace DevExpress.Xpo.DB

    Friend NotInheritable Class TableData
        Friend ReadOnly Name As String
        Friend Age As Long
        Friend Identity As Long
        Friend ReadOnly Columns As New List(Of DBColumn)
        Friend ReadOnly Keys As New List(Of String)
        Friend ReadOnly Rows As New List(Of Dictionary(Of String, Object))

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Friend Function ColumnType(ByVal name As String) As Type
            Dim c As DBColumn = Columns.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            Return If(c Is Nothing, Nothing, c.ColumnType)
        End Function

        Friend Function AddColumn(ByVal name As String, ByVal type As Type, ByVal key As Boolean) As Boolean
            If ColumnType(name) IsNot Nothing Then Return False
            Columns.Add(New DBColumn(name, type))
            If key Then Keys.Add(name)
            Return True
        End Function
    End Class

    Friend NotInheritable Class DatabaseFile
        Private Shared ReadOnly Opened As New Dictionary(Of String, DatabaseFile)
        Friend ReadOnly Name As String
        Friend ReadOnly Path As String
        Friend Version As Long
        Friend ReadOnly Tables As New Dictionary(Of String, TableData)(StringComparer.OrdinalIgnoreCase)
        Private _stamp As DateTime
        Private _length As Long = -1

        Private Sub New(ByVal name As String, ByVal path As String)
            Me.Name = name
            Me.Path = path
        End Sub

        ''' <summary>The one in-process copy of a database; lock it (SyncLock) around every use.</summary>
        Friend Shared Function Open(ByVal database As String) As DatabaseFile
            If String.IsNullOrEmpty(database) Then Throw New ArgumentException("The connection names no database (initial catalog).")
            Dim folder As String = Environment.GetEnvironmentVariable("SYNCRONIZER_DATA_DIR")
            If String.IsNullOrEmpty(folder) Then Throw New InvalidOperationException("SYNCRONIZER_DATA_DIR is not set: it names the folder that holds the databases (<name>.xpodb).")
            Dim file As String = IO.Path.GetFullPath(IO.Path.Combine(folder, database & ".xpodb"))
            SyncLock Opened
                Dim db As DatabaseFile = Nothing
                If Not Opened.TryGetValue(file, db) Then
                    db = New DatabaseFile(database, file)
                    Opened(file) = db
                End If
                Return db
            End SyncLock
        End Function

        Friend ReadOnly Property Exists As Boolean
            Get
                Return File.Exists(Path)
            End Get
        End Property

        ''' <summary>Makes the empty database unless another session or process made it first.</summary>
        Friend Sub Create()
            Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
            Using Lock(False)
                If Exists Then Return
                Tables.Clear()
                Version = 0
                Write()
            End Using
        End Sub

        ''' <summary>Re-reads the file if it changed on disk since this process last read or wrote it.</summary>
        Friend Sub Refresh()
            Dim info As New FileInfo(Path)
            If Not info.Exists Then Throw NotFound()
            If info.LastWriteTimeUtc = _stamp AndAlso info.Length = _length Then Return
            Dim doc As New XmlDocument()
            Using fs As New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                doc.Load(fs)
            End Using
            Tables.Clear()
            Version = Number(doc.DocumentElement, "version")
            For Each t As XmlElement In doc.DocumentElement.SelectNodes("table")
                Dim td As New TableData(t.GetAttribute("name"))
                td.Age = Number(t, "age")
                td.Identity = Number(t, "identity")
                For Each c As XmlElement In t.SelectNodes("column")
                    td.AddColumn(c.GetAttribute("name"), If(Type.GetType(c.GetAttribute("type")), GetType(String)), c.GetAttribute("key") = "true")
                Next
                For Each r As XmlElement In t.SelectNodes("row")
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each a As XmlAttribute In r.Attributes
                        Dim column As String = XmlConvert.DecodeName(a.LocalName)
                        row(column) = ParseValue(a.Value, If(td.ColumnType(column), GetType(String)))
                    Next
                    td.Rows.Add(row)
                Next
                Tables(td.Name) = td
            Next
            _stamp = info.LastWriteTimeUtc
            _length = info.Length
        End Sub

        Friend Function NotFound() As Exception
            Return New InvalidOperationException(String.Format("Cannot open database ""{0}"": it does not exist ({1}).", Name, Path))
        End Function

        ''' <summary>Forgets the in-memory copy, so the next Refresh reads the file again.</summary>
        Friend Sub Invalidate()
            _length = -1
        End Sub

        ''' <summary>Writes the whole database; the caller holds Lock.</summary>
        Friend Sub Write()
            Dim temp As String = Path & "." & Process.GetCurrentProcess().Id & ".tmp"
            Dim settings As New XmlWriterSettings With {.Indent = True}
            Using w As XmlWriter = XmlWriter.Create(temp, settings)
                w.WriteStartElement("database")
                w.WriteAttributeString("name", Name)
                w.WriteAttributeString("version", Version.ToString(CultureInfo.InvariantCulture))
                For Each td As TableData In Tables.Values
                    w.WriteStartElement("table")
                    w.WriteAttributeString("name", td.Name)
                    w.WriteAttributeString("age", td.Age.ToString(CultureInfo.InvariantCulture))
                    w.WriteAttributeString("identity", td.Identity.ToString(CultureInfo.InvariantCulture))
                    For Each c As DBColumn In td.Columns
                        w.WriteStartElement("column")
                        w.WriteAttributeString("name", c.Name)
                        w.WriteAttributeString("type", c.ColumnType.FullName)
                        If td.Keys.Contains(c.Name) Then w.WriteAttributeString("key", "true")
                        w.WriteEndElement()
                    Next
                    For Each row As Dictionary(Of String, Object) In td.Rows
                        w.WriteStartElement("row")
                        For Each kv As KeyValuePair(Of String, Object) In row
                            If kv.Value IsNot Nothing Then w.WriteAttributeString(XmlConvert.EncodeLocalName(kv.Key), FormatValue(kv.Value))
                        Next
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            End Using
            If File.Exists(Path) Then File.Replace(temp, Path, Nothing) Else File.Move(temp, Path)
            Dim info As New FileInfo(Path)
            _stamp = info.LastWriteTimeUtc
            _length = info.Length
        End Sub

        ''' <summary>Holds &lt;file&gt;.lock (made exclusively) until disposed; other processes wait for it.</summary>
        Friend Function Lock(Optional ByVal refresh As Boolean = True) As IDisposable
            Dim lockPath As String = Path & ".lock"
            Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(60)
            Do
                Try
                    Dim held As New FileLock(New FileStream(lockPath, FileMode.CreateNew, FileAccess.Write, FileShare.None), lockPath)
                    If refresh Then
                        Try
                            Me.Refresh()
                        Catch
                            held.Dispose()
                            Throw
                        End Try
                    End If
                    Return held
                Catch ex As IOException When TypeOf ex IsNot DirectoryNotFoundException AndAlso DateTime.UtcNow < deadline
                    ' A lock older than 30 seconds was left by a process that ended while holding it.
                    Try
                        If File.GetLastWriteTimeUtc(lockPath) < DateTime.UtcNow.AddSeconds(-30) Then File.Delete(lockPath)
                    Catch
                    End Try
                    Threading.Thread.Sleep(5)
                End Try
            Loop
        End Function

        Friend Function ChangedSince(ByVal version As Long) As TableAge()
            If version < 0 Then Return Nothing
            Return Tables.Values.Where(Function(t) t.Age > version).Select(Function(t) New TableAge(t.Name, t.Age)).ToArray()
        End Function

        Private Shared Function Number(ByVal e As XmlElement, ByVal name As String) As Long
            Dim v As Long
            Long.TryParse(e.GetAttribute(name), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
            Return v
        End Function

        Friend Shared Function FormatValue(ByVal v As Object) As String
            If TypeOf v Is DateTime Then Return DirectCast(v, DateTime).ToString("o", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), "true", "false")
            If TypeOf v Is Byte() Then Return Convert.ToBase64String(DirectCast(v, Byte()))
            If TypeOf v Is Double Then Return DirectCast(v, Double).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Friend Shared Function ParseValue(ByVal s As String, ByVal t As Type) As Object
            If t Is GetType(String) Then Return s
            If t Is GetType(DateTime) Then Return DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            If t Is GetType(Guid) Then Return New Guid(s)
            If t Is GetType(Boolean) Then Return XmlConvert.ToBoolean(s)
            If t Is GetType(Byte()) Then Return Convert.FromBase64String(s)
            Return Convert.ChangeType(s, t, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A value in the column's type (the type of the member that wrote it).</summary>
        Friend Shared Function ToColumn(ByVal v As Object, ByVal t As Type) As Object
            If v Is Nothing OrElse t Is Nothing OrElse t.IsInstanceOfType(v) Then Return v
            If TypeOf v Is String Then Return ParseValue(DirectCast(v, String), t)
            If t Is GetType(String) Then Return FormatValue(v)
            Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
        End Function

        Private NotInheritable Class FileLock
            Implements IDisposable
            Private ReadOnly _stream As FileStream
            Private ReadOnly _path As String
            Friend Sub New(ByVal stream As FileStream, ByVal path As String)
                _stream = stream
                _path = path
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                _stream.Dispose()
                File.Delete(_path)
            End Sub
        End Class
    End Class

    ''' <summary>The provider behind both connection strings: one database file, change ages per table.</summary>
    Friend NotInheritable Class FileDataStore
        Inherits DataStoreSerializedBase
        Implements ICachedDataStore, ICacheToCacheCommunicationCore

        Private ReadOnly _db As DatabaseFile
        Private ReadOnly _option As AutoCreateOption

        Friend Sub New(ByVal database As String, ByVal autoCreateOption As AutoCreateOption)
            _db = DatabaseFile.Open(database)
            _option = autoCreateOption
        End Sub

        Public Overrides ReadOnly Property AutoCreateOption As AutoCreateOption
            Get
                Return _option
            End Get
        End Property

        Protected Overrides Function ProcessUpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables As DBTable()) As UpdateSchemaResult
            SyncLock _db
                Return Schema(dontCreateIfFirstTableNotExist, tables)
            End SyncLock
        End Function

        Protected Overrides Function ProcessSelectData(ByVal ParamArray selects As SelectStatement()) As SelectedData
            SyncLock _db
                _db.Refresh()
                Return Query(selects)
            End SyncLock
        End Function

        Protected Overrides Function ProcessModifyData(ByVal ParamArray dmlStatements As ModificationStatement()) As ModificationResult
            SyncLock _db
                Return Modify(dmlStatements, -1, Nothing, Nothing)
            End SyncLock
        End Function

        ''' <summary>Opens the database (making it where allowed) and adds the missing tables and columns.</summary>
        Private Function Schema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal tables As DBTable()) As UpdateSchemaResult
            If Not _db.Exists Then
                If _option <> AutoCreateOption.DatabaseAndSchema Then Throw _db.NotFound()
                _db.Create()
            End If
            _db.Refresh()
            If tables Is Nothing OrElse tables.Length = 0 Then Return UpdateSchemaResult.SchemaExists
            If dontCreateIfFirstTableNotExist AndAlso Not _db.Tables.ContainsKey(tables(0).Name) Then Return UpdateSchemaResult.FirstTableNotExists
            If tables.All(Function(t) _db.Tables.ContainsKey(t.Name) AndAlso t.Columns.All(Function(c) _db.Tables(t.Name).ColumnType(c.Name) IsNot Nothing)) Then Return UpdateSchemaResult.SchemaExists
            Using _db.Lock()
                For Each t As DBTable In tables
                    Dim td As TableData = Table(t.Name)
                    For Each c As DBColumn In t.Columns
                        td.AddColumn(c.Name, c.ColumnType, t.Keys.Contains(c.Name))
                    Next
                Next
                _db.Write()
            End Using
            Return UpdateSchemaResult.SchemaExists
        End Function

        Private Function Table(ByVal name As String) As TableData
            Dim td As TableData = Nothing
            If Not _db.Tables.TryGetValue(name, td) Then
                td = New TableData(name)
                _db.Tables(name) = td
            End If
            Return td
        End Function

        Private Function Query(ByVal selects As SelectStatement()) As SelectedData
            Dim result As New SelectedData
            For Each s As SelectStatement In selects
                Dim td As TableData = Nothing
                Dim rows As IEnumerable(Of Dictionary(Of String, Object)) = New Dictionary(Of String, Object)() {}
                If _db.Tables.TryGetValue(s.Table, td) Then rows = td.Rows
                rows = rows.Where(Function(r) (s.ObjectTypes Is Nothing OrElse Not r.ContainsKey(ObjectTypeColumn) OrElse s.ObjectTypes.Contains(CStr(r(ObjectTypeColumn)))) AndAlso
                                              (s.Condition Is Nothing OrElse s.Condition.Fit(r)))
                If s.Sorting IsNot Nothing AndAlso s.Sorting.Count > 0 Then rows = rows.OrderBy(Function(r) r, New RowComparer(s.Sorting))
                If s.Top > 0 Then rows = rows.Take(s.Top)
                result.ResultSet.Add(rows.Select(Function(r) New Dictionary(Of String, Object)(r, StringComparer.OrdinalIgnoreCase)).ToList())
            Next
            Return result
        End Function

        ''' <summary>The column that names each row's class, so one table holds a class and its subclasses.</summary>
        Friend Const ObjectTypeColumn As String = "ObjectType"

        ''' <summary>Applies the statements as one change (one new version); reports the tables changed since 'since' before it.</summary>
        Private Function Modify(ByVal dml As ModificationStatement(), ByVal since As Long, ByRef changed As TableAge(), ByVal dirty As String()) As ModificationResult
            Dim result As New ModificationResult
            Using _db.Lock()
                Try
                    changed = _db.ChangedSince(since)
                    Dim version As Long = _db.Version + 1
                    For Each name As String In If(dirty, New String() {})
                        If _db.Tables.ContainsKey(name) Then _db.Tables(name).Age = version
                    Next
                    For Each st As ModificationStatement In If(dml, New ModificationStatement() {})
                        Dim td As TableData = Table(st.Table)
                        Dim matches As List(Of Dictionary(Of String, Object)) = Nothing
                        If st.Where IsNot Nothing Then matches = td.Rows.FindAll(Function(r) st.Where.All(Function(w) r.ContainsKey(w.Key) AndAlso CriteriaOperator.SqlEquals(r(w.Key), w.Value)))
                        If TypeOf st Is InsertStatement Then
                            Dim ins As InsertStatement = DirectCast(st, InsertStatement)
                            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            If ins.IdentityColumn IsNot Nothing Then
                                td.Identity += 1
                                td.AddColumn(ins.IdentityColumn, GetType(Integer), True)
                                row(ins.IdentityColumn) = DatabaseFile.ToColumn(td.Identity, td.ColumnType(ins.IdentityColumn))
                                result.Identities.Add(row(ins.IdentityColumn))
                            End If
                            SetValues(td, row, st.Values)
                            If td.Keys.Count > 0 AndAlso td.Rows.Exists(Function(r) td.Keys.All(Function(k) r.ContainsKey(k) AndAlso row.ContainsKey(k) AndAlso CriteriaOperator.SqlEquals(r(k), row(k)))) Then
                                Throw New InvalidOperationException(String.Format("Violation of PRIMARY KEY constraint: table ""{0}"" already holds this key.", td.Name))
                            End If
                            td.Rows.Add(row)
                        ElseIf TypeOf st Is UpdateStatement Then
                            If matches.Count = 0 Then Throw New InvalidOperationException(String.Format("The row to update in ""{0}"" no longer exists (deleted by another session or process).", td.Name))
                            For Each row As Dictionary(Of String, Object) In matches
                                SetValues(td, row, st.Values)
                            Next
                        Else
                            td.Rows.RemoveAll(Function(r) matches.Contains(r))
                            If matches.Count = 0 Then Continue For
                        End If
                        td.Age = version
                    Next
                    _db.Version = version
                    _db.Write()
                Catch
                    _db.Invalidate()
                    Throw
                End Try
            End Using
            Return result
        End Function

        Private Shared Sub SetValues(ByVal td As TableData, ByVal row As Dictionary(Of String, Object), ByVal values As Dictionary(Of String, Object))
            For Each kv As KeyValuePair(Of String, Object) In values
                If td.ColumnType(kv.Key) Is Nothing Then td.AddColumn(kv.Key, If(kv.Value Is Nothing, GetType(String), kv.Value.GetType()), False)
                row(kv.Key) = DatabaseFile.ToColumn(kv.Value, td.ColumnType(kv.Key))
            Next
        End Sub

        Private Function CacheUpdateSchema(ByVal cookie As DataCacheCookie, ByVal tables As DBTable(), ByVal dontCreateIfFirstTableNotExist As Boolean) As DataCacheUpdateSchemaResult Implements ICacheToCacheCommunicationCore.UpdateSchema
            SyncLock _db
                Dim r As New DataCacheUpdateSchemaResult
                r.UpdateSchemaResult = Schema(dontCreateIfFirstTableNotExist, tables)
                Return Finish(r, cookie)
            End SyncLock
        End Function

        Private Function CacheSelectData(ByVal cookie As DataCacheCookie, ByVal selects As SelectStatement()) As DataCacheSelectDataResult Implements ICacheToCacheCommunicationCore.SelectData
            SyncLock _db
                _db.Refresh()
                Dim r As New DataCacheSelectDataResult
                r.SelectedData = Query(selects)
                Return Finish(r, cookie)
            End SyncLock
        End Function

        Private Function CacheModifyData(ByVal cookie As DataCacheCookie, ByVal dmlStatements As ModificationStatement()) As DataCacheModificationResult Implements ICacheToCacheCommunicationCore.ModifyData
            SyncLock _db
                Dim r As New DataCacheModificationResult
                r.ModificationResult = Modify(dmlStatements, cookie.Version, r.UpdatedTableAges, Nothing)
                r.Cookie = New DataCacheCookie(_db.Version)
                Return r
            End SyncLock
        End Function

        Private Function CacheNotifyDirtyTables(ByVal cookie As DataCacheCookie, ByVal ParamArray dirtyTablesNames As String()) As DataCacheResult Implements ICacheToCacheCommunicationCore.NotifyDirtyTables
            SyncLock _db
                Dim r As New DataCacheResult
                If dirtyTablesNames IsNot Nothing AndAlso dirtyTablesNames.Length > 0 Then
                    Modify(Nothing, cookie.Version, r.UpdatedTableAges, dirtyTablesNames)
                    r.Cookie = New DataCacheCookie(_db.Version)
                    Return r
                End If
                _db.Refresh()
                Return Finish(r, cookie)
            End SyncLock
        End Function

        ''' <summary>Tables changed since the caller's cookie, and a cookie for now (caller holds the database).</summary>
        Private Function Finish(Of T As DataCacheResult)(ByVal r As T, ByVal cookie As DataCacheCookie) As T
            r.UpdatedTableAges = _db.ChangedSince(cookie.Version)
            r.Cookie = New DataCacheCookie(_db.Version)
            Return r
        End Function

        Private NotInheritable Class RowComparer
            Implements IComparer(Of Dictionary(Of String, Object))
            Private ReadOnly _columns As IList(Of String)
            Friend Sub New(ByVal columns As IList(Of String))
                _columns = columns
            End Sub
            Public Function Compare(ByVal x As Dictionary(Of String, Object), ByVal y As Dictionary(Of String, Object)) As Integer Implements IComparer(Of Dictionary(Of String, Object)).Compare
                For Each c As String In _columns
                    Dim a As Object = Nothing, b As Object = Nothing
                    x.TryGetValue(c, a)
                    y.TryGetValue(c, b)
                    Dim d As Integer = CriteriaOperator.SqlCompare(a, b)
                    If d <> 0 Then Return d
                Next
                Return 0
            End Function
        End Class
    End Class

End Namespace

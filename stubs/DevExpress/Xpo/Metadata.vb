' Stand-in for DevExpress XPO: class metadata read by reflection (DevExpress.Xpo.Metadata). A persistent class
' is stored in the table of its topmost persistent base class (the class name, or its Persistent name) with an
' ObjectType column; its columns are its public read/write properties and public fields, minus NonPersistent.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports DevExpress.Xpo.DB

Namespace DevExpress.Xpo.Metadata

    Public NotInheritable Class XPClassInfo
        Private Shared ReadOnly Infos As New Dictionary(Of Type, XPClassInfo)
        Friend ReadOnly ClassType As Type
        Friend ReadOnly TableName As String
        Friend ReadOnly TypeName As String
        ''' <summary>The persistent members, key first.</summary>
        Friend ReadOnly Members As New List(Of XPMemberInfo)
        Friend ReadOnly Key As XPMemberInfo
        ''' <summary>Association collection ends by property name.</summary>
        Friend ReadOnly Associations As New Dictionary(Of String, XPAssociation)(StringComparer.OrdinalIgnoreCase)
        Private _typeNames As ICollection(Of String)
        Private _assemblyCount As Integer

        Friend Shared Function [Get](ByVal t As Type) As XPClassInfo
            SyncLock Infos
                Dim ci As XPClassInfo = Nothing
                If Not Infos.TryGetValue(t, ci) Then
                    ci = New XPClassInfo(t)
                    Infos(t) = ci
                End If
                Return ci
            End SyncLock
        End Function

        Private Sub New(ByVal t As Type)
            ClassType = t
            TypeName = ObjectTypeOf(t)
            Dim root As Type = t
            While IsPersistent(root.BaseType)
                root = root.BaseType
            End While
            Dim table As PersistentAttribute = root.GetCustomAttribute(Of PersistentAttribute)(False)
            TableName = If(table IsNot Nothing AndAlso table.MapTo IsNot Nothing, table.MapTo, root.Name)
            Dim levels As New List(Of Type)
            Dim level As Type = t
            While level IsNot Nothing
                levels.Insert(0, level)
                level = level.BaseType
            End While
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
            For Each level In levels
                If level Is GetType(XPObject) Then Add(New XPMemberInfo(level.GetField("xpoOid", BindingFlags.NonPublic Or BindingFlags.Instance), "Oid"))
                If Not IsPersistent(level) Then Continue For
                For Each f As FieldInfo In level.GetFields(flags)
                    If Not f.IsInitOnly AndAlso Not f.IsLiteral AndAlso Not f.IsDefined(GetType(NonPersistentAttribute), True) Then Add(New XPMemberInfo(f, Nothing))
                Next
                For Each p As PropertyInfo In level.GetProperties(flags)
                    If p.GetIndexParameters().Length > 0 OrElse p.IsDefined(GetType(NonPersistentAttribute), True) Then Continue For
                    Dim a As AssociationAttribute = p.GetCustomAttribute(Of AssociationAttribute)(True)
                    If a IsNot Nothing AndAlso GetType(XPCollection).IsAssignableFrom(p.PropertyType) Then
                        Associations(p.Name) = New XPAssociation(t, p, a)
                    ElseIf p.CanRead AndAlso p.GetSetMethod() IsNot Nothing Then
                        Add(New XPMemberInfo(p, Nothing))
                    End If
                Next
            Next
            Key = Members.Find(Function(m) m.IsKey)
            If Key Is Nothing Then Throw New InvalidOperationException(t.FullName & " has no key member.")
        End Sub

        Private Sub Add(ByVal m As XPMemberInfo)
            If Members.Exists(Function(x) String.Equals(x.Name, m.Name, StringComparison.OrdinalIgnoreCase)) Then Return
            If m.IsKey Then Members.Insert(0, m) Else Members.Add(m)
        End Sub

        ''' <summary>Classes of the project (not this stand-in's bases) that derive from XPBaseObject.</summary>
        Friend Shared Function IsPersistent(ByVal t As Type) As Boolean
            Return t IsNot Nothing AndAlso GetType(XPBaseObject).IsAssignableFrom(t) AndAlso t.Assembly IsNot GetType(XPBaseObject).Assembly
        End Function

        ''' <summary>The ObjectType column's value for a class: "Namespace.Class, Assembly".</summary>
        Private Shared Function ObjectTypeOf(ByVal t As Type) As String
            Return t.FullName & ", " & t.Assembly.GetName().Name
        End Function

        Friend Shared Function ResolveType(ByVal name As String) As Type
            Dim t As Type = Type.GetType(name, False)
            If t IsNot Nothing Then Return t
            Dim full As String = name.Split(","c)(0).Trim()
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                t = asm.GetType(full, False)
                If t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>Every persistent class in the loaded assemblies that use this stand-in.</summary>
        Friend Shared Function PersistentTypes() As List(Of Type)
            Dim xpo As Assembly = GetType(XPBaseObject).Assembly
            Dim result As New List(Of Type)
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If asm Is xpo OrElse asm.IsDynamic OrElse Not asm.GetReferencedAssemblies().Any(Function(n) n.Name = xpo.GetName().Name) Then Continue For
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(x) x IsNot Nothing).ToArray()
                End Try
                result.AddRange(types.Where(Function(x) x.IsClass AndAlso Not x.ContainsGenericParameters AndAlso IsPersistent(x)))
            Next
            Return result
        End Function

        ''' <summary>ObjectType values of this class and its subclasses (what a query for this class returns).</summary>
        Friend Function TypeNames() As ICollection(Of String)
            Dim n As Integer = AppDomain.CurrentDomain.GetAssemblies().Length
            If _typeNames Is Nothing OrElse n <> _assemblyCount Then
                Dim names As New HashSet(Of String) From {TypeName}
                For Each t As Type In PersistentTypes()
                    If ClassType.IsAssignableFrom(t) Then names.Add(ObjectTypeOf(t))
                Next
                _typeNames = names
                _assemblyCount = n
            End If
            Return _typeNames
        End Function

        Friend Function Table() As DBTable
            Dim t As New DBTable(TableName)
            For Each m As XPMemberInfo In Members
                m.AddColumns(t)
            Next
            t.AddColumn(FileDataStore.ObjectTypeColumn, GetType(String))
            Return t
        End Function

        ''' <summary>The column of a property path ("Name" or "Structure.Field"); other text is left as it is.</summary>
        Friend Function ColumnOf(ByVal path As String) As String
            Dim m As XPMemberInfo = Members.Find(Function(x) String.Equals(x.Name, path.Split("."c)(0), StringComparison.OrdinalIgnoreCase))
            Return If(m Is Nothing, path, m.ColumnOf(path))
        End Function

        Friend Function KeyValues(ByVal o As Object) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Key.Store(o, values)
            Return values
        End Function

        ''' <summary>Identity-map key of a row or of key values: table and key text.</summary>
        Friend Function Identity(ByVal values As IDictionary(Of String, Object)) As String
            Dim parts As New List(Of String) From {TableName}
            For Each c As String In Key.Columns()
                Dim v As Object = Nothing
                values.TryGetValue(c, v)
                parts.Add(If(v Is Nothing, "", DatabaseFile.FormatValue(v)))
            Next
            Return String.Join(ChrW(1), parts)
        End Function
    End Class

    ''' <summary>One persistent member: a value column, a reference (the target's key) or a structure (one column per field).</summary>
    Friend NotInheritable Class XPMemberInfo
        Friend ReadOnly Name As String
        Friend ReadOnly Column As String
        Friend ReadOnly MemberType As Type
        Friend ReadOnly IsKey As Boolean
        Friend ReadOnly AutoGenerate As Boolean
        ''' <summary>For the reference end of an association: its name.</summary>
        Friend ReadOnly Association As String
        Private ReadOnly _field As FieldInfo
        Private ReadOnly _property As PropertyInfo
        Private ReadOnly _parts As List(Of KeyValuePair(Of FieldInfo, String))

        ''' <summary>keyName: the member is XPObject's generated integer key, stored under that name.</summary>
        Friend Sub New(ByVal m As MemberInfo, ByVal keyName As String)
            _field = TryCast(m, FieldInfo)
            _property = TryCast(m, PropertyInfo)
            MemberType = If(_field IsNot Nothing, _field.FieldType, _property.PropertyType)
            Dim p As PersistentAttribute = m.GetCustomAttribute(Of PersistentAttribute)(True)
            Dim k As KeyAttribute = m.GetCustomAttribute(Of KeyAttribute)(True)
            Dim a As AssociationAttribute = m.GetCustomAttribute(Of AssociationAttribute)(True)
            Name = If(keyName, m.Name)
            Column = If(keyName, If(p IsNot Nothing AndAlso p.MapTo IsNot Nothing, p.MapTo, m.Name))
            IsKey = keyName IsNot Nothing OrElse k IsNot Nothing
            AutoGenerate = keyName IsNot Nothing OrElse (k IsNot Nothing AndAlso k.AutoGenerate)
            If a IsNot Nothing Then Association = a.Name
            If MemberType.IsValueType AndAlso Not MemberType.IsPrimitive AndAlso Not MemberType.IsEnum AndAlso MemberType.Namespace <> "System" Then
                _parts = New List(Of KeyValuePair(Of FieldInfo, String))
                For Each f As FieldInfo In MemberType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                    Dim fp As PersistentAttribute = f.GetCustomAttribute(Of PersistentAttribute)(True)
                    _parts.Add(New KeyValuePair(Of FieldInfo, String)(f, If(fp IsNot Nothing AndAlso fp.MapTo IsNot Nothing, fp.MapTo, f.Name)))
                Next
            End If
        End Sub

        Friend ReadOnly Property IsReference As Boolean
            Get
                Return XPClassInfo.IsPersistent(MemberType)
            End Get
        End Property

        Friend Function GetValue(ByVal o As Object) As Object
            Return If(_field IsNot Nothing, _field.GetValue(o), _property.GetValue(o, Nothing))
        End Function

        Friend Sub SetValue(ByVal o As Object, ByVal value As Object)
            If _field IsNot Nothing Then _field.SetValue(o, value) Else _property.SetValue(o, value, Nothing)
        End Sub

        Friend Function Columns() As IEnumerable(Of String)
            If _parts Is Nothing Then Return New String() {Column}
            Return _parts.Select(Function(x) x.Value)
        End Function

        Friend Function ColumnOf(ByVal path As String) As String
            Dim dot As Integer = path.IndexOf("."c)
            If _parts Is Nothing OrElse dot < 0 Then Return Column
            Dim part As KeyValuePair(Of FieldInfo, String) = _parts.Find(Function(x) String.Equals(x.Key.Name, path.Substring(dot + 1), StringComparison.OrdinalIgnoreCase))
            Return If(part.Key Is Nothing, path, part.Value)
        End Function

        Friend Sub AddColumns(ByVal t As DBTable)
            If _parts Is Nothing Then
                t.AddColumn(Column, ColumnType(MemberType), IsKey)
            Else
                For Each part As KeyValuePair(Of FieldInfo, String) In _parts
                    t.AddColumn(part.Value, ColumnType(part.Key.FieldType), IsKey)
                Next
            End If
        End Sub

        ''' <summary>How a member type is stored: enums as their integer, references as the target's key.</summary>
        Friend Shared Function ColumnType(ByVal t As Type) As Type
            If t.IsEnum Then Return [Enum].GetUnderlyingType(t)
            If XPClassInfo.IsPersistent(t) Then Return ColumnType(XPClassInfo.Get(t).Key.MemberType)
            Return t
        End Function

        ''' <summary>Writes the member's current value into the row values.</summary>
        Friend Sub Store(ByVal o As Object, ByVal values As IDictionary(Of String, Object))
            Dim v As Object = GetValue(o)
            If _parts Is Nothing Then
                values(Column) = ToStore(v)
            Else
                For Each part As KeyValuePair(Of FieldInfo, String) In _parts
                    values(part.Value) = If(v Is Nothing, Nothing, ToStore(part.Key.GetValue(v)))
                Next
            End If
        End Sub

        Private Shared Function ToStore(ByVal v As Object) As Object
            If TypeOf v Is [Enum] Then Return Convert.ChangeType(v, [Enum].GetUnderlyingType(v.GetType()))
            If TypeOf v Is XPBaseObject Then Return XPClassInfo.Get(v.GetType()).Key.GetValue(v)
            Return v
        End Function

        ''' <summary>Sets the member from a row, loading a referenced object through the session.</summary>
        Friend Sub Load(ByVal o As Object, ByVal row As IDictionary(Of String, Object), ByVal session As Session)
            If _parts IsNot Nothing Then
                ' Held as ValueType: an Object variable would hand FieldInfo.SetValue a copy of the box.
                Dim boxed As ValueType = DirectCast(Activator.CreateInstance(MemberType), ValueType)
                For Each part As KeyValuePair(Of FieldInfo, String) In _parts
                    part.Key.SetValue(boxed, FromStore(Cell(row, part.Value), part.Key.FieldType))
                Next
                SetValue(o, boxed)
            ElseIf IsReference Then
                Dim key As Object = Cell(row, Column)
                SetValue(o, If(key Is Nothing, Nothing, session.LoadByKey(MemberType, key)))
            Else
                SetValue(o, FromStore(Cell(row, Column), MemberType))
            End If
        End Sub

        Private Shared Function Cell(ByVal row As IDictionary(Of String, Object), ByVal column As String) As Object
            Dim v As Object = Nothing
            row.TryGetValue(column, v)
            Return v
        End Function

        Friend Shared Function FromStore(ByVal v As Object, ByVal t As Type) As Object
            If v Is Nothing Then Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            If t.IsEnum Then Return [Enum].ToObject(t, v)
            Return DatabaseFile.ToColumn(v, t)
        End Function
    End Class

    ''' <summary>A collection end: its elements hold a reference to the owner (one-to-many) or a collection of owners (many-to-many, kept in a link table named after the association).</summary>
    Friend NotInheritable Class XPAssociation
        Friend ReadOnly Name As String
        Friend ReadOnly OwnerType As Type
        Friend ReadOnly PropertyName As String
        Friend ReadOnly ElementType As Type
        Friend ReadOnly Aggregated As Boolean
        Private _resolved As Boolean
        Private _partner As XPMemberInfo
        Private _partnerCollection As String

        Friend Sub New(ByVal owner As Type, ByVal p As PropertyInfo, ByVal a As AssociationAttribute)
            Name = a.Name
            OwnerType = owner
            PropertyName = p.Name
            ElementType = a.ElementType
            Aggregated = p.IsDefined(GetType(AggregatedAttribute), True)
            If ElementType Is Nothing Then Throw New InvalidOperationException(String.Format("Association ""{0}"" on {1}.{2} names no element type.", Name, owner.Name, p.Name))
        End Sub

        Private Sub Resolve()
            If _resolved Then Return
            Dim other As XPClassInfo = XPClassInfo.Get(ElementType)
            _partner = other.Members.Find(Function(m) m.IsReference AndAlso m.Association = Name)
            If _partner Is Nothing Then _partnerCollection = other.Associations.Values.Where(Function(x) x.Name = Name).Select(Function(x) x.PropertyName).FirstOrDefault()
            If _partner Is Nothing AndAlso _partnerCollection Is Nothing Then Throw New InvalidOperationException(String.Format("Association ""{0}"" has no other end on {1}.", Name, ElementType.Name))
            _resolved = True
        End Sub

        ''' <summary>One-to-many: the element's member that refers to the owner.</summary>
        Friend ReadOnly Property Partner As XPMemberInfo
            Get
                Resolve()
                Return _partner
            End Get
        End Property

        ''' <summary>Many-to-many: the element's collection property; also the link column of owner keys.</summary>
        Friend ReadOnly Property PartnerCollection As String
            Get
                Resolve()
                Return _partnerCollection
            End Get
        End Property

        Friend ReadOnly Property ManyToMany As Boolean
            Get
                Return PartnerCollection IsNot Nothing
            End Get
        End Property

        ''' <summary>Many-to-many link table: column PropertyName holds element keys, column PartnerCollection owner keys.</summary>
        Friend Function LinkTable() As DBTable
            Dim t As New DBTable(Name)
            t.AddColumn(PropertyName, XPMemberInfo.ColumnType(ElementType))
            t.AddColumn(PartnerCollection, XPMemberInfo.ColumnType(OwnerType))
            Return t
        End Function
    End Class

End Namespace

' Stand-in for DevExpress XPO: the mapping attributes the persistent classes carry.
Namespace DevExpress.Xpo

    ''' <summary>Column size. The file store keeps text of any length, so the size is only recorded.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class SizeAttribute
        Inherits Attribute
        Public Const Unlimited As Integer = -1
        Friend ReadOnly Size As Integer
        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub
    End Class

    ''' <summary>Pairs a collection end with its reference or collection end by name.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class AssociationAttribute
        Inherits Attribute
        Friend ReadOnly Name As String
        Friend ReadOnly ElementType As Type
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public Sub New(ByVal name As String, ByVal elementType As Type)
            Me.Name = name
            Me.ElementType = elementType
        End Sub
    End Class

    ''' <summary>The collection's objects are saved and deleted with their owner.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class AggregatedAttribute
        Inherits Attribute
    End Class

    ''' <summary>On a class: its table name. On a member: its column name (or just "stored").</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class PersistentAttribute
        Inherits Attribute
        Friend ReadOnly MapTo As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal mapTo As String)
            Me.MapTo = mapTo
        End Sub
    End Class

    ''' <summary>The key member; autoGenerate gives a new Guid or the next integer on first save.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class KeyAttribute
        Inherits Attribute
        Friend ReadOnly AutoGenerate As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal autoGenerate As Boolean)
            Me.AutoGenerate = autoGenerate
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class NonPersistentAttribute
        Inherits Attribute
    End Class

    ''' <summary>Recorded only: the file store writes whole rows and has no lock column.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class OptimisticLockingAttribute
        Inherits Attribute
        Friend ReadOnly Enabled As Boolean
        Public Sub New(ByVal enabled As Boolean)
            Me.Enabled = enabled
        End Sub
    End Class

End Namespace

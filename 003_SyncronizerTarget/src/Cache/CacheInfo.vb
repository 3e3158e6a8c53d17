Namespace Cache
''' <summary>
''' Counters a cache's Sync hands back: rows created and updated, and host rows found active or
''' inactive.
''' </summary>
Public Class CacheInfo

    Public Property Created As Integer
    Public Property Updated As Integer
    Public Property Active As Integer
    Public Property Inactive As Integer

    Public Sub Clear()
        Created = 0
        Updated = 0
        Active = 0
        Inactive = 0
    End Sub

End Class
End Namespace

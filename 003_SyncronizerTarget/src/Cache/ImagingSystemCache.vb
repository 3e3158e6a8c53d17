Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo

Namespace Cache
''' <summary>
''' Refreshes cached ImageSystem rows from RVAAREL1, one host row per imaging system: the system code
''' in column 0, its description in column 2, and a non-blank column 9 meaning active.
''' </summary>
Public Class ImagingSystemCache
    Inherits CodeTableCache

    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        MyBase.New(c, s, "RVAAREL1", GetType(ImageSystem), 2, 9)
    End Sub

End Class
End Namespace

Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo

Namespace Cache
''' <summary>
''' Refreshes cached DocumentType rows from RVDOCTPF, one host row per document type: the type code
''' in column 0, its description in column 1, and a non-blank column 2 meaning active.
''' </summary>
Public Class DocumentTypeCache
    Inherits CodeTableCache

    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        MyBase.New(c, s, "RVDOCTPF", GetType(DocumentType), 1, 2)
    End Sub

End Class
End Namespace

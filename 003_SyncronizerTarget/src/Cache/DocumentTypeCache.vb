Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo

Namespace Cache
''' <summary>
''' Refreshes cached DocumentType rows from RVDOCTPF, one host row per document type: the type code
''' in column 0, its description in column 1, and a non-blank column 2 meaning active.
''' </summary>
Public Class DocumentTypeCache

    Private iConnection As iSeriesConnection
    Private session As Session

    Private r As New Syncronizer.ServicesFramework.ServiceReporter()

    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        iConnection = c
        session = s
    End Sub

    Public Function Sync(Optional ByRef CacheInfo As CacheInfo = Nothing) As Boolean
        Try
            Dim cinfo As New CacheInfo
            cinfo.Clear()

            If Not Me.session Is Nothing Then
                Dim objInfo As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(GetType(DocumentType))
                session.DropCache()

                With iConnection.ExecuteSQL("SELECT * FROM RVDOCTPF")
                    r.TraceWrite("Refreshing internal cache from target")
                    While .Read
                        Dim oper As DevExpress.Data.Filtering.CriteriaOperator = New DevExpress.Data.Filtering.BinaryOperator("ID", .GetString(0).Trim, DevExpress.Data.Filtering.BinaryOperatorType.Equal)
                        Dim SortC As New SortingCollection
                        SortC.Add(New SortProperty("ID", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        Dim objects As System.Collections.ICollection = Me.session.GetObjects(objInfo, oper, SortC, 1, False, True)
                        Dim oData As DocumentType
                        If objects.Count = 0 Then
                            cinfo.Created += 1
                            oData = New DocumentType(session)
                        Else
                            cinfo.Updated += 1
                            oData = objects(0)
                        End If

                        oData.ID = .GetString(0).Trim
                        oData.Description = .GetString(1).Trim
                        oData.Active = .GetString(2).Trim <> String.Empty
                        If oData.Active Then
                            cinfo.Active += 1
                        Else
                            cinfo.Inactive += 1
                        End If
                        oData.Save()
                    End While
                    .Close()
                End With
                GC.Collect()

                CacheInfo = cinfo
            Else
                r.TraceWrite("Could not connect to Database server.  Please check connection string.")
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace

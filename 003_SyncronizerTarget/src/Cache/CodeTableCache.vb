Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo

Namespace Cache
''' <summary>
''' Refreshes cached rows of a code table (ID, Description, Active) from a host table, one host row
''' per code: the code in column 0, its description and a non-blank active column at the given places.
''' </summary>
Public MustInherit Class CodeTableCache

    Private iConnection As iSeriesConnection
    Private session As Session
    Private ReadOnly table As String
    Private ReadOnly dataType As Type
    Private ReadOnly descriptionColumn As Integer
    Private ReadOnly activeColumn As Integer

    Private r As New Syncronizer.ServicesFramework.ServiceReporter()

    Protected Sub New(ByRef c As iSeriesConnection, ByRef s As Session, ByVal table As String, ByVal dataType As Type, ByVal descriptionColumn As Integer, ByVal activeColumn As Integer)
        iConnection = c
        session = s
        Me.table = table
        Me.dataType = dataType
        Me.descriptionColumn = descriptionColumn
        Me.activeColumn = activeColumn
    End Sub

    Public Function Sync(Optional ByRef CacheInfo As CacheInfo = Nothing) As Boolean
        Try
            Dim cinfo As New CacheInfo
            cinfo.Clear()

            If Not Me.session Is Nothing Then
                Dim objInfo As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(dataType)
                session.DropCache()

                With iConnection.ExecuteSQL("SELECT * FROM " & table)
                    r.TraceWrite("Refreshing internal cache from target")
                    While .Read
                        Dim oper As DevExpress.Data.Filtering.CriteriaOperator = New DevExpress.Data.Filtering.BinaryOperator("ID", .GetString(0).Trim, DevExpress.Data.Filtering.BinaryOperatorType.Equal)
                        Dim SortC As New SortingCollection
                        SortC.Add(New SortProperty("ID", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        Dim objects As System.Collections.ICollection = Me.session.GetObjects(objInfo, oper, SortC, 1, False, True)
                        Dim oData As Object
                        If objects.Count = 0 Then
                            cinfo.Created += 1
                            oData = Activator.CreateInstance(dataType, session)
                        Else
                            cinfo.Updated += 1
                            oData = objects(0)
                        End If

                        oData.ID = .GetString(0).Trim
                        oData.Description = .GetString(descriptionColumn).Trim
                        oData.Active = .GetString(activeColumn).Trim <> String.Empty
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
            r.TraceWriteException(ex)
            Return False
        End Try
    End Function

End Class
End Namespace

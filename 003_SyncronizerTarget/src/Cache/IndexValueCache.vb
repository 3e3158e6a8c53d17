' Mirrors rows of the host table RVSYSVPF into persisted IndexValue objects, each identified by
' system code, index number and value. Sync copies every host row except those whose value is
' '<DEF>', creating or updating one object per row. It then deletes each cached object for which
' TargetExists finds no matching host row. TargetExists runs one query per cached object through
' the connection given to the constructor.
Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo

Namespace Cache
Public Class IndexValueCache

    Private iConnection As iSeriesConnection
    Private session As Session

    Private r As New Syncronizer.ServicesFramework.ServiceReporter()

    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        iConnection = c
        session = s
    End Sub

    ''' <summary>
    ''' Returns True only for a one-character SystemID, an Index from 0 to 7 and a non-blank Value
    ''' that match a host row after trimming. With no matching row the function ends without Return
    ''' and so yields False. Exceptions are rethrown, and inside Sync's cleanup they end the run
    ''' with False.
    ''' </summary>
    Public Function TargetExists(ByVal SystemID As String, ByVal Index As Integer, ByVal Value As String) As Boolean
        Try
            If SystemID.Length > 1 Or SystemID.Length <= 0 Then
                Return False
            End If

            If Index < 0 Or Index > 7 Then
                Return False
            End If

            If Value.Trim = String.Empty Then
                Return False
            End If
            With iConnection.ExecuteSQL("SELECT * FROM RVSYSVPF WHERE trim(RVSYS)='" & SystemID.Replace("'", "''") & "' AND trim(RVINDX)=" & Index.ToString & " AND trim(RVVALU)='" & Value.Trim.Replace("'", "''") & "'")
                If .HasRows Then
                    .Close()
                    GC.Collect()
                    Return True
                End If
                .Close()
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Sync(Optional ByRef CacheInfo As CacheInfo = Nothing) As Boolean
        Try
            Dim cinfo As New CacheInfo
            cinfo.Clear()

            Dim objInfo As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(GetType(IndexValue))
            session.DropCache()
            Dim vlChk As XPCollection(Of IndexValue)


            If Not Me.session Is Nothing Then
                With iConnection.ExecuteSQL("SELECT * FROM RVSYSVPF WHERE RVVALU <> '<DEF>'")
                    r.TraceWrite("Refreshing internal cache from target.")
                    While .Read
                        ' The lookup matches all three fields. Quotes in the text fields are
                        ' doubled, while column 1 goes into the criteria as it stands.
                        Dim oper As DevExpress.Data.Filtering.CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse("System='" & .GetString(0).Trim.Replace("'", "''") & "' AND Index=" & .GetString(1).Trim & " AND Value='" & .GetString(2).Trim.Replace("'", "''") & "'")
                        Dim SortC As New SortingCollection
                        SortC.Add(New SortProperty("System", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        ' At most one cached object is fetched, so only the first match is
                        ' updated.
                        Dim objects As System.Collections.ICollection = Me.session.GetObjects(objInfo, oper, SortC, 1, False, True)
                        Dim oData As IndexValue
                        If objects.Count = 0 Then
                            cinfo.Created += 1
                            oData = New IndexValue(session)
                        Else
                            cinfo.Updated += 1
                            oData = objects(0)
                        End If

                        oData.System = .GetString(0).Trim
                        ' Int32.Parse throws on non-numeric text, which sends Sync to its Catch
                        ' before CacheInfo is assigned.
                        oData.Index = Int32.Parse(.GetString(1))
                        oData.Value = .GetString(2).Trim
                        oData.Save()

                        ' Every host row counts as active, so Inactive stays zero in this cache.
                        cinfo.Active += 1
                    End While
                    .Close()
                End With
                GC.Collect()

                CacheInfo = cinfo

                r.TraceWrite("Removing orphaned cache objects")
                vlChk = New XPCollection(Of IndexValue)(session)
                If Not vlChk Is Nothing AndAlso vlChk.Count > 0 Then
                    Dim vl As IndexValue
                    ' Deletions run from the end so that positions still to be visited do not
                    ' shift.
                    For vlC As Integer = vlChk.Count - 1 To 0 Step -1
                        vl = vlChk(vlC)
                        If TargetExists(vl.System, vl.Index, vl.Value) = False Then
                            vl.Delete()
                        End If
                    Next
                End If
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

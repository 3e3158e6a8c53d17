' Copies host users from RVIINSPF into persisted User objects, skipping any user whose trimmed
' name contains an asterisk. It then rebuilds each user's ImageSystemPermission links from that
' user's rows in RVNETMPF. For each user row, Sync finds or creates the User and fills ID and
' Password only when they are empty. It marks the user for imaging, then for each permission row
' finds the ImageSystem, keeps one existing permission and deletes extra matches. Each user is
' saved after its permission rows, and no pass removes users who are absent from the host.
Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo
Imports Syncronizer.ServicesFramework

Namespace Cache
Public Class UserCache

    Private iConnection As iSeriesConnection
    Private session As Session

    Private r As New ServiceReporter()

    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        iConnection = c
        session = s
    End Sub

    ''' <summary>
    ''' Returns True after every user row is processed, and False when no session was given or any
    ''' step throws. Users saved before a failure stay saved, but CacheInfo is then left unassigned.
    ''' </summary>
    Public Function Sync(Optional ByRef CacheInfo As CacheInfo = Nothing) As Boolean
        Try
            Dim cInfo As New CacheInfo
            cInfo.Clear()
            Dim objInfo As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(GetType(User))
            session.DropCache()

            If Not Me.session Is Nothing Then
                r.TraceWrite("Refreshing internal cache from target")
                With iConnection.ExecuteSQL("SELECT * FROM RVIINSPF WHERE trim(RVUSR) NOT LIKE '%*%'")
                    While .Read
                        Dim oper As DevExpress.Data.Filtering.CriteriaOperator = New DevExpress.Data.Filtering.BinaryOperator("ID", .GetString(0).Trim, DevExpress.Data.Filtering.BinaryOperatorType.Equal)
                        Dim SortC As New SortingCollection
                        SortC.Add(New SortProperty("ID", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        ' At most one User with the trimmed column 0 as ID is fetched.
                        Dim objects As System.Collections.ICollection = Me.session.GetObjects(objInfo, oper, SortC, 1, False, True)
                        Dim oData As User

                        If objects.Count = 0 Then
                            cInfo.Created += 1
                            oData = New User(session)
                        Else
                            cInfo.Updated += 1
                            oData = objects(0)
                        End If

                        ' The ID is written only when it is empty, so an existing user keeps its
                        ' stored ID while a new one takes the trimmed host value.
                        If oData.ID Is Nothing Or oData.ID = String.Empty Then
                            oData.ID = .GetString(0).Trim
                        End If

                        r.TraceWrite("Processing existing user " & oData.ID)

                        ' An existing password is kept. Only a missing or empty one is taken
                        ' from the host.
                        If oData.Password Is Nothing OrElse oData.Password = String.Empty Then
                            ' Encrypt receives the trimmed host column 1 together with the user's
                            ' ID.
                            oData.Password = Cryptography.Encryptor.Encrypt(.GetString(1).Trim, oData.ID)
                        End If

                        oData.Imaging = True
                        ' ImagingUpdated is stamped with local time on every run, whether or not
                        ' anything else changed.
                        oData.ImagingUpdated = DateTime.Now

                        r.TraceWrite(String.Format("Refreshing permissions for {0}", oData.ID))
                        ' The user's ID is upper-cased before being compared with the trimmed
                        ' NMUSER column.
                        With iConnection.ExecuteSQL("SELECT * FROM RVNETMPF WHERE trim(NMUSER)='" & oData.ID.ToUpper.Trim.Replace("'", "''") & "'")
                            While .Read
                                Dim objInfo2 As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(GetType(ImageSystem))
                                Dim oper2 As DevExpress.Data.Filtering.CriteriaOperator = New DevExpress.Data.Filtering.BinaryOperator("ID", .GetString(1).Trim, DevExpress.Data.Filtering.BinaryOperatorType.Equal)
                                Dim SortC2 As New SortingCollection
                                SortC2.Add(New SortProperty("ID", DevExpress.Xpo.DB.SortingDirection.Ascending))
                                ' Fetches up to 999 ImageSystem objects whose ID equals the
                                ' trimmed column 1 of the permission row.
                                Dim objects2 As System.Collections.ICollection = Me.session.GetObjects(objInfo2, oper2, SortC2, 999, False, True)

                                Dim pm As ImageSystemPermission = Nothing
                                Dim hasPM As Boolean = False
                                Dim objC As Integer

                                ' The scan runs over the user's permissions from the end, looking
                                ' for ones tied to a fetched system and to this user. Because
                                ' hasPM stays set for the rest of the row, the first match is kept
                                ' and each later match is removed and deleted. For example, with
                                ' P1 and P2 both for system S, P2 is kept and P1 is deleted.
                                For oM As Integer = oData.Permissions.Count - 1 To 0 Step -1
                                    Dim oPermission As ImageSystemPermission = oData.Permissions(oM)
                                    For objC = objects2.Count - 1 To 0 Step -1
                                        If oPermission.System.ID.ToString = CType(objects2(objC), ImageSystem).ID.ToString And oPermission.User.Equals(oData) Then
                                            If Not hasPM Then
                                                pm = oPermission
                                                hasPM = True
                                                Exit For
                                            Else
                                                oData.Permissions.Remove(oPermission)
                                                oPermission.Delete()
                                            End If
                                        End If
                                    Next
                                Next

                                ' A new permission is created only when no existing one matched.
                                If pm Is Nothing Then
                                    pm = New ImageSystemPermission(session)
                                End If

                                pm.User = oData
                                ' The permission is always tied to the first fetched ImageSystem.
                                pm.System = objects2(0)

                                Try
                                    ' Visible only when the host says "Y"; a failure reading
                                    ' column 0 leaves it unchanged.
                                    pm.Index1Visible = (.GetString(0).Trim = "Y")
                                Catch ex As Exception

                                End Try

                                oData.Permissions.Add(pm)
                            End While
                            .Close()
                        End With
                        GC.Collect()
                        ' The user and its permission changes are saved once all of its permission
                        ' rows are read.
                        oData.Save()
                    End While
                    .Close()
                End With
                GC.Collect()

                CacheInfo = cInfo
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

' Mirrors the host table RVAAREL1 into persisted Index objects keyed by system code and index
' number (1 to 7). Each host row carries the system code in column 0, up to seven descriptions in
' columns 1 and 3 through 8, and in column 9 a value that decides whether the row counts as
' active. Sync walks every host row, updates the cached objects of that system and builds the
' missing index numbers, then deletes cached objects that TargetExists no longer confirms.
' TargetExists issues its own query, so the cleanup makes one host round trip per cached object.
' Both methods use the connection and session given to the constructor, and Sync hands its counts
' back through CacheInfo.
Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports DevExpress.Xpo
Imports System.Linq
Imports Syncronizer.ServicesFramework

Namespace Cache
Public Class IndexCache

    Private iConnection As Data.iSeriesConnection
    Private session As Session

    ''' <summary>
    ''' Each IndexCache instance gets its own reporter for trace output and exceptions.
    ''' </summary>
    Private r As New Syncronizer.ServicesFramework.ServiceReporter()

    ''' <summary>
    ''' Both parameters are only read and kept, never reassigned, so passing them ByRef does not
    ''' change the caller's variables.
    ''' </summary>
    Public Sub New(ByRef c As iSeriesConnection, ByRef s As Session)
        iConnection = c
        session = s
    End Sub

    ''' <summary>
    ''' Returns True only when SystemID is exactly one character, the host has a row for it, and the
    ''' first such row holds a non-blank description for Index. An Index outside 1 to 7 leaves the
    ''' description empty and so gives False. For example, SystemID "A" with Index 2 reads column 3
    ''' of the first "A" row. With no rows the loop never runs and the function ends without Return,
    ''' which in Visual Basic yields False.
    ''' </summary>
    Public Function TargetExists(ByVal  SystemID As String, ByVal Index As Integer) As Boolean
        Try
            ' Get The Index Description From System...
            If SystemID.Length > 1 Or SystemID.Length <= 0 Then
                Return False
            End If

            ' Single quotes in the code are doubled so that a quote cannot end the SQL literal
            ' early.
            With iConnection.ExecuteSQL(String.Format("SELECT * FROM RVAAREL1 WHERE AAAACD='{0}'", SystemID.Replace("'", "''")))
                Dim IndexDesc As String = String.Empty

                While .Read
                    ' Index 1 reads column 1, while indexes 2 to 7 read columns 3 to 8, so column
                    ' 2 is never treated as a description.
                    Select Case Index
                        Case 1
                            IndexDesc = .GetString(1).Trim
                        Case 2
                            IndexDesc = .GetString(3).Trim
                        Case 3
                            IndexDesc = .GetString(4).Trim
                        Case 4
                            IndexDesc = .GetString(5).Trim
                        Case 5
                            IndexDesc = .GetString(6).Trim
                        Case 6
                            IndexDesc = .GetString(7).Trim
                        Case 7
                            IndexDesc = .GetString(8).Trim
                    End Select

                    ' Only the first row is examined, because both branches close the reader and
                    ' return during the first pass.
                    If IndexDesc <> String.Empty Then
                        .Close()
                        GC.Collect()
                        Return True
                    End If

                    .Close()
                    GC.Collect()
                    Return False
                End While
                .Close()
            End With
        Catch ex As Exception
            ' The exception goes back to the caller. When Sync's cleanup calls this, the exception
            ' lands in Sync's Catch, which stops the cleanup and makes Sync return False.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True after the refresh and cleanup both finish. Returns False when no session was
    ''' given or any step throws. CacheInfo is assigned only after the host loop completes, so a
    ''' failure inside that loop leaves the caller's value untouched.
    ''' </summary>
    Public Function Sync(Optional ByRef CacheInfo As CacheInfo = Nothing) As Boolean
        Try
            ' The counters start from zero on every call. They count only what this run touched.
            Dim cinfo As New CacheInfo
            cinfo.Clear()
            Dim ixChk As XPCollection(Of Index)

            If Not Me.session Is Nothing Then

                ' The class metadata is read once and reused by the per-row lookup at GetObjects.
                Dim objInfo As DevExpress.Xpo.Metadata.XPClassInfo = session.GetClassInfo(GetType(Index))
                ' Dropping the session cache discards objects already held in memory, so the
                ' lookups below reflect the stored data.
                session.DropCache()

                With iConnection.ExecuteSQL("SELECT * FROM RVAAREL1")
                    r.TraceWrite("Refreshing internal cache from target")

                    While .Read
                        ' Column 0 is trimmed before it goes into the criteria and in every later
                        ' comparison against the cached System value.
                        Dim oper As DevExpress.Data.Filtering.CriteriaOperator = New DevExpress.Data.Filtering.BinaryOperator("System", .GetString(0).Trim, DevExpress.Data.Filtering.BinaryOperatorType.Equal)
                        Dim SortC As New SortingCollection
                        SortC.Add(New SortProperty("System", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        SortC.Add(New SortProperty("Index", DevExpress.Xpo.DB.SortingDirection.Ascending))
                        ' Fetches at most 99 Index objects for this system, sorted by system and
                        ' then index number. The two Boolean arguments exclude deleted objects and
                        ' force a fresh read.
                        Dim objects As System.Collections.ICollection = Me.session.GetObjects(objInfo, oper, SortC, 99, False, True)
                        Dim intCount As Integer = 0
                        ' The list records which index numbers already exist, so the 1-to-7 loop
                        ' below skips them. If two cached objects share a number, both are updated
                        ' and the number is listed twice.
                        Dim cached As New List(Of Integer)

                        For Each oData As Index In objects
                            If oData.System.Trim = .GetString(0).Trim Then
                                intCount += 1
                                cached.Add(oData.Index)
                            End If
                        Next

                        ' The cached rows of the system are updated; index numbers missing from
                        ' the cache are created below.
                        If intCount > 0 Then
                            For Each oData As Index In objects
                                If oData.System.Trim = .GetString(0).Trim Then
                                    ' A host column that is Nothing or blank leaves the cached
                                    ' description as it was. Such an object can still be removed
                                    ' later by the cleanup pass when the system's first host row
                                    ' is blank for that index.
                                    Select Case oData.Index
                                        Case 1
                                            If .GetString(1) IsNot Nothing Then
                                                If .GetString(1).Trim <> String.Empty Then
                                                    oData.Description = .GetString(1).Trim
                                                End If
                                            End If
                                        Case 2
                                            If .GetString(3) IsNot Nothing Then
                                                If .GetString(3).Trim <> String.Empty Then
                                                    oData.Description = .GetString(3).Trim
                                                End If
                                            End If
                                        Case 3
                                            If .GetString(4) IsNot Nothing Then
                                                If .GetString(4).Trim <> String.Empty Then
                                                    oData.Description = .GetString(4).Trim
                                                End If
                                            End If
                                        Case 4
                                            If .GetString(5) IsNot Nothing Then
                                                If .GetString(5).Trim <> String.Empty Then
                                                    oData.Description = .GetString(5).Trim
                                                End If
                                            End If
                                        Case 5
                                            If .GetString(6) IsNot Nothing Then
                                                If .GetString(6).Trim <> String.Empty Then
                                                    oData.Description = .GetString(6).Trim
                                                End If
                                            End If
                                        Case 6
                                            If .GetString(7) IsNot Nothing Then
                                                If .GetString(7).Trim <> String.Empty Then
                                                    oData.Description = .GetString(7).Trim
                                                End If
                                            End If
                                        Case 7
                                            If .GetString(8) IsNot Nothing Then
                                                If .GetString(8).Trim <> String.Empty Then
                                                    oData.Description = .GetString(8).Trim
                                                End If
                                            End If
                                    End Select

                                    ' Column 9 only decides whether the object is counted as
                                    ' active or inactive. Nothing from it is stored on the object.
                                    If .GetString(9).Trim <> String.Empty Then
                                        cinfo.Active += 1
                                    Else
                                        cinfo.Inactive += 1
                                    End If

                                    ' Every matched cached object counts as updated and is saved,
                                    ' even when its description did not change.
                                    cinfo.Updated += 1
                                    oData.Save()
                                End If
                            Next
                        End If
                        ' Every index number with no cached row is built.
                        For intC As Integer = 1 To 7
                            ' For example, if the cache already holds indexes 1 and 3 for this
                            ' system, the loop builds 2, 4, 5, 6 and 7.
                            If cached.Contains(intC) Then Continue For
                            ' Creating New Index
                            Dim Idx As New Index(session)
                            Idx.System = .GetString(0).Trim
                            Idx.Index = intC

                            Select Case intC
                                Case 1
                                    If .GetString(1) IsNot Nothing Then
                                        ' Here the column is tested before trimming. A column of
                                        ' only spaces passes this test, gives an empty
                                        ' description, and is then rejected by the check before
                                        ' Save.
                                        If .GetString(1) <> String.Empty Then
                                            Idx.Description = .GetString(1).Trim
                                        End If
                                    End If
                                Case 2
                                    If .GetString(3) IsNot Nothing Then
                                        If .GetString(3) <> String.Empty Then
                                            Idx.Description = .GetString(3).Trim
                                        End If
                                    End If
                                Case 3
                                    If .GetString(4) IsNot Nothing Then
                                        If .GetString(4) <> String.Empty Then
                                            Idx.Description = .GetString(4).Trim
                                        End If
                                    End If
                                Case 4
                                    If .GetString(5) IsNot Nothing Then
                                        If .GetString(5) <> String.Empty Then
                                            Idx.Description = .GetString(5).Trim
                                        End If
                                    End If
                                Case 5
                                    If .GetString(6) IsNot Nothing Then
                                        If .GetString(6) <> String.Empty Then
                                            Idx.Description = .GetString(6).Trim
                                        End If
                                    End If
                                Case 6
                                    If .GetString(7) IsNot Nothing Then
                                        If .GetString(7) <> String.Empty Then
                                            Idx.Description = .GetString(7).Trim
                                        End If
                                    End If
                                Case 7
                                    If .GetString(8) IsNot Nothing Then
                                        If .GetString(8) <> String.Empty Then
                                            Idx.Description = .GetString(8).Trim
                                        End If
                                    End If
                            End Select

                            If .GetString(9).Trim <> String.Empty Then
                                cinfo.Active += 1
                            Else
                                cinfo.Inactive += 1
                            End If

                            ' Created and the active/inactive counters grow for every built index
                            ' number, including those left unsaved because their description is
                            ' blank.
                            cinfo.Created += 1

                            ' Only new objects with a non-blank description are saved.
                            If Idx.Description IsNot Nothing AndAlso Idx.Description.Trim <> String.Empty Then
                                Idx.Save()
                            End If
                        Next
                    End While
                    .Close()
                End With
                GC.Collect()
                ' The counts are handed back before cleanup, so they do not include the deletions
                ' below.
                CacheInfo = cinfo

                ' Cleanup orphaned Index Objects...
                r.TraceWrite("Removing orphaned cache objects")

                ' Loads every cached Index object for all systems, not only the systems seen in
                ' the host loop.
                ixChk = New XPCollection(Of Index)(session)
                If Not ixChk Is Nothing AndAlso ixChk.Count > 0 Then
                    Dim Ix As Index
                    ' Walking from the end means that a deletion which drops an item from the
                    ' collection does not shift the positions still to be visited.
                    For ixC As Integer = ixChk.Count - 1 To 0 Step -1
                        Ix = ixChk(ixC)
                        ' An object goes when the system's first host row has no description for
                        ' its index, or when its own description is blank.
                        If TargetExists(Ix.System, Ix.Index) = False OrElse Ix.Description.Trim = String.Empty Then
                            Ix.Delete()
                        End If
                    Next
                End If
            Else
                ' This branch is reached only when the constructor was given no session.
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

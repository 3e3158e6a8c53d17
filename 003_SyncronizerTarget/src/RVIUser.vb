' Manages one user's records in iSeries tables reached through an iSeriesConnection: the RVIINSPF
' sign-on row, group rows in RVWCMUPF, per-system access in RVDSECPF and related tables, and
' per-system index settings in RVDSEC3F, RVNETMPF and RVWSECPF. The constructor fixes the trimmed
' user ID, the default group and the connection, and every method reuses them. Each method builds
' SQL text, escapes embedded values with SqlText, runs it through ExecuteSQL and reports success
' from HasRows or RecordsAffected. Create inserts the sign-on row and then calls
' AddUserToDefaultGroup, while RemoveSystemAccess and ChangeIndex run several dependent statements
' in a fixed order.
Imports System.Text
Imports Syncronizer.Data

Public Class RVIUser
    Private iSeries As iSeriesConnection
    Private _Id As String
    Private _defaultGroup As String
    ''' <summary>
    ''' Limit on the trimmed user ID length, checked by the constructor and by the Id guards in
    ''' several methods; the error texts hard-code ten, so they must change along with it.
    ''' </summary>
    Private _maxObjectLength As Integer = 10

    ''' <summary>
    ''' Trims userId before storing it and throws when the trimmed length exceeds MaxObjectLength,
    ''' so an 11-character ID fails while '  ABC  ' is stored as 'ABC'. A Nothing userId throws
    ''' NullReferenceException from Trim. DefaultGroup is kept as given and only normalized later by
    ''' AddUserToDefaultGroup.
    ''' </summary>
    Public Sub New(ByRef connection As iSeriesConnection, userId As String, DefaultGroup As String)
        If userId.Trim.Length > MaxObjectLength Then Throw New ArgumentException("RealVision User ID cannot be longer than ten digits.")
        _Id = userId.Trim
        _defaultGroup = DefaultGroup
        iSeries = connection
    End Sub

    Public ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property DefaultGroup As String
        Get
            Return _defaultGroup
        End Get
    End Property

    Public ReadOnly Property MaxObjectLength As Integer
        Get
            Return _maxObjectLength
        End Get
    End Property

    ''' <summary>
    ''' Doubles each single quote so a value can be placed inside a quoted SQL literal; for example
    ''' O'NEIL becomes O''NEIL.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return value.Replace("'", "''")
    End Function

    Public ReadOnly Property Exists As Boolean
        Get
            ' Compares the trimmed column with the upper-cased ID, so lower-case input still
            ' matches an upper-case stored name and blank padding in the column is ignored. The
            ' text is built first but only executed after the guards below pass.
            Dim SQL As String = "SELECT * FROM RVIINSPF WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
            'do not execute if the UserID is null or empty
            If Id.Trim = String.Empty Then Return False
            If Id.Length > MaxObjectLength Then Return False

            Dim Reader As System.Data.Odbc.OdbcDataReader
            Reader = iSeries.ExecuteSQL(SQL)
            ' Only the presence of a row matters; no column is read, and the reader is closed on
            ' both paths before returning.
            If Reader.HasRows Then
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return True
            End If

            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sets the RVIINSPF password column for this ID. The password must be non-empty even when
    ''' SendSysval is set, because the guard runs before that choice is made.
    ''' </summary>
    Public Function ChangePassword(Password As String, SendSysval As Boolean) As Boolean
        Dim SQL As String
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Id.Trim = String.Empty Or Password = String.Empty Then Throw New ArgumentException("User or Password not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")

        ' Cuts the password to its first ten characters, e.g. 'abcdefghijkl' becomes 'abcdefghij';
        ' the value is trimmed again when it is placed into the SQL.
        If Password.Trim.Length > 10 Then
            Password = Password.Substring(0, 10)
        End If

        ' With SendSysval the literal *SYSVAL is written in place of the supplied password.
        If SendSysval Then
            SQL = "UPDATE RVIINSPF SET RVPWR='*SYSVAL' WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
        Else
            SQL = "UPDATE RVIINSPF SET RVPWR='" + SqlText(Password.Trim) + "' WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
        End If

        Reader = iSeries.ExecuteSQL(SQL)
        ' At least one updated row means the ID exists; a missing user is reported as False, not
        ' as an error.
        If Reader.RecordsAffected > 0 Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Writes the upper-cased, trimmed delivery value into RVTYP for this ID. It returns False
    ''' rather than throwing when no RVIINSPF row exists. A Nothing Delivery throws from ToUpper
    ''' while the statement is being built.
    ''' </summary>
    Public Function UpdateDelivery(Delivery As String) As Boolean
        Dim SQL As String = "UPDATE RVIINSPF SET RVTYP='" + SqlText(Delivery.ToUpper.Trim) + "' WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")

        Reader = iSeries.ExecuteSQL(SQL)
        If Reader.RecordsAffected > 0 Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Makes the ID present in RVIINSPF. When Exists is False it inserts a row with the truncated
    ''' password; otherwise it delegates to ChangePassword, whose guards and *SYSVAL handling then
    ''' apply. Unlike Create, it adds no group membership.
    ''' </summary>
    Public Function Enable(password As String, sendsysval As Boolean) As Boolean
        If password.Trim.Length > 10 Then
            password = password.Substring(0, 10)
        End If

        Dim Sql As String = "INSERT INTO RVIINSPF (RVUSR, RVPWR) VALUES ('" + SqlText(Id.ToUpper.Trim) + "', '" + SqlText(password.Trim) + "')"
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Exists = False Then
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected > 0 Then
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return True
            End If
        Else
            Return ChangePassword(password, sendsysval)
        End If

        ' Reached only when the INSERT affected no rows, so False here means the ID was absent and
        ' could not be added.
        Return False
    End Function

    ''' <summary>
    ''' Removes only the RVIINSPF sign-on row and leaves group, system-access and index rows in
    ''' place; Delete also clears RVNETMPF. Returns True when a row was deleted.
    ''' </summary>
    Public Function Disable() As Boolean
        Dim SQL As String = "DELETE FROM RVIINSPF WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")

        Reader = iSeries.ExecuteSQL(SQL)

        If Reader.RecordsAffected > 0 Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Deletes the ID from RVIINSPF and then from RVNETMPF across all systems; the second delete
    ''' runs whatever the first one affected.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim SQL As String
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")

        'delete user from RVIINSPF
        SQL = "DELETE FROM RVIINSPF WHERE trim(RVUSR)='" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(SQL)
        Dim RVIINSPF_WasDeleted As Boolean
        If Reader.RecordsAffected > 0 Then
            RVIINSPF_WasDeleted = True
        End If
        Reader.Close()

        'delete user from RVNETMPF
        SQL = "DELETE FROM RVNETMPF WHERE trim(NMUSER)='" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(SQL)
        Dim RVNETMPF_WasDeleted As Boolean
        If Reader.RecordsAffected > 0 Then
            RVNETMPF_WasDeleted = True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        ' True when either table lost at least one row, so an ID present only in RVNETMPF still
        ' counts as deleted.
        Return (RVIINSPF_WasDeleted Or RVNETMPF_WasDeleted)
    End Function

    ''' <summary>
    ''' Requires a non-empty ID and password and truncates the password to ten characters as
    ''' ChangePassword does. It then inserts the RVIINSPF row and adds the ID to the default group.
    ''' Returns False when the insert affects no rows and throws when the group step returns False.
    ''' </summary>
    Public Function Create(password As String) As Boolean
        Dim Sql As String
        Dim Reader As System.Data.Odbc.OdbcDataReader

        If Id.Trim = String.Empty Or password = String.Empty Then Throw New ArgumentException("User or Password not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")

        If password.Trim.Length > 10 Then
            password = password.Substring(0, 10)
        End If

        Sql = "INSERT INTO RVIINSPF (RVUSR, RVPWR) VALUES ('" + SqlText(Id.ToUpper.Trim) + "', '" + SqlText(password.Trim) + "')"

        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.RecordsAffected > 0 Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            ' The RVIINSPF row inserted above stays in place when adding the membership fails.
            If AddUserToDefaultGroup(Id.ToUpper.Trim) = True Then
                Return True
            Else
                Throw New ArgumentException("Could not add user to default group.")
            End If
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Adds the instance's Id to the DefaultGroup group in RVWCMUPF, first creating the group's own
    ''' row when it is absent. Throws when that group row cannot be created, and returns False when
    ''' the membership insert affects no rows.
    ''' </summary>
    Public Function AddUserToDefaultGroup(UserID As String) As Boolean
        Dim Sql As String
        Dim Reader As System.Data.Odbc.OdbcDataReader
        Dim Name As String = String.Empty

        ' Normalizes to an upper-case name with one leading asterisk: 'sales' becomes '*SALES' and
        ' '*ops' becomes '*OPS'. The 30-character limit counts the asterisk.
        If DefaultGroup.StartsWith("*") Then
            Name = DefaultGroup.ToUpper.Trim
        Else
            Name = "*" + DefaultGroup.ToUpper.Trim
        End If
        If Name.Length > 30 Then Throw New ArgumentException("iSeries group names cannot exceed 30 digits.")

        ' A group is itself a row whose RGUSR holds the group name. That row is inserted with zero
        ' sequence and system values when the SELECT finds none.
        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGUSR)='" + SqlText(Name) + "'"
        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = False Then
            Sql = "INSERT INTO RVWCMUPF (PGMSEQ, PGDSEQ, RGSYS, RGUSR) VALUES ('0', '0', '0', '" + SqlText(Name) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected <= 0 Then
                Throw New ArgumentException("Could not create default group.")
            End If
        End If
        Reader.Close()

        ' A membership row pairs RGGRP (the group) with RGUSR (the instance's Id). It is inserted
        ' only when the pair is not already present, so this path adds no duplicate memberships.
        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGGRP) = '" + SqlText(Name) + "' AND trim(RGUSR) = '" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = False Then
            Sql = "INSERT INTO RVWCMUPF (RGGRP, PGMSEQ, PGDSEQ, RGSYS, RGUSR) VALUES ('" + SqlText(Name) + "', '0', '0', '0', '" + SqlText(Id.ToUpper.Trim) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected > 0 Then
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return True
            End If
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return False
        End If
        ' An existing membership counts as success, as it does in AddUserToGroup.
        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return True
    End Function

    ''' <summary>
    ''' Runs the same group-then-membership sequence as AddUserToDefaultGroup, but for GroupID, and
    ''' the membership row uses the instance's Id. Returns True for an existing membership and
    ''' throws when the group row cannot be inserted.
    ''' </summary>
    Public Function AddUserToGroup(ByVal UserID As String, ByVal GroupID As String) As Boolean
        Dim Sql As String
        Dim Name As String = String.Empty

        'if the NULL value is passed, return true
        If GroupID Is Nothing Then Return True

        ' Both spellings address the same group: 'mgr' and '*mgr' each become '*MGR'.
        If GroupID.StartsWith("*") Then
            Name = GroupID.ToUpper.Trim
        Else
            Name = "*" + GroupID.ToUpper.Trim
        End If
        If Name.Length > 30 Then Throw New ArgumentException("iSeries group names cannot exceed 30 digits.")


        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGUSR)='" + SqlText(Name) + "'"
        Dim Reader As System.Data.Odbc.OdbcDataReader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = False Then
            Sql = "INSERT INTO RVWCMUPF (PGMSEQ, PGDSEQ, RGSYS, RGUSR) VALUES ('0', '0', '0', '" + SqlText(Name) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected <= 0 Then
                Throw New ArgumentException("Could not create group.")
            End If
        End If
        Reader.Close()

        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGGRP) = '" + SqlText(Name) + "' AND trim(RGUSR) = '" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = False Then
            Sql = "INSERT INTO RVWCMUPF (RGGRP, PGMSEQ, PGDSEQ, RGSYS, RGUSR) VALUES ('" + SqlText(Name) + "', '0', '0', '0', '" + SqlText(Id.ToUpper.Trim) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected > 0 Then
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return True
            Else
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return False
            End If
        Else
            Reader.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Deletes the membership row for the instance's Id in the normalized group. Returns True when
    ''' the row was deleted or was never there, and False when the DELETE affects no rows after the
    ''' SELECT found one.
    ''' </summary>
    Public Function RemoveUserFromGroup(ByVal UserID As String, ByVal GroupID As String) As Boolean
        Dim Sql As String
        Dim Name As String = String.Empty

        'if null is passed in, return TRUE
        If GroupID Is Nothing Then Return True

        If GroupID.StartsWith("*") Then
            Name = GroupID.ToUpper.Trim
        Else
            Name = "*" + GroupID.ToUpper.Trim
        End If
        If Name.Length > 30 Then Throw New ArgumentException("iSeries group names cannot exceed 30 digits. ")


        ' As in AddUserToGroup, the group's own row is inserted here when absent, and a failed
        ' insert throws.
        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGUSR)='" + SqlText(Name) + "'"
        Dim Reader As System.Data.Odbc.OdbcDataReader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = False Then
            Sql = "INSERT INTO RVWCMUPF (PGMSEQ, PGDSEQ, RGSYS, RGUSR) VALUES ('0', '0', '0', '" + SqlText(Name) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected <= 0 Then
                Throw New ArgumentException("Could not create group. ")
            End If
        End If
        Reader.Close()

        Sql = "SELECT * FROM RVWCMUPF WHERE trim(RGGRP) = '" + SqlText(Name) + "' AND trim(RGUSR) = '" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.HasRows = True Then
            'user is a member of the group specified, so remove the membership
            Sql = "DELETE FROM RVWCMUPF WHERE trim(RGGRP) = '" + SqlText(Name) + "' AND trim(RGUSR) = '" + SqlText(Id.ToUpper.Trim) + "'"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected > 0 Then
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return True
            Else
                Reader.Close()
                Reader = Nothing
                GC.Collect()
                Return False
            End If
        Else
            Reader.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks RVDSECPF for a row pairing this ID with the trimmed system value. The system value is
    ''' matched as given, without upper-casing, unlike the ID.
    ''' </summary>
    Public Function HasSystemAccess(ByVal system As String) As Boolean
        Dim Sql As String = "SELECT * FROM RVDSECPF WHERE trim(RVUSR#)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(RVSYS#) = '" + SqlText(system.Trim) + "'"
        Dim Reader As System.Data.Odbc.OdbcDataReader


        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")

        Reader = iSeries.ExecuteSQL(Sql)
        ' The loop body returns on the first row, so this acts as a single Read test: True when at
        ' least one row exists.
        While Reader.Read
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End While

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Inserts the ID/system pair into RVDSECPF without checking first whether it exists. Returns
    ''' True when the insert affects a row. The statement is built before the guards and runs only
    ''' after they pass.
    ''' </summary>
    Public Function AddSystemAccess(ByVal system As String) As Boolean
        Dim Sql As String
        Dim Reader As System.Data.Odbc.OdbcDataReader

        Sql = "INSERT INTO RVDSECPF (RVUSR#, RVSYS#) VALUES ('" + SqlText(Id.ToUpper.Trim) + "', '" + SqlText(system.Trim) + "')"

        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")
        If system = String.Empty Then Throw New ArgumentException("System ID was not specified.")

        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.RecordsAffected > 0 Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Removes system access for this ID. It deletes the RVDSECPF row first, then the matching rows
    ''' in RVWSECP2, RVUSRVPF and RVNETMPF. The counts from the dependent deletes are not checked,
    ''' so True means only that the RVDSECPF row was removed.
    ''' </summary>
    Public Function RemoveSystemAccess(ByVal system As String) As Boolean
        Dim Sql As String
        Dim Reader As System.Data.Odbc.OdbcDataReader

        'delete record from RVDSECPF (user sys sec table)
        Sql = "DELETE FROM RVDSECPF WHERE trim(RVSYS#)='" + SqlText(system.Trim) + "' AND trim(RVUSR#)='" + SqlText(Id.ToUpper.ToString) + "'"

        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If Id.Length > MaxObjectLength Then Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")
        If system = String.Empty Then Throw New ArgumentException("System ID was not specified.")

        Reader = iSeries.ExecuteSQL(Sql)
        ' When no RVDSECPF row was deleted, the dependent tables are left untouched and the method
        ' returns False.
        If Reader.RecordsAffected > 0 Then
            'delete record from RVWSECP2
            Sql = "DELETE FROM RVWSECP2 WHERE trim(P2SYS)='" + SqlText(system.Trim) + "' AND trim(P2USER)='" + SqlText(Id.ToUpper.ToString) + "'"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)

            'delete record from RVUSRVPF
            Sql = "DELETE FROM RVUSRVPF WHERE trim(USSYS)='" + SqlText(system.Trim) + "' AND trim(USUSR)='" + SqlText(Id.ToUpper.ToString) + "'"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)

            'delete record from RVNETMPF
            Sql = "DELETE FROM RVNETMPF WHERE trim(NMSYS)='" + SqlText(system.Trim) + "' AND trim(NMUSER)='" + SqlText(Id.ToUpper.ToString) + "'"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)

            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Reader.Close()
        Reader = Nothing
        GC.Collect()
        Return False
    End Function

    ''' <summary>
    ''' Sets index number index (1 to 7) for this ID on one system across three tables, in this
    ''' order: it replaces the RVDSEC3F value row, ensures and updates the RVNETMPF label and
    ''' visibility row, then ensures and patches the per-position flag strings in RVWSECPF. Returns
    ''' False as soon as a required insert or update affects no rows.
    ''' </summary>
    Public Function ChangeIndex(ByVal system As String, ByVal index As Integer, ByVal label As String, ByVal value As String, ByVal visible As Boolean) As Boolean
        Dim nmIDX As String
        Dim nmIXC As String
        Dim Sql As String
        Dim Reader As System.Data.Odbc.OdbcDataReader
        Dim nmIXC1 As String
        Dim nmIXC2 As String
        Dim nmIXC3 As String
        Dim nmIXC4 As String
        Dim nmIXC5 As String
        Dim nmIXC6 As String
        Dim nmIXC7 As String
        Dim userHasEntry As Boolean

        Dim wsview As StringBuilder

        Dim tempwsview As String
        Dim tempwscons As String
        Dim tempwsprot As String

        Dim tempwscons2 As StringBuilder
        Dim tempwsprot2 As StringBuilder

        Dim nmIXV As String
        Dim alias_visible As String


        '-- ensure we have an allocated string for updates
        If Id.Trim = String.Empty Then Throw New ArgumentException("User not specified or properly initialized.")
        If system = String.Empty Then Throw New ArgumentException("System ID was not specified.")
        ' Only positive indexes pass here; values above 7 pass too and are rejected later at the
        ' column mapping.
        If index <= 0 Then Throw New ArgumentException("Index number was not specified.")
        If label Is Nothing Then label = String.Empty
        If value Is Nothing Then value = String.Empty

        'Delete the current dynamic Index for this User/System
        Sql = "DELETE FROM RVDSEC3F WHERE trim(ILSYS#)='" + SqlText(system.Trim) + "' AND trim(ILIND#)='" + index.ToString.PadLeft(2, "0") + "' AND trim(ILUSR#)='" + SqlText(Id.ToUpper.Trim) + "'"
        Reader = iSeries.ExecuteSQL(Sql)

        'Create a new dynamic Index record
        If Not value Is Nothing Then
            ' A blank value inserts nothing, so the index is left with no RVDSEC3F row. Otherwise
            ' a fresh row flagged 'I' in ILINC is written.
            If Not value.Trim = String.Empty Then
                Sql = "INSERT INTO RVDSEC3F (ILSYS#, ILIND#, ILVAL, ILUSR#, ILINC) VALUES ('" + SqlText(system.Trim) + "', '" + index.ToString.PadLeft(2, "0") + "', '" + SqlText(value.Trim) + "', '" + SqlText(Id.ToUpper.Trim) + "', 'I')"
                Reader.Close()
                Reader = iSeries.ExecuteSQL(Sql)
                If Reader.RecordsAffected <= 0 Then
                    Reader.Close()
                    Return False
                End If
            End If
        End If

        ' HasRows on this query decides whether a default RVNETMPF row must be created before the
        ' UPDATE below can match anything.
        Sql = "SELECT * FROM RVNETMPF WHERE trim(NMUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(NMSYS) = '" + SqlText(system.Trim) + "'"
        Reader.Close()
        Reader = iSeries.ExecuteSQL(Sql)
        userHasEntry = Reader.HasRows
        nmIXC1 = "N"
        nmIXC2 = "N"
        nmIXC3 = "N"
        nmIXC4 = "N"
        nmIXC5 = "N"
        nmIXC6 = "N"
        nmIXC7 = "N"
        ' A new row starts with every NMIXC, NMIXT, NMIXV, NMIXR and NMIXZ flag at 'N'; the NMIXCn
        ' locals all still hold 'N' at this point.
        If userHasEntry = False Then
            'bugfix - setting 'No' to default
            Sql = "INSERT INTO RVNETMPF (" + _
                    "NMUSER, NMSYS, " + _
                    "NMIXC1, NMIXC2, NMIXC3, NMIXC4, NMIXC5, NMIXC6, NMIXC7, " + _
                    "NMIXT1, NMIXT2, NMIXT3, NMIXT4, NMIXT5, NMIXT6, NMIXT7, " + _
                    "NMIXV1, NMIXV2, NMIXV3, NMIXV4, NMIXV5, NMIXV6, NMIXV7, " + _
                    "NMIXR1, NMIXR2, NMIXR3, NMIXR4, NMIXR5, NMIXR6, NMIXR7, " + _
                    "NMIXZ1, NMIXZ2, NMIXZ3, NMIXZ4, NMIXZ5, NMIXZ6" + _
                  ") VALUES ('" + _
                     SqlText(Id.ToUpper.Trim) + "', '" + SqlText(system.Trim) + "'," + _
                     "'" + nmIXC1 + "','" + nmIXC2 + "','" + nmIXC3 + "','" + nmIXC4 + "','" + nmIXC5 + "','" + nmIXC6 + "','" + nmIXC7 + "'," + _
                     "'N','N','N','N','N','N','N'," + _
                     "'N','N','N','N','N','N','N'," + _
                     "'N','N','N','N','N','N','N'," + _
                     "'N','N','N','N','N','N'" + _
                  ")"

            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected <= 0 Then
                Reader.Close()
                Return False
            End If
        End If

        'Update RVNETMPF record based on passed values...
        Select Case index
            ' Maps index to its label column NMIXDn and visibility column NMIXVn. Any index other
            ' than 1 to 7 throws here, after the RVDSEC3F and RVNETMPF statements above have
            ' already run.
            Case 1
                nmIDX = "NMIXD1"
                nmIXV = "NMIXV1"
            Case 2
                nmIDX = "NMIXD2"
                nmIXV = "NMIXV2"
            Case 3
                nmIDX = "NMIXD3"
                nmIXV = "NMIXV3"
            Case 4
                nmIDX = "NMIXD4"
                nmIXV = "NMIXV4"
            Case 5
                nmIDX = "NMIXD5"
                nmIXV = "NMIXV5"
            Case 6
                nmIDX = "NMIXD6"
                nmIXV = "NMIXV6"
            Case 7
                nmIDX = "NMIXD7"
                nmIXV = "NMIXV7"
            Case Else
                Throw New ArgumentException("Index specified does not exist or is not accessible via this interface")
        End Select

        ' In RVNETMPF the flag is direct, so visible True stores 'Y'; RVWSECPF below uses the
        ' opposite sense.
        If visible Then
            alias_visible = "Y"
        Else
            alias_visible = "N"
        End If

        nmIXC = Nothing
        ' When a value is given, the matching NMIXCn column is also set to 'Y' by the update. With
        ' an empty value that column keeps what it held, e.g. 'N' on a freshly inserted row.
        If value <> String.Empty Then
            Select Case index
                Case 1
                    nmIXC = "nmixc1"
                    nmIXC1 = "Y"
                Case 2
                    nmIXC = "nmixc2"
                    nmIXC2 = "Y"
                Case 3
                    nmIXC = "nmixc3"
                    nmIXC3 = "Y"
                Case 4
                    nmIXC = "nmixc4"
                    nmIXC4 = "Y"
                Case 5
                    nmIXC = "nmixc5"
                    nmIXC5 = "Y"
                Case 6
                    nmIXC = "nmixc6"
                    nmIXC6 = "Y"
                Case 7
                    nmIXC = "nmixc7"
                    nmIXC7 = "Y"
            End Select
        End If

        If Not nmIXC Is Nothing AndAlso nmIXC <> String.Empty Then
            Sql = "UPDATE RVNETMPF SET " + _
                  nmIDX + "='" + SqlText(label.Trim) + "', " + _
                  nmIXV + "='" + alias_visible.Trim + "', " + _
                  nmIXC + "='Y' " + _
                  "WHERE trim(NMUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(NMSYS)='" + SqlText(system.Trim) + "'"
        Else
            Sql = "UPDATE RVNETMPF SET " + _
                  nmIDX + "='" + SqlText(label.Trim) + "', " + _
                  nmIXV + "='" + alias_visible.Trim + "' " + _
                  "WHERE trim(NMUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(NMSYS)='" + SqlText(system.Trim) + "'"
        End If


        Reader.Close()
        Reader = iSeries.ExecuteSQL(Sql)
        ' False when the UPDATE matched no RVNETMPF row for this user and system.
        If Reader.RecordsAffected <= 0 Then
            Reader.Close()
            Return False
        End If


        'To update the dynamic indexes in RVWSECPF we only ever 'add' the index
        'number.  Even if we want to hide it, we still leave it out of WSVIEW and
        'add it to WSPROT and WSCONS (just to be safe)... This is the logic the
        'RV green-screen programs operated with.  If the 'visible' flag is false
        'then we set WSVIEW to 'Y'. If the value is blank then we don't want
        'WSPROT or WSCONS to display that index...
        userHasEntry = False
        ' Ensures an RVWSECPF row exists for the user and system. After an insert the row is
        ' selected again, so the reader below can read it.
        Sql = "SELECT * FROM RVWSECPF WHERE trim(WSUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(WSSYS) = '" + SqlText(system.Trim) + "'"
        Reader.Close()
        Reader = iSeries.ExecuteSQL(Sql)
        userHasEntry = Reader.HasRows
        If userHasEntry = False Then
            Sql = "INSERT INTO RVWSECPF (WSUSER, WSSYS) VALUES ('" + SqlText(Id.ToUpper.Trim) + "', '" + SqlText(system.Trim) + "')"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
            If Reader.RecordsAffected <= 0 Then
                Reader.Close()
                Return False
            End If
            'run select again to retrieve data in case of insert row
            Sql = "SELECT * FROM RVWSECPF WHERE trim(WSUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(WSSYS) = '" + SqlText(system.Trim) + "'"
            Reader.Close()
            Reader = iSeries.ExecuteSQL(Sql)
        End If

        tempwsview = String.Empty
        tempwscons = String.Empty
        tempwsprot = String.Empty
        ' Reads WSVIEW, WSCONS and WSPROT by ordinals 3, 4 and 5, so the table's column order must
        ' match the names used in the UPDATE below. Each string is treated as one character per
        ' index position.
        If Reader.HasRows Then
            Reader.Read()
            tempwsview = Reader.GetString(3)
            tempwscons = Reader.GetString(4)
            tempwsprot = Reader.GetString(5)

            If visible = False Then
                wsview = New StringBuilder(tempwsview)
                ' Position index - 1 is changed, so index 3 edits the third character (offset 2).
                ' A stored string shorter than index makes the StringBuilder indexer throw
                ' ArgumentOutOfRangeException.
                wsview(index - 1) = "Y"
                tempwsview = wsview.ToString
            Else
                wsview = New StringBuilder(tempwsview)
                wsview(index - 1) = " "
                tempwsview = wsview.ToString
            End If

            ' WSCONS and WSPROT move together: both are blank at this position for an empty value
            ' and both are 'Y' otherwise. A value made only of spaces counts as empty here.
            If value.Trim = String.Empty Then
                tempwscons2 = New StringBuilder(tempwscons)
                tempwsprot2 = New StringBuilder(tempwsprot)

                'clear protect and contstrain settings
                tempwscons2(index - 1) = " "
                tempwsprot2(index - 1) = " "

                tempwscons = tempwscons2.ToString
                tempwsprot = tempwsprot2.ToString
            Else
                tempwscons2 = New StringBuilder(tempwscons)
                tempwsprot2 = New StringBuilder(tempwsprot)

                'set protect and contstrain settings
                tempwscons2(index - 1) = "Y"
                tempwsprot2(index - 1) = "Y"
                tempwscons = tempwscons2.ToString
                tempwsprot = tempwsprot2.ToString
            End If


        End If

        'update the RVWSECPF record
        Sql = "UPDATE RVWSECPF SET WSVIEW='" + tempwsview + "', WSCONS='" + tempwscons + "', WSPROT='" + tempwsprot + "' WHERE trim(WSUSER)='" + SqlText(Id.ToUpper.Trim) + "' AND trim(WSSYS) = '" + SqlText(system.Trim) + "'"
        ' Writes all three strings back; if no row was read they stay empty strings and are
        ' written that way.
        Reader.Close()
        Reader = iSeries.ExecuteSQL(Sql)
        If Reader.RecordsAffected <= 0 Then
            Reader.Close()
            Return False
        End If

        ' Reaching this point means the RVWSECPF update affected a row, so the reader is closed
        ' and True returned.
        If Not Reader Is Nothing Then
            Reader.Close()
            Reader = Nothing
            GC.Collect()
            Return True
        End If

        Return False
    End Function

End Class

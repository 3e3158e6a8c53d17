' Applies repository user transactions to iSeries user profiles and refreshes local caches from
' the same server. Initialize stores the transaction and user and opens a connection. Process then
' cuts the user ID to the ten-character profile limit, creates the profile if it is missing, and
' picks enable, disable, delete or password commands by transaction type and by user and group
' flags, disconnecting at the end. Each command method builds a CL command string from ID,
' validates it with IsCommandValue and the length limit, and runs it on the shared _Connection.
' Synchronize opens its own connection and syncs five caches in a fixed order.
Imports Syncronizer.Data
Imports Syncronizer.Repository
Imports Syncronizer.ServicesFramework
Imports Syncronizer.Target.Cache

Public Class PluginiSeries

    ''' <summary>
    ''' Trace reporter used by Process and ISeriesEnabled; GetIseriesConnection and Synchronize each
    ''' create their own reporter.
    ''' </summary>
    Dim r As New ServiceReporter

#Region "Properties"

    ''' <summary>
    ''' Ten-character limit on profile names. Process truncates longer repository IDs to it, and
    ''' every command method rejects an ID longer than it.
    ''' </summary>
    Private _maxObjectLength As Integer = 10
    ''' <summary>
    ''' Set by Initialize and used by every command method; it is Nothing when GetIseriesConnection
    ''' failed. Process disconnects it at the end of each run.
    ''' </summary>
    Private _Connection As iSeriesConnection
    Private _Transaction As Repository.Transaction
    Private _User As Repository.User
    ''' <summary>
    ''' The profile name sent to the server. Process sets it from the repository user ID, truncated
    ''' if needed; until then ID is Nothing, and the ID.Trim calls in the command methods would
    ''' throw NullReferenceException.
    ''' </summary>
    Private _Id As String

    Public ReadOnly Property MaxObjectLength As Integer
        Get
            Return _maxObjectLength
        End Get
    End Property

    ''' <summary>
    ''' Each read calls GetIseriesConnection, so it opens and returns a new connection rather than
    ''' _Connection, and yields Nothing when configuration or connecting fails.
    ''' </summary>
    Public ReadOnly Property Connection As Object
        Get
            Return GetIseriesConnection()
        End Get
    End Property

    Public ReadOnly Property Transaction As Repository.Transaction
        Get
            Return _Transaction
        End Get
    End Property

    Public ReadOnly Property User As Repository.User
        Get
            Return _User
        End Get
    End Property

    Public ReadOnly Property ID As String
        Get
            Return _Id
        End Get
    End Property

    ''' <summary>
    ''' Tests for the profile by running CHGUSRPRF with no parameters to change; the server accepts
    ''' that only for an existing profile, so a successful command stands for existence. Each read
    ''' sends a command to the server.
    ''' </summary>
    Public ReadOnly Property UserExists() As Boolean
        Get
            Dim cmd As String
            ' The command is built before validation but only runs after all three checks below
            ' pass.
            cmd = "CHGUSRPRF USRPRF(" & ID.Trim & ")"
            Dim success As Boolean = False

            ' Check for blank username
            If ID.Trim() = String.Empty Then Return False

            ' Returns False for names IsCommandValue rejects, e.g. "J SMITH" or "A(B", without
            ' contacting the server.
            If Not IsCommandValue(ID.Trim()) Then Return False

            ' Check if the user is longer than 10 digits in length
            If ID.Length > MaxObjectLength Then Return False


            ' An exception from ExecuteCommand, including one from a Nothing _Connection, is
            ' swallowed and leaves success False, so failure and absence look the same to callers.
            Try
                success = _Connection.ExecuteCommand(cmd)
            Catch ex As Exception
            End Try
            Return success

        End Get
    End Property

    Public ReadOnly Property UpdateSuccess As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sets a new password on the profile named by ID and returns ExecuteCommand's result. An empty
    ''' ID or password, a character IsCommandValue forbids in either one, or an ID over
    ''' MaxObjectLength raises ArgumentException instead. Process passes passwords already decrypted
    ''' with the user ID as key.
    ''' </summary>
    Public Function ChangePassword(ByVal Password As String) As Boolean

        Dim cmd As String
        cmd = "CHGUSRPRF USRPRF(" & ID.Trim & ") PASSWORD(" & Password.Trim & ")"

        If ID.Trim() = String.Empty Or Password = String.Empty Then
            Throw New ArgumentException("User or Password not specified or properly initialized.")
        End If

        If Not IsCommandValue(ID.Trim()) Or Not IsCommandValue(Password.Trim()) Then
            Throw New ArgumentException("User or Password contains characters not allowed in an iSeries command.")
        End If

        ' Check if the user is longer than 10 digits in length
        If ID.Length > MaxObjectLength Then
            Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        Return _Connection.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Creates the profile as disabled, with limited capabilities (LMTCPB(*YES)) and a fixed
    ''' description text. Enabling it is done separately by Enable in Process. Validation and
    ''' exceptions match ChangePassword.
    ''' </summary>
    Public Function Create(ByVal password As String) As Boolean

        Dim cmd As String
        cmd = "CRTUSRPRF USRPRF(" & ID.Trim & ") PASSWORD(" & password.Trim & ") STATUS(*DISABLED) LMTCPB(*YES) TEXT('Created via Active Directory')"

        ' Verify incoming ID and password
        If ID.Trim() = String.Empty Or password = String.Empty Then
            Throw New ArgumentException("User or Password not specified or properly initialized.")
        End If

        If Not IsCommandValue(ID.Trim()) Or Not IsCommandValue(password.Trim()) Then
            Throw New ArgumentException("User or Password contains characters not allowed in an iSeries command.")
        End If

        ' Check if the user is longer than 10 digits in length
        If ID.Length > MaxObjectLength Then
            Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        Return _Connection.ExecuteCommand(cmd)

    End Function

    ''' <summary>
    ''' OWNOBJOPT(*CHGOWN QDFTOWN) makes the server transfer objects owned by the profile to QDFTOWN
    ''' instead of refusing the delete. The ID must be non-blank, free of forbidden characters and
    ''' at most MaxObjectLength long, or ArgumentException is raised.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim cmd As String
        cmd = "DLTUSRPRF USRPRF(" & ID.Trim & ") OWNOBJOPT(*CHGOWN QDFTOWN)"

        ' Verify incoming ID and name lengths
        If ID.Trim() = String.Empty Then
            Throw New ArgumentException("User not specified or properly initialized.")
        End If

        If Not IsCommandValue(ID.Trim()) Then
            Throw New ArgumentException("User contains characters not allowed in an iSeries command.")
        End If

        ' Check if the user is longer than 10 digits in length
        If ID.Length > MaxObjectLength Then
            Throw New ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        Return _Connection.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Sets STATUS(*DISABLED) on an existing profile. Validation matches Delete, and the result is
    ''' ExecuteCommand's Boolean.
    ''' </summary>
    Public Function Disable() As Boolean
        Dim cmd As String
        cmd = "CHGUSRPRF USRPRF(" & ID.Trim & ") STATUS(*DISABLED)"

        ' Verify incoming ID
        If ID.Trim() = String.Empty Then
            Throw New ArgumentException("User not specified or properly initialized.")
        End If

        If Not IsCommandValue(ID.Trim()) Then
            Throw New ArgumentException("User contains characters not allowed in an iSeries command.")
        End If

        ' Check if the user is longer than 10 digits in length
        If ID.Length > MaxObjectLength Then
            Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")
        End If

        Return _Connection.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Sets STATUS(*ENABLED); the counterpart of Disable, with the same checks and return value.
    ''' </summary>
    Public Function Enable() As Boolean
        Dim cmd As String
        cmd = "CHGUSRPRF USRPRF(" & ID.Trim & ") STATUS(*ENABLED)"

        ' Verify incoming ID
        If ID.Trim() = String.Empty Then
            Throw New ArgumentException("User not specified or properly initialized.")
        End If

        If Not IsCommandValue(ID.Trim()) Then
            Throw New ArgumentException("User contains characters not allowed in an iSeries command.")
        End If

        ' Check if the user is longer than 10 digits in length
        If ID.Length > MaxObjectLength Then
            Throw New ArgumentException("iSeries object names cannot exceed 10 digits.")
        End If

        Return _Connection.ExecuteCommand(cmd)
    End Function


    ''' <summary>
    ''' Requires Initialize first. When the transaction's Target flags include ISeries, it runs the
    ''' commands for the transaction type and returns whether they succeeded. For any other target
    ''' it does nothing and returns the Boolean default False.
    ''' </summary>
    Public Function Process() As Boolean

        Dim result As Boolean = False

        ' Bit test on a flags value: a Target combining ISeries with other flags passes, and one
        ' without the ISeries bit skips all work.
        If (Transaction.Target And TargetType.ISeries) = TargetType.ISeries Then


            Dim targetsuccess As Boolean
            Dim pendingUpdates As New TargetType
            Dim updateResult As Boolean
            Dim createResult As Boolean
            Dim updateTime As Date = Date.Now
            ' Example: a 12-character ID "ABCDEFGHIJKL" becomes "ABCDEFGHIJ", and that truncated
            ' name is what every command below uses.
            If _User.ID.Trim.Length > MaxObjectLength Then
                r.TraceWrite("Active Directory user exceeded iSeries name length.  Truncation will occur.")
                _Id = _User.ID.Substring(0, MaxObjectLength)
            Else
                _Id = _User.ID
            End If

            ' Handle pre-existance condition
            Try

                ' Except for removals, a missing profile is created first, using the user's
                ' password decrypted with the user ID as key. A failure here is only traced; the
                ' existence check below then decides whether any further command runs.
                If _Transaction.Type <> TransactionType.RemoveUser AndAlso Not UserExists Then
                    r.TraceWrite(String.Format("Attempting to create user {0} on iSeries server", _User.ID))

                    ' Ensure the password is provided
                    If _User.Password Is Nothing OrElse _User.Password = String.Empty Then
                        r.TraceWrite("Update transaction arrived without credentials, unable to create iSeries user.")
                    Else
                        ' A False result from Create is not traced; the second UserExists check
                        ' below then finds no profile, and targetsuccess stays False.
                        If Create(Cryptography.Encryptor.Decrypt(User.Password, User.ID)) Then
                            r.TraceWrite(String.Format("Successfully created user {0} on iSeries server", _User.ID))
                        End If
                    End If
                End If
            Catch ex As Exception
                r.TraceWrite(String.Format("Error occurred when creating user on iSeries: {0}", ex.Message))
                targetsuccess = False
            End Try

            ' This queries the server again, so a profile created just above is included. When the
            ' profile is still missing, nothing below runs and targetsuccess stays False, except for
            ' RemoveUser, where a missing profile counts as success.
            If _Transaction.Type = TransactionType.RemoveUser OrElse UserExists Then
                ' Each branch assigns targetsuccess; a transaction type not listed here leaves it
                ' False.
                Select Case Transaction.Type
                    Case TransactionType.ResetPassword
                        ' With password sync on for the user or any of its groups, the synced
                        ' password is applied, and a Nothing password leaves targetsuccess False.
                        ' With sync off, a manual password is applied if one is present; when none
                        ' is present the step counts as success with no command sent.
                        If ISeriesSync(_User) Then
                            If _User.Password IsNot Nothing Then
                                r.TraceWrite(String.Format("Changing password for user {0} on iSeries Server", _User.ID))
                                targetsuccess = Me.ChangePassword(Cryptography.Encryptor.Decrypt(_User.Password, _User.ID))
                            Else
                                r.TraceWrite("Change password transaction arrived with blank password, unable to create iSeries user.")
                            End If
                        Else
                            If _User.ManualPassword IsNot Nothing AndAlso Not _User.ManualPassword = String.Empty Then
                                r.TraceWrite(String.Format("Manual password specified for user {0} on iSeries Server", _User.ID))
                                targetsuccess = ChangePassword(Cryptography.Encryptor.Decrypt(_User.ManualPassword, _User.ID))
                            Else
                                r.TraceWrite("Change password transaction arrived with blank password, unable to update iSeries user.")
                                targetsuccess = True
                            End If
                        End If

                    ' Enables the profile, then changes the password only if enabling succeeded.
                    ' The password result replaces the enable result, while missing credentials
                    ' keep the enable result. On success the user-level iSeries flag is set, so
                    ' later ISeriesEnabled checks return True for this user.
                    Case TransactionType.UnlockUser, TransactionType.EnableUser
                        r.TraceWrite(String.Format("Enabling user {0} on iSeries Server", _User.ID))


                        ' Enable the user 

                        targetsuccess = Enable()
                        If targetsuccess Then

                            ' Ensure the password is provided
                            If ISeriesSync(_User) Then

                                If User.Password IsNot Nothing AndAlso Not User.Password = String.Empty Then
                                    r.TraceWrite(String.Format("Resetting password for user {0} on iSeries Server", User.ID))
                                    targetsuccess = ChangePassword(Cryptography.Encryptor.Decrypt(User.Password, User.ID))
                                Else
                                    r.TraceWrite("Update transaction arrived without credentials, target password unchanged.")
                                End If
                            Else
                                ' Apply Manual Password if provided
                                If User.ManualPassword IsNot Nothing AndAlso Not User.ManualPassword = String.Empty Then
                                    r.TraceWrite(String.Format("Manual password specified for user {0} on iSeries Server", User.ID))
                                    targetsuccess = ChangePassword(Cryptography.Encryptor.Decrypt(User.ManualPassword, User.ID))
                                Else
                                    r.TraceWrite("Update transaction arrived without credentials, target password unchanged.")
                                End If
                            End If
                        End If
                        If targetsuccess Then User.iSeries = True

                    ' Disables when neither the user nor any of its groups enables iSeries, or
                    ' when the user's Windows flag is off. Otherwise no command is sent: the step
                    ' succeeds only if the user-level flag is already off. Example: Windows True,
                    ' user flag False, one group enabled gives no command and success True.
                    Case TransactionType.LockUser, TransactionType.DisableUser

                        ' Handle Boundary condition of AD and iSeries accounts mismatch

                        If Not ISeriesEnabled(User) _
                                Or Not User.Windows Then
                            r.TraceWrite(String.Format("Disabling user {0} on iSeries Server", User.ID))

                            ' Disable the user
                            targetsuccess = Disable()
                            If targetsuccess Then
                                ' Clearing the user-level flag leaves later ISeriesEnabled checks
                                ' to depend on group flags alone.
                                User.iSeries = False
                            End If
                        Else
                            If Not User.iSeries Then targetsuccess = True
                        End If

                    ' Enables or disables the profile according to ISeriesEnabled, then handles
                    ' the password. The password step always assigns updateResult, so
                    ' targetsuccess follows it. Example: Enable returns False but no credentials
                    ' are present, so updateResult ends True.
                    Case TransactionType.UpdateUser, TransactionType.RemoveGroup, TransactionType.AddGroup
                        ' Enable / Disable as necessary
                        If ISeriesEnabled(User) Then
                            r.TraceWrite(String.Format("Enabling user {0} on iSeries Server", User.ID))

                            ' Enable the user
                            If Enable() Then

                                ' Set flag
                                updateResult = True
                            End If

                            ' Otherwise disable
                        Else
                            r.TraceWrite(String.Format("Disabling user {0} on iSeries Server", User.ID))
                            If Disable() Then

                                ' Set flag
                                updateResult = True
                            End If
                        End If

                        ' Update password and alt password / n/a for nc

                        ' Ensure the password is provided
                        If Not ISeriesSync(User) AndAlso User.ManualPassword IsNot Nothing AndAlso Not User.ManualPassword.Trim() = String.Empty Then
                            r.TraceWrite(String.Format("Manual password specified for user {0} on iSeries Server", User.ID))
                            updateResult = ChangePassword(Cryptography.Encryptor.Decrypt(_User.ManualPassword, _User.ID))
                        Else

                            ' Reached when password sync is on or no manual password is set. The
                            ' synced password is applied only with sync on and a non-blank value;
                            ' in every other case the step counts as success.
                            If ISeriesSync(_User) AndAlso _User.Password IsNot Nothing AndAlso Not _User.Password.Trim() = String.Empty Then
                                r.TraceWrite(String.Format("Changing password for user {0} on iSeries Server", _User.ID))
                                updateResult = ChangePassword(Cryptography.Encryptor.Decrypt(_User.Password, _User.ID))
                            Else
                                r.TraceWrite("Update transaction arrived without credentials, target password unchanged.")
                                updateResult = True
                            End If
                        End If

                        targetsuccess = updateResult
                    ' Reached even without a profile, because the outer check lets RemoveUser
                    ' through. Existence is queried again here, and an absent profile counts as
                    ' already removed.
                    Case TransactionType.RemoveUser
                        If UserExists Then
                            r.TraceWrite(String.Format("Removing existing user {0} on iSeries Server", _User.ID))

                            ' Delete the existing user
                            targetsuccess = Delete()
                            If targetsuccess Then
                                _User.iSeries = False
                            End If
                        Else
                            targetsuccess = True
                        End If
                    ' The profile normally exists now from the creation step above. On the enable
                    ' path the password result replaces the enable result, as in UpdateUser; the
                    ' disable path uses only Disable's result.
                    Case TransactionType.CreateUser
                        If ISeriesEnabled(_User) Then
                            r.TraceWrite(String.Format("Enabling user {0} on iSeries Server", _User.ID))

                            ' Enable the user
                            If Enable() Then
                                createResult = True
                            End If

                            ' Ensure the password is provided
                            If Not ISeriesSync(_User) AndAlso _User.ManualPassword IsNot Nothing AndAlso Not _User.ManualPassword.Trim() = String.Empty Then
                                r.TraceWrite(String.Format("Manual password specified for user {0} on iSeries Server", _User.ID))
                                createResult = ChangePassword(Cryptography.Encryptor.Decrypt(_User.ManualPassword, _User.ID))

                                ' Otherwise fetch the password from Active Directory
                            Else
                                If (ISeriesSync(_User) AndAlso _User.Password IsNot Nothing AndAlso Not _User.Password.Trim() = String.Empty) Then
                                    r.TraceWrite(String.Format("Changing password for user {0} on iSeries Server", _User.ID))
                                    createResult = ChangePassword(Cryptography.Encryptor.Decrypt(_User.Password, _User.ID))
                                Else
                                    r.TraceWrite("Update transaction arrived without credentials, target password unchanged.")
                                    createResult = True

                                End If
                            End If

                        Else
                            r.TraceWrite(String.Format("Disabling user {0} on iSeries Server", _User.ID))

                            ' Disable the user
                            If Disable() Then
                                createResult = True
                            End If
                        End If
                        targetsuccess = createResult
                End Select
            End If

            ' Only a successful run stamps iSeriesUpdated, with the time captured before any
            ' server command was sent.
            If targetsuccess Then
                r.TraceWrite("iSeries target updates were successful.")

                'Determine pending updates are all target stores which have been successful.
                pendingUpdates = pendingUpdates Or TargetType.ISeries

                ' Set last updated datetime
                _User.iSeriesUpdated = updateTime
            Else
                r.TraceWrite("iSeries target updates failed.")
                pendingUpdates = TargetType.None
            End If

            ' The connection Initialize opened is released; a later command reconnects.
            If _Connection IsNot Nothing Then _Connection.Disconnect()

            ' Return operation success
            Return targetsuccess
        End If

    End Function
    ''' <summary>
    ''' Reads the connection settings from a LocalMachine registry folder and returns a connected
    ''' iSeriesConnection. It returns Nothing when the folder or any of the server, user ID,
    ''' encrypted password or library keys is missing, or when connecting fails with a recorded
    ''' exception.
    ''' </summary>
    Public Function GetIseriesConnection() As iSeriesConnection
        Dim transactionInterval As Integer = 30
        Dim synchronizationInterval As Integer = 14400

        Dim reconciliationInterval As Integer = 30
        Dim slog As New ServiceReporter
        slog.TraceEnter()
        'acquire connection, attempt to connect
        Dim targetConnection As iSeriesConnection = Nothing
        Dim reg As New Windows.WindowsRegistry
        ' The registry values come back as a Hashtable keyed by value name; a missing folder
        ' yields Nothing.
        Dim config As Hashtable = reg.GetRegistryFolderValues(Microsoft.Win32.RegistryHive.LocalMachine, "Software\Bradelin\Syncronizer")
        If config Is Nothing Then
            slog.TraceWrite("Identity Sychronizer is not configured for iSeries. Run Configuration.", True)
            Return Nothing
        End If

        slog.TraceWrite("Identity Syncronizer configuration loaded successfully.")

        Dim iSeriesServer As String = ""
        Dim iSeriesUser As String = ""
        Dim iSeriesPassword As String = ""
        Dim iSeriesLibrary As String = ""

        If config.ContainsKey("IseriesServer") Then
            iSeriesServer = config("IseriesServer").ToString()
        Else
            slog.TraceWrite("Identity Syncronizer configuration is invalid - Missing iSeries Server")
            Return Nothing
        End If
        If config.ContainsKey("IseriesUserid") Then
            iSeriesUser = config("IseriesUserid").ToString()

        Else
            slog.TraceWrite("Identity Syncronizer configuration is invalid - Missing iSeries Userid")
            Return Nothing
        End If

        If config.ContainsKey("IseriesPassword") Then
            ' The stored password is decrypted with Cryptography.Encryptor.Decrypt before it is
            ' handed to the connection.
            iSeriesPassword = Cryptography.Encryptor.Decrypt(config("IseriesPassword").ToString(), "<encryption-key>")
        Else
            slog.TraceWrite("Identity Syncronizer configuration is invalid - Missing iSeries password")
            Return Nothing
        End If
        If config.ContainsKey("IseriesRVIDBName") Then
            iSeriesLibrary = config("IseriesRVIDBName").ToString()
        Else
            slog.TraceWrite("Identity Syncronizer configuration is invalid - Missing iSeries library")
            Return Nothing
        End If

        ' CInt throws on a non-numeric registry value, and nothing in this method catches it.
        If config.ContainsKey("TransactionInterval") Then
            transactionInterval = CInt(config("TransactionInterval"))
        Else
            transactionInterval = 30
        End If

        If config.ContainsKey("SyncronizationInterval") Then
            synchronizationInterval = CInt(config("SyncronizationInterval"))
        Else
            synchronizationInterval = 30
        End If

        If config.ContainsKey("ReconciliationInterval") Then
            reconciliationInterval = CInt(config("ReconciliationInterval"))
        Else
            reconciliationInterval = 30
        End If

        targetConnection = New iSeriesConnection(iSeriesServer, iSeriesUser, iSeriesPassword)
        targetConnection.ISeriesLibrary = iSeriesLibrary
        ' The library default is turned on only for a non-blank library name; a library value of
        ' spaces leaves it off.
        If Not targetConnection.ISeriesLibrary Is Nothing And Not targetConnection.ISeriesLibrary.Trim() = String.Empty Then
            targetConnection.ISeriesUseLibraryDefault = True
        End If
        targetConnection.Connect()

        ' Returns Nothing only when the connection is not up and an exception was recorded; a
        ' failed connect with no LastException still returns the unconnected object.
        If Not targetConnection.Connected And Not targetConnection.LastException Is Nothing Then
            slog.TraceWrite(String.Format("Connection failed: {0}", targetConnection.LastException.Message))
            Return Nothing
        End If

        slog.TraceWrite(String.Format("Successfully connected to iSeries Server {0}", targetConnection.ISeriesServer))
        slog.TraceLeave()

        Return targetConnection
    End Function

    '' Added User Parameter to not enable user unless iSeries is enabled in the attached Groups
    Private Function ISeriesEnabled(ByRef targetUser As Repository.User) As Boolean

        ' True when the user-level iSeries flag is set, otherwise when at least one of the user's
        ' groups has it; the loop stops at the first such group. Example: user flag False, groups
        ' A (False) and B (True) gives True, and the trace names B.
        Dim retVal As Boolean = targetUser.iSeries
        r.TraceEnter()
        If retVal Then
            r.TraceWrite(String.Format("User {0}  cache reflects enabled for iSeries at the user level.", targetUser.ID))

            Return retVal
        End If

        ' Check group settings
        For Each grp As Repository.Group In targetUser.Groups
            If grp.iSeries Then
                retVal = grp.iSeries
                r.TraceWrite(String.Format("User {0}  cache reflects enabled for iSeries because {1} is enabled for iSeries.", targetUser.ID, grp.ID))

                Exit For
            End If
        Next
        If Not retVal Then
            r.TraceWrite(String.Format("User {0}  cache reflects not enabled for iSeries.", targetUser.ID))
        End If

        r.TraceLeave()

        Return retVal
    End Function

    Private Shared Function ISeriesSync(ByRef targetUser As Repository.User) As Boolean
        ' Same rule as ISeriesEnabled, applied to the password-sync flag and without tracing: the
        ' user-level setting wins, otherwise any group with sync on makes it True.
        Dim retVal As Boolean = targetUser.iSeriesSyncPassword
        If retVal Then

            Return retVal
        End If

        ' Check group settings
        For Each grp As Repository.Group In targetUser.Groups
            If grp.iSeriesSyncPassword Then
                retVal = grp.iSeriesSyncPassword
                Exit For
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Rejects whitespace, control characters, parentheses and single or double quotes, any of
    ''' which could end or split a CL parameter such as USRPRF(...). An empty string returns True,
    ''' which is why each caller tests for emptiness separately. Example: "JSMITH" gives True,
    ''' "PW)X" gives False.
    ''' </summary>
    Friend Shared Function IsCommandValue(ByVal value As String) As Boolean
        For Each c As Char In value
            If Char.IsWhiteSpace(c) OrElse Char.IsControl(c) OrElse c = "("c OrElse c = ")"c OrElse c = "'"c OrElse c = """"c Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Must run before Process. It sets the transaction and user and opens the connection that the
    ''' command methods use; Process disconnects it at its end.
    ''' </summary>
    Public Sub Initialize(ByRef Transaction As Repository.Transaction, ByRef user As Repository.User)
        _Transaction = Transaction
        _User = user
        ' Nothing here when configuration or connecting fails. UserExists then reports False
        ' because it catches the exception, while the other command methods raise
        ' NullReferenceException.
        _Connection = GetIseriesConnection()

    End Sub

    ''' <summary>
    ''' Refreshes five local caches from the server within the given XPO session. It opens a fresh
    ''' connection, drops the session's cache, then syncs imaging systems, document types, indexes,
    ''' index value lists and users in that order. Any exception ends the sequence and is traced,
    ''' and the connection is still disconnected afterwards.
    ''' </summary>
    Public Sub Synchronize(ByRef syncSession As DevExpress.Xpo.Session)
        Dim r2 As New Syncronizer.ServicesFramework.ServiceReporter
        Dim iSeriesConn As iSeriesConnection = Nothing
        Dim documentTypes As DocumentTypeCache
        Dim imagingSystems As ImagingSystemCache
        Dim values As IndexValueCache
        Dim indexes As IndexCache
        Dim users As UserCache
        Try
            If iSeriesConn Is Nothing Then
                iSeriesConn = Me.GetIseriesConnection()
                If iSeriesConn Is Nothing Then
                    r2.TraceWrite("Connection to iSeries server failed")
                End If
            Else
                If Not iSeriesConn.Connected Then
                    If Not iSeriesConn.Connect() Then
                        r2.TraceWrite(String.Format("No Connection to iSeries - Server:{0}, User:{1}, Library={2}", iSeriesConn.ISeriesServer, iSeriesConn.ISeriesUser, iSeriesConn.ISeriesLibrary))
                    End If
                End If

            End If
            iSeriesConn.ISeriesUseLibraryDefault = True
            '' Nullify caches
            syncSession.DropCache()

            ' The caches are built and synced only over a live connection; otherwise nothing is
            ' synced, and only the trace above records the failed connection.
            If iSeriesConn IsNot Nothing AndAlso iSeriesConn.Connected Then

                imagingSystems = New ImagingSystemCache(iSeriesConn, syncSession)
                documentTypes = New DocumentTypeCache(iSeriesConn, syncSession)
                indexes = New IndexCache(iSeriesConn, syncSession)
                values = New IndexValueCache(iSeriesConn, syncSession)
                users = New UserCache(iSeriesConn, syncSession)

                r2.TraceWrite(" Syncronizing imaging systems")
                imagingSystems.Sync()


                r2.TraceWrite(" Syncronizing document types")
                documentTypes.Sync()


                r2.TraceWrite(" Syncronizing imaging system indexes")
                indexes.Sync()


                r2.TraceWrite(" Syncronizing index value lists")
                values.Sync()


                r2.TraceWrite(" Syncronizing user data")
                users.Sync()
            End If

        Catch ex As Exception
            r2.TraceWrite(String.Format("Error occurred in syncronization processing: {0}", ex.Message.Trim()))
        End Try

        ' Disconnecting outside the Try ensures the connection is released even after a sync
        ' raised an exception.
        If iSeriesConn IsNot Nothing Then
            iSeriesConn.Disconnect()
            iSeriesConn = Nothing
        End If
        ' Forces a full garbage collection at the end of each synchronization run.
        GC.Collect()
    End Sub

    Public Sub Reconcile(ByRef syncSession As DevExpress.Xpo.Session, ByRef reconcileSession As DevExpress.Xpo.Session)
    End Sub


#End Region

End Class

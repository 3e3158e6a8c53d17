' Holds the settings for a connection to an iSeries host, opens one ODBC connection from them, and
' runs SQL statements and host commands over that connection. Connect builds the connection string
' from the server, user and password. ExecuteSQL and ExecuteCommand call Connect when no
' connection is live. All of them reuse the shared connection, command and reader fields and
' record failures in LastException. ExecuteCommand sends each command through an SQL function
' named DOCMD, which it creates on its first call. SaveConfiguration and LoadConfiguration move
' the settings to and from a Hashtable and store the password encrypted.
Imports Syncronizer.Cryptography


Namespace Data
Public Class iSeriesConnection


#Region "Credential Protection: set a key for your application here"
    ''' <summary>
    ''' SaveConfiguration encrypts with this key and LoadConfiguration decrypts with it. If it
    ''' changes, passwords that were saved earlier no longer decrypt, and LoadConfiguration then
    ''' returns False with "Unable to decrypt password".
    ''' </summary>
    Private Const EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
#End Region

#Region "ODBC Connection and Command"

    ''' <summary>
    ''' This is created on first use by Connect, CreateISeriesStoredProcedures or
    ''' RemoveISeriesStoredProcedures. Disconnect sets it back to Nothing.
    ''' </summary>
    Private sqlConnection As Odbc.OdbcConnection
    ''' <summary>
    ''' Get the SQL Connection held by this object.
    ''' </summary>
    Public ReadOnly Property DBConnection() As Odbc.OdbcConnection
        Get
            Return sqlConnection
        End Get
    End Property


    ''' <summary>
    ''' The methods reuse or replace this command, so only the last statement issued is held here.
    ''' </summary>
    Private sqlCommand As Odbc.OdbcCommand
    ''' <summary>
    ''' This holds the reader from the latest ExecuteSQL or ExecuteCommand. Each call overwrites it.
    ''' </summary>
    Private sqlReader As Odbc.OdbcDataReader
    ''' <summary>
    ''' In this format template {0} is the server, used for both Server and HostName, {1} is the
    ''' user and {2} is the password. The driver name is written in angle brackets because literal
    ''' braces would be read by String.Format as placeholders. GetConnectionString turns the
    ''' brackets into braces after formatting.
    ''' </summary>
    Private sqlConnectionString As String = "Provider=MSDASQL;OLE DB Services=-4;Driver=<StarSQL (64-bit)>;Netlib=SWTCP32.DLL;Server={0};HostName={0};port=446;PkgColID=STARSQL;CatQual=QSYS2;UID={1};PWD={2}"
#End Region

    ''' <summary>
    ''' This provides the trace calls that SaveConfiguration and LoadConfiguration make, each one
    ''' paired as TraceEnter and TraceLeave.
    ''' </summary>
    Dim R As New ServicesFramework.ServiceReporter

#Region "iSeries Access Properties"
    ''' <summary>
    ''' Most public operations clear this when they start. It then holds the exception, or the
    ''' message built here, from the latest failure.
    ''' </summary>
    Private _LastException As Exception
    Public ReadOnly Property LastException() As Exception
        Get
            Return _LastException
        End Get
    End Property
    ''' <summary>
    ''' This only stores the settings and opens no connection. Connect or an Execute method opens
    ''' one later.
    ''' </summary>
    Public Sub New(ByVal Host As String, ByVal User As String, ByVal Password As String)
        ISeriesServer = Host
        ISeriesUser = User
        ISeriesPassword = Password

    End Sub
    ''' <summary>
    ''' Create a connection
    ''' </summary>
    Public Sub New()

    End Sub

    Private _ISeriesServer As String = String.Empty
    Public Property ISeriesServer() As String
        Get
            Return _ISeriesServer
        End Get
        Set(ByVal value As String)
            _ISeriesServer = value
        End Set
    End Property


    Private _ISeriesUser As String = String.Empty
    Public Property ISeriesUser() As String
        Get
            Return _ISeriesUser
        End Get
        Set(ByVal value As String)
            _ISeriesUser = value
        End Set
    End Property


    Private _ISeriesPassword As String = String.Empty
    Public Property ISeriesPassword() As String
        Get
            Return _ISeriesPassword
        End Get
        Set(ByVal value As String)
            _ISeriesPassword = value
        End Set
    End Property


    Private _ISeriesLibrary As String = String.Empty
    Public Property ISeriesLibrary() As String
        Get
            Return _ISeriesLibrary
        End Get
        Set(ByVal value As String)
            _ISeriesLibrary = value
        End Set
    End Property
    ''' <summary>
    ''' When True and ISeriesLibrary is not blank, ExecuteSQL prefixes table names with
    ''' ISeriesLibrary.
    ''' </summary>
    Private _ISeriesUseLibraryDefault As Boolean
    Public Property ISeriesUseLibraryDefault() As Boolean
        Get
            Return _ISeriesUseLibraryDefault
        End Get
        Set(ByVal value As Boolean)
            _ISeriesUseLibraryDefault = value
        End Set
    End Property

    Private _ISeriesConnectionType As ISeriesConnectionMethod = ISeriesConnectionMethod.StarSQL
    Public Property ISeriesConnectionType() As ISeriesConnectionMethod
        Get
            Return _ISeriesConnectionType
        End Get
        Set(ByVal value As ISeriesConnectionMethod)
            _ISeriesConnectionType = value
        End Set
    End Property


    ''' <summary>
    ''' This is set by ExecuteCommand after its first attempt to create DOCMD, so each instance
    ''' tries the creation only once.
    ''' </summary>
    Private _blnDoCmdStoredProcedureExists As Boolean

    ''' <summary>
    ''' Check if Connection is alive
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            ' A connection that is still Connecting counts as connected, as does one that is Open,
            ' Executing or Fetching. Broken, Closed or no connection object all give False.
            If Not sqlConnection Is Nothing Then
                Select Case sqlConnection.State

                    Case ConnectionState.Broken
                        Return False
                    Case ConnectionState.Closed
                        Return False
                    Case ConnectionState.Connecting
                        Return True
                    Case ConnectionState.Open
                        Return True
                    Case ConnectionState.Executing
                        Return True
                    Case ConnectionState.Fetching
                        Return True
                End Select
            End If
            Return False
        End Get

    End Property
#End Region

#Region "Connection/Disconnection Methods"
    ''' <summary>
    ''' Disconnect Connection to the iSeries Catalog.
    ''' </summary>
    Public Function Disconnect() As Boolean
        '---If there is no connection, come back with True
        If Not Connected Then Return True
        Try
            ' Clearing the reference makes the next Connect build a new connection object from the
            ' current settings.
            If Not sqlConnection Is Nothing Then
                sqlConnection.Close()
                sqlConnection = Nothing
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


#End Region

#Region "Create iSeries Stored Procedures"

    ''' <summary>
    ''' Removes the iSeries Stored procedure (DOCMD) from QSYSSYS used to execute CL commands
    ''' by treating them as parameterized function calls in a SQL statement
    ''' </summary>
    Public Function RemoveISeriesStoredProcedures() As Boolean
        ' After this drop, the next ExecuteCommand on an instance whose flag is already set will
        ' call a function that no longer exists.
        Dim strCommand As String = "DROP FUNCTION STARSQL.DOCMD"
        _LastException = Nothing

        Try
            ' Here the connection string is read only when the connection object is created; a
            ' changed server, user or password takes effect at the next Connect.
            If sqlConnection Is Nothing Then sqlConnection = New Odbc.OdbcConnection(GetConnectionString())
            ' A Broken connection is closed first so that Open below can run.
            If Not Connected AndAlso Not sqlConnection.State = ConnectionState.Closed Then sqlConnection.Close()
            If sqlCommand Is Nothing Then
                sqlCommand = New Odbc.OdbcCommand(strCommand, sqlConnection)
            Else
                sqlCommand.CommandText = strCommand
                sqlCommand.Connection = sqlConnection
            End If

            If Not sqlConnection.State = ConnectionState.Open Then sqlConnection.Open()
            Try
                sqlCommand.ExecuteReader()
            Catch ex As Exception
                'We may get an error because the DOCMD procedure is still in use by another active session
            End Try
            ' Unlike CreateISeriesStoredProcedures, this closes the connection, so Connected is
            ' False afterwards.
            sqlConnection.Close()
            sqlCommand = Nothing
            Return True
        Catch ex As Exception
            'We should not get an error here, since it means that the User does not have the appropriate authority to drop the stored procedure from QSYSSYS
        End Try

        ' Every path returns True, and an outer exception is swallowed without setting
        ' LastException.
        Return True
    End Function

    ''' <summary>
    ''' Creates the iSeries Stored procedure (DOCMD) in QSYSSYS used to execute CL commands
    ''' by treating them as parameterized function calls in a SQL statement
    ''' </summary>
    Public Function CreateISeriesStoredProcedures() As Boolean
        ' The statement defines an SQL function STARSQL.DOCMD that passes its string argument to
        ' the C library system() in QSYS/QC2SYS and returns that call's integer result.
        ' ExecuteCommand tests this result for 0.
        Dim strCommand As String = "CREATE FUNCTION STARSQL.DOCMD (" _
                                   & " COMMAND VARCHAR(10000) ) RETURNS INTEGER " _
                                   & "LANGUAGE C " _
                                   & "NOT FENCED " _
                                   & "SPECIFIC STARSQL.DOCMD " _
                                   & "NOT DETERMINISTIC " _
                                   & "NO SQL " _
                                   & "CALLED ON NULL INPUT " _
                                   & "DISALLOW PARALLEL EXTERNAL " _
                                   & "NAME 'QSYS/QC2SYS(system)' PARAMETER STYLE GENERAL WITH NULLS "
        _LastException = Nothing

        Try
            If sqlConnection Is Nothing Then sqlConnection = New Odbc.OdbcConnection(GetConnectionString())
            If Not Connected AndAlso Not sqlConnection.State = ConnectionState.Closed Then sqlConnection.Close()
            If sqlCommand Is Nothing Then
                sqlCommand = New Odbc.OdbcCommand(strCommand, sqlConnection)
            Else
                sqlCommand.CommandText = strCommand
                sqlCommand.Connection = sqlConnection
            End If
            If Not sqlConnection.State = ConnectionState.Open Then sqlConnection.Open()
            Try
                ' A failure of this execute is ignored, so the method returns False only when
                ' building or opening the connection fails. It leaves the connection open.
                sqlCommand.ExecuteReader()
            Catch ex As Exception
                'IBM is sending back an error on the Execute step even though the procedure gets created properly.
            End Try
            sqlCommand = Nothing


        Catch ex As Exception
            _LastException = ex
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "iSeries Command Execution"

    Public Function Connect() As Boolean
        _LastException = Nothing
        ' A live connection is kept as it is, so settings changed while connected take effect only
        ' after Disconnect.
        If Connected Then Return True
        Try
            If sqlConnection Is Nothing Then
                sqlConnection = New Odbc.OdbcConnection(GetConnectionString)
            End If

            ' A Broken connection is closed first because ConnectionString cannot be assigned
            ' while the connection is open.
            If Not Connected AndAlso Not sqlConnection.State = ConnectionState.Closed Then sqlConnection.Close()
            ' The string is rebuilt on every call, so a reused connection object picks up the
            ' current server, user and password.
            sqlConnection.ConnectionString = GetConnectionString()
            sqlConnection.Open()
            ' If Open returns but the state is not one that Connected accepts, control leaves the
            ' Try and the function returns its default value, False.
            If Connected Then Return True


        Catch ex As Exception
            _LastException = ex
            Return False
        End Try


    End Function
    Public Function ExecuteSQL(ByVal SQL As String) As Odbc.OdbcDataReader
        _LastException = Nothing
        Dim objRegex As System.Text.RegularExpressions.Regex
        Dim strTable As String

        If Not Connected Then
            ' Connect clears LastException again, so this message remains only until that call.
            _LastException = New Exception("No Connection")
            If Not Connect() Then Return Nothing
        End If
        ' Example: with ISeriesLibrary "MYLIB", "SELECT * FROM ORDERS WHERE X='FROM A'" becomes
        ' "SELECT * FROM MYLIB.ORDERS WHERE X='FROM A'". The quoted text is consumed whole by the
        ' first alternative, so the FROM inside it is never rewritten.
        If _ISeriesUseLibraryDefault AndAlso ISeriesLibrary.Trim() <> String.Empty Then
            '---Merge with a period
            SQL = SQL.Trim() & "  "
            ' The pattern matches quoted text, which is left as it is, and each run of non-space
            ' characters after FROM, JOIN, INTO or UPDATE plus one whitespace character. The empty
            ' lookahead alternative lets any whitespace end the name, so the two trailing spaces added
            ' above are what allow a table name at the very end of the statement to match.
            objRegex = New System.Text.RegularExpressions.Regex("'[^']*'|(?<=(from|join|into|update)\s)[^\s]*(?=\s(on|join|where|))", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Each matched name gets its own library-qualified name. An existing qualifier is dropped
            ' so the default library replaces it, e.g. "OLDLIB.ORDERS" becomes "MYLIB.ORDERS".
            SQL = objRegex.Replace(SQL, Function(m As System.Text.RegularExpressions.Match)
                                            strTable = m.Value
                                            If strTable.StartsWith("'") Then Return strTable
                                            ' Only the text after the first period is kept.
                                            If strTable.Contains(".") Then strTable = strTable.Substring(strTable.IndexOf(".") + 1).Trim()
                                            ' The result of Replace is trimmed, which removes the
                                            ' two padding spaces added before matching.
                                            Return ISeriesLibrary.Trim & "." & strTable.Trim()
                                        End Function).Trim()
        End If

        ' A new command replaces the shared one on every call.
        sqlCommand = New Odbc.OdbcCommand(SQL, sqlConnection)
        If sqlConnection.State = ConnectionState.Open Then
            Try
                ' The open reader is returned to the caller, and the caller is responsible for
                ' closing it. On failure the method returns Nothing and LastException holds the
                ' error.
                sqlReader = sqlCommand.ExecuteReader()
            Catch ex As Exception
                _LastException = ex
                sqlReader = Nothing
            End Try
        Else
            _LastException = New Exception("Lost Connection.")
            Return Nothing
        End If
        Return sqlReader
    End Function

    ''' <summary>
    ''' Executes a single command on the iSeries.  Command is a string.
    ''' </summary>
    ''' <param name="Command"></param>
    Public Function ExecuteCommand(ByVal Command As String) As Boolean


        ' The test is a case-insensitive substring match, so any command whose text contains one
        ' of these words anywhere is rejected.
        If Command.ToUpper().Contains("SELECT") Or Command.ToUpper().Contains("SYSIBM") Or Command.ToUpper().Contains("DOCMD") Then Throw New ArgumentException("ExecuteCommand does not support SQL commands.  Specify only iSeries command structures.")
        '---Generate a SQL Statement from the iSeries Command
        Command = "SELECT * FROM SYSIBM.SYSDUMMY1 WHERE STARSQL.DOCMD('" & Command.Replace("'", "''") & "')=0"

        '---Make sure there is a connection
        If Not Connected Then If Not Connect() Then Return False
        '---Make sure iSeries stored procedure is loaded.
        If Not _blnDoCmdStoredProcedureExists Then
            ' The flag is set whatever this returns, so a failed creation is not retried by this
            ' instance.
            CreateISeriesStoredProcedures()
            _blnDoCmdStoredProcedureExists = True
        End If


        ' Example: CRTLIB LIB(X) TEXT('a') is sent as SELECT * FROM SYSIBM.SYSDUMMY1 WHERE
        ' STARSQL.DOCMD('CRTLIB LIB(X) TEXT(''a'')')=0. Each single quote is doubled so that the
        ' command stays one SQL string literal.
        sqlCommand = New Odbc.OdbcCommand(Command, sqlConnection)
        If sqlConnection.State = ConnectionState.Open Then
            ' SYSIBM.SYSDUMMY1 has a single row, so HasRows is True only when DOCMD returned 0.
            ' Errors from this call are not caught here and propagate to the caller.
            sqlReader = sqlCommand.ExecuteReader()
        Else
            Return False
        End If

        '---Closing the Results here.  
        If sqlReader.HasRows Then
            sqlReader.Close()
            sqlReader = Nothing
            GC.Collect()
            Return True
        Else
            sqlReader.Close()
            sqlReader = Nothing
            Return False
        End If


    End Function


#End Region

#Region "Configuration Settings"

    ''' <summary>
    ''' Saves the connection settings to the configuration.
    ''' </summary>
    Public Function SaveConfiguration(ByRef Config As System.Collections.Hashtable) As Boolean
        R.TraceEnter()
        _LastException = Nothing
        '---Save to Config
        Dim blnResult As Boolean = True
        Try


            If Config.ContainsKey("iSeriesServer") Then
                ' Each key is overwritten when present and added otherwise, so the caller's
                ' Hashtable is updated in place.
                Config("iSeriesServer") = _ISeriesServer
            Else
                Config.Add("iSeriesServer", _ISeriesServer)
            End If
            If Config.ContainsKey("iSeriesConnectionType") Then
                ' The enum is stored by name, for example "StarSQL", which LoadConfiguration
                ' matches after uppercasing.
                Config("iSeriesConnectionType") = _ISeriesConnectionType.ToString()
            Else
                Config.Add("iSeriesConnectionType", _ISeriesConnectionType.ToString)
            End If
            If Config.ContainsKey("iSeriesUser") Then
                Config("iSeriesUser") = _ISeriesUser
            Else
                Config.Add("iSeriesUser", _ISeriesUser)
            End If
            '---Handle encryption
            Try
                ' Only a password that still has characters after trimming is encrypted and
                ' stored. Otherwise the key is removed, so a later load keeps whatever password
                ' the instance already holds.
                If _ISeriesPassword.Trim > String.Empty Then
                    If Config.ContainsKey("iSeriesPassword") Then
                        Config("iSeriesPassword") = Encryptor.Encrypt(_ISeriesPassword, EncryptionKey)
                    Else
                        Config.Add("iSeriesPassword", Encryptor.Encrypt(_ISeriesPassword, EncryptionKey))
                    End If
                Else
                    If Config.ContainsKey("iSeriesPassword") Then  'Empty passwords are removed from the config file
                        Config.Remove("iSeriesPassword")
                    End If
                End If
            Catch ex As Exception
                ' A failure here still lets the remaining keys be written, but the method returns
                ' False.
                R.TraceWrite("Error in encryption of the password  " & ex.Message)
                _LastException = ex
                blnResult = False
            End Try

            If Config.ContainsKey("iSeriesLibrary") Then
                Config("iSeriesLibrary") = _ISeriesLibrary
            Else
                Config.Add("iSeriesLibrary", _ISeriesLibrary)
            End If
            ' The key is always set: it is added here if missing, then overwritten with "1" or "0"
            ' just below.
            If Not Config.ContainsKey("iSeriesUseLibraryDefault") Then Config.Add("iSeriesUseLibraryDefault", "1")
            If _ISeriesUseLibraryDefault Then
                Config("iSeriesUseLibraryDefault") = "1"
            Else
                Config("iSeriesUseLibraryDefault") = "0"
            End If

        Catch ex As Exception
            _LastException = ex
            R.TraceWriteException(ex)
            blnResult = False
        End Try
        R.TraceLeave()
        Return blnResult

    End Function

    Public Function LoadConfiguration(ByVal iSeriesServer As String, ByVal iSeriesLibrary As String, iSeriesUseLibraryDefault As Boolean, ByVal iSeriesUser As String, ByVal iSeriesUserPassword As String, ByVal iSeriesConnectionType As ISeriesConnectionMethod) As Boolean
        ' This overload and the next one only copy settings and always return True. An open
        ' connection keeps its old settings until it is reconnected.
        Me.ISeriesServer = iSeriesServer
        Me.ISeriesLibrary = iSeriesLibrary
        Me.ISeriesConnectionType = iSeriesConnectionType
        Me.ISeriesUseLibraryDefault = iSeriesUseLibraryDefault
        Me.ISeriesUser = iSeriesUser
        Me.ISeriesPassword = iSeriesUserPassword
        Return True
    End Function
    Public Function LoadConfiguration(ByRef oiseriesconnection As iSeriesConnection) As Boolean
        Me.ISeriesServer = oiseriesconnection.ISeriesServer
        Me.ISeriesUseLibraryDefault = oiseriesconnection.ISeriesUseLibraryDefault
        Me.ISeriesUser = oiseriesconnection.ISeriesUser
        Me.ISeriesPassword = oiseriesconnection.ISeriesPassword
        Me.ISeriesLibrary = oiseriesconnection.ISeriesLibrary
        Me.ISeriesConnectionType = oiseriesconnection.ISeriesConnectionType
        Return True
    End Function
    ''' <summary>
    ''' Loads the connection settings from the configuration.
    ''' </summary>
    Public Function LoadConfiguration(ByVal Config As System.Collections.Hashtable) As Boolean
        R.TraceEnter()
        Try
            LoadConfiguration = True

            ' Only keys that are present overwrite fields, and a missing key leaves the current
            ' value in place.
            If Config.ContainsKey("iSeriesServer") Then _ISeriesServer = Config("iSeriesServer").ToString()
            If Config.ContainsKey("iSeriesConnectionType") Then
                ' The value is uppercased and trimmed, so "odbc " selects ODBC. Any value that is
                ' not recognised falls back to StarSQL.
                Dim strISCT As String = Config("iSeriesConnectionType").ToString().ToUpper.Trim()

                If strISCT = "ASNADATAGATE" Then
                    _ISeriesConnectionType = ISeriesConnectionMethod.ASNADataGate
                ElseIf strISCT = "STARSQL" Then
                    _ISeriesConnectionType = ISeriesConnectionMethod.StarSQL
                ElseIf strISCT = "ODBC" Then
                    _ISeriesConnectionType = ISeriesConnectionMethod.ODBC
                Else
                    _ISeriesConnectionType = ISeriesConnectionMethod.StarSQL
                End If
            End If
            If Config.ContainsKey("iSeriesUser") Then _ISeriesUser = Config("iSeriesUser").ToString()
            If Config.ContainsKey("iSeriesLibrary") Then _ISeriesLibrary = Config("iSeriesLibrary").ToString()
            If Config.ContainsKey("iSeriesPassword") Then
                Try
                    _ISeriesPassword = Encryptor.Decrypt(Config("iSeriesPassword").ToString(), EncryptionKey)
                Catch ex As Exception
                    _LastException = New ApplicationException("Unable to decrypt password")
                    ' Loading continues after a decryption failure, so the remaining settings are
                    ' still applied.
                    LoadConfiguration = False
                End Try
            End If
            ' This is a substring test, so "1" gives True and "0" gives False.
            If Config.ContainsKey("iSeriesUseLibraryDefault") Then _ISeriesUseLibraryDefault = Config("iSeriesUseLibraryDefault").ToString().Contains("1")

        Catch ex As Exception
            _LastException = ex
            R.TraceWriteException(ex)
            LoadConfiguration = False
        End Try
        R.TraceLeave()
    End Function
#End Region

#Region "iSeries Connection Type"


    ''' <summary>
    ''' Connection method to the iSeries Connections
    ''' </summary>
    Public Enum ISeriesConnectionMethod
        ''' <summary>
        ''' Only the member names are persisted, because SaveConfiguration writes ToString() and
        ''' LoadConfiguration parses names, so these numbers never reach the configuration.
        ''' </summary>
        StarSQL = 1
        ODBC = 2
        ASNADataGate = 3
    End Enum
#End Region
#Region "iseries methods"
    Private Function GetConnectionString() As String
        ' Example: with server "HOST", the template's Driver=<StarSQL (64-bit)> becomes
        ' Driver={StarSQL (64-bit)}, and Server=HOST;HostName=HOST are filled in from {0}.
        Return String.Format(sqlConnectionString, _ISeriesServer, _ISeriesUser, _ISeriesPassword).Replace("<", "{").Replace(">", "}")
    End Function

#End Region


End Class
End Namespace

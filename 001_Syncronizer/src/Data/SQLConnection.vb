' Builds SQL Server connection strings from server, database and credential settings, opens
' connections with a bounded number of attempts, and moves those settings to and from a Hashtable
' or a registry key. Settings come from a constructor, the property setters or a GetConfiguration
' overload; the registry overload resets the fields to defaults and then delegates to the
' Hashtable overload, so both stores share the same key names and flag values. Every Connect
' overload rewrites the settings fields and the connection string before trying. The open
' connection is held in one field that CurrentSQLConnection, GetDatabaseList and Disconnect all
' read. Failures go to a trace reporter and LastException, and to the Windows event log only while
' LogEvents is on.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports Syncronizer.Windows
Imports System.Data
Imports Syncronizer.ServicesFramework
Imports Syncronizer.Cryptography

Namespace Data
Public Class SQLConnection
    ''' <summary>
    ''' Trace sink used for enter and leave markers and for failure messages throughout the class.
    ''' </summary>
    Private R As New ServiceReporter
    ''' <summary>
    ''' Set only while LogEvents is True. When it is Nothing, connection failures are traced but not
    ''' written to the event log.
    ''' </summary>
    Private oEvwr As EventLogUtilities
    ''' <summary>
    ''' Fragments appended in order by CreateSQLConnectionSTring: data source, an optional catalog,
    ''' then either the integrated-security clause or the user and password pair.
    ''' </summary>
    Private Const DefaultSQLConnectionStringProvider As String = "Data Source={0};"
    Private Const DefaultSQLConnectionStringCatalog As String = "Initial Catalog={0};"
    Private Const DefaultSQLConnectionStringUnTrusted As String = "User={0};Password={1};"
    ''' <summary>
    ''' Used only to build ConnectionStringForDisplay; its password slot is fixed asterisks, and the
    ''' real password is never formatted into it.
    ''' </summary>
    Private Const DefaultSQLConnectionStringUnTrustedForDisplay As String = "UserID={0};Password=*********;"
    Private Const DefaultSQLTrustedConnectionString As String = "Integrated Security=SSPI;"
    ''' <summary>
    ''' Copy of the connection string without the real password, used in every log and trace
    ''' message. It is refreshed on each build.
    ''' </summary>
    Private ConnectionStringForDisplay As String = String.Empty
    ''' <summary>
    ''' Passed to Encryptor both when saving and when loading the password, so the save and load
    ''' paths must keep using the same value.
    ''' </summary>
    Private Const EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"

#Region " Classfields "

    Private _LogEvents As Boolean
    ''' <summary>
    ''' The single live connection. Each Connect attempt replaces it, and it is set to Nothing
    ''' whenever creating or opening fails.
    ''' </summary>
    Private _oCN As SqlClient.SqlConnection

    Private _ConnectionString As String = String.Empty
    Private _LastException As Exception
    ''' <summary>
    ''' Total number of connection attempts, not extra retries. Connect raises zero or negative
    ''' values to 1.
    ''' </summary>
    Private _SQLConnectionRetry As Integer = 2
    Private _SQLDBName As String = String.Empty
    Private _SQLDBUserID As String = String.Empty
    Private _SQLDBPassword As String = String.Empty
    Private _SQLDBServer As String = String.Empty
    ''' <summary>
    ''' True means integrated Windows security, and the stored user ID and password are left out of
    ''' the connection string.
    ''' </summary>
    Private _SQLDBUseDefaultCredentials As Boolean = True
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only stores the settings. No connection string is built and nothing is opened until Connect
    ''' is called.
    ''' </summary>
    Public Sub New(ByVal DBServer As String, _
                               ByVal DbDatabasename As String, _
                               ByVal DBUseNTAuthentication As Boolean, _
                               ByVal DBUserID As String, _
                               ByVal DBPassword As String, _
                               ByVal DBConnectionRetry As Integer)

        _SQLDBName = DbDatabasename
        _SQLDBServer = DBServer
        _SQLDBUserID = DBUserID
        _SQLDBUseDefaultCredentials = DBUseNTAuthentication
        _SQLDBPassword = DBPassword
        _SQLConnectionRetry = DBConnectionRetry

    End Sub

#Region " Properties "
    ''' <summary>
    ''' Property returns the current SQL connection. Returns nothing if not opened.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentSQLConnection() As SqlClient.SqlConnection
        Get
            ' Nothing before the first successful Connect, after a failed one, and after
            ' Disconnect closes an open connection.
            Return _oCN
        End Get
    End Property


    Public Property LogEvents() As Boolean
        Get
            Return _LogEvents
        End Get
        Set(ByVal value As Boolean)
            _LogEvents = value
            ' Creating or dropping the event-log helper here is what turns event-log output in
            ' Connect on or off.
            If _LogEvents Then
                oEvwr = New EventLogUtilities
            Else
                oEvwr = Nothing
            End If
        End Set
    End Property

#Region " SQL Properties "

    Public ReadOnly Property ConnectionString() As String
        Get
            ' Rebuilds the string from the current field values on every read, which also
            ' refreshes the display copy. With SQL authentication the result holds the password in
            ' clear text.
            Return Me.CreateSQLConnectionSTring
        End Get
    End Property

    Public ReadOnly Property LastException() As Exception
        Get
            Return _LastException
        End Get
    End Property

    Public Property SQLConnectionRetry() As Integer
        Get
            Return _SQLConnectionRetry
        End Get
        Set(ByVal value As Integer)
            _SQLConnectionRetry = value
        End Set
    End Property

    Public Property SQLDBName() As String
        Get
            Return _SQLDBName
        End Get
        Set(ByVal value As String)
            _SQLDBName = value
        End Set
    End Property

    Public Property SQLDBUserID() As String
        Get
            Return _SQLDBUserID
        End Get
        Set(ByVal value As String)
            _SQLDBUserID = value
        End Set
    End Property

    Public Property SQLDBPassword() As String
        Get
            Return _SQLDBPassword
        End Get
        Set(ByVal value As String)
            _SQLDBPassword = value
        End Set
    End Property

    Public Property SQLDBServer() As String
        Get
            Return _SQLDBServer
        End Get
        Set(ByVal value As String)
            _SQLDBServer = value
        End Set
    End Property

    Public Property SQLDbUseDefaultCredentials() As Boolean
        Get
            Return _SQLDBUseDefaultCredentials
        End Get
        Set(ByVal value As Boolean)
            _SQLDBUseDefaultCredentials = value
        End Set
    End Property

#End Region


#End Region

    ''' <summary>
    ''' Needs a connection already opened by Connect and returns Nothing otherwise. It collects the
    ''' first column of each row in master.dbo.sysdatabases.
    ''' </summary>
    Public Function GetDatabaseList() As String()
        Dim ob() As String = Nothing

        Try
            If _oCN Is Nothing Then Exit Function

            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim oCmd As New SqlCommand("Select * From master.dbo.sysdatabases", Me._oCN)
            dr = oCmd.ExecuteReader

            ' HasRows stays True for the whole reader, so the loop actually ends when Read returns
            ' False.
            While dr.HasRows
                If Not dr.Read Then Exit While
                ' The array grows by one slot per row: with three rows it is sized 1, 2 and then
                ' 3, and each value goes at the new upper bound. With no rows, ob stays Nothing.
                If ob Is Nothing Then
                    ReDim ob(0)
                Else
                    ReDim Preserve ob(ob.GetUpperBound(0) + 1)
                End If
                ob(ob.GetUpperBound(0)) = dr.GetValue(0).ToString
            End While
            dr.Close()
        Catch ex As Exception
            GetDatabaseList = Nothing
            R.TraceWriteException(ex)
        End Try

        Return ob
    End Function


    ''' <summary>
    ''' Method persists the connection string used for the SQL Server connection in a collection
    ''' passed as a hashtable. Returns True if successful, otherwise returns false. Exception
    ''' information if present is stored in LastException Property
    ''' </summary>
    ''' <param name="Configuration"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveConfiguration(ByVal Configuration As Hashtable) As Boolean
        SaveConfiguration = True
        Try

            ' Each key is added if missing or overwritten if present, so an existing Hashtable can
            ' be refreshed in place without duplicate-key errors.
            If Configuration.ContainsKey("SQLDBName") Then
                Configuration("SQLDBName") = _SQLDBName
            Else
                Configuration.Add("SQLDBName", _SQLDBName)
            End If

            If Configuration.ContainsKey("SQLDBServer") Then
                Configuration("SQLDBServer") = _SQLDBServer
            Else
                Configuration.Add("SQLDBServer", _SQLDBServer)
            End If

            If Configuration.ContainsKey("SQLDBUserID") Then
                Configuration("SQLDBUserID") = _SQLDBUserID
            Else
                Configuration.Add("SQLDBUserID", _SQLDBUserID)
            End If

            ' The password is encrypted before it is stored; GetConfiguration decrypts it with the
            ' same key.
            If Configuration.ContainsKey("SQLDBPassword") Then
                Configuration("SQLDBPassword") = Encryptor.Encrypt(_SQLDBPassword, EncryptionKey)
            Else
                Configuration.Add("SQLDBPassword", Encryptor.Encrypt(_SQLDBPassword, EncryptionKey))
            End If

            ' Stored here as a boxed Integer but in the registry as a string. The loader calls
            ' ToString before CInt, so either form reads back.
            If Configuration.ContainsKey("SQLDBConnectionRetry") Then
                Configuration("SQLDBConnectionRetry") = _SQLConnectionRetry
            Else
                Configuration.Add("SQLDBConnectionRetry", _SQLConnectionRetry)
            End If

            ' The key is ensured first and then set to "1" or "0", the same flag text the registry
            ' overload writes and the loader compares against.
            If Not (Configuration.ContainsKey("SQLDBUseDefaultCredentials")) Then
                Configuration.Add("SQLDBUseDefaultCredentials", "")
            End If

            If _SQLDBUseDefaultCredentials Then
                Configuration("SQLDBUseDefaultCredentials") = "1"
            Else
                Configuration("SQLDBUseDefaultCredentials") = "0"
            End If
        Catch ex As Exception
            _LastException = ex
            Return False
        End Try
        Return SaveConfiguration

    End Function
    ''' <summary>
    ''' Method persists the connection string used for the SQL Server connection in the registry.
    ''' Subsequent Database Transfers use this connection. Returns True if 
    ''' successful, otherwise False. Exception information is stored in LastException
    ''' property of the class if present.
    ''' </summary>
    ''' <returns>Persist Connection Info in Registry</returns>
    ''' <remarks></remarks>
    Public Function SaveConfiguration(ByVal Hive As RegistryHive, ByVal RegistryKeyPath As String) As Boolean

        R.TraceEnter()
        SaveConfiguration = True
        Dim oRegistry As New WindowsRegistry
        Try
            ' The key path is built before it is opened for writing. An exception from either call
            ' or from any SetValue is traced, kept in LastException and turns the result to False.
            oRegistry.BuildRegistryPath(Hive, RegistryKeyPath)

            Dim ck As RegistryKey = oRegistry.GetRegistryPath(Hive, RegistryKeyPath, True)
            ck.SetValue("SQLDBName", _SQLDBName, RegistryValueKind.String)
            ck.SetValue("SQLDBServer", _SQLDBServer, RegistryValueKind.String)
            ck.SetValue("SQLDBUserID", _SQLDBUserID, RegistryValueKind.String)
            ck.SetValue("SQLDBPassword", Encryptor.Encrypt(_SQLDBPassword, EncryptionKey), RegistryValueKind.String)
            ' The retry count is written as text rather than as a number, matching how the
            ' Hashtable loader parses it with CInt.
            ck.SetValue("SQLDBConnectionRetry", _SQLConnectionRetry.ToString, RegistryValueKind.String)
            If _SQLDBUseDefaultCredentials Then
                ck.SetValue("SQLDBUseDefaultCredentials", "1", RegistryValueKind.String)
            Else
                ck.SetValue("SQLDBUseDefaultCredentials", "0", RegistryValueKind.String)
            End If
            ck.Close()
            ck = Nothing
        Catch ex As Exception
            R.TraceWrite("Exception: " & ex.Message, TraceLevel.Error)
            _LastException = ex
            SaveConfiguration = False
        Finally
            oRegistry = Nothing
        End Try
        R.TraceLeave()
        Return SaveConfiguration

    End Function

    ''' <summary>
    ''' Just assigns the given values through the property setters and always returns True. It
    ''' neither validates nor connects.
    ''' </summary>
    Public Function GetConfiguration(ByVal DBServer As String, _
                               ByVal DbDatabasename As String, _
                               ByVal DBUseNTAuthentication As Boolean, _
                               ByVal DBUserID As String, _
                               ByVal DBPassword As String, _
                               ByVal DbConnectionRetry As Integer) As Boolean
        SQLDBServer = DBServer
        SQLConnectionRetry = DbConnectionRetry
        SQLDBName = DbDatabasename
        SQLDBPassword = DBPassword
        SQLDbUseDefaultCredentials = DBUseNTAuthentication
        SQLDBUserID = DBUserID
        Return True
    End Function

    ''' <summary>
    ''' En route from hashtable and return True if completed successfully.
    ''' If incomplete contents will return False
    ''' </summary>
    ''' <param name="Config"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConfiguration(ByVal Config As Hashtable) As Boolean

        R.TraceEnter()
        Try
            GetConfiguration = True
            ' Server and database name are required: if either key is missing the result becomes
            ' False. The other keys that are present are still copied into the fields.
            If Config.ContainsKey("SQLDBServer") Then
                _SQLDBServer = Config("SQLDBServer").ToString
            Else
                GetConfiguration = False
            End If

            If Config.ContainsKey("SQLDBUserID") Then
                _SQLDBUserID = Config("SQLDBUserID").ToString
            End If

            ' A decryption failure is tolerated by taking the stored text as the password itself,
            ' so an unencrypted value still loads.
            If Config.ContainsKey("SQLDBPassword") Then
                Try
                    _SQLDBPassword = Encryptor.Decrypt(Config("SQLDBPassword").ToString, EncryptionKey)
                Catch ex As Exception
                    _SQLDBPassword = (Config("SQLDBPassword").ToString)
                End Try
            End If

            If Config.ContainsKey("SQLDBName") Then
                _SQLDBName = Config("SQLDBName").ToString
            Else
                GetConfiguration = False
            End If

            ' Any value other than exactly "1" (for example "0", "True" or empty) selects SQL
            ' authentication. A missing key leaves the current setting unchanged.
            If Config.ContainsKey("SQLDBUseDefaultCredentials") Then
                If Config("SQLDBUseDefaultCredentials").ToString = "1" Then
                    _SQLDBUseDefaultCredentials = True
                Else
                    _SQLDBUseDefaultCredentials = False
                End If
            End If

            ' A non-numeric value makes CInt throw. The outer Catch then returns False, but fields
            ' assigned above keep their new values.
            If Config.ContainsKey("SQLDBConnectionRetry") Then
                _SQLConnectionRetry = CInt(Config("SQLDBConnectionRetry").ToString)
            End If

        Catch ex As Exception
            _LastException = ex
            GetConfiguration = False
        End Try

        ' The result is the GetConfiguration variable set above, since there is no explicit
        ' Return.
        R.TraceLeave()

    End Function


    ''' <summary>
    ''' Method reads the connection string into the class properties and returns 
    ''' True or False if the contents of the string are valid. Returns false if 
    ''' the connection string is invalid. Exception information is stored in the
    '''  LastException property if present. 
    ''' </summary>
    ''' <returns>True or False based on validity of connection info</returns>
    ''' <remarks></remarks>
    Public Function GetConfiguration(ByVal Hive As RegistryHive, ByVal RegistryKeyPath As String) As Boolean

        R.TraceEnter()
        ' Cleared so callers can tell a failure from this call apart from one left over from an
        ' earlier call.
        _LastException = Nothing
        GetConfiguration = True
        Dim oRegistry As New WindowsRegistry
        Dim htResult As Hashtable = oRegistry.GetRegistryFolderValues(Hive, RegistryKeyPath)

        Try
            ' A Nothing result means the key could not be read. The registry helper's own last
            ' exception, when there is one, is added to the verbose trace, and the fields are left
            ' untouched.
            If htResult Is Nothing Then
                If oRegistry.GetLastException Is Nothing Then
                    R.TraceWrite("Unable to find key - " & RegistryKeyPath, TraceLevel.Verbose)
                Else
                    R.TraceWrite("Unable to find key - " & RegistryKeyPath & " Error - " & oRegistry.GetLastException.Message, TraceLevel.Verbose)
                End If
                GetConfiguration = False
            Else
                ' Resets the fields to defaults (trusted security, 2 attempts) before loading, so
                ' a value absent from the registry ends at its default rather than at one left
                ' from earlier use.
                _SQLDBName = String.Empty
                _SQLDBPassword = String.Empty
                _SQLDBServer = String.Empty
                _SQLDBUserID = String.Empty
                _SQLDBUseDefaultCredentials = True
                _SQLConnectionRetry = 2
            End If
        Catch ex As Exception
            _LastException = ex
            R.TraceWriteException(ex)
            GetConfiguration = False
        Finally
            oRegistry = Nothing
        End Try

        ' Delegates only when the key was read. The Hashtable overload then decides the final
        ' result, for example False if SQLDBName is absent from the key.
        If GetConfiguration Then GetConfiguration = Me.GetConfiguration(htResult)

        R.TraceLeave()

    End Function


    Public Function Connect() As SqlClient.SqlConnection
        ' Connects with the stored settings. Passing them back into the five-argument overload
        ' rewrites the same fields and rebuilds the connection string.
        Return Connect(_SQLDBServer, _SQLDBUserID, _SQLDBPassword, _SQLDBName, _SQLDBUseDefaultCredentials)
    End Function

    Public Function Connect(ByVal Servername As String, _
                            ByVal ServerUserid As String, _
                            ByVal ServerPassword As String, _
                            ByVal ServerDBName As String, _
                            ByVal ServerUseDefaultCredentials As Boolean) As SqlClient.SqlConnection

        ' The arguments overwrite the stored settings, so afterwards the properties and
        ' SaveConfiguration reflect the last connection attempted, whether or not it succeeded.
        _SQLDBServer = Servername
        _SQLDBName = ServerDBName
        _SQLDBPassword = ServerPassword
        _SQLDBUseDefaultCredentials = ServerUseDefaultCredentials
        _SQLDBUserID = ServerUserid
        ' Called for its side effect: it sets _ConnectionString and ConnectionStringForDisplay,
        ' which the loop below uses.
        CreateSQLConnectionSTring()

        ' Check boundaries of the retry allowed on server connect
        If _SQLConnectionRetry <= 0 Then _SQLConnectionRetry = 1

        ' Example: with SQLConnectionRetry = 3 and the server refusing only the first attempt,
        ' attempt 1 fails in Open and _oCN becomes Nothing. Attempt 2 opens and the loop exits, so
        ' at most three opens are ever tried.
        For loopctr As Integer = 1 To _SQLConnectionRetry

            ' reset the connection object boundaries in case of old connection object
            ' Check if connection is open or closed. If open, close it. If found closed
            ' simply reset the object.
            If Not _oCN Is Nothing Then
                ' An old connection still open from an earlier Connect is closed before a new
                ' object replaces it.
                If Not (_oCN.State = ConnectionState.Closed) Then
                    _oCN.Close() : _oCN = Nothing
                End If
            End If

            ' Create the new connection object
            Try
                _oCN = New SqlClient.SqlConnection(_ConnectionString)
            Catch ex As Exception
                _LastException = ex
                _oCN = Nothing
                Continue For
            End Try
            Try
                ' Each failed Open is logged with the masked display string, so the event log and
                ' trace never show the real password.
                _oCN.Open()
            Catch ex As Exception
                If Not oEvwr Is Nothing Then
                    oEvwr.LogEntry(EventLogMessages.Syncronizer_SQL_Server_Connection_Create_Error, _
                                   "Unable to connect to SQL Server." & vbCr & vbCr & _
                                   "Connection String = " & ConnectionStringForDisplay & vbCr & vbCr & _
                                   "Error = " & ex.Message, _
                                   EventLogEntryType.Error)
                End If

                R.TraceWrite("Unable to connect to SQL Server." & vbCr & vbCr & _
                  "Connection String = " & ConnectionStringForDisplay & vbCr & vbCr & _
                  "Error = " & ex.Message, TraceLevel.Error)

                _LastException = ex
                _oCN = Nothing
                Continue For
            End Try
            '  Do not loop again if connection is open
            If Not _oCN Is Nothing Then
                ' A successful Open ends the loop early, and the remaining attempts are not used.
                If _oCN.State = ConnectionState.Open Then Exit For
            End If

        Next

        ' After the loop, a Nothing connection means every attempt failed, so a summary entry
        ' follows the per-attempt entries.
        If Not (oEvwr Is Nothing) And (_oCN Is Nothing) Then
            oEvwr.LogEntry(EventLogMessages.Syncronizer_SQL_Server_Connection_Retry_Error, _
                          "Unable to connect to SQL Server after repeated tries. " & vbCr & vbCr & " Connection String = " & ConnectionStringForDisplay, _
                           EventLogEntryType.Error)

        End If

        If _oCN Is Nothing Then
            R.TraceWrite("Unable to connect to SQL Server after repeated tries. " & vbCr & vbCr & " Connection String = " & ConnectionStringForDisplay, TraceLevel.Error)
        End If


        ' Callers check the result for Nothing; the cause of the last failure is in LastException.
        Return _oCN

    End Function
    ''' <summary>
    ''' Same flow as the five-argument overload, plus an option to turn off ADO.NET connection
    ''' pooling so that each Open makes a new physical connection.
    ''' </summary>
    Public Function Connect(ByVal Servername As String, _
                            ByVal ServerUserid As String, _
                            ByVal ServerPassword As String, _
                            ByVal ServerDBName As String, _
                            ByVal ServerUseDefaultCredentials As Boolean, ByVal UseConnectionPooling As Boolean) As SqlClient.SqlConnection

        _SQLDBServer = Servername
        _SQLDBName = ServerDBName
        _SQLDBPassword = ServerPassword
        _SQLDBUseDefaultCredentials = ServerUseDefaultCredentials
        _SQLDBUserID = ServerUserid
        CreateSQLConnectionSTring()
        ' Check boundaries of the retry allowed on server connect
        If _SQLConnectionRetry <= 0 Then _SQLConnectionRetry = 1

        For loopctr As Integer = 1 To _SQLConnectionRetry

            ' reset the connection object boundaries in case of old connection object
            ' Check if connection is open or closed. If open, close it. If found closed
            ' simply reset the object.
            If Not _oCN Is Nothing Then
                If Not (_oCN.State = ConnectionState.Closed) Then
                    _oCN.Close() : _oCN = Nothing
                End If
            End If

            ' Create the new connection object
            Try
                ' Pooling is switched off by appending to the string already built, after the
                ' credentials. The display copy was built earlier, so logged strings do not show
                ' this option.
                If Not UseConnectionPooling Then _ConnectionString = _ConnectionString & "Pooling=False;"
                _oCN = New SqlClient.SqlConnection(_ConnectionString)
            Catch ex As Exception
                _LastException = ex
                _oCN = Nothing
                Continue For
            End Try
            Try
                _oCN.Open()
            Catch ex As Exception
                If Not oEvwr Is Nothing Then
                    oEvwr.LogEntry(EventLogMessages.Syncronizer_SQL_Server_Connection_Create_Error, _
                                   "Unable to connect to SQL Server." & vbCr & vbCr & _
                                   "Connection String = " & ConnectionStringForDisplay & vbCr & vbCr & _
                                   "Error = " & ex.Message, _
                                   EventLogEntryType.Error)
                End If

                R.TraceWrite("Unable to connect to SQL Server." & vbCr & vbCr & _
                  "Connection String = " & ConnectionStringForDisplay & vbCr & vbCr & _
                  "Error = " & ex.Message, TraceLevel.Error)

                _LastException = ex
                _oCN = Nothing
                Continue For
            End Try
            '  Do not loop again if connection is open
            If Not _oCN Is Nothing Then
                If _oCN.State = ConnectionState.Open Then Exit For
            End If

        Next

        If Not (oEvwr Is Nothing) And (_oCN Is Nothing) Then
            oEvwr.LogEntry(EventLogMessages.Syncronizer_SQL_Server_Connection_Retry_Error, _
                          "Unable to connect to SQL Server after repeated tries. " & vbCr & vbCr & " Connection String = " & ConnectionStringForDisplay, _
                           EventLogEntryType.Error)

        End If

        If _oCN Is Nothing Then
            R.TraceWrite("Unable to connect to SQL Server after repeated tries. " & vbCr & vbCr & " Connection String = " & ConnectionStringForDisplay, TraceLevel.Error)
        End If

        Return _oCN

    End Function

    ''' <summary>
    ''' Example: server SRV1, database Sales and trusted security give "Data Source=SRV1;Initial
    ''' Catalog=Sales;Integrated Security=SSPI;". With SQL authentication the user and password
    ''' clause replaces the last part. A missing database name leaves out the catalog, so the
    ''' login's default database is used.
    ''' </summary>
    Private Function CreateSQLConnectionSTring() As String
        _ConnectionString = String.Format(DefaultSQLConnectionStringProvider, _SQLDBServer)
        ' This string comparison is True for any non-empty name, because VB treats Nothing as
        ' equal to an empty string.
        If _SQLDBName > String.Empty Then
            _ConnectionString = _ConnectionString & _
            String.Format(DefaultSQLConnectionStringCatalog, _SQLDBName)
        End If

        If _SQLDBUseDefaultCredentials Then
            _ConnectionString = _ConnectionString & _
            DefaultSQLTrustedConnectionString
            ' With integrated security the string holds no secret, so the display copy is the real
            ' string.
            ConnectionStringForDisplay = _ConnectionString
        Else
            ConnectionStringForDisplay = _ConnectionString & _
                                       String.Format(DefaultSQLConnectionStringUnTrustedForDisplay, _SQLDBUserID, "***********")

            _ConnectionString = _ConnectionString & _
                                String.Format(DefaultSQLConnectionStringUnTrusted, _SQLDBUserID, _SQLDBPassword)
        End If
        Return _ConnectionString
    End Function

    ''' <summary>
    ''' Closes only an open connection. A connection in any other state stays referenced, and the
    ''' result is True only when no connection object remains.
    ''' </summary>
    Public Function Disconnect() As Boolean
        If Not _oCN Is Nothing Then
            If _oCN.State = ConnectionState.Open Then _oCN.Close() : _oCN = Nothing
        End If
        Return _oCN Is Nothing
    End Function


End Class
End Namespace

Imports System.Reflection
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.DirectoryServices
Imports Syncronizer.LocalMachine
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Namespace Windows

''' <summary>
''' InstallUtil and setup custom actions only pick up a type carrying this attribute when it derives
''' from Installer.
''' </summary>
<System.ComponentModel.RunInstaller(True)> _
Public Class WindowsShellex

#Region "Class Variables"
    ''' <summary>
    ''' Filled from the connection helper by the GetActiveDirectorySQLConnection overloads after
    ''' every Connect call.
    ''' </summary>
    Private _SQLConnectionString As String = Nothing
    Private _AdministratorUserID As String = Nothing
    Private _AdministratorPassword As String = Nothing
    Private _ActiveDirectoryDomain As String
    ''' <summary>
    ''' Set by most methods on failure. Only the registry methods clear it on entry, so other
    ''' methods can leave an earlier exception in place when they succeed.
    ''' </summary>
    Public _LastException As Exception = Nothing
#End Region

#Region "Instance Property Declarations"

    Public Property SQLConnectionString() As String
        Get
            Return _SQLConnectionString
        End Get
        Set(ByVal Value As String)
            _SQLConnectionString = Value
        End Set
    End Property

    Public Property AdministratorUserID() As String
        Get
            Return _AdministratorUserID
        End Get
        Set(ByVal Value As String)
            _AdministratorUserID = Value
        End Set
    End Property

    Public Property AdministratorPassword() As String
        Get
            Return _AdministratorPassword
        End Get
        Set(ByVal Value As String)
            _AdministratorPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' When Nothing, the methods below replace it with Environment.UserDomainName on first use, and
    ''' later calls reuse that value.
    ''' </summary>
    Public Property ActiveDirectoryDomain() As String
        Get
            Return _ActiveDirectoryDomain
        End Get
        Set(ByVal Value As String)
            _ActiveDirectoryDomain = Value
        End Set
    End Property

#End Region

#Region "Public Instance Methods"
    Public Function GetLastException() As Exception
        Return _LastException
    End Function


    Public Overloads Function SetActiveDirectorySQLConnectionData(ByVal SQLServer As String, ByVal SQLUserid As String, ByVal sqlUserPassword As String, ByVal sqlDBName As String, ByRef LogWriter As StreamWriter) As Boolean
        ' Commas are removed from each field before joining, because readers split on commas and
        ' take exactly four parts. Server and user are trimmed; password and database name are
        ' not. For example, " srv01 ", "sa", "p,w", "db" becomes "srv01,sa,pw,db".
        Return SetActiveDirectorySQLConnectionData(SQLServer.Trim.Replace(",", "") & "," & SQLUserid.Trim.Replace(",", "") & "," & sqlUserPassword.Replace(",", "") & "," & sqlDBName.Replace(",", ""), LogWriter)
    End Function

    ''' <summary>
    ''' Stores the encrypted connection data in the wWWHomePage attribute of CN=DisplaySpecifiers in
    ''' the configuration naming context. False is returned only when the outer steps throw.
    ''' Failures while setting or committing the attribute are written to the log, and the method
    ''' still returns True.
    ''' </summary>
    Public Overloads Function SetActiveDirectorySQLConnectionData(ByVal ConnectionData As String, ByRef LogWriter As StreamWriter) As Boolean

        ' ****************************************************
        ' Requirements:  User must be a member of the 
        '                Administrators group. 
        '
        ' ****************************************************

        Dim Crypter As New Cryptography.Encryptor
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword


        LogWriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain & ".")
        If ActiveDirectoryDomain Is Nothing Then

            LogWriter.WriteLine("ActiveDirectory domain not set - retrieving.")
            ' The fallback is stored back into the property, so later calls on this instance use
            ' the same domain.
            ActiveDirectoryDomain = Environment.UserDomainName

            LogWriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain)
        End If
        LogWriter.WriteLine("Setting log writer in AD Utilities object")
        ADutilities.ADDomainSetterLog = LogWriter
        LogWriter.WriteLine("Log writer in AD Utilities set.")
        ' Exceptions from the ADDomain setter are discarded, so the method continues with the
        ' lookups below either way.
        Try
            ADutilities.ADDomain = ActiveDirectoryDomain
        Catch ex As Exception
        End Try


        ADConfigDirectoryEntry = Nothing

        Try
            ' N.B. - both Exchange and ActiveDirectory's place this attribute in the Display Specifiers
            '        object 
            LogWriter.WriteLine("Getting DisplaySpecifiers object. Path: CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext(LogWriter))
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntryWLogging("CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext(LogWriter), LogWriter)
            LogWriter.WriteLine("Successfully retrieved Display Specifiers object.")
            Dim prpValues As PropertyValueCollection
            Try
                LogWriter.WriteLine("Getting wWWHomepage property. Path: CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext(LogWriter))
                prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage", "")
            Catch ex As Exception
                ' Ignore the initialization exception
                LogWriter.WriteLine("Error getting wWWHomepageProperty.  Exception: " & ex.Message)
            End Try
            ' When the attribute is absent, an empty value is added first so the attribute exists
            ' on the entry before SetProperty runs. Attribute names are case-insensitive in Active
            ' Directory, so wWWHomepage and wWWHomePage name the same attribute.
            Try
                ' Test to see if the wWWHomepage property exists
                If ADConfigDirectoryEntry.Properties.Contains("wWWHomepage") = False Then
                    LogWriter.WriteLine("wWWHomepage property does not exist in object.")
                    ADConfigDirectoryEntry.Properties("wWWHomepage").Add("")
                    LogWriter.WriteLine("wWWHomepage added to object. ")
                End If


                ' ConnectionData is trimmed before encryption. Decrypt in the read methods must
                ' use the same key string, or reads fall into their Catch and return String.Empty.
                ADutilities.SetProperty(ADConfigDirectoryEntry, "wWWHomePage", Crypter.Encrypt(ConnectionData.Trim, "YOUR_ENCRYPTION_KEY"), LogWriter)
            Catch ex As Exception
                LogWriter.WriteLine("Error setting wWWHomepageProperty. Exception: " & ex.Message)
            End Try


            Try
                LogWriter.WriteLine("Saving changes to Active Directory")
                ' Nothing reaches the directory until CommitChanges. The property changes above
                ' exist only in the local cache until then.
                ADConfigDirectoryEntry.CommitChanges()
                LogWriter.WriteLine("Changes successfully saved to Active Directory")
            Catch ex As Exception
                LogWriter.WriteLine("Error saving updated connection string to Active Directory. Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            LogWriter.WriteLine("Error getting DisplaySpecifiers object. Exception: " & ex.Message)
            _LastException = ex
            Return False
        Finally
            If Not ADConfigDirectoryEntry Is Nothing Then

                Try
                    ADConfigDirectoryEntry.Close()
                    ADConfigDirectoryEntry = Nothing
                Catch ex As Exception

                End Try
                ADutilities = Nothing
            End If
            If Not Crypter Is Nothing Then Crypter = Nothing
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sets the SQL Database for the current Active Directory
    ''' </summary>
    ''' <param name="SQLServer">SQL Server </param>
    ''' <param name="SQLUserid">SQL User Account</param>
    ''' <param name="sqlUserPassword">the SQL User Account's password</param>
    ''' <param name="sqlDBName">SQL Database</param>
    ''' <returns>True if committed. False, otherwise</returns>
    ''' <remarks></remarks>
    Public Overloads Function SetActiveDirectorySQLConnectionData(ByVal SQLServer As String, ByVal SQLUserid As String, ByVal sqlUserPassword As String, ByVal sqlDBName As String) As Boolean
        ' Builds the same four-field, comma-separated string as the logging overload. Commas
        ' inside any field are dropped so the reader's split still yields four parts.
        Return SetActiveDirectorySQLConnectionData(SQLServer.Trim.Replace(",", "") & "," & SQLUserid.Trim.Replace(",", "") & "," & sqlUserPassword.Replace(",", "") & "," & sqlDBName.Replace(",", ""))
    End Function

    ''' <summary>
    ''' Non-logging write. Any failure shows a modal message box, so it needs an interactive
    ''' session. It then returns False with the cause in _LastException. Here the ADDomain setter is
    ''' not guarded, so an exception from it propagates to the caller.
    ''' </summary>
    Public Overloads Function SetActiveDirectorySQLConnectionData(ByVal ConnectionData As String) As Boolean

        ' ****************************************************
        ' Requirements:  User must be a member of the 
        '                Administrators group. 
        '
        ' ****************************************************

        Dim Crypter As New Cryptography.Encryptor
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword


        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = Environment.UserDomainName
        End If
        ADutilities.ADDomain = ActiveDirectoryDomain


        ADConfigDirectoryEntry = Nothing

        Try
            ' N.B. - both Exchange and ActiveDirectory's place this attribute in the Display Specifiers
            '        object 
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntry("CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext())
            Dim prpValues As PropertyValueCollection
            prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage", "")

            ADutilities.SetProperty(ADConfigDirectoryEntry, "wWWHomePage", Crypter.Encrypt(ConnectionData.Trim, "YOUR_ENCRYPTION_KEY"))
            ADConfigDirectoryEntry.CommitChanges()
        Catch ex As Exception
            MsgBox("Active Directory Write Error " & ex.Message)
            _LastException = ex
            Return False
        Finally
            If Not ADConfigDirectoryEntry Is Nothing Then

                Try
                    ADConfigDirectoryEntry.Close()
                    ADConfigDirectoryEntry = Nothing
                Catch ex As Exception

                End Try
                ADutilities = Nothing
            End If
            If Not Crypter Is Nothing Then Crypter = Nothing
        End Try

        Return True
    End Function

    Public Overloads Function GetActiveDirectorySQLConnectionData(ByRef logwriter As StreamWriter) As String

        Dim Crypter As New Cryptography.Encryptor
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword
        logwriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain)

        If ActiveDirectoryDomain Is Nothing Then
            logwriter.WriteLine("ActiveDirectory domain not set - retrieving")

            ActiveDirectoryDomain = Environment.UserDomainName
            logwriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain)
        End If
        logwriter.WriteLine("Setting log writer in AD Utilities object")
        ADutilities.ADDomainSetterLog = logwriter
        logwriter.WriteLine("Log writer in AD Utilities set.")
        Try

        Catch ex As Exception
        End Try


        ADConfigDirectoryEntry = Nothing
        Dim dirConnectionString As String = ""

        Try
            logwriter.WriteLine("Attempting to get AD SQL connection from CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext)
            ' N.B. - both Exchange and ActiveDirectory's place this attribute in the Display Specifiers
            '        object 
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntry("CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext())
            logwriter.WriteLine("Attempting to get wWWHomepage attribute.")
            Dim prpValues As PropertyValueCollection
            prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage", "")
            ' The plaintext has the form "server,user,password,database". Any failure, including a
            ' missing attribute or a wrong key, returns String.Empty and leaves the cause in
            ' _LastException.
            dirConnectionString = Crypter.Decrypt(ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage").ToString, "YOUR_ENCRYPTION_KEY")
        Catch ex As Exception
            _LastException = ex
            dirConnectionString = String.Empty
        Finally
            If Not ADConfigDirectoryEntry Is Nothing Then
                Try
                    ADConfigDirectoryEntry.Close()
                    ADConfigDirectoryEntry = Nothing
                Catch ex As Exception

                End Try

                ADutilities = Nothing
            End If
            If Not Crypter Is Nothing Then Crypter = Nothing
        End Try

        Return dirConnectionString
    End Function

    ''' <summary>
    ''' Returns the connection data for the current active directory in the following format: SQLServer, SQLUserId, SQLPassword, SQLDBName
    ''' </summary>
    ''' <returns>SQL Connection String</returns>
    ''' <remarks></remarks>
    Public Overloads Function GetActiveDirectorySQLConnectionData() As String

        ' ****************************************************
        ' Requirements:  User must be a member of the 
        '                Administrators group. 
        '
        ' ****************************************************

        Dim Crypter As New Cryptography.Encryptor
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword


        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = Environment.UserDomainName
        End If


        ADConfigDirectoryEntry = Nothing
        Dim dirConnectionString As String = ""

        Try
            ' N.B. - both Exchange and ActiveDirectory's place this attribute in the Display Specifiers
            '        object 
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntry("CN=DisplaySpecifiers," & ADutilities.GetConfigurationNamingContext())
            Dim prpValues As PropertyValueCollection
            prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage", "")
            ' Same format and failure rule as the logging overload: String.Empty on any exception,
            ' with the cause in _LastException.
            dirConnectionString = Crypter.Decrypt(ADutilities.GetProperty(ADConfigDirectoryEntry, "wWWHomePage").ToString, "YOUR_ENCRYPTION_KEY")
        Catch ex As Exception
            _LastException = ex
            dirConnectionString = String.Empty
        Finally
            If Not ADConfigDirectoryEntry Is Nothing Then
                Try
                    ADConfigDirectoryEntry.Close()
                    ADConfigDirectoryEntry = Nothing
                Catch ex As Exception

                End Try

                ADutilities = Nothing
            End If
            If Not Crypter Is Nothing Then Crypter = Nothing
        End Try

        Return dirConnectionString
    End Function

    Public Function GetActiveDirectorySQLConnectionDataOrig() As String

        ' ****************************************************
        ' Requirements:  User must be a member of the 
        '                Administrators group. 
        '
        ' ****************************************************

        Dim Crypter As New Cryptography.Encryptor
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword


        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = Environment.UserDomainName
        End If
        ADutilities.ADDomain = ActiveDirectoryDomain


        ADConfigDirectoryEntry = Nothing
        Dim dirConnectionString As String
        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        Try

        Catch ex As Exception
            _LastException = ex
        Finally
            If Not ADConfigDirectoryEntry Is Nothing Then
                Try
                    ADConfigDirectoryEntry.Close()
                    ADConfigDirectoryEntry = Nothing
                Catch ex As Exception

                End Try

                ADutilities = Nothing
            End If
            If Not Crypter Is Nothing Then Crypter = Nothing
        End Try

        Return dirConnectionString
    End Function

    Public Overloads Function GetActiveDirectorySQLConnection() As System.Data.SqlClient.SqlConnection
        Dim dirString As String = GetActiveDirectorySQLConnectionData()

        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        If dirString Is Nothing OrElse dirString.Trim = String.Empty Then
            Return Nothing
        Else
            ' String.Split with a String argument splits on its first character, the comma. At
            ' least four fields must be present or the indexing below throws
            ' IndexOutOfRangeException, and extra fields are ignored. The writers strip commas
            ' from each field to keep the count at four. For example, "srv01,sa,pw,db" gives
            ' parts(0) = "srv01".
            Dim parts() As String = dirString.Split(",")
            Return GetActiveDirectorySQLConnection(parts(0), parts(1), parts(2), parts(3))
        End If

    End Function

    Public Overloads Function GetActiveDirectorySQLConnection(ByRef logwriter As StreamWriter) As System.Data.SqlClient.SqlConnection
        Dim dirString As String = GetActiveDirectorySQLConnectionData(logwriter)

        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        If dirString Is Nothing OrElse dirString.Trim = String.Empty Then
            Return Nothing
        Else
            Dim parts() As String = dirString.Split(",")
            Return GetActiveDirectorySQLConnection(parts(0), parts(1), parts(2), parts(3))
        End If

    End Function

    Public Overloads Function GetActiveDirectorySQLConnection(ByVal UsePooling As Boolean) As System.Data.SqlClient.SqlConnection
        Dim dirString As String = GetActiveDirectorySQLConnectionData()

        Dim regValues As Collections.Hashtable
        Dim Protocol As String
        Dim WinRegistryLib As New WindowsRegistry
        ' An optional SQLProtocol value under
        ' HKLM\System\CurrentControlSet\Control\Lsa\syncronizer.agent is prefixed onto the server
        ' name. For example, a value of "tcp:" turns "srv01" into "tcp:srv01".
        regValues = WinRegistryLib.GetRegistryFolderValues(Microsoft.Win32.RegistryHive.LocalMachine, "System\currentcontrolset\control\lsa\syncronizer.agent")
        ' #############################################################
        'hard coded, don't want to reorganize the entire registry
        If Not regValues Is Nothing Then
            If regValues.ContainsKey("SQLProtocol") Then
                Protocol = CType(regValues.Item("SQLProtocol"), String)
            End If
        End If
        ' #############################################################

        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        If dirString Is Nothing OrElse dirString.Trim = String.Empty Then
            Return Nothing
        Else
            Dim parts() As String = dirString.Split(",")
            ' Protocol stays Nothing when the key or value is missing. In Visual Basic, Nothing
            ' compares equal to "", so that case takes the unprefixed branch.
            If Not Protocol = "" Then
                Return GetActiveDirectorySQLConnection(Protocol + parts(0), parts(1), parts(2), parts(3), UsePooling)
            Else
                Return GetActiveDirectorySQLConnection(parts(0), parts(1), parts(2), parts(3), UsePooling)
            End If

        End If
    End Function

    Public Overloads Function GetActiveDirectorySQLConnectionWithProtocol(ByVal UsePooling As Boolean) As System.Data.SqlClient.SqlConnection
        Dim dirString As String = GetActiveDirectorySQLConnectionData()

        Dim Protocol

        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        If dirString Is Nothing OrElse dirString.Trim = String.Empty Then
            Return Nothing
        Else
            Dim parts() As String = dirString.Split(",")

            Return GetActiveDirectorySQLConnection(Protocol & parts(0), parts(1), parts(2), parts(3), UsePooling)


        End If
    End Function
    Public Overloads Function GetActiveDirectorySQLConnection(ByVal SQLServer As String, ByVal SQLUserID As String, ByVal SQLPassword As String, ByVal SQLDBName As String) As System.Data.SqlClient.SqlConnection
        Dim sql As New Syncronizer.Data.SQLConnection
        Dim cnConnection As System.Data.SqlClient.SqlConnection

        cnConnection = sql.Connect(SQLServer, SQLUserID, SQLPassword, SQLDBName, False, False)

        ' LastException and ConnectionString are copied from the helper after every call,
        ' overwriting values from any earlier call.
        _LastException = sql.LastException
        _SQLConnectionString = sql.ConnectionString
        Return cnConnection
    End Function
    Public Overloads Function GetActiveDirectorySQLConnection(ByVal SQLServer As String, ByVal SQLUserID As String, ByVal SQLPassword As String, ByVal SQLDBName As String, ByVal UsePooling As Boolean) As System.Data.SqlClient.SqlConnection
        Dim sql As New Syncronizer.Data.SQLConnection
        Dim cnConnection As System.Data.SqlClient.SqlConnection

        cnConnection = sql.Connect(SQLServer, SQLUserID, SQLPassword, SQLDBName, False, UsePooling)

        _LastException = sql.LastException
        _SQLConnectionString = sql.ConnectionString & String.Format("Pooling={0};", UsePooling.ToString)
        Return cnConnection
    End Function


    ''' <summary>
    ''' Returns the raw split array, or Nothing when no data is stored. The array may hold more or
    ''' fewer than four items.
    ''' </summary>
    Public Function GetActiveDirectorySQLParams() As String()
        Dim dirString As String = GetActiveDirectorySQLConnectionData()


        ' Will contain a string in the following format:
        ' ServerName,SQLServerUserid,SQLUserPassword,DBName 
        If dirString Is Nothing OrElse dirString.Trim = String.Empty Then
            Return Nothing
        Else
            Dim parts() As String = dirString.Split(",")
            Return parts
        End If
    End Function

    Public Enum ADObjectTypes
        User
        Group
        Computer
        SQLServerConnection
        Contact
        OrganizationalUnit
        InetOrgPerson
    End Enum

    ''' <summary>
    ''' Adds or removes a GUID in adminPropertyPages on CN=&lt;type&gt;-Display under CN=409, the
    ''' English (US) display-specifier container. Other locale containers are not touched. A failed
    ''' write during install returns False, with the cause in _LastException.
    ''' </summary>
    Public Function ADInstallShellPropertyPage(ByVal AdobjectType As ADObjectTypes, ByVal Guid As System.Guid, ByVal Install As Boolean) As Boolean
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim blnPropertySheetAdded As Boolean
        Dim strPropertySheetName As String

        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword

        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = Environment.UserDomainName
        End If
        ADutilities.ADDomain = ActiveDirectoryDomain

        ADConfigDirectoryEntry = Nothing
        strPropertySheetName = Nothing
        ' Nothing comes back for SQLServerConnection. This method is only meaningful for the six
        ' types that ADGetShellPropertySheetName maps.
        strPropertySheetName = ADGetShellPropertySheetName(AdobjectType)

        Try
            ' A failure to reach the display specifier is rethrown as ApplicationException rather
            ' than returned as False.
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntry(String.Format("CN={0},CN=409,CN=DisplaySpecifiers,{1}", strPropertySheetName, ADutilities.GetConfigurationNamingContext))

        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException(String.Format("Procedure 2: Unable to access Active Directory. {0} ", ex.Message))
        End Try

        ' The call to GetProperty() may return a string instead of an array
        '      (seen with .NET Version 1.1). The code below is a workaround for this behavior. 
        Dim prpValues As PropertyValueCollection
        prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "AdminPropertyPages", "")
        Dim adminPropertyPages() As String
        ' A single-valued attribute comes back as a String and a multi-valued one as an array.
        ' Both are normalised into a String() for the loops below.
        If TypeOf prpValues.Value Is String Then
            ReDim adminPropertyPages(0)
            adminPropertyPages(0) = prpValues.Value
        Else
            Dim strPPTemp As String
            ReDim adminPropertyPages(prpValues.Value.getupperbound(0))
            Dim inPPTemp As Integer
            inPPTemp = -1
            For Each strPPTemp In prpValues.Value
                inPPTemp += 1
                adminPropertyPages(inPPTemp) = prpValues.Value(inPPTemp).ToString
            Next
        End If

        Dim inPPIndex As Integer
        Dim objPPTemp As Object
        Dim strPPArray() As String
        inPPIndex = 0
        blnPropertySheetAdded = False
        ' Each adminPropertyPages value has the form "order,{GUID}". This loop finds the highest
        ' order number and whether this GUID is already listed. Val returns 0 for a non-numeric
        ' prefix. For example, "1,{...}", "2,{...}" and "5,{...}" leave inPPIndex at 5, so a new
        ' page is added as "6,{guid}".
        For Each objPPTemp In adminPropertyPages
            strPPArray = objPPTemp.Split(",")
            If inPPIndex < Microsoft.VisualBasic.Val(strPPArray(0)) Then inPPIndex = Microsoft.VisualBasic.Val(strPPArray(0))

            ' Guid.ToString gives the lowercase hyphenated form without braces, and
            ' String.Contains compares case-sensitively. Only entries stored in that lowercase
            ' form count as a match.
            If objPPTemp.Contains(Guid.ToString) Then blnPropertySheetAdded = True
        Next

        If (blnPropertySheetAdded = False) And (Install) Then
            Try
                ' The new entry is appended only when the GUID is absent, so installing twice
                ' leaves one entry.
                ReDim Preserve adminPropertyPages(adminPropertyPages.GetUpperBound(0) + 1)
                adminPropertyPages(adminPropertyPages.GetUpperBound(0)) = CStr(inPPIndex + 1) & ",{" & Guid.ToString & "}"
                prpValues.Value = adminPropertyPages

                ADutilities.SetProperty(ADConfigDirectoryEntry, "adminPropertyPages", prpValues)
                ADConfigDirectoryEntry.CommitChanges()
            Catch ex As Exception
                ' A failed write closes the entry and tells the caller; the cause is in _LastException.
                _LastException = ex
                ADConfigDirectoryEntry.Close()
                Return False
            End Try
        End If

        ' Removal builds a copy one element shorter, sized for exactly one matching entry. For
        ' example, three entries with one match give two. When the only entry matches, the new
        ' array is empty and an empty list is written back.
        If (blnPropertySheetAdded = True) And (Install = False) Then
            Dim inPPListIndex As Integer
            Dim boguidFoundFlag As Boolean
            Dim strADminPropertyPageArray(adminPropertyPages.GetUpperBound(0) - 1) As String
            inPPListIndex = -1
            boguidFoundFlag = False
            For index As Integer = 0 To adminPropertyPages.GetUpperBound(0)
                If Not (adminPropertyPages(index).Contains(Guid.ToString)) Then
                    inPPListIndex += 1
                    strADminPropertyPageArray.SetValue(adminPropertyPages(index), inPPListIndex)
                Else
                    boguidFoundFlag = True
                End If
            Next

            If boguidFoundFlag Then
                adminPropertyPages = strADminPropertyPageArray
                prpValues.Value = adminPropertyPages
                ADutilities.SetProperty(ADConfigDirectoryEntry, "adminPropertyPages", prpValues)
                ADConfigDirectoryEntry.CommitChanges()
            End If
        End If

        If Not ADConfigDirectoryEntry Is Nothing Then
            ADConfigDirectoryEntry.Close()
            ADConfigDirectoryEntry = Nothing
        End If
        ADutilities = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Logging variant of the property-page install. Exceptions from the ADDomain setter are
    ''' ignored so the lookup still proceeds.
    ''' </summary>
    Public Function ADInstallShellPropertyPage(ByVal AdobjectType As ADObjectTypes, ByVal Guid As System.Guid, ByVal Install As Boolean, ByRef LogWriter As System.IO.StreamWriter) As Boolean
        Dim ADConfigDirectoryEntry
        Dim blnPropertySheetAdded As Boolean
        Dim strPropertySheetName As String

        Dim ADutilities As New ActiveDirectoryUtilities
        ADutilities.ADAdminUser = AdministratorUserID
        ADutilities.ADAdminPassword = AdministratorPassword
        LogWriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain)

        If ActiveDirectoryDomain Is Nothing Then
            LogWriter.WriteLine("ActiveDirectory domain not set - retrieving")
            ActiveDirectoryDomain = Environment.UserDomainName
            LogWriter.WriteLine("ActiveDirectory domain: " & ActiveDirectoryDomain)
        End If
        LogWriter.WriteLine("Setting log writer in AD Utilities object")
        ADutilities.ADDomainSetterLog = LogWriter
        LogWriter.WriteLine("Log writer in AD Utilities set.")
        Try
            ADutilities.ADDomain = ActiveDirectoryDomain
        Catch ex As Exception
        End Try

        strPropertySheetName = Nothing
        strPropertySheetName = ADGetShellPropertySheetName(AdobjectType)

        Try
            ADConfigDirectoryEntry = ADutilities.GetDirectoryEntry(String.Format("CN={0},CN=409,CN=DisplaySpecifiers,{1}", strPropertySheetName, ADutilities.GetConfigurationNamingContext))
        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException(String.Format("Procedure 2: Unable to access Active Directory. {0} ", ex.Message))
        End Try

        ' The call to GetProperty() may return a string instead of an array
        '      (seen with .NET Version 1.1). The code below is a workaround for this behavior. 
        Dim prpValues As PropertyValueCollection
        prpValues = ADutilities.GetProperty(ADConfigDirectoryEntry, "AdminPropertyPages", "")

        Dim adminPropertyPages() As String
        If TypeOf prpValues.Value Is String Then
            ReDim adminPropertyPages(0)
            adminPropertyPages(0) = prpValues.Value
        Else
            Dim strPPTemp As String
            ReDim adminPropertyPages(prpValues.Value.getupperbound(0))
            Dim inPPTemp As Integer
            inPPTemp = -1
            For Each strPPTemp In prpValues.Value
                inPPTemp += 1
                adminPropertyPages(inPPTemp) = prpValues.Value(inPPTemp).ToString
            Next
        End If

        Dim inPPIndex As Integer
        Dim objPPTemp As Object
        Dim strPPArray() As String
        inPPIndex = 0
        blnPropertySheetAdded = False
        ' Same ordering scan as the non-logging overload. The highest order number wins, and the
        ' match is case-sensitive on the lowercase GUID text.
        For Each objPPTemp In adminPropertyPages
            strPPArray = objPPTemp.Split(",")
            If inPPIndex < Microsoft.VisualBasic.Val(strPPArray(0)) Then inPPIndex = Microsoft.VisualBasic.Val(strPPArray(0))

            If objPPTemp.Contains(Guid.ToString) Then blnPropertySheetAdded = True
        Next

        If (blnPropertySheetAdded = False) And (Install) Then
            Try
                ReDim Preserve adminPropertyPages(adminPropertyPages.GetUpperBound(0) + 1)
                adminPropertyPages(adminPropertyPages.GetUpperBound(0)) = CStr(inPPIndex + 1) & ",{" & Guid.ToString & "}"
                prpValues.Value = adminPropertyPages

                ADutilities.SetProperty(ADConfigDirectoryEntry, "adminPropertyPages", prpValues)
                ADConfigDirectoryEntry.CommitChanges()
            Catch ex As Exception
                _LastException = ex
                ADConfigDirectoryEntry.Close()
                Return False
            End Try
        End If

        ' The replacement array is one element shorter, sized for exactly one matching entry.
        ' Removing the only entry writes back an empty list.
        If (blnPropertySheetAdded = True) And (Install = False) Then
            Dim inPPListIndex As Integer
            Dim boguidFoundFlag As Boolean
            Dim strADminPropertyPageArray(adminPropertyPages.GetUpperBound(0) - 1) As String
            inPPListIndex = -1
            boguidFoundFlag = False
            For index As Integer = 0 To adminPropertyPages.GetUpperBound(0)
                If Not (adminPropertyPages(index).Contains(Guid.ToString)) Then
                    inPPListIndex += 1
                    strADminPropertyPageArray.SetValue(adminPropertyPages(index), inPPListIndex)
                Else
                    boguidFoundFlag = True
                End If
            Next

            If boguidFoundFlag Then
                adminPropertyPages = strADminPropertyPageArray
                prpValues.Value = adminPropertyPages
                ADutilities.SetProperty(ADConfigDirectoryEntry, "adminPropertyPages", prpValues)
                ADConfigDirectoryEntry.CommitChanges()
            End If
        End If

        If Not ADConfigDirectoryEntry Is Nothing Then
            ADConfigDirectoryEntry.Close()
            ADConfigDirectoryEntry = Nothing
        End If
        ADutilities = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Maps an object type to its display-specifier object name. SQLServerConnection has no display
    ''' specifier and yields Nothing.
    ''' </summary>
    Private Function ADGetShellPropertySheetName(ByVal adobjecttype As ADObjectTypes) As String

        Select Case adobjecttype

            Case ADObjectTypes.Group
                Return "group-Display"

            Case ADObjectTypes.User
                Return "user-Display"

            Case ADObjectTypes.Computer
                Return "computer-Display"

            Case ADObjectTypes.Contact
                Return "contact-Display"

            Case ADObjectTypes.OrganizationalUnit
                Return "organizationalUnit-Display"

            Case ADObjectTypes.InetOrgPerson
                Return "inetOrgPerson-Display"

            Case Else
                Return Nothing
        End Select
    End Function

    Public Overloads Function isActiveDirectoryShellPropertyPageInstalled(ByVal AdobjectType As ADObjectTypes, ByVal Guid As System.Guid) As Boolean
        Return isActiveDirectoryShellPropertyPageInstalled(AdobjectType, AdministratorUserID, AdministratorPassword, Guid)
    End Function

    Public Overloads Function isActiveDirectoryShellPropertyPageInstalled(ByVal AdObjectType As ADObjectTypes, ByVal ADAdminUserID As String, ByVal ADAdminPassword As String, ByVal guid As System.Guid) As Boolean
        Dim ADConfigDirectoryEntry As System.DirectoryServices.DirectoryEntry
        Dim strPropertySheetName As String

        Dim Admpropsheets As PropertyValueCollection
        Dim isInstalled As Boolean

        Dim utils As New ActiveDirectoryUtilities
        ADConfigDirectoryEntry = Nothing
        ' The domain is taken from the current domain DN. The admin user ID and password
        ' parameters are not passed to the helper here.
        utils.ADDomainDN = utils.GetCurrentDomainDN
        Try
            ADConfigDirectoryEntry = utils.GetDirectoryEntry("CN=DisplaySpecifiers," & utils.GetConfigurationNamingContext)
        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException("Unable to access Active Directory." & ex.Message)
        End Try
        Try
            Dim wWWHomePage As String
            wWWHomePage = utils.GetProperty(ADConfigDirectoryEntry, "wWWHomePage")
            If wWWHomePage Is Nothing OrElse wWWHomePage.Trim = String.Empty Then
                isInstalled = False
            Else
                isInstalled = True
            End If
        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException("Unable to access Active Directory. " & ex.Message)
        End Try

        ' For SQLServerConnection the result comes only from the wWWHomePage check above; no
        ' property page list is read.
        If AdObjectType = ADObjectTypes.SQLServerConnection Then
            utils = Nothing
            Return isInstalled
        End If

        strPropertySheetName = Nothing
        strPropertySheetName = ADGetShellPropertySheetName(AdObjectType)

        Try
            ADConfigDirectoryEntry = utils.GetDirectoryEntry("CN=" & strPropertySheetName & ",CN=409,CN=DisplaySpecifiers," & utils.GetConfigurationNamingContext())
        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException("Unable to access Active Directory. " & ex.Message)
        End Try

        Admpropsheets = utils.GetProperty(ADConfigDirectoryEntry, "adminPropertyPages", "")

        isInstalled = False

        Dim ppValue As String

        ' An exception while testing an entry, such as a Nothing value, is swallowed and the scan
        ' moves on to the next entry.
        For Each ppValue In Admpropsheets
            Try
                If ppValue.Contains(guid.ToString) Then
                    isInstalled = True
                    Exit For
                End If
            Catch
            End Try
        Next

        utils = Nothing

        Return isInstalled
    End Function

    ''' <summary>
    ''' Registers a property sheet handler for .exe files in Explorer by writing "{guid}" as the
    ''' default value of HKCR\exefile\shellex\PropertySheetHandlers\&lt;name&gt;. A failure to build
    ''' the path returns False. A key that cannot be opened for writing throws instead.
    ''' </summary>
    Public Function ShellXAddPropertySheet(ByVal PropertySheetName As String, ByVal Guid As System.Guid) As Boolean
        _LastException = Nothing
        Dim r As New WindowsRegistry
        r.RegistryHive = Microsoft.Win32.RegistryHive.ClassesRoot
        r.RegistryPath = "exefile\shellex\PropertySheetHandlers"
        r.swGenerateExceptionOnSetError = True
        Dim PropertySheetRegKey As Microsoft.Win32.RegistryKey
        Dim strGUID As String

        strGUID = Guid.ToString

        Try
            r.BuildRegistryPath(r.RegistryPath & "\" & PropertySheetName)
        Catch ex As Exception
            _LastException = ex
            Return False
        End Try
        PropertySheetRegKey = r.GetRegistryPath(r.RegistryPath & "\" & PropertySheetName, True)
        If PropertySheetRegKey Is Nothing Then
            Dim keyPath As String = r.RegistryPath
            r = Nothing
            Throw New Exception(String.Format("Unable to access registry key {0}\{1}", keyPath, PropertySheetName))
        End If
        ' A Nothing value name writes the key's default (unnamed) value.
        PropertySheetRegKey.SetValue(Nothing, "{" & strGUID & "}", Microsoft.Win32.RegistryValueKind.String)
        PropertySheetRegKey.Close()
        r = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Deletes only the handler key under HKCR; the Approved entry is left for
    ''' ShellXRemoveApprovePropertySheet.
    ''' </summary>
    Public Function ShellXRemovePropertySheet(ByVal PropertySheetName As String) As Boolean
        _LastException = Nothing
        Dim r As New WindowsRegistry
        r.RegistryPath = "exefile\shellex\PropertySheetHandlers"

        r.swGenerateExceptionOnSetError = True

        Try
            r.DeleteKey(Microsoft.Win32.RegistryHive.ClassesRoot, r.RegistryPath & "\" & PropertySheetName)
        Catch ex As Exception
            _LastException = ex
            Return False
        Finally
            r = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds the matching Approved entry in HKLM: the value name is "{guid}" and the data is the
    ''' sheet name. Removing the handler key does not remove this entry;
    ''' ShellXRemoveApprovePropertySheet does.
    ''' </summary>
    Public Function ShellxAddApprovePropertySheet(ByVal Guid As System.Guid, ByVal PropertySheetName As String) As Boolean
        _LastException = Nothing

        Dim r As New WindowsRegistry
        r.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine
        r.RegistryPath = "Software\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
        r.swGenerateExceptionOnSetError = True
        Dim strGUID As String

        strGUID = Guid.ToString

        Try
            r.SetRegistryValue("{" & strGUID & "}", PropertySheetName, Microsoft.Win32.RegistryValueKind.String)
        Catch ex As Exception
            _LastException = ex
            Return False
        Finally
            r = Nothing
        End Try
        Return True
    End Function
    Public Function ShellXRemoveApprovePropertySheet(ByVal GUID As System.Guid) As Boolean
        _LastException = Nothing
        Dim r As New WindowsRegistry
        r.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine
        r.RegistryPath = "Software\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
        r.swGenerateExceptionOnSetError = True

        Dim strGUID As String
        strGUID = GUID.ToString

        Try
            r.DeleteValue(Microsoft.Win32.RegistryHive.LocalMachine, r.RegistryPath, "{" & strGUID & "}")
        Catch ex As Exception
            _LastException = ex
            Return False
        Finally
            r = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies the DLL from the executing assembly's folder into the system directory and runs
    ''' Regasm from the current runtime directory. Both paths follow the bitness of the running
    ''' process. A 32-bit process on 64-bit Windows is redirected to SysWOW64 and uses the 32-bit
    ''' runtime. The method always returns True; a Regasm failure is only shown in a message box.
    ''' </summary>
    Public Function InstallPropertySheetDLL(ByVal DLLFileName As String, ByVal Install As Boolean) As Boolean


        Dim source As String
        Dim FSFS As Syncronizer.FileSystem.FSFileSystem

        Dim fName As String
        Dim filetoregasm As String

        fName = Path.GetFileName(DLLFileName)

        filetoregasm = String.Format("{0}\{1}", Environment.SystemDirectory, fName)

        source = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\"

        ''Create an instance of the FileSystem class...
        FSFS = New Syncronizer.FileSystem.FSFileSystem

        If Install Then
            Try
                ''Copy UserShellx to LSA directory (SYSTEM32)
                If System.IO.File.Exists(filetoregasm) Then
                    ' File exists.  Check to see whether we can delete it.
                    Dim count As Integer = 1
                    ' Deleting retries while an IOException occurs, for example when the DLL is
                    ' still loaded. It sleeps one second per failure and rethrows after 30 failed
                    ' attempts, about 30 seconds in all.
                    While count > 0
                        Try
                            System.IO.File.Delete(filetoregasm)
                            count = 0
                        Catch ioex As IOException
                            ' If we get here, then we can't delete the file, probably
                            ' because it's in use.  If the count is greater than 30, we'll
                            ' just throw the exception
                            Thread.Sleep(1000)
                            count += 1
                            If count > 30 Then
                                Throw ioex
                            End If
                        Catch ex As Exception

                        End Try
                    End While

                End If
                ' The source file must sit next to the executing assembly under the same file
                ' name. An existing target is overwritten.
                System.IO.File.Copy(source & fName, filetoregasm, True)
            Catch e As Exception
                Throw New Exception("Unable to install property sheet into system directory " & filetoregasm & vbCr & vbCr & "Message: " & e.Message)
            End Try

            Dim sPath As String
            ''Register Property Sheet into AD
            sPath = String.Format("{0}\Regasm.exe ", RuntimeEnvironment.GetRuntimeDirectory)
            Try
                ShellandWait(sPath, filetoregasm)
            Catch e As Exception
                MsgBox("Regasm failure:" & vbCr & vbCr & e.ToString)

            End Try

        Else
            ' Remove the property sheet

            If System.IO.File.Exists(filetoregasm) Then


                Dim appPath As String

                appPath = RuntimeEnvironment.GetRuntimeDirectory() & "\Regasm.exe"
                Try
                    ' The /u switch unregisters the assembly. Errors here and in the delete below
                    ' are ignored, so a file still in use stays in place and the method still
                    ' returns True.
                    ShellandWait(appPath, " /u " & filetoregasm)
                Catch ex As Exception

                End Try
                Try
                    System.IO.File.Delete(filetoregasm)
                Catch ex As Exception

                End Try

            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' True when the Approved list in HKLM holds a non-empty value named "{guid}".
    ''' </summary>
    Public Function IsPropertySheetsInstalledOnThisComputer(ByVal Guid As System.Guid) As Boolean

        _LastException = Nothing
        Dim r As New WindowsRegistry
        r.swGenerateExceptionOnSetError = True

        r.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine
        r.RegistryPath = "Software\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
        r.swGenerateExceptionOnSetError = True
        Dim strGUID As String

        strGUID = Guid.ToString

        IsPropertySheetsInstalledOnThisComputer = False
        Try
            ' Visual Basic string comparison treats Nothing as "", so a missing Approved value
            ' gives False. Any exception also leaves the result False, with the cause in
            ' _LastException.
            If r.GetRegistryValue("{" & strGUID & "}") > String.Empty Then
                IsPropertySheetsInstalledOnThisComputer = True
            Else
                IsPropertySheetsInstalledOnThisComputer = False
            End If
        Catch ex As Exception
            _LastException = ex

        Finally
            r = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Blocks until the process exits and does not check its exit code. The hidden window style
    ''' applies because UseShellExecute defaults to True in .NET Framework. Exceptions from Start
    ''' reach the caller.
    ''' </summary>
    Public Sub ShellandWait(ByVal ProcessPath As String, ByVal arguments As String)
        ' Launch the process hidden and wait for it to exit
        Try

            Dim myproc As New Process()

            myproc.StartInfo.FileName = ProcessPath
            myproc.StartInfo.Arguments = arguments
            myproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myproc.Start()
            myproc.WaitForExit()

            myproc.Close()

        Catch e As Exception
            Throw e
        End Try

    End Sub

#End Region
End Class
End Namespace

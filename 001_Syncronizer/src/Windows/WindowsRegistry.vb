Imports Microsoft.Win32


Namespace Windows
''' <summary>
''' Wraps Microsoft.Win32 registry access for a default hive and path held in properties. Failures
''' are stored in GetLastException and, when swGenerateExceptionOnSetError is set, rethrown.
''' </summary>
Public Class WindowsRegistry


    ''' <summary>
    ''' The default hive is HKEY_LOCAL_MACHINE. The path stays Nothing until RegistryPath is set or
    ''' a read stores one.
    ''' </summary>
    Dim _RegistryHive As RegistryHive = RegistryHive.LocalMachine
    Dim _RegistryKeyPath As String = Nothing
    Private _LastException As Exception = Nothing
    Private _DefaultRegistryValueKind As RegistryValueKind = RegistryValueKind.String

    ''' <summary>
    ''' Holds only the most recent recorded failure. A later success never clears it.
    ''' </summary>
    Public ReadOnly Property GetLastException() As Exception
        Get
            Return _LastException
        End Get
    End Property

    ''' <summary>
    ''' When True, the build, set and delete methods rethrow after recording the error. When False,
    ''' they return False or Nothing instead.
    ''' </summary>
    Private _swGenerateExceptionOnSetError As Boolean = False
    Public Property swGenerateExceptionOnSetError() As Boolean
        Get
            Return _swGenerateExceptionOnSetError
        End Get
        Set(ByVal value As Boolean)
            _swGenerateExceptionOnSetError = value
        End Set
    End Property

    Public Property RegistryPath() As String
        Get
            Return _RegistryKeyPath
        End Get
        Set(ByVal value As String)
            ' The path is stored normalized, so "/Software/Company" is kept as "Software\Company".
            ' Nothing or "" throws here.
            _RegistryKeyPath = NormalizeRegKey(value)
        End Set
    End Property

    Public Property RegistryHive() As Microsoft.Win32.RegistryHive
        Get
            Return _RegistryHive
        End Get
        Set(ByVal value As Microsoft.Win32.RegistryHive)
            _RegistryHive = value
        End Set
    End Property

    Public Property RegistryValueKind() As Microsoft.Win32.RegistryValueKind
        Get
        End Get
        Set(value As Microsoft.Win32.RegistryValueKind)

        End Set
    End Property
    ''' <summary>
    ''' Gets a Registry key stored as a MultiSZ value type
    ''' </summary>
    ''' <param name="RegistryKey">The Registry key name to value, read from the path stored in RegistryPath.</param>
    ''' <returns>Registry Value of MultiSZ type</returns>
    Public Function GetRegistryKeyMultiSZ(ByVal RegistryKey As String) As String()
        ' The stored value must be a multi-string to convert to String() on return. A missing
        ' value returns Nothing.
        Return GetRegistryValue(RegistryHive, RegistryPath, RegistryKey)
    End Function

    ''' <summary>
    ''' Gets a Registry key stored as a MultiSZ value type
    ''' </summary>
    ''' <param name="RegistryKeyPath">The Registry key path formatted like Software\Company\Maintenance Tasks\Heartbeat.</param>
    ''' <param name="RegistryKey">The Registry key name to value. This is the Name value in the pair, like ProcessFromTime</param>
    ''' <returns>Registry Value of MultiSZ type</returns>
    Public Function GetRegistryKeyMultiSZ(ByVal RegistryKeyPath As String, ByVal RegistryKey As String) As String()
        Return GetRegistryValue(RegistryHive, RegistryKeyPath, RegistryKey)
    End Function

    ''' <summary>
    ''' Gets a Registry key stored as a MultiSZ value type
    ''' </summary>
    ''' <param name="RegistryKeyPath">The Registry key path formatted like Software\Company\Maintenance Tasks\Heartbeat.</param>
    ''' <param name="RegistryKey">The Registry key name to value. This is the Name value in the pair, like ProcessFromTime</param>
    Public Function GetRegistryKeyMultiSZ(ByVal Hive As RegistryHive, ByVal RegistryKeyPath As String, ByVal RegistryKey As String) As String()
        Return GetRegistryValue(Hive, RegistryKeyPath, RegistryKey)
    End Function

    ''' <summary>
    ''' Retrieves a string value from the registry based on the full path in RegistryPath.
    ''' </summary>
    ''' <param name="RegistryKey">The name of the global name/value pair you are searching for.</param>
    ''' <returns>Registry value, formatted as a string</returns>
    Public Function GetRegistryValue(ByVal RegistryKey As String) As String
        ' The Object is converted to String on return, so a DWORD of 5 comes back as "5".
        Return GetRegistryValue(RegistryHive, RegistryPath, RegistryKey)
    End Function

    ''' <summary>
    ''' Retrieves a string value from the registry based on the full path of the value in RegistryKeyPath.
    ''' </summary>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to retrieve. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are searching for. 
    ''' For example, Software\Company would retrieve values stored directly in the Company key</param>
    ''' <param name="RegistryKey">The  name to search for the value you want to retrieve.</param>
    ''' <returns>Registry value, formatted as a string</returns>
    Public Function GetRegistryValue(ByVal RegistryKeyPath As String, ByVal RegistryKey As String) As String
        Return GetRegistryValue(RegistryHive, RegistryKeyPath, RegistryKey)
    End Function

    ''' <summary>
    ''' Retrieves a value from the registry based on the given hive and path.
    ''' </summary>
    ''' <param name="Hive">The top level hive in the registry such as HKLM, HKCU</param>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to retrieve. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are searching for. 
    ''' For example, Software\Company would retrieve values stored directly in the Company key</param>
    ''' <param name="RegistryKey">The Registry Key to retrieve the value of.</param>
    ''' <returns>Registry Value as an Object</returns>
    Public Function GetRegistryValue(ByVal Hive As RegistryHive, ByVal RegistryKeyPath As String, ByVal RegistryKey As String) As Object
        Dim reg As Microsoft.Win32.RegistryKey

        reg = GetHive(Hive)

        Try
            ' OpenSubKey returns Nothing for a missing path. GetValue then throws, so a missing
            ' path surfaces as an exception, not as Nothing. The variable is reassigned here, so
            ' the Finally block closes the subkey.
            reg = reg.OpenSubKey(NormalizeRegKey(RegistryKeyPath), False)
            ' This stores the path un-normalized into the same field RegistryPath reads. Later
            ' calls that default to RegistryPath use this path.
            _RegistryKeyPath = RegistryKeyPath
            Dim value As Object = reg.GetValue(RegistryKey)
            ' The first matching case wins. A multi-string is returned as String(); binary data
            ' stays a Byte() under Case Else.
            Select Case True
                Case TypeOf value Is String()
                    Return CType(reg.GetValue(RegistryKey), String())
                Case TypeOf value Is String
                    Return reg.GetValue(RegistryKey).ToString()
                Case Else
                    Return reg.GetValue(RegistryKey)
            End Select
        Catch ex As Exception
            Throw ex
        Finally
            Try
                ' When the path did not open, reg is Nothing here and the error from Close is
                ' swallowed.
                reg.Close()
                reg = Nothing
            Catch ex1 As Exception
                reg = Nothing
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Translates / to \
    ''' Strips the leading \ if present
    ''' </summary>
    ''' <param name="InputRegistryPath">String to Normalize</param>
    ''' <returns>Normalized string</returns>
    Private Function NormalizeRegKey(ByVal InputRegistryPath As String) As String
        InputRegistryPath = InputRegistryPath.Replace("/", "\")

        ' Only one leading separator is removed: "\\Software" becomes "\Software". An empty string
        ' throws on Substring.
        If InputRegistryPath.Substring(0, 1) = "\" Then
            Return InputRegistryPath.Substring(1)
        Else
            Return InputRegistryPath
        End If
    End Function
    ''' <summary>
    ''' Opens the given registry path read-only in the hive stored in RegistryHive.
    ''' </summary>
    ''' <returns>Registry path</returns>
    Public Function GetRegistryPath(ByVal RegistryPath As String) As Microsoft.Win32.RegistryKey
        ' Opens read-only. The caller owns the returned key and must close it.
        Return GetRegistryPath(_RegistryHive, RegistryPath, False)
    End Function

    ''' <summary>
    ''' Opens the given registry path in the hive stored in RegistryHive.
    ''' </summary>
    ''' <returns>Registry path</returns>
    Public Function GetRegistryPath(ByVal RegistryPath As String, ByVal BlnReadWrite As Boolean) As Microsoft.Win32.RegistryKey
        Return GetRegistryPath(_RegistryHive, RegistryPath, BlnReadWrite)
    End Function

    ''' <summary>
    ''' Retrieves the registry key stored at RegistryKeyPath.
    ''' </summary>
    ''' <param name="Hive">Registry Hive</param>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to retrieve. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are searching for. 
    ''' For example, Software\Company would retrieve values stored directly in the Company key</param>
    ''' <returns>Registry path stored in a RegistryKey object</returns>
    Public Function GetRegistryPath(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String, ByVal ReadWrite As Boolean) As Microsoft.Win32.RegistryKey
        Dim regHive As Microsoft.Win32.RegistryKey

        regHive = GetHive(Hive)
        Try
            ' A missing path returns Nothing without an exception, so _LastException is set only
            ' for real errors. The caller must close a returned key.
            Return regHive.OpenSubKey(NormalizeRegKey(RegistryKeyPath), ReadWrite)
        Catch ex As Exception
            _LastException = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the given registry path in the hive stored in RegistryHive.
    ''' </summary>
    ''' <returns>Registry path</returns>
    Public Function BuildRegistryPath(ByVal RegistryPath As String) As Microsoft.Win32.RegistryKey

        Return BuildRegistryPath(RegistryHive, RegistryPath)
    End Function


    ''' <summary>
    ''' Builds the registry path stored in RegistryKeyPath, creating each missing key along the way.
    ''' </summary>
    ''' <param name="Hive">Registry Hive</param>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to build. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are searching for. 
    ''' For example, Software\Company would build the Company key</param>
    ''' <returns>Registry path stored in a RegistryKey object</returns>
    Public Function BuildRegistryPath(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String) As Microsoft.Win32.RegistryKey
        ' Walks the path one segment at a time, opening each key or creating it when it is
        ' missing.
        Dim regHive As Microsoft.Win32.RegistryKey
        Dim reg As Microsoft.Win32.RegistryKey

        regHive = GetHive(Hive)
        RegistryKeyPath = NormalizeRegKey(RegistryKeyPath)
        ' "Software\Company\Tasks" is visited as "Software", then "Software\Company", then
        ' "Software\Company\Tasks", each opened from the hive root.
        Dim aryRegPath() As String = RegistryKeyPath.Split("\"c)
        Dim str As String = ""
        Dim regSub As Microsoft.Win32.RegistryKey
        regSub = regHive
        For Each field As String In aryRegPath
            ' True for any non-blank text, so only the first segment starts str without a
            ' separator.
            If str.Trim > String.Empty Then
                str = str & "\" & field
            Else
                str = field
            End If
            reg = Nothing
            Try
                ' Write access is tried first. On SecurityException the key is reopened read-only,
                ' so an existing key without write rights still counts as present and is not
                ' recreated.
                reg = regHive.OpenSubKey(str, True)
            Catch ex As Security.SecurityException
                Try
                    reg = regHive.OpenSubKey(str, False)
                Catch ex1 As Exception
                    _LastException = ex
                    If swGenerateExceptionOnSetError Then Throw ex
                End Try
            Catch ex As Exception
                _LastException = ex
                If swGenerateExceptionOnSetError Then Throw ex
            End Try
            ' Only a segment that could not be opened is created. A failed create returns Nothing
            ' unless swGenerateExceptionOnSetError rethrows.
            If reg Is Nothing Then
                Try
                    reg = regSub.CreateSubKey(field)
                Catch ex As Exception
                    _LastException = ex
                    Try
                        regSub.Close()
                        regSub = Nothing
                        regHive.Close()
                        regHive = Nothing
                    Catch ex1 As Exception
                    End Try
                    If swGenerateExceptionOnSetError Then Throw ex
                    Return Nothing
                End Try
            End If
            If reg IsNot Nothing Then
                ' The previous handle is closed before it is replaced, so at most one opened
                ' subkey is held while walking.
                If Not regSub Is Nothing Then
                    Try
                        regSub.Close()
                    Catch ex As Exception
                    Finally
                        regSub = Nothing
                    End Try
                    regSub = reg
                End If
            End If
        Next
        ' The caller owns this key. It may be read-only when only read access was granted.
        Return regSub
    End Function

    ''' <summary>
    ''' Sets a particular registry key value in the global RegistryPath
    ''' </summary>
    ''' <param name="RegistryKey">The Registry key name to set, like ProcessMode</param>
    ''' <param name="RegistryValue">The value to store in the registry. The value kind is taken from the existing value, 
    ''' or MultiString for arrays and DWord for numbers.</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryKeyMultiSZ(ByVal RegistryKey As String, ByVal RegistryValue As Object) As Boolean
        ' Unknown lets SetRegistryValue infer the kind from the existing value or from
        ' RegistryValue.
        Return SetRegistryValue(RegistryHive, RegistryPath, RegistryKey, RegistryValue, RegistryValueKind.Unknown)
    End Function

    ''' <summary>
    ''' Sets a particular registry key value, but allows the path and key to be passed separately.
    ''' </summary>
    ''' <param name="RegistryKeyPath">This is the registry key path, excluding the hive. For instance Software\Company\Maintenance Tasks\Heartbeat
    ''' would be RegistryKeyPath, and the RegistryKey &lt; Value&gt; pair would be ProcessMode = Timed</param>
    ''' <param name="RegistryKey">This is the Registry key to be set, specifically the registry key name. In the above example, this is ProcessMode</param>
    ''' <param name="RegistryValue">The value to store in the registry. In the above example, the registry value would be Timed</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryKeyMultiSZ(ByVal RegistryKeyPath As String, ByVal RegistryKey As String, ByVal RegistryValue As Object) As Boolean
        Return SetRegistryValue(RegistryHive, RegistryKeyPath, RegistryKey, RegistryValue, RegistryValueKind.Unknown)
    End Function

    ''' <summary>
    ''' Sets a particular registry key value, but allows the path, key, and value to be passed separately.
    ''' </summary>
    ''' <param name="RegistryValue">The value to store in the registry</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryKeyMultiSZ(ByVal Hive As RegistryHive, ByVal RegistryKeyPath As String, ByVal RegistryKey As String, ByVal registryvalue As Object) As Boolean
        Return SetRegistryValue(Hive, RegistryKeyPath, RegistryKey, registryvalue, RegistryValueKind.Unknown)
    End Function

    ''' <summary>
    ''' Sets a particular registry key value in the global RegistryPath
    ''' </summary>
    ''' <param name="RegistryKey">The Registry key name to set, like ProcessMode</param>
    ''' <param name="RegistryValue">The value to store in the registry.</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryValue(ByVal RegistryKey As String, ByVal RegistryValue As String, Optional ByVal RegistryValueKind As RegistryValueKind = RegistryValueKind.String) As Boolean
        ' The kind defaults to String unless one is passed.
        Return SetRegistryValue(RegistryHive, RegistryPath, RegistryKey, RegistryValue, RegistryValueKind)
    End Function

    ''' <summary>
    ''' Sets a particular registry key value but allows the path and key to be passed separately.
    ''' </summary>
    ''' <param name="RegistryPath">This is the registry path, excluding the hive. For instance Software\Company\Maintenance Tasks\Heartbeat
    ''' would be RegistryPath, and the RegistryKey &lt; Value&gt; pair would be ProcessMode = Timed</param>
    ''' <param name="RegistryKey">This is the Registry key to be set, specifically the registry key name. In the above example, this is ProcessMode</param>
    ''' <param name="RegistryValue">The value to store in the registry.</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryValue(ByVal RegistryPath As String, ByVal RegistryKey As String, ByVal RegistryValue As String, Optional ByVal RegistryValueKind As RegistryValueKind = RegistryValueKind.String) As Boolean
        Return SetRegistryValue(RegistryHive, RegistryPath, RegistryKey, RegistryValue, RegistryValueKind)
    End Function

    ''' <summary>
    ''' Sets a registry key on a SINGLE machine/registry hive combination.
    ''' </summary>
    ''' <param name="Hive">Registry Hive</param>
    ''' <param name="RegistryKeyPath">This is the registry path, excluding the hive. For instance Software\Company\Maintenance Tasks\Heartbeat
    ''' would be RegistryKeyPath, and the RegistryKey &lt; Value&gt; pair would be ProcessMode = Timed</param>
    ''' <param name="RegistryKey">The Registry key name. In the above example, this is ProcessMode</param>
    ''' <param name="RegistryValueType">The type of registry value. When Unknown, the kind of the existing value is used, 
    ''' or MultiString for arrays and DWord for numbers.</param>
    ''' <param name="RegistryValue">The value to store in the registry.</param>
    ''' <returns>Boolean result. True if successful, False if it fails.</returns>
    Public Function SetRegistryValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String, ByVal RegistryKey As String, ByVal RegistryValue As Object, Optional ByVal RegistryValueType As Microsoft.Win32.RegistryValueKind = RegistryValueKind.Unknown) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim regHive As Microsoft.Win32.RegistryKey
        regHive = GetHive(Hive)

        Try
            ' The path is used as given, without NormalizeRegKey, so pass it in Software\Company
            ' form. A missing key yields Nothing, not an exception; the later SetValue then fails,
            ' and the call returns False or rethrows.
            regKey = regHive.OpenSubKey(RegistryKeyPath, True)
        Catch ex As Exception
            _LastException = ex
            Try
                regHive.Close()
                regHive = Nothing
            Catch ex1 As Exception
            End Try
            If swGenerateExceptionOnSetError Then Throw ex
            Return False
        End Try

        ' The kind is resolved in this order: the kind passed in, then the kind of the existing
        ' value, then MultiString for an array, then DWord for a number. Otherwise Unknown goes to
        ' SetValue, which chooses from the .NET type.
        If RegistryValueType = Microsoft.Win32.RegistryValueKind.Unknown Then
            Try
                ' GetValueKind throws when the value does not exist yet. That error is ignored so
                ' the kind stays Unknown.
                RegistryValueType = regKey.GetValueKind(RegistryKey)
            Catch
            End Try
            If RegistryValueType = Microsoft.Win32.RegistryValueKind.Unknown Then
                If TypeOf RegistryValue Is Array Then
                    RegistryValueType = Microsoft.Win32.RegistryValueKind.MultiString
                End If
            End If
        End If

        ' IsNumeric also accepts numeric text, so a string such as "42" is stored as a DWORD, not
        ' as text.
        If RegistryValueType = Microsoft.Win32.RegistryValueKind.Unknown And IsNumeric(RegistryValue) Then RegistryValueType = RegistryValueKind.DWord

        Try
            If RegistryValueType = Microsoft.Win32.RegistryValueKind.Unknown Then
                regKey.SetValue(RegistryKey, RegistryValue)
            Else
                regKey.SetValue(RegistryKey, RegistryValue, RegistryValueType)
            End If
        Catch ex As Exception
            _LastException = ex
            Try
                regKey.Close()
                regKey = Nothing
            Catch ex1 As Exception
            End Try
            If swGenerateExceptionOnSetError Then Throw ex
            Return False
        End Try

        ' The key is closed on success; the caller never receives a handle.
        regKey.Close()
        regKey = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Returns a RegistryKey object for the given hive object.
    ''' </summary>
    ''' <param name="Hive">Top level registry object</param>
    ''' <returns>Registry hive</returns>
    Public Function GetHive(ByVal Hive As Microsoft.Win32.RegistryHive) As Microsoft.Win32.RegistryKey

        ' Returns the shared predefined key. Any value not listed returns Nothing, and callers
        ' then fail on their first use of the key.
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                Hive = Microsoft.Win32.RegistryHive.ClassesRoot
                Return Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                Hive = Microsoft.Win32.RegistryHive.CurrentConfig
                Return Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.DynData
                Hive = Microsoft.Win32.RegistryHive.DynData
                Return Microsoft.Win32.Registry.DynData
            Case Microsoft.Win32.RegistryHive.LocalMachine
                Hive = Microsoft.Win32.RegistryHive.LocalMachine
                Return Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.PerformanceData
                Hive = Microsoft.Win32.RegistryHive.PerformanceData
                Return Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.Users
                Hive = Microsoft.Win32.RegistryHive.Users
                Return Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.CurrentUser
                Hive = Microsoft.Win32.RegistryHive.CurrentUser
                Return Microsoft.Win32.Registry.CurrentUser
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Deletes an entire tree of keys, and all subkeys recursively below it.
    ''' </summary>
    Public Function DeleteKey(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String) As Boolean
        Dim reg As Microsoft.Win32.RegistryKey
        reg = GetHive(Hive)

        Try
            ' Removes the key and everything below it. The path is not normalized, and a missing
            ' key raises an error that is recorded in GetLastException.
            reg.DeleteSubKeyTree(RegistryKeyPath)
        Catch ex As Exception
            _LastException = ex
            Try
                reg.Close()
                reg = Nothing
            Catch ex1 As Exception
            End Try
            If swGenerateExceptionOnSetError Then Throw ex
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes the given value from the registry key at RegistryKeyPath.
    ''' </summary>
    Public Function DeleteValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String, ByVal RegistryKeyValue As String) As Boolean
        Dim reg As Microsoft.Win32.RegistryKey
        reg = GetHive(Hive)

        Try
            ' A missing path yields Nothing here. The DeleteValue below then fails, and that error
            ' is recorded.
            reg = reg.OpenSubKey(RegistryKeyPath, True)
        Catch ex As Exception
            _LastException = ex
            Try
                reg.Close()
                reg = Nothing
            Catch ex1 As Exception
            End Try
            If swGenerateExceptionOnSetError Then Throw ex
            Return False
        End Try

        Try
            ' A value that does not exist raises an error, which is recorded like any other
            ' failure.
            reg.DeleteValue(RegistryKeyValue)
            reg.Close()
        Catch ex As Exception
            _LastException = ex
            Try
                reg.Close()
                reg = Nothing
            Catch ex1 As Exception
            End Try
            If swGenerateExceptionOnSetError Then Throw ex
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Gets a hashtable of name/value pairs of all of the keys in the given registry path.
    ''' </summary>
    ''' <param name="Hive">Registry Hive</param>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to retrieve. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are searching for. 
    ''' For example, Software\Company would retrieve values stored directly in the Company key</param>
    ''' <returns>Hashtable of name/value pairs</returns>
    Public Function GetRegistryFolderValues(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String) As Hashtable
        Dim regHive As Microsoft.Win32.RegistryKey = GetHive(Hive)
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim hash As New Hashtable
        Dim values() As String
        Try
            ' The key is opened writable even though it is only read, so the caller needs write
            ' access. Without it the call returns Nothing, with the error in GetLastException.
            reg = regHive.OpenSubKey(NormalizeRegKey(RegistryKeyPath), True)
        Catch ex As Exception
            _LastException = ex
            Return Nothing
        End Try

        If reg Is Nothing Then
            Return Nothing
        Else
            ' The unnamed default value, when set, appears under the key "". Each value keeps the
            ' type GetValue gives it, such as String, String() or Integer.
            values = reg.GetValueNames()
            For Each str As String In values
                hash.Add(str, reg.GetValue(str))
            Next
            Return hash
        End If
    End Function

    ''' <summary>
    ''' Sets a variable's value to the value in a given hashtable, if the key exists in the hashtable. This is used
    ''' to collapse code from 4 or more lines to one.
    ''' </summary>
    Public Sub GetRegistryFolderValueWhenExists(ByRef Variable As Object, ByVal ValueHashtable As Hashtable, ByVal KeyName As String)
        ' When KeyName is absent, Variable is left unchanged, so a default set beforehand
        ' survives. Hashtable keys are case-sensitive.
        If ValueHashtable.ContainsKey(KeyName) Then
            Variable = ValueHashtable(KeyName)
        End If
    End Sub

    ''' <summary>
    ''' Modifies a single registry entry from a folder, using a passed hashtable of values. This is so
    ''' functions handling multiple values can use the hash directly, and only one function handles both 
    ''' updating the registry and the hashtable.
    ''' </summary>
    Public Sub SetRegistryFolderValue(ByRef Variable As Object, ByVal ValueHashTable As Hashtable, ByVal Keyname As String)
        ' Only the hashtable changes here. The registry is written later by
        ' SetRegistryFolderValues.
        If ValueHashTable.ContainsKey(Keyname) Then
            ValueHashTable(Keyname) = Variable
        Else
            ValueHashTable.Add(Keyname, Variable)
        End If
    End Sub

    ''' <summary>
    ''' Sets a list of values contained in a registry Folder and multiples values stored as name/value pairs in a hashtable.
    ''' </summary>
    ''' <param name="Hive">Registry Hive</param>
    ''' <param name="RegistryKeyPath">Name of the path to the top level of the registry key you want to set. 
    ''' This means the full path up to, and including, the parent of the name/value pair you are setting. 
    ''' For example, Software\Company would set values stored directly in the Company registry Key</param>
    ''' <param name="Configuration">Hashtable of values formatted for the registry.</param>
    ''' <param name="BuildPath">Boolean indicating if this function should build the registry path.</param>
    ''' <returns>Boolean on success or failure</returns>
    Public Function SetRegistryFolderValues(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal RegistryKeyPath As String, ByVal Configuration As Hashtable, ByVal BuildPath As Boolean) As Boolean
        ' The path is built first so the open below can find it. The key returned by the build is
        ' not used.
        If BuildPath Then BuildRegistryPath(Hive, RegistryKeyPath)

        Dim regHive As Microsoft.Win32.RegistryKey = GetHive(Hive)
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Try
            reg = regHive.OpenSubKey(NormalizeRegKey(RegistryKeyPath), True)
        Catch ex As Exception
            _LastException = ex
            Return False
        End Try

        If reg Is Nothing Then
            Return False
        Else
            ' Hashtable order is unspecified, so when a write fails, which values were already
            ' written cannot be predicted.
            For Each Key As String In Configuration.Keys
                Try
                    ' No kind is passed, so SetValue chooses from the type: String as String,
                    ' Integer as DWord, String() as MultiString. The first failure returns False,
                    ' and values written before it stay written.
                    reg.SetValue(Key, Configuration.Item(Key))
                Catch ex As Exception
                    _LastException = ex
                    Return False
                End Try
            Next
            Return True
        End If
    End Function

End Class

End Namespace

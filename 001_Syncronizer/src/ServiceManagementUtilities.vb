' Manages Windows services on the local machine. The outer class drives existing services through
' ServiceController: it starts or stops them, polls until the target status is reached, and reads
' status only after checking the service's registry key. The nested NTServiceInstaller installs
' and uninstalls services in two ways: through the .NET ServiceInstaller and
' ServiceProcessInstaller pair, or directly through advapi32 Service Control Manager calls. A
' failed start is recorded in LastException and reported as False, while stop and install failures
' are thrown to the caller. The Win32 paths open a manager handle, then a service handle, and
' close every handle they opened before returning.
Imports System.ComponentModel
Imports System.Threading
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Syncronizer.Windows

Imports System.IO
Imports System.Reflection

''' <summary>
''' Start, stop and status calls are instance methods that keep no state between calls, except the
''' exception recorded by NTServiceStart.
''' </summary>
Public Class ServiceManagementUtilities

#Region "WIN32_API"

    ''' <summary>
    ''' Service Control Manager entry points used by NTInstallServiceWIN32 and NTUnInstallService32;
    ''' handles they return are released with CloseServiceHandle.
    ''' </summary>
    <DllImport("advapi32.dll")> _
    Private Shared Function OpenSCManager(ByVal lpMachineName As String, ByVal lpSCDB As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("Advapi32.dll")> _
    Private Shared Function CreateService(ByVal SC_HANDLE As IntPtr, ByVal lpSvcName As String, ByVal lpDisplayName As String, _
    ByVal dwDesiredAccess As Integer, ByVal dwServiceType As Integer, ByVal dwStartType As Integer, _
    ByVal dwErrorControl As Integer, ByVal lpPathName As String, ByVal lpLoadOrderGroup As String, _
    ByVal lpdwTagId As Integer, ByVal lpDependencies As String, ByVal lpServiceStartName As String, ByVal lpPassword As String) As IntPtr
    End Function

    <DllImport("advapi32.dll")> _
    Private Shared Sub CloseServiceHandle(ByVal SCHANDLE As IntPtr)
    End Sub

    <DllImport("advapi32.dll")> _
    Private Shared Function StartService(ByVal SVHANDLE As IntPtr, ByVal dwNumServiceArgs As Integer, ByVal lpServiceArgVectors As String) As Integer
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)> _
    Private Shared Function OpenService(ByVal SCHANDLE As IntPtr, ByVal lpSvcName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll")> _
    Private Shared Function DeleteService(ByVal SVHANDLE As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll")> _
    Private Shared Function GetLastError() As Integer
    End Function

    <DllImport("Kernel32")> _
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' Set only by NTServiceStart, for the start failure it reports as False; the other methods
    ''' here leave it unchanged.
    ''' </summary>
    Private _LastException As Exception
    Public ReadOnly Property LastException() As Exception
        Get
            Return _LastException
        End Get
    End Property
    ''' <summary>
    ''' Throws execption fo the to Last Exception Property is not used 
    ''' </summary>
    Private _swGenerateExceptionOnError As Boolean = False

    Private _ServiceInstallerHashtable As New Hashtable()

    ''' <summary>
    ''' Starts windows NT Service
    ''' </summary>
    ''' <param name="ServiceName"></param>
    Public Function NTServiceStart(ByVal ServiceName As String) As Boolean
        Dim service As New ServiceController()

        Try
            ' Creating the controller does not touch the service; reading Status is what fails for
            ' an unknown name, and that failure is rethrown as an ApplicationException instead of
            ' returning False.
            service = New ServiceController(ServiceName)

            ' An already running service counts as success without calling Start.
            If service.Status = ServiceControllerStatus.Running Then
                Return True
            End If

        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException("Unable to Start Service " & ServiceName & " Error  " & ex.Message)
        End Try

        Try
            service.Start()
            ' Poll budget: each pass refreshes once and sleeps 2 s after the check, so the 30th
            ' failed refresh throws after 29 sleeps, about 58 s of waiting.
            Dim i As Integer = 30

            ' Status is cached by ServiceController, so the Refresh inside the loop is what lets
            ' this condition see the service change state.
            While Not service.Status = ServiceControllerStatus.Running
                service.Refresh()
                i = i - 1
                If i <= 0 Then
                    Throw New Exception("NT service failed to Start")
                End If
                System.Threading.Thread.Sleep(2000)
            End While
            Return True
        Catch ex As Exception
            ' A timeout or a Start failure ends here as False, with the cause kept in
            ' LastException.
            _LastException = ex
            Return False
        Finally
            service = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stops windows NT Service
    ''' </summary>
    ''' <param name="ServiceName"></param>
    Public Function NTServiceStop(ByVal ServiceName As String) As Boolean
        Dim service As New ServiceController()

        Try
            ' As in NTServiceStart, a missing service surfaces when Status is read and is rethrown
            ' as an ApplicationException.
            service = New ServiceController(ServiceName)
            If service.Status = ServiceControllerStatus.Stopped Then
                Return True
            End If

        Catch ex As Exception

            Throw New ApplicationException("Unable to Stop Service " & ServiceName & " Error  " & ex.Message)
        End Try

        Try
            service.Stop()
            ' Ten refreshes with a 5 s sleep between them give about 45 s before the "failed to
            ' stop" exception.
            Dim i As Integer = 10

            While Not service.Status = ServiceControllerStatus.Stopped
                service.Refresh()
                i = i - 1
                If i <= 0 Then
                    Throw New Exception("NT service failed to stop")
                End If
                System.Threading.Thread.Sleep(5000)
            End While

            Return True
        Catch ex As Exception

            ' Unlike NTServiceStart, a stop failure or timeout is thrown to the caller rather than
            ' returned as False.
            Throw New ApplicationException("Unable to stop Service Error - " & ex.Message)
        Finally
            service = Nothing
        End Try

    End Function


    Public Function NTServiceStatus(ByVal servicename As String) As ServiceControllerStatus
        Dim controler As New ServiceController()
        Try
            Dim wrg As New WindowsRegistry()
            wrg.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine
            ' The service's registry key is checked first, so a name with no ImagePath value is
            ' treated as not installed before any ServiceController is built.
            wrg.RegistryPath = "System\CurrentControlSet\Services\" & servicename

            Try
                If wrg.GetRegistryValue("ImagePath") Is Nothing Then
                    ' Nothing in a function returning an enum yields its zero value, which is none
                    ' of the named ServiceControllerStatus members; callers see that zero for a
                    ' missing service or a registry read that throws.
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                wrg = Nothing
            End Try

            controler = New ServiceController(servicename)

            Return controler.Status
        Catch ex As Exception
            ' Any other exception also leaves the function without a Return, so it too yields the
            ' zero value.
            If ex.Message.ToUpper.Contains("NOTFOUND") Then
                Return Nothing
            End If

        Finally
            controler = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Installs and Uninstalls the
    ''' </summary>
    Public Class NTServiceInstaller
        Inherits System.Configuration.Install.Installer

        ''' <summary>
        ''' Builds a ServiceInstaller and ServiceProcessInstaller pair from the arguments and
        ''' installs the service pointed to by ExeFilepath; returns True on success or if the
        ''' service already exists, otherwise throws.
        ''' </summary>
        Public Function NTServiceInstall(ByVal Servicename As String, ByVal DisplayName As String, ByVal Description As String, ByVal ExeFilepath As String, ByVal StartType As ServiceStartMode, _
                                         ByVal NTAccountType As ServiceAccount, ByVal NTAccount As String, ByVal NTPassword As String, ByVal ServiceDependency() As String, _
                                         ByVal InstallLogFile As String) As Boolean
            Dim ServiceInstall As New ServiceInstaller()
            Dim ServiceProcessInstall As New ServiceProcessInstaller()

            ' Username and password are applied only for ServiceAccount.User; built-in accounts
            ' get empty credentials.
            If NTAccountType = ServiceAccount.User Then
                ServiceProcessInstall.Account = ServiceAccount.User
                ServiceProcessInstall.Username = NTAccount
                ServiceProcessInstall.Password = NTPassword
            Else
                ServiceProcessInstall.Account = NTAccountType
                ServiceProcessInstall.Username = ""
                ServiceProcessInstall.Password = ""
            End If

            ServiceInstall.ServiceName = Servicename
            ServiceInstall.Description = Description
            ServiceInstall.DisplayName = DisplayName
            ServiceInstall.ServicesDependedOn = ServiceDependency
            ServiceInstall.StartType = StartType

            ' Only a non-null, blank log path is replaced; Nothing is passed on unchanged.
            ' Example: Servicename "Sync" gives Sync_ServiceInstall.Log in the executing
            ' assembly's folder.
            If Not InstallLogFile Is Nothing AndAlso InstallLogFile.Trim = "" Then
                InstallLogFile = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & Servicename & "_ServiceInstall.Log"
            End If

            ' The assemblypath context parameter tells ServiceInstaller which executable the
            ' service runs.
            ServiceInstall.Context = New InstallContext(InstallLogFile, New String() {"assemblypath=" & ExeFilepath})
            ' Adding both installers to this Installer's collection makes them siblings, which is
            ' how ServiceInstall.Install picks up the account settings held in
            ' ServiceProcessInstall.
            Installers.Add(ServiceInstall)
            Installers.Add(ServiceProcessInstall)

            Try
                Dim savedstates As New Hashtable()
                ' Install and Commit share the same saved-state table, and Commit runs only if
                ' Install did not throw.
                ServiceInstall.Install(savedstates)
                ServiceInstall.Commit(savedstates)
            Catch ex As Exception
                ' An exception whose message contains "SPECIFIED SERVICE ALREADY", in any case, is
                ' swallowed, so installing over an existing service still returns True.
                If Not ex.Message.ToUpper.Contains("SPECIFIED SERVICE ALREADY") Then
                    NTServiceInstall = False
                    Throw ex
                End If

            Finally
                NTServiceInstall = False
                ServiceProcessInstall = Nothing
            End Try
            ' The value assigned in Finally is overridden here, so any call that does not throw
            ' returns True.
            Return True
        End Function

        ''' <summary>
        ''' Removes a service by name through ServiceInstaller.Uninstall; returns True on success,
        ''' and any failure other than "service does not exist" is thrown.
        ''' </summary>
        Public Function NTServiceUninstall(ByVal Servicename As String, ByVal InstallLogFile As String) As Boolean
            Dim ServiceInstall As New ServiceInstaller()
            Dim ServiceProcessInstall As New ServiceProcessInstaller()
            ServiceInstall.ServiceName = Servicename

            If (Not InstallLogFile Is Nothing) AndAlso (InstallLogFile.Trim() = "") Then
                ' The default log name here ends in "_ServiceInstall_Log", with no extension,
                ' unlike the ".Log" file NTServiceInstall uses.
                InstallLogFile = System.IO.Path.GetDirectoryName _
                         (System.Reflection.Assembly.GetExecutingAssembly().Location) _
                         & "\" & Servicename & "_ServiceInstall_Log"
            End If

            ' Uninstall locates the service by the ServiceName set above; the context supplies the
            ' log file and the assemblypath argument.
            ServiceInstall.Context = New InstallContext(InstallLogFile, New String() {"assemblypath=c:\windows\notepad.exe"})
            Installers.Add(ServiceInstall)

            Try
                Dim savedstates As New Hashtable()
                ServiceInstall.Uninstall(savedstates)
            Catch ex As Exception
                ' Only a service the manager does not know falls back to deleting a leftover
                ' registry key, and counts as success; any other failure reaches the caller.
                If Not ex.Message.ToUpper.Contains("SPECIFIED SERVICE DOES NOT EXIST") Then Throw ex
                Dim reg As New WindowsRegistry()
                reg.DeleteKey(Microsoft.Win32.RegistryHive.LocalMachine, _
                              "SYSTEM\CurrentControlSet\Services\" & Servicename)
                Return True
            End Try
            Return True
        End Function

        ''Calling Win32 API 
        ''NT service installation
        ' svcName:      this is typical name such as "MyXercesService"
        '
        ' svcPath:  the path to *.exe (which in turn calls ServiceBase.Run(ServiceBase)
        '   
        ' svcDispName: this is what you usually see in the Services display in the
        '   Control Panel; i recomend i be something meanful such as "Xerces Generator"
        '
        ' Works only on Win2k or WinXP - fine since NT service only runs on Win2k and
        '   we cannot run anything on Win9x or WinME anyway.
        ' For the following: you don't need dependencies, startup account and password:
        ' Note : Option this version runs only in Admin mode on VISTA 
        Public Shared Function NTInstallServiceWIN32(ByVal svcPath As String, _
                                                     ByVal svcName As String, _
                                                     ByVal svcDispName As String, _
                                                     ByVal autoStart As Boolean, _
                                                     ByVal startNow As Boolean) As Boolean
            ' Local constants carry the Win32 access, type and start values passed to
            ' OpenSCManager and CreateService.
            Dim SC_MANAGER_CREATE_SERVICE As Integer = &H2

            Dim SERVICE_WIN32_OWN_PROCESS As Integer = &H10

            Dim SERVICE_AUTO_START As Integer = &H2
            Dim SERVICE_DEMAND_START As Integer = &H3
            Dim SERVICE_ERROR_NORMAL As Integer = &H1

            Dim STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
            Dim SERVICE_QUERY_CONFIG As Integer = &H1
            Dim SERVICE_CHANGE_CONFIG As Integer = &H2
            Dim SERVICE_QUERY_STATUS As Integer = &H4
            Dim SERVICE_ENUMERATE_DEPENDENTS As Integer = &H8
            Dim SERVICE_START As Integer = &H10
            Dim SERVICE_STOP As Integer = &H20
            Dim SERVICE_PAUSE_CONTINUE As Integer = &H40
            Dim SERVICE_INTERROGATE As Integer = &H80
            Dim SERVICE_USER_DEFINED_CONTROL As Integer = &H100
            ' The OR of these flags is &HF01FF: &HF0000 plus the nine service rights &H1 through
            ' &H100, which sum to &H1FF.
            Dim SERVICE_ALL_ACCESS As Integer = _
              (STANDARD_RIGHTS_REQUIRED Or SERVICE_QUERY_CONFIG Or _
               SERVICE_CHANGE_CONFIG Or SERVICE_QUERY_STATUS Or _
               SERVICE_ENUMERATE_DEPENDENTS Or SERVICE_START Or _
               SERVICE_STOP Or SERVICE_PAUSE_CONTINUE Or _
               SERVICE_INTERROGATE Or SERVICE_USER_DEFINED_CONTROL)
            Dim iStartType As Integer

            'Try service start as SERVICE_AUTO_START; prepare to fail
            'With SERVICE_AUTO_START param in 7th position, service will start automatically
            '   next time system reboots
            Try
                ' autoStart False selects demand start, so the service then runs only when started
                ' explicitly.
                iStartType = SERVICE_AUTO_START
                If Not autoStart Then
                    iStartType = SERVICE_DEMAND_START
                End If

                'open service manager handle
                Dim schSCManager As IntPtr = OpenSCManager( _
                  Nothing, Nothing, SC_MANAGER_CREATE_SERVICE)
                ' OpenSCManager with a Nothing machine name targets the local machine and returns
                ' zero when create access is denied, which ends the call with False.
                If schSCManager <> IntPtr.Zero Then

                    'install the service into SCM by calling CreateService
                    Dim schService As IntPtr = CreateService(schSCManager, _
                      svcName, svcDispName, SERVICE_ALL_ACCESS, _
                      SERVICE_WIN32_OWN_PROCESS, iStartType, _
                      SERVICE_ERROR_NORMAL, svcPath, _
                      Nothing, 0, Nothing, Nothing, Nothing)

                    ' if error, cleanup and return
                    If schService = IntPtr.Zero Then
                        CloseServiceHandle(schSCManager)
                        Return False
                    End If

                    'try to start the service if requested
                    If startNow Then
                        Dim retVal As Integer = StartService( _
                          schService, 0, Nothing)
                        ' StartService returns nonzero on success; both handles are closed on
                        ' either outcome.
                        If retVal = 0 Then
                            CloseServiceHandle(schSCManager)
                            CloseServiceHandle(schService)
                            Return False
                        End If
                        CloseServiceHandle(schSCManager)
                        CloseServiceHandle(schService)
                        Return True
                    End If

                    'clean up
                    CloseServiceHandle(schSCManager)
                    CloseServiceHandle(schService)
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                ' Exceptions from the P/Invoke calls are rethrown unchanged, while Win32 failures
                ' are reported only as False.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' uninstallation of an NT service - just remove service from service control repository
        ''' Note: this version runs only in Admin mode on VISTA 
        ''' 
        ''' </summary>
        ''' <param name="svcName">- service name string e.g. "MyXercesService"</param>
        ''' <returns>boolean conveying success/failure</returns>
        Public Shared Function NTUnInstallService32(ByVal svcName As String) As Boolean
            ' Write access to the manager plus DELETE access on the service is all DeleteService
            ' needs, so the service is opened with nothing more.
            Dim GENERIC_WRITE As Integer = &H40000000
            Dim schSCManager As IntPtr = OpenSCManager(Nothing, Nothing, _
              GENERIC_WRITE)
            If schSCManager <> IntPtr.Zero Then
                Dim DELETE As Integer = &H10000
                Dim schService As IntPtr = OpenService(schSCManager, _
                  svcName, DELETE)
                If schService <> IntPtr.Zero Then
                    ' DeleteService returns nonzero on success; Windows removes the service once
                    ' its handles are closed and it has stopped.
                    Dim retVal As Integer = DeleteService(schService)
                    If retVal <> 0 Then
                        CloseServiceHandle(schSCManager)
                        CloseServiceHandle(schService)
                        Return True
                    Else
                        CloseServiceHandle(schSCManager)
                        CloseServiceHandle(schService)
                        Return False
                    End If
                Else
                    ' An unknown name or denied access makes OpenService return zero; only the
                    ' manager handle was opened, so only it is closed.
                    CloseServiceHandle(schSCManager)
                    Return False
                End If
            Else
                Return False
            End If
        End Function
    End Class
End Class

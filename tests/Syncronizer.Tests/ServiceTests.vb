Imports System.IO
Imports System.Windows.Forms
Imports ExampleService
Imports Syncronizer
Imports Syncronizer.ServicesFramework
Imports Installer = Syncronizer.ServiceManagementUtilities.NTServiceInstaller

' The service framework through the example service (examples/Service), and service control
' through the win32 stand-in (SYNC_SERVICES_DIR, set by .ci/run).
<Collection("Trace")>
Public Class ServiceTests
    Implements IDisposable

    Private ReadOnly _out As TextWriter = Console.Out
    Private ReadOnly _listeners As New List(Of TraceListener)(Trace.Listeners.Cast(Of TraceListener))

    ' Gives back the console and drops the trace listeners the services added.
    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(_out)
        For Each l As TraceListener In Trace.Listeners.Cast(Of TraceListener).ToList()
            If Not _listeners.Contains(l) Then Trace.Listeners.Remove(l) : l.Close()
        Next
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Private Shared Function Run(file As String, args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim text As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return text
    End Function

    Private Shared Function ReadShared(path As String) As String
        If Not File.Exists(path) Then Return ""
        Using r As New StreamReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return r.ReadToEnd()
        End Using
    End Function

    ' Where Initialize puts the log: beside the program that runs, named after it.
    Private Shared Function LogOf(program As String) As String
        Return Path.Combine(Path.GetDirectoryName(program), Path.GetFileNameWithoutExtension(program) & ".Log")
    End Function

    ' The example program, where its build put it (tests run from shadow copies).
    Private Shared ReadOnly Example As String = New Uri(GetType(TickService).Assembly.CodeBase).LocalPath

    ' The example runs in a domain of its own, where it is the entry assembly as when it runs (its
    ' service branch, which outside a service host (mono-service) returns at once). Running it in
    ' the tests' domain makes Mono abort the test host at a later Thread.Abort (the LDAP client's).
    Private Shared ReadOnly ProgramDomain As New Lazy(Of AppDomain)(Function()
                                                                       Dim d As AppDomain = NewDomain("ExampleService")
                                                                       d.ExecuteAssembly(Example, New String() {})
                                                                       Return d
                                                                   End Function)

    ' Runs a test body in the program's domain, then gives back that domain's console and drops
    ' the trace listeners the services added.
    Private Shared Sub InProgram(body As CrossAppDomainDelegate)
        ProgramDomain.Value.DoCallBack(body)
        ProgramDomain.Value.DoCallBack(AddressOf ResetDomain)
    End Sub

    Private Shared Sub ResetDomain()
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        For Each l As TraceListener In Trace.Listeners.Cast(Of TraceListener).Where(Function(x) Not TypeOf x Is DefaultTraceListener).ToList()
            Trace.Listeners.Remove(l) : l.Close()
        Next
    End Sub

    <Fact>
    Public Sub ConsoleProgramShowsWorkAndStopsOnQ()
        InProgram(AddressOf ConsoleProgram)
    End Sub

    Private Shared Sub ConsoleProgram()
        Dim log As String = LogOf(Example)
        AppDomain.CurrentDomain.ExecuteAssembly(Example, New String() {"/console"})
        Dim console As WindowsServiceConsole = Nothing
        Assert.True(WaitFor(Function()
                                console = Application.OpenForms.OfType(Of WindowsServiceConsole)().FirstOrDefault()
                                Return console IsNot Nothing AndAlso console.IsHandleCreated
                            End Function))
        Dim windowText As Func(Of String) = Function() CStr(console.Invoke(Function() console.Controls(0).Text))
        Assert.True(WaitFor(Function() windowText().Contains("tick 3")), windowText())
        Assert.Contains("Copyright", windowText())
        Assert.Contains("tick 2", ReadShared(log))

        ' Q in the log window asks for shutdown: the worker stops and the window closes.
        Run("xdotool", "windowfocus " & CStr(console.Invoke(Function() console.Handle.ToInt64.ToString)))
        Run("xdotool", "key q")
        Assert.True(WaitFor(Function() ReadShared(log).Contains("worker stopped")))
        Assert.True(WaitFor(Function() Not Application.OpenForms.OfType(Of WindowsServiceConsole)().Any()))
    End Sub

    <Fact>
    Public Sub WorkerWaitsBetweenTicksAndRestartRunsItAgain()
        InProgram(AddressOf WorkerAndRestart)
    End Sub

    Private Shared Sub WorkerAndRestart()
        Dim svc As New TickService()
        svc.Start()
        Dim listeners As Integer = Trace.Listeners.Count
        Threading.Thread.Sleep(2500)
        ' A tick a second: the worker waits on Interrupt instead of spinning.
        Assert.InRange(svc.Ticks, 2, 4)
        svc.Shutdown()
        Dim ticks As Integer = svc.Ticks
        Assert.False(svc.Running)

        svc.Restart()
        Assert.True(svc.Running)
        ' Restart's Initialize replaces the console and log listeners, it does not add more.
        Assert.Equal(listeners, Trace.Listeners.Count)
        Assert.True(WaitFor(Function() svc.Ticks >= ticks + 2))
        svc.Shutdown()
        ticks = svc.Ticks
        Threading.Thread.Sleep(1500)
        Assert.Equal(ticks, svc.Ticks)
    End Sub

    ' Calls the protected service entry points, as the service host does.
    Private Class Host
        Inherits ServiceWrapper
        Public Sub New(assemblyPath As String, className As String)
            MyBase.New("TickWrapped", assemblyPath, className)
        End Sub
        Public Sub StartIt()
            OnStart(New String() {})
        End Sub
        Public Sub StopIt()
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub ServiceWrapperStartsAndStopsTheNamedClass()
        InProgram(AddressOf WrappedService)
    End Sub

    Private Shared Sub WrappedService()
        Dim sw As New StringWriter()
        Trace.Listeners.Add(New TextWriterTraceListener(sw))
        Dim host As New Host(Example, "ExampleService.TickService")
        host.StartIt()
        Assert.True(WaitFor(Function() sw.ToString.Contains("tick 2")))
        Assert.Contains("TickWrapped started", sw.ToString)
        host.StopIt()
        Assert.Contains("worker stopped", sw.ToString)

        ' A class that is no IServiceControl starts nothing, and stopping it does nothing.
        sw.GetStringBuilder.Clear()
        Dim other As New Host(New Uri(GetType(ServiceReporter).Assembly.CodeBase).LocalPath, GetType(ServiceReporter).FullName)
        other.StartIt()
        other.StopIt()
        Assert.Equal("", sw.ToString)
    End Sub

    <Fact>
    Public Sub InstallStartAndRemoveThroughTheServiceManager()
        Dim dir As String = Environment.GetEnvironmentVariable("SYNC_SERVICES_DIR")
        Dim exe As String = Example
        ' Installed, not started: a demand-start record.
        Assert.True(Installer.NTInstallServiceWIN32(exe, "SyncTestIdle", "Idle test", False, False))
        Dim record As String = Path.Combine(dir, "synctestidle.service")
        Dim text As String = File.ReadAllText(record)
        Assert.Contains("ImagePath=" & exe, text)
        Assert.Contains("Start=3", text)
        Assert.DoesNotContain("Started=", text)
        Assert.False(Installer.NTInstallServiceWIN32(exe, "SyncTestIdle", "Idle test", False, False))
        Assert.True(Installer.NTUnInstallService32("SyncTestIdle"))
        Assert.False(File.Exists(record))
        Assert.False(Installer.NTUnInstallService32("SyncTestIdle"))

        ' Installed and started now: the example runs as a service (mono-service) until stopped.
        Dim log As String = LogOf(exe)
        Dim lockFile As String = Path.Combine(dir, "synctestrun.lock")
        File.Delete(log)
        Assert.True(Installer.NTInstallServiceWIN32(exe, "SyncTestRun", "Run test", True, True))
        Try
            text = File.ReadAllText(Path.Combine(dir, "synctestrun.service"))
            Assert.Contains("Start=2", text)
            Assert.Contains("Started=", text)
            Assert.True(WaitFor(Function() ReadShared(log).Contains("tick 2")), ReadShared(log))
            Assert.Contains("ExampleService started", ReadShared(log))
        Finally
            If WaitFor(Function() ReadShared(lockFile).Trim <> "", 5) Then Run("kill", ReadShared(lockFile).Trim)
        End Try
        Assert.True(WaitFor(Function() ReadShared(log).Contains("worker stopped") AndAlso Not File.Exists(lockFile)))
        Assert.True(Installer.NTUnInstallService32("SyncTestRun"))
    End Sub

    <Fact>
    Public Sub ServiceControllerPathsAnswerUnknownServices()
        Dim smu As New ServiceManagementUtilities()
        Assert.Equal(0, CInt(smu.NTServiceStatus("SyncTestUnknown")))
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Function() smu.NTServiceStart("SyncTestUnknown"))
        Assert.StartsWith("Unable to Start Service SyncTestUnknown", ex.Message)
    End Sub

End Class

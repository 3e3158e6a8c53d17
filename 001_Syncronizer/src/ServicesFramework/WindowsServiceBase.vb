' Runs a subclass's MainThreadProc on a background thread and controls its lifetime, optionally
' with a console window on a thread of its own. Start calls Initialize to reset tracing and the
' log file, then launches the thread and sets Running. Shutdown sets ShutdownRequested, which also
' signals Interrupt so a waiting MainThreadProc wakes. It then polls the thread and aborts it if
' it is still alive. Restart chains Shutdown, a flag reset, Initialize and Start, and the
' console's Q key reaches Shutdown through ConsoleExit.
Option Explicit On 

Imports System.ServiceProcess
Imports System.Threading
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Diagnostics

Namespace ServicesFramework

Public MustInherit Partial Class WindowsServiceBase
    Inherits ServiceBase
    Implements IServiceControl

    Private R As ServiceReporter = New ServiceReporter

    Private _Console As WindowsServiceConsole
    Private _mainThread As Thread

    Private WithEvents _ConsoleThread As Thread
    Private WithEvents _TextBox As TextBox = New TextBox
    Private WithEvents writer As ConsoleTextWriter
    Private _applicationName As String
    Private _ShutdownRequested As Boolean
    Private _running As Boolean
    Private _startTime As DateTime
    ' The trace listeners Initialize added, so that a later Initialize (Restart) replaces them.
    Private _consoleListener As TraceListener
    Private _logListener As TraceListener

    ''' <summary>
    ''' Auto-reset, so one Set releases a single waiter and the event then clears itself; here only
    ''' the ShutdownRequested setter signals it.
    ''' </summary>
    Private _interruptEvent As AutoResetEvent

    ' Text box Delegate
    Delegate Sub MyDelegate(ByVal [text] As String)

    Public Sub New()
        MyBase.New()
        _interruptEvent = New AutoResetEvent(False)
    End Sub

    ''' <summary>
    ''' With ShowConsole, the console form runs its message loop on a separate thread, and Console
    ''' output is redirected to a writer whose text-change event is routed to UpdateText; without it
    ''' no console thread starts and _Console stays Nothing.
    ''' </summary>
    Public Sub New(ByVal ShowConsole As Boolean)
        MyBase.New()
        _interruptEvent = New AutoResetEvent(False)
        If ShowConsole Then
            _ConsoleThread = New Thread(AddressOf StartConsole)
            _ConsoleThread.Start()
            writer = New ConsoleTextWriter
            AddHandler writer.OnTextChanged, AddressOf UpdateText
            Console.SetOut(writer)
        End If
    End Sub

    ''' <summary>
    ''' Subscribed to the console window's NotifyShutdownRequested, so it runs on the console
    ''' thread.
    ''' </summary>
    Public Sub ConsoleExit()
        Shutdown()
    End Sub

    Public Property ApplicationName() As String
        Get
            Return _applicationName
        End Get
        Set(ByVal value As String)
            _applicationName = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the value signals Interrupt, so a MainThreadProc waiting on it wakes and sees it.
    ''' </summary>
    Public Property ShutdownRequested() As Boolean
        Get
            Return _ShutdownRequested
        End Get
        Set(ByVal value As Boolean)
            _ShutdownRequested = value
            'MainThreadProc looks for ShutdownRequested to return true/false
            'so we use this to set the event and let processing continue
            _interruptEvent.Set()
        End Set
    End Property

    Public ReadOnly Property Running() As Boolean
        Get
            Return _running
        End Get
    End Property

    Public ReadOnly Property StartTime() As DateTime
        Get
            Return _startTime
        End Get
    End Property

    Public ReadOnly Property Interrupt() As AutoResetEvent
        Get
            Return _interruptEvent
        End Get
    End Property

    ''' <summary>
    ''' Version parts come from the assembly holding this class, not the entry assembly the log path
    ''' uses; being Overridable, a subclass can report its own.
    ''' </summary>
    Public Overridable ReadOnly Property MajorVersion() As Integer
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.Major
        End Get
    End Property

    Public Overridable ReadOnly Property MinorVersion() As Integer
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.Minor
        End Get
    End Property

    Public Overridable ReadOnly Property BuildVersion() As Integer
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.Build
        End Get
    End Property

    Public Overridable ReadOnly Property RevisionVersion() As Integer
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.Revision
        End Get
    End Property

    Protected MustOverride Sub MainThreadProc()

    Public Sub Pause()
        R.TraceEnter()
        R.TraceLeave()
    End Sub

    Public Sub Restart()
        R.TraceEnter()
        Shutdown()
        ' Cleared through the field, so Interrupt is not signalled again; it must be False because
        ' Start returns early while the flag is set.
        _ShutdownRequested = False
        Initialize()
        Start()
        R.TraceLeave()
    End Sub

    Public Overridable Sub Shutdown()
        R.TraceEnter()
        ' Application.Exit tells open message loops to end, which closes the console window.
        Application.Exit()

        ' Set through the property so Interrupt is signalled along with the flag.
        ShutdownRequested = True

        'wait up to 30 seconds for thread to complete
        For count As Integer = 30 To 1 Step -1
            If _mainThread.IsAlive Then
                Try
                    ' With count running from 30 down to 1, this logs only at 21, 11 and 1.
                    If count Mod 10 = 1 Then
                        R.TraceWrite("Waiting " & count.ToString & " seconds for main thread termination. ")
                    End If
                    ' Each pass waits up to one second on Join and then sleeps one more second.
                    _mainThread.Join(1000)
                    Thread.Sleep(1000)
                    If Not _mainThread.IsAlive Then
                        R.TraceWrite("Main thread terminated normally")
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Else
                Exit For
            End If
        Next

        'if it doesn't end abort
        If _mainThread.IsAlive Then
            R.TraceWrite("Main thread not terminated within 30 seconds. Aborted.")
            _mainThread.Abort()
            Application.ExitThread()
        End If

        _running = False

        R.TraceLeave()
    End Sub

    Public Sub Start()
        ' When Running is already True the body is skipped, so a second Start neither
        ' reinitialises nor starts another thread.
        Do Until _running
            Initialize()
            ' Once ShutdownRequested is True, Start reinitialises and returns without starting a
            ' thread; Restart clears the flag before it starts again.
            If _ShutdownRequested Then
                Exit Sub
            End If
            SyncLock Me
                _mainThread = New Thread(AddressOf MainThreadProc)
                _mainThread.Name = "MainThreadProc"
                _mainThread.Start()
            End SyncLock
            _running = True
            _startTime = Now()
        Loop
    End Sub

    Protected Sub Initialize()
        'GET COPYRIGHT VERSION & NAME
        Dim attrib As System.Reflection.AssemblyCopyrightAttribute
        attrib = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyCopyrightAttribute)), System.Reflection.AssemblyCopyrightAttribute)
        Dim sMode As String = "Service"

        ' _Console is assigned by StartConsole on the console thread, so it is Nothing when no
        ' console was requested; trace output then also goes to standard output, and that listener
        ' is added only once across repeated calls.
        If _Console Is Nothing Then
            sMode = "Console"
            If _consoleListener Is Nothing Then _consoleListener = New ConsoleTraceListener : Trace.Listeners.Add(_consoleListener)
        End If

        ' GET LOGFILE FULLY QUALIFIED PATH AND NAME
        Dim logFile As String = IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetEntryAssembly.CodeBase).LocalPath) _
            & "\" & IO.Path.GetFileNameWithoutExtension(New Uri(System.Reflection.Assembly.GetEntryAssembly.CodeBase).LocalPath) & ".Log"

        ' The log an earlier Initialize opened is closed first, so that it can be deleted.
        If _logListener IsNot Nothing Then Trace.Listeners.Remove(_logListener) : _logListener.Close()

        ' DELETE LOGFILE IF IT EXISTS
        If IO.File.Exists(logFile) Then IO.File.Delete(logFile)

        ' ADD LOGFILE TRACE LISTENER
        _logListener = New RotatingTextWriterTraceListener(logFile)
        Trace.Listeners.Add(_logListener)

        Trace.Flush()

        R.TraceWrite(StrDup(80, "_"), False)
        R.TraceWrite(" ", False)
        R.TraceWrite(ApplicationName & " Console", False)
        R.TraceWrite(String.Format("Version {0}.{1}.{2}.{3}", MajorVersion, MinorVersion, BuildVersion, RevisionVersion), False)
        R.TraceWrite(attrib.Copyright, False)
        R.TraceWrite(StrDup(80, "_"), False)
        R.TraceWrite(" ", False)
        R.TraceWrite(ApplicationName & " started", False)
        R.TraceWrite(" ", False)
        ' From here on each trace write is flushed straight to the listeners.
        Trace.AutoFlush = True
    End Sub
    Private Sub IServiceControl_Initialize() Implements IServiceControl.Initialize
        Me.Initialize()
    End Sub

    Private Sub StartConsole()
        _Console = New WindowsServiceConsole(ApplicationName)
        AddHandler _Console.NotifyShutdownRequested, AddressOf ConsoleExit
        Application.Run(_Console)
    End Sub


    Public Sub ForceShutdown()
        Try
            ' If Shutdown throws, the exception is traced, the flag is raised so MainThreadProc
            ' can see it, and the process ends with exit code 999.
            R.TraceWrite("Shutdown started")
            Shutdown()
            R.TraceWrite("Shutdown complete.")
            Trace.Flush()
        Catch ex As Exception
            R.TraceWrite("Exception: " & ex.ToString)
            ShutdownRequested = True
            Environment.Exit(999)
        End Try
    End Sub


End Class
End Namespace

Imports Syncronizer.ServicesFramework

''' <summary>
''' A tiny service: until shutdown is requested it counts a tick every second and traces it.
''' </summary>
Public Class TickService
    Inherits WindowsServiceBase

    Private _ticks As Integer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ShowConsole As Boolean)
        MyBase.New(ShowConsole)
    End Sub

    Public ReadOnly Property Ticks() As Integer
        Get
            Return _ticks
        End Get
    End Property

    Protected Overrides Sub MainThreadProc()
        Do Until ShutdownRequested
            _ticks += 1
            Trace.WriteLine(String.Format("{0:HH:mm:ss} tick {1}", Now, _ticks))
            Interrupt.WaitOne(1000)
        Loop
        Trace.WriteLine("worker stopped after " & _ticks & " ticks")
    End Sub
End Class

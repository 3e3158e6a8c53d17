' Writes event log entries under a configurable log, machine and source name. LogEntry builds a
' new EventLog from the three current property values on each call, so a property change applies
' to the next write. A failed write is passed to the service reporter's trace instead of being
' thrown.
Namespace Windows
Public Class EventLogUtilities

    Dim r As New Syncronizer.ServicesFramework.ServiceReporter

    Private _AppName As String = "Unknown"
    Private _Machine As String = "."
    Private _EventViewerLog As String = "Application"

    Public Property EventViewerLog() As String
        Get
            Return _EventViewerLog
        End Get
        Set(ByVal value As String)
            ' Matching ignores case and surrounding spaces, so " sys " selects System. Anything
            ' unrecognized, including an empty string, falls back to Application, and a null value
            ' throws here.
            Select Case value.ToUpper().Trim()
                Case "APP", "APPLICATION"
                    _EventViewerLog = "Application"
                Case "SYSTEM", "SYS"
                    _EventViewerLog = "System"
                Case "SECURITY"
                    _EventViewerLog = "Security"
                Case Else
                    _EventViewerLog = "Application"
            End Select
        End Set
    End Property

    Public Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(ByVal value As String)
            _AppName = value
        End Set
    End Property

    Public Property Machine() As String
        Get
            Return _Machine
        End Get
        Set(ByVal value As String)
            _Machine = value
        End Set
    End Property

    Public Sub LogEntry(ByVal EventID As Integer, ByVal SlogText As String, ByVal Severity As EventLogEntryType)
        Dim SLog As New EventLog(_EventViewerLog, _Machine, _AppName)
        Try
            SLog.WriteEntry(SlogText, Severity, EventID, CShort(0))
        Catch ex As Exception
            r.TraceWrite("Eventlog could not be written. " + ex.Message, TraceLevel.Error)
        End Try
    End Sub
End Class
End Namespace

Imports Syncronizer.Windows

' Mono's file event log (MONO_EVENTLOG_TYPE=local:<dir>, set by .ci/run).
Public Class EventLogTests

    <Fact>
    Public Sub EntryIsWrittenWithSourceIdTextAndType()
        Dim source As String = "UtilTests" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim log As New EventLogUtilities With {.AppName = source}
        log.LogEntry(4242, "sync finished", EventLogEntryType.Warning)
        Dim found = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Single(Function(e) e.Source = source)
        Assert.Equal(4242L, found.InstanceId)
        Assert.Equal("sync finished", found.Message)
        Assert.Equal(EventLogEntryType.Warning, found.EntryType)
    End Sub

    <Theory>
    <InlineData(" sys ", "System")>
    <InlineData("app", "Application")>
    <InlineData("Security", "Security")>
    <InlineData("Custom", "Application")>
    Public Sub LogNameSetterMapsNames(given As String, expected As String)
        Dim log As New EventLogUtilities With {.EventViewerLog = "System"}
        log.EventViewerLog = given
        Assert.Equal(expected, log.EventViewerLog)
    End Sub

    <Fact>
    Public Sub FailedWriteIsTracedNotThrown()
        Dim log As New EventLogUtilities With {.AppName = "UtilTestsBadType"}
        Dim text As String = TracingTests.Capture(Sub() log.LogEntry(1, "x", CType(3, EventLogEntryType)))
        Assert.Contains("Eventlog could not be written.", text)
    End Sub

End Class

Imports System.IO
Imports Syncronizer.ServicesFramework
Imports Syncronizer.Agent.Common

<Collection("Trace")>
Public Class TracingTests

    ' Runs a reporter inside a named method and returns what reached the trace listener.
    Friend Shared Function Capture(work As Action) As String
        Dim sw As New StringWriter()
        Dim listener As New TextWriterTraceListener(sw)
        Trace.Listeners.Add(listener)
        Try
            work()
            Trace.Flush()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Return sw.ToString()
    End Function

    Private Sub ApplyTransaction(r As ServiceReporter)
        r.TraceEnter()
        r.TraceWrite("user updated")
        r.TraceLeave()
    End Sub

    <Fact>
    Public Sub TraceLinesCarryMethodAndTransaction()
        Dim text As String = Capture(Sub()
                                         Dim r As New ServiceReporter()
                                         r.TransactionID = "T42"
                                         ApplyTransaction(r)
                                     End Sub)
        Assert.Contains("Entering ApplyTransaction", text)
        Assert.Contains("ApplyTransaction()-> [T42]: user updated", text)
        Assert.Contains("Exiting ApplyTransaction", text)
    End Sub

    Private Sub FailingStep(r As ServiceReporter)
        Try
            Throw New InvalidOperationException("boom")
        Catch ex As Exception
            r.TraceWriteException(ex)
        End Try
    End Sub

    <Fact>
    Public Sub ExceptionIsTracedWithPlaceAndStack()
        Dim text As String = Capture(Sub() FailingStep(New ServiceReporter()))
        Assert.Contains("Exception occurred in Syncronizer.Tests:FailingStep Exception -> boom", text)
        Assert.Contains("Call Stack: System.InvalidOperationException: boom", text)
    End Sub

    Private Sub AgentStep()
        Tracer.TraceEnter()
        Tracer.TraceWrite("detail")
        Tracer.TraceWrite("notice", TraceLevel.Info)
        Tracer.TraceLeave("AgentStep done")
    End Sub

    <Fact>
    Public Sub AgentTracerWritesAtTheSwitchLevel()
        Dim saved As TraceLevel = Tracer.Switch.Level
        Try
            Tracer.Switch.Level = TraceLevel.Info
            Dim info As String = Capture(AddressOf AgentStep)
            Tracer.Switch.Level = TraceLevel.Verbose
            Dim verbose As String = Capture(AddressOf AgentStep)
            Assert.Contains("notice", info)
            Assert.DoesNotContain("detail", info)
            Assert.DoesNotContain("Enter", info)
            Assert.Matches(" Enter \S+\.AgentStep\r?\n", verbose)
            Assert.Contains("detail", verbose)
            Assert.Contains(" Exit AgentStep done", verbose)
        Finally
            Tracer.Switch.Level = saved
        End Try
    End Sub

End Class

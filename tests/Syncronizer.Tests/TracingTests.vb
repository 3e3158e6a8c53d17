Imports System.IO
Imports Syncronizer.ServicesFramework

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

End Class

Imports System.ServiceProcess
Imports Syncronizer.ServicesFramework

Module Program
    ''' <summary>
    ''' "/console": runs TickService with the log window (Q stops it). Otherwise runs it as a
    ''' service through ServiceWrapper (under mono-service).
    ''' </summary>
    Sub Main(ByVal args() As String)
        If Array.IndexOf(args, "/console") >= 0 Then
            Dim service As New TickService(True)
            service.ApplicationName = "ExampleService"
            service.Start()
        Else
            ServiceBase.Run(New ServiceWrapper("ExampleService", _
                Reflection.Assembly.GetExecutingAssembly.Location, "ExampleService.TickService"))
        End If
    End Sub
End Module

' Tests share process-wide state (trace listeners, registry, event log): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module UiThread
    ''' <summary>Runs work on a thread of its own and gives back its result. Mono's Application.Exit (called by
    ''' WindowsServiceBase.Shutdown) leaves a quit message with the first WinForms thread, which ends the next dialog
    ''' or message box shown there; a fresh thread has its own message queue.</summary>
    Function Run(Of T)(work As Func(Of T)) As T
        Dim result As T
        Dim failure As Exception = Nothing
        Dim th As New Threading.Thread(Sub()
                                           Try
                                               result = work()
                                           Catch ex As Exception
                                               failure = ex
                                           End Try
                                       End Sub)
        th.SetApartmentState(Threading.ApartmentState.STA)
        th.Start()
        th.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Return result
    End Function
End Module

Friend Module TestPaths
    ''' <summary>The tests' build folder (the test host runs them in its own domain and folder, see xunit.runner.json).</summary>
    ReadOnly Property TestBin As String = IO.Path.GetDirectoryName(GetType(TestPaths).Assembly.Location)

    ''' <summary>A domain whose base is the tests' build folder.</summary>
    Function NewDomain(name As String) As AppDomain
        Return AppDomain.CreateDomain(name, Nothing, New AppDomainSetup With {.ApplicationBase = TestBin})
    End Function
End Module

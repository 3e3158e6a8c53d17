Namespace ServicesFramework
    ''' <summary>
    ''' What ServiceWrapper drives in a hosted class: it names it, starts it and shuts it down.
    ''' </summary>
    Public Interface IServiceControl
        Property ApplicationName() As String
        Sub Start()
        Sub Shutdown()
        Sub Initialize()
    End Interface
End Namespace

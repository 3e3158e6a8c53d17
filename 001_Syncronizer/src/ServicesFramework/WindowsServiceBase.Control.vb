Namespace ServicesFramework

Partial Class WindowsServiceBase

    Private Property IServiceControl_ApplicationName() As String Implements IServiceControl.ApplicationName
        Get
            Return ApplicationName
        End Get
        Set(ByVal value As String)
            ApplicationName = value
        End Set
    End Property

    Private Sub IServiceControl_Start() Implements IServiceControl.Start
        Me.Start()
    End Sub

    Private Sub IServiceControl_Shutdown() Implements IServiceControl.Shutdown
        Me.Shutdown()
    End Sub

    ''' <summary>
    ''' Shows the console output (all of it, as the writer holds it) in the log window, on the
    ''' window's own thread. Output written before the window exists shows with the next write.
    ''' </summary>
    Private Sub UpdateText(ByVal [text] As String)
        Dim console As WindowsServiceConsole = _Console
        If console Is Nothing OrElse Not console.IsHandleCreated Then Exit Sub
        Try
            console.BeginInvoke(New MyDelegate(AddressOf console.UpdateText), [text])
        Catch ex As InvalidOperationException
            ' The window closed meanwhile (Shutdown exits it).
        End Try
    End Sub

End Class
End Namespace

' A console window form that shows traced text and turns key presses into commands: Q marks a
' shutdown request and raises NotifyShutdownRequested, and F ends the process at once. UpdateText
' replaces the whole shown text and scrolls to its end.
Namespace ServicesFramework
Public NotInheritable Class WindowsServiceConsole

    Private _isShutdownRequested As Boolean
    Public Event NotifyShutdownRequested()

    Public Property isShutdownRequested() As Boolean
        Get
            Return _isShutdownRequested
        End Get
        Set(ByVal value As Boolean)
            _isShutdownRequested = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()


        'defaults
        _isShutdownRequested = False
    End Sub

    Public Sub New(ByVal ApplicationName As String)
        Me.New()
        ' A name of " Sync " gives "Sync Console", while Nothing or an all-blank name gives
        ' "Service Console".
        If Not ApplicationName Is Nothing AndAlso ApplicationName.Trim <> String.Empty Then
            Me.Text = ApplicationName.Trim & " Console"
        Else
            Me.Text = "Service Console"
        End If
    End Sub

    Private Sub ConsoleOut_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ConsoleOut.KeyPress
        If e.KeyChar = "Q" Or e.KeyChar = "q" Then
            isShutdownRequested = True
            RaiseEvent NotifyShutdownRequested()
        End If
        If e.KeyChar = "F" Or e.KeyChar = "f" Then
            ' Ends the process without raising NotifyShutdownRequested, so no shutdown handler
            ' runs.
            Environment.Exit(0)
        End If
    End Sub

    Public Property ConsoleForeColor() As System.Drawing.Color
        Get
            Return ConsoleOut.ForeColor
        End Get
        Set(ByVal value As Drawing.Color)
            ConsoleOut.ForeColor = value
        End Set
    End Property

    Public Property ConsoleBackColor() As System.Drawing.Color
        Get
            Return ConsoleOut.BackColor
        End Get
        Set(ByVal value As Drawing.Color)
            ConsoleOut.BackColor = value
        End Set
    End Property

    Public Sub UpdateText(ByVal [text] As String)
        Me.ConsoleOut.Enabled = False
        Me.ConsoleOut.Text = [text]
        ' Moving the caret to the end before ScrollToCaret keeps the newest output in view.
        Me.ConsoleOut.SelectionStart = Me.ConsoleOut.Text.Length
        Me.ConsoleOut.ScrollToCaret()
        Me.ConsoleOut.Enabled = True
    End Sub

End Class
End Namespace

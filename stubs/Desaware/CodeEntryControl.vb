' Stand-in for Desaware.MachineLicense (CodeEntryControl): a text box for a licence code that raises LicenseCodeEntered
' with the typed code when the user presses Enter or leaves the box after changing it.

Namespace Desaware.MachineLicense
    Public Class CodeEntryEventArgs
        Inherits EventArgs
        Public ReadOnly Property Code As String

        Public Sub New(code As String)
            Me.Code = code
        End Sub
    End Class

    Public Delegate Sub CodeEntryEventHandler(sender As Object, e As CodeEntryEventArgs)

    Public Class CodeEntryControl
        Inherits TextBox
        Public Event LicenseCodeEntered As CodeEntryEventHandler
        Public Property License As ClientLicense

        Public ReadOnly Property InstallCode As String
            Get
                Return Text
            End Get
        End Property

        Public Sub ClearText()
            Text = String.Empty
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Enter Then CodeEntered()
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            If Modified Then CodeEntered()
        End Sub

        Private Sub CodeEntered()
            Modified = False
            RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(Text))
        End Sub
    End Class
End Namespace

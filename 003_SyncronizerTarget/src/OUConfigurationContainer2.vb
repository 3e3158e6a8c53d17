' A dialog shell with the same OK, Cancel and Load handlers as the plug-in container, where only
' Cancel acts, by closing the form.
Imports DevExpress.Xpo
Public Class OUConfigurationContainer2

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub OUConfigurationContainer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

End Class

' Example: the connection-settings panels of Syncronizer.UIControls (SQL Server, iSeries, SMTP) in one form.
' "Validate" runs each panel's own input check and shows what it reports.
Imports Syncronizer.UIControls

Public Class PanelsForm
    Inherits Form

    Private ReadOnly sqlPanel As New SQLConnection
    Private ReadOnly iSeriesPanel As New iSeriesConnection
    Private ReadOnly smtpPanel As New SMTPConnection
    Private ReadOnly result As New Label With {.AutoSize = True}

    Public Sub New()
        Text = "Connection panels"
        ClientSize = New Size(1040, 320)
        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        row.Controls.Add(Framed("SQL Server", sqlPanel))
        row.Controls.Add(Framed("iSeries", iSeriesPanel))
        row.Controls.Add(Framed("SMTP", smtpPanel))
        Dim check As New Button With {.Text = "Validate", .AutoSize = True}
        AddHandler check.Click, AddressOf ValidatePanels
        row.Controls.Add(check)
        row.Controls.Add(result)
        Controls.Add(row)
    End Sub

    Private Shared Function Framed(title As String, panel As Control) As GroupBox
        Dim box As New GroupBox With {.Text = title, .Size = New Size(panel.Width + 12, 250)}
        panel.Location = New Point(6, 18)
        box.Controls.Add(panel)
        Return box
    End Function

    Private Sub ValidatePanels(sender As Object, e As EventArgs)
        Dim sqlText As New System.Text.StringBuilder
        Dim iSeriesText As New System.Text.StringBuilder
        Dim sqlOk As Boolean = sqlPanel.ValidateInput(False, sqlText)
        Dim iSeriesOk As Boolean = iSeriesPanel.ValidateInput(False, iSeriesText)
        result.Text = "SQL Server: " & If(sqlOk, "complete", sqlText.ToString().Replace(vbCr, "; ")) & vbCrLf &
                      "iSeries: " & If(iSeriesOk, "complete", iSeriesText.ToString().Replace(vbCr, "; "))
    End Sub
End Class

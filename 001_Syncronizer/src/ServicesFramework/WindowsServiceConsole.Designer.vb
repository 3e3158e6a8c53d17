Namespace ServicesFramework
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WindowsServiceConsole
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ConsoleOut = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'ConsoleOut
        '
        Me.ConsoleOut.BackColor = System.Drawing.Color.Navy
        Me.ConsoleOut.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ConsoleOut.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.ConsoleOut.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConsoleOut.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConsoleOut.ForeColor = System.Drawing.Color.White
        Me.ConsoleOut.Location = New System.Drawing.Point(0, 0)
        Me.ConsoleOut.Multiline = True
        Me.ConsoleOut.Name = "ConsoleOut"
        Me.ConsoleOut.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ConsoleOut.Size = New System.Drawing.Size(856, 414)
        Me.ConsoleOut.TabIndex = 0
        '
        'WindowsServiceConsole
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(856, 414)
        Me.Controls.Add(Me.ConsoleOut)
        Me.Name = "WindowsServiceConsole"
        Me.Text = "Service Console"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ConsoleOut As System.Windows.Forms.TextBox
End Class
End Namespace

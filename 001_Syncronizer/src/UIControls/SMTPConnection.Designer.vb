Namespace UIControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SMTPConnection
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents ErrorProvider As System.Windows.Forms.ErrorProvider

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ckUseDefaultCredentials = New DevExpress.XtraEditors.CheckEdit
        Me.txtSMTPPort = New DevExpress.XtraEditors.TextEdit
        Me.lblSMTPPort = New DevExpress.XtraEditors.LabelControl
        Me.lblSMTPUserPassword = New DevExpress.XtraEditors.LabelControl
        Me.lblSMTPUserID = New DevExpress.XtraEditors.LabelControl
        Me.lblSMTPServer = New DevExpress.XtraEditors.LabelControl
        Me.txtSMTPUserPassword = New DevExpress.XtraEditors.TextEdit
        Me.txtSMTPUserID = New DevExpress.XtraEditors.TextEdit
        Me.txtSMTPServer = New DevExpress.XtraEditors.ButtonEdit
        Me.lblSMTPFromUser = New DevExpress.XtraEditors.LabelControl
        Me.txtSMTPFromUser = New DevExpress.XtraEditors.TextEdit
        Me.l = New DevExpress.XtraEditors.LabelControl
        Me.TextEdit1 = New DevExpress.XtraEditors.TextEdit
        Me.DefaultLookAndFeel = New DevExpress.LookAndFeel.DefaultLookAndFeel(Me.components)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ckUseDefaultCredentials.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSMTPPort.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSMTPUserPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSMTPUserID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSMTPServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSMTPFromUser.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ErrorProvider
        '
        Me.ErrorProvider.ContainerControl = Me
        '
        'ckUseDefaultCredentials
        '
        Me.ckUseDefaultCredentials.Location = New System.Drawing.Point(134, 66)
        Me.ckUseDefaultCredentials.Name = "ckUseDefaultCredentials"
        Me.ckUseDefaultCredentials.Properties.Caption = "Use Default Credentials"
        Me.ckUseDefaultCredentials.Size = New System.Drawing.Size(144, 18)
        Me.ckUseDefaultCredentials.TabIndex = 45
        '
        'txtSMTPPort
        '
        Me.txtSMTPPort.EditValue = "25"
        Me.txtSMTPPort.Location = New System.Drawing.Point(136, 40)
        Me.txtSMTPPort.Name = "txtSMTPPort"
        Me.txtSMTPPort.Properties.MaxLength = 50
        Me.txtSMTPPort.Size = New System.Drawing.Size(20, 20)
        Me.txtSMTPPort.TabIndex = 44
        '
        'lblSMTPPort
        '
        Me.lblSMTPPort.Location = New System.Drawing.Point(14, 42)
        Me.lblSMTPPort.Name = "lblSMTPPort"
        Me.lblSMTPPort.Size = New System.Drawing.Size(53, 13)
        Me.lblSMTPPort.TabIndex = 43
        Me.lblSMTPPort.Text = "SMTP Port:"
        '
        'lblSMTPUserPassword
        '
        Me.lblSMTPUserPassword.Location = New System.Drawing.Point(12, 120)
        Me.lblSMTPUserPassword.Name = "lblSMTPUserPassword"
        Me.lblSMTPUserPassword.Size = New System.Drawing.Size(104, 13)
        Me.lblSMTPUserPassword.TabIndex = 42
        Me.lblSMTPUserPassword.Text = "SMTP User Password:"
        '
        'lblSMTPUserID
        '
        Me.lblSMTPUserID.Location = New System.Drawing.Point(13, 94)
        Me.lblSMTPUserID.Name = "lblSMTPUserID"
        Me.lblSMTPUserID.Size = New System.Drawing.Size(69, 13)
        Me.lblSMTPUserID.TabIndex = 41
        Me.lblSMTPUserID.Text = "SMTP User ID:"
        '
        'lblSMTPServer
        '
        Me.lblSMTPServer.Location = New System.Drawing.Point(14, 16)
        Me.lblSMTPServer.Name = "lblSMTPServer"
        Me.lblSMTPServer.Size = New System.Drawing.Size(65, 13)
        Me.lblSMTPServer.TabIndex = 40
        Me.lblSMTPServer.Text = "SMTP Server:"
        '
        'txtSMTPUserPassword
        '
        Me.txtSMTPUserPassword.Location = New System.Drawing.Point(136, 117)
        Me.txtSMTPUserPassword.Name = "txtSMTPUserPassword"
        Me.txtSMTPUserPassword.Properties.MaxLength = 25
        Me.txtSMTPUserPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSMTPUserPassword.Size = New System.Drawing.Size(144, 20)
        Me.txtSMTPUserPassword.TabIndex = 39
        '
        'txtSMTPUserID
        '
        Me.txtSMTPUserID.Location = New System.Drawing.Point(136, 90)
        Me.txtSMTPUserID.Name = "txtSMTPUserID"
        Me.txtSMTPUserID.Properties.MaxLength = 50
        Me.txtSMTPUserID.Size = New System.Drawing.Size(144, 20)
        Me.txtSMTPUserID.TabIndex = 38
        '
        'txtSMTPServer
        '
        Me.txtSMTPServer.Location = New System.Drawing.Point(136, 13)
        Me.txtSMTPServer.Name = "txtSMTPServer"
        Me.txtSMTPServer.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton})
        Me.txtSMTPServer.Properties.MaxLength = 50
        Me.txtSMTPServer.Size = New System.Drawing.Size(175, 20)
        Me.txtSMTPServer.TabIndex = 37
        '
        'lblSMTPFromUser
        '
        Me.lblSMTPFromUser.Location = New System.Drawing.Point(14, 150)
        Me.lblSMTPFromUser.Name = "lblSMTPFromUser"
        Me.lblSMTPFromUser.Size = New System.Drawing.Size(116, 13)
        Me.lblSMTPFromUser.TabIndex = 46
        Me.lblSMTPFromUser.Text = "Default ""from"" recipient:"
        '
        'txtSMTPFromUser
        '
        Me.txtSMTPFromUser.Location = New System.Drawing.Point(136, 147)
        Me.txtSMTPFromUser.Name = "txtSMTPFromUser"
        Me.txtSMTPFromUser.Properties.MaxLength = 50
        Me.txtSMTPFromUser.Size = New System.Drawing.Size(144, 20)
        Me.txtSMTPFromUser.TabIndex = 47
        '
        'l
        '
        Me.l.Location = New System.Drawing.Point(14, 180)
        Me.l.Name = "l"
        Me.l.Size = New System.Drawing.Size(100, 13)
        Me.l.TabIndex = 48
        Me.l.Text = "Default CC recipient:"
        '
        'TextEdit1
        '
        Me.TextEdit1.Location = New System.Drawing.Point(136, 177)
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.Properties.MaxLength = 50
        Me.TextEdit1.Size = New System.Drawing.Size(144, 20)
        Me.TextEdit1.TabIndex = 49
        '
        'DefaultLookAndFeel
        '
        Me.DefaultLookAndFeel.LookAndFeel.SkinName = "Black"
        Me.DefaultLookAndFeel.LookAndFeel.UseWindowsXPTheme = True
        '
        'SMTPConnection
        '
        Me.Controls.Add(Me.TextEdit1)
        Me.Controls.Add(Me.l)
        Me.Controls.Add(Me.txtSMTPFromUser)
        Me.Controls.Add(Me.lblSMTPFromUser)
        Me.Controls.Add(Me.ckUseDefaultCredentials)
        Me.Controls.Add(Me.txtSMTPPort)
        Me.Controls.Add(Me.lblSMTPPort)
        Me.Controls.Add(Me.lblSMTPUserPassword)
        Me.Controls.Add(Me.lblSMTPUserID)
        Me.Controls.Add(Me.lblSMTPServer)
        Me.Controls.Add(Me.txtSMTPUserPassword)
        Me.Controls.Add(Me.txtSMTPUserID)
        Me.Controls.Add(Me.txtSMTPServer)
        Me.Name = "SMTPConnection"
        Me.Size = New System.Drawing.Size(328, 221)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ckUseDefaultCredentials.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSMTPPort.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSMTPUserPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSMTPUserID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSMTPServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSMTPFromUser.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ckUseDefaultCredentials As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtSMTPPort As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblSMTPPort As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblSMTPUserPassword As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblSMTPUserID As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblSMTPServer As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtSMTPUserPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtSMTPUserID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblSMTPFromUser As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtSMTPFromUser As DevExpress.XtraEditors.TextEdit
    Friend WithEvents l As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents DefaultLookAndFeel As DevExpress.LookAndFeel.DefaultLookAndFeel
    Friend WithEvents txtSMTPServer As DevExpress.XtraEditors.ButtonEdit

End Class
End Namespace

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LanguageSupport
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.btnUninstallAll = New DevExpress.XtraEditors.SimpleButton()
        Me.btnUninstallOne = New DevExpress.XtraEditors.SimpleButton()
        Me.btnInstallOne = New DevExpress.XtraEditors.SimpleButton()
        Me.btnInstallAll = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.txtAdminName = New DevExpress.XtraEditors.TextEdit()
        Me.txtAdminPassword = New DevExpress.XtraEditors.TextEdit()
        Me.lstAvailableLanguages = New DevExpress.XtraEditors.ListBoxControl()
        Me.lstInstalledLanguages = New DevExpress.XtraEditors.ListBoxControl()
        CType(Me.txtAdminName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAdminPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lstAvailableLanguages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lstInstalledLanguages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnUninstallAll
        '
        Me.btnUninstallAll.Enabled = False
        Me.btnUninstallAll.Location = New System.Drawing.Point(397, 362)
        Me.btnUninstallAll.Name = "btnUninstallAll"
        Me.btnUninstallAll.Size = New System.Drawing.Size(75, 23)
        Me.btnUninstallAll.TabIndex = 21
        Me.btnUninstallAll.Text = ">>"
        '
        'btnUninstallOne
        '
        Me.btnUninstallOne.Enabled = False
        Me.btnUninstallOne.Location = New System.Drawing.Point(397, 333)
        Me.btnUninstallOne.Name = "btnUninstallOne"
        Me.btnUninstallOne.Size = New System.Drawing.Size(75, 23)
        Me.btnUninstallOne.TabIndex = 20
        Me.btnUninstallOne.Text = ">"
        '
        'btnInstallOne
        '
        Me.btnInstallOne.Enabled = False
        Me.btnInstallOne.Location = New System.Drawing.Point(397, 284)
        Me.btnInstallOne.Name = "btnInstallOne"
        Me.btnInstallOne.Size = New System.Drawing.Size(75, 23)
        Me.btnInstallOne.TabIndex = 19
        Me.btnInstallOne.Text = "<"
        '
        'btnInstallAll
        '
        Me.btnInstallAll.Enabled = False
        Me.btnInstallAll.Location = New System.Drawing.Point(397, 255)
        Me.btnInstallAll.Name = "btnInstallAll"
        Me.btnInstallAll.Size = New System.Drawing.Size(75, 23)
        Me.btnInstallAll.TabIndex = 18
        Me.btnInstallAll.Text = "<<"
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(24, 48)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(172, 13)
        Me.LabelControl2.TabIndex = 17
        Me.LabelControl2.Text = "AD Domain Administrator Password:"
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(24, 3)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(137, 13)
        Me.LabelControl1.TabIndex = 16
        Me.LabelControl1.Text = "AD Domain Administrator ID:"
        '
        'txtAdminName
        '
        Me.txtAdminName.Location = New System.Drawing.Point(24, 22)
        Me.txtAdminName.Name = "txtAdminName"
        Me.txtAdminName.Size = New System.Drawing.Size(217, 22)
        Me.txtAdminName.TabIndex = 15
        '
        'txtAdminPassword
        '
        Me.txtAdminPassword.Location = New System.Drawing.Point(24, 67)
        Me.txtAdminPassword.Name = "txtAdminPassword"
        Me.txtAdminPassword.Size = New System.Drawing.Size(217, 22)
        Me.txtAdminPassword.TabIndex = 14
        '
        'lstAvailableLanguages
        '
        Me.lstAvailableLanguages.Enabled = False
        Me.lstAvailableLanguages.Location = New System.Drawing.Point(554, 108)
        Me.lstAvailableLanguages.Name = "lstAvailableLanguages"
        Me.lstAvailableLanguages.Size = New System.Drawing.Size(282, 449)
        Me.lstAvailableLanguages.TabIndex = 13
        '
        'lstInstalledLanguages
        '
        Me.lstInstalledLanguages.Enabled = False
        Me.lstInstalledLanguages.Location = New System.Drawing.Point(24, 108)
        Me.lstInstalledLanguages.Name = "lstInstalledLanguages"
        Me.lstInstalledLanguages.Size = New System.Drawing.Size(275, 449)
        Me.lstInstalledLanguages.TabIndex = 12
        '
        'LanguageSupport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnUninstallAll)
        Me.Controls.Add(Me.btnUninstallOne)
        Me.Controls.Add(Me.btnInstallOne)
        Me.Controls.Add(Me.btnInstallAll)
        Me.Controls.Add(Me.LabelControl2)
        Me.Controls.Add(Me.LabelControl1)
        Me.Controls.Add(Me.txtAdminName)
        Me.Controls.Add(Me.txtAdminPassword)
        Me.Controls.Add(Me.lstAvailableLanguages)
        Me.Controls.Add(Me.lstInstalledLanguages)
        Me.Name = "LanguageSupport"
        Me.Size = New System.Drawing.Size(860, 620)
        CType(Me.txtAdminName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAdminPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lstAvailableLanguages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lstInstalledLanguages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnUninstallAll As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnUninstallOne As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnInstallOne As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnInstallAll As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtAdminName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtAdminPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lstAvailableLanguages As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents lstInstalledLanguages As DevExpress.XtraEditors.ListBoxControl

End Class

Namespace UIControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SQLConnection
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SQLConnection))
        Me.txtServerName = New DevExpress.XtraEditors.ButtonEdit()
        Me.lblSQLServerName = New System.Windows.Forms.Label()
        Me.lblUserID = New System.Windows.Forms.Label()
        Me.txtUserID = New DevExpress.XtraEditors.TextEdit()
        Me.lblSQLPassword = New System.Windows.Forms.Label()
        Me.txtUserPassword = New DevExpress.XtraEditors.TextEdit()
        Me.ckUseNTAuthentication = New DevExpress.XtraEditors.CheckEdit()
        Me.lblDefaultDatabase = New System.Windows.Forms.Label()
        Me.txtDefaultDatabase = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.pnlAuthenticateSQLUser = New DevExpress.XtraEditors.PanelControl()
        Me.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.txtServerName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ckUseNTAuthentication.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDefaultDatabase.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlAuthenticateSQLUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAuthenticateSQLUser.SuspendLayout()
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtServerName
        '
        Me.txtServerName.EditValue = ""
        Me.txtServerName.Location = New System.Drawing.Point(104, 16)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, CType(resources.GetObject("txtServerName.Properties.Buttons"), System.Drawing.Image), CType(Nothing, DevExpress.Utils.SuperToolTip))})
        Me.txtServerName.Properties.MaxLength = 32
        Me.txtServerName.Size = New System.Drawing.Size(200, 22)
        Me.txtServerName.TabIndex = 0
        '
        'lblSQLServerName
        '
        Me.lblSQLServerName.BackColor = System.Drawing.Color.Transparent
        Me.lblSQLServerName.Location = New System.Drawing.Point(16, 16)
        Me.lblSQLServerName.Name = "lblSQLServerName"
        Me.lblSQLServerName.Size = New System.Drawing.Size(80, 16)
        Me.lblSQLServerName.TabIndex = 1
        Me.lblSQLServerName.Text = "Server Name:"
        '
        'lblUserID
        '
        Me.lblUserID.Location = New System.Drawing.Point(8, 8)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(72, 16)
        Me.lblUserID.TabIndex = 2
        Me.lblUserID.Text = "SQL User ID:"
        '
        'txtUserID
        '
        Me.txtUserID.EditValue = ""
        Me.txtUserID.Location = New System.Drawing.Point(96, 8)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Properties.MaxLength = 12
        Me.txtUserID.Size = New System.Drawing.Size(192, 20)
        Me.txtUserID.TabIndex = 2
        '
        'lblSQLPassword
        '
        Me.lblSQLPassword.Location = New System.Drawing.Point(8, 32)
        Me.lblSQLPassword.Name = "lblSQLPassword"
        Me.lblSQLPassword.Size = New System.Drawing.Size(88, 16)
        Me.lblSQLPassword.TabIndex = 4
        Me.lblSQLPassword.Text = "SQL Password:"
        '
        'txtUserPassword
        '
        Me.txtUserPassword.EditValue = ""
        Me.txtUserPassword.Location = New System.Drawing.Point(96, 32)
        Me.txtUserPassword.Name = "txtUserPassword"
        Me.txtUserPassword.Properties.MaxLength = 12
        Me.txtUserPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUserPassword.Size = New System.Drawing.Size(192, 20)
        Me.txtUserPassword.TabIndex = 3
        '
        'ckUseNTAuthentication
        '
        Me.ckUseNTAuthentication.Location = New System.Drawing.Point(8, 40)
        Me.ckUseNTAuthentication.Name = "ckUseNTAuthentication"
        Me.ckUseNTAuthentication.Properties.Caption = "Use NT Authentication"
        Me.ckUseNTAuthentication.Size = New System.Drawing.Size(136, 18)
        Me.ckUseNTAuthentication.TabIndex = 1
        '
        'lblDefaultDatabase
        '
        Me.lblDefaultDatabase.BackColor = System.Drawing.Color.Transparent
        Me.lblDefaultDatabase.Location = New System.Drawing.Point(16, 139)
        Me.lblDefaultDatabase.Name = "lblDefaultDatabase"
        Me.lblDefaultDatabase.Size = New System.Drawing.Size(112, 16)
        Me.lblDefaultDatabase.TabIndex = 7
        Me.lblDefaultDatabase.Text = "DataBase:"
        '
        'txtDefaultDatabase
        '
        Me.txtDefaultDatabase.EditValue = ""
        Me.txtDefaultDatabase.Location = New System.Drawing.Point(136, 136)
        Me.txtDefaultDatabase.Name = "txtDefaultDatabase"
        Me.txtDefaultDatabase.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.txtDefaultDatabase.Properties.MaxLength = 32
        Me.txtDefaultDatabase.Size = New System.Drawing.Size(168, 20)
        Me.txtDefaultDatabase.TabIndex = 4
        '
        'pnlAuthenticateSQLUser
        '
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.lblUserID)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.txtUserID)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.lblSQLPassword)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.txtUserPassword)
        Me.pnlAuthenticateSQLUser.Location = New System.Drawing.Point(8, 64)
        Me.pnlAuthenticateSQLUser.Name = "pnlAuthenticateSQLUser"
        Me.pnlAuthenticateSQLUser.Size = New System.Drawing.Size(312, 64)
        Me.pnlAuthenticateSQLUser.TabIndex = 10
        '
        'ErrorProvider
        '
        Me.ErrorProvider.ContainerControl = Me
        '
        'SQLConnection
        '
        Me.Controls.Add(Me.pnlAuthenticateSQLUser)
        Me.Controls.Add(Me.txtDefaultDatabase)
        Me.Controls.Add(Me.lblDefaultDatabase)
        Me.Controls.Add(Me.ckUseNTAuthentication)
        Me.Controls.Add(Me.lblSQLServerName)
        Me.Controls.Add(Me.txtServerName)
        Me.Name = "SQLConnection"
        Me.Size = New System.Drawing.Size(328, 176)
        CType(Me.txtServerName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ckUseNTAuthentication.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDefaultDatabase.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlAuthenticateSQLUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAuthenticateSQLUser.ResumeLayout(False)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents txtUserID As DevExpress.XtraEditors.TextEdit
    Private WithEvents txtDefaultDatabase As DevExpress.XtraEditors.ComboBoxEdit
    Private WithEvents txtServerName As DevExpress.XtraEditors.ButtonEdit
    Private WithEvents txtUserPassword As DevExpress.XtraEditors.TextEdit
    Private WithEvents lblSQLServerName As System.Windows.Forms.Label
    Private WithEvents lblUserID As System.Windows.Forms.Label
    Private WithEvents lblSQLPassword As System.Windows.Forms.Label
    Private WithEvents ckUseNTAuthentication As DevExpress.XtraEditors.CheckEdit
    Private WithEvents lblDefaultDatabase As System.Windows.Forms.Label
    Private WithEvents pnlAuthenticateSQLUser As DevExpress.XtraEditors.PanelControl
    Private WithEvents ErrorProvider As System.Windows.Forms.ErrorProvider

End Class
End Namespace

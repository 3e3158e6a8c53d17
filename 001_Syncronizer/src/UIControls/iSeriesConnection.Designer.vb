Namespace UIControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class iSeriesConnection
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents txtUserID As DevExpress.XtraEditors.TextEdit
    Private WithEvents txtServerName As DevExpress.XtraEditors.ButtonEdit
    Private WithEvents txtUserPassword As DevExpress.XtraEditors.TextEdit
    Private WithEvents lblSQLServerName As Label
    Private WithEvents lblUserID As Label
    Private WithEvents lblSQLPassword As Label
    Private WithEvents ckOverrideDefaultLibrary As DevExpress.XtraEditors.CheckEdit
    Private WithEvents lblDefaultDatabase As Label
    Private WithEvents pnlAuthenticateSQLUser As DevExpress.XtraEditors.PanelControl
    Friend WithEvents cboConnectionType As DevExpress.XtraEditors.ComboBoxEdit
    Private WithEvents lblConnectionType As Label
    Private WithEvents txtdefaultlibrary As DevExpress.XtraEditors.TextEdit

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private WithEvents ErrorProvider As ErrorProvider

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(iSeriesConnection))
        Me.txtServerName = New DevExpress.XtraEditors.ButtonEdit()
        Me.lblSQLServerName = New System.Windows.Forms.Label()
        Me.lblUserID = New System.Windows.Forms.Label()
        Me.txtUserID = New DevExpress.XtraEditors.TextEdit()
        Me.lblSQLPassword = New System.Windows.Forms.Label()
        Me.txtUserPassword = New DevExpress.XtraEditors.TextEdit()
        Me.ckOverrideDefaultLibrary = New DevExpress.XtraEditors.CheckEdit()
        Me.lblDefaultDatabase = New System.Windows.Forms.Label()
        Me.pnlAuthenticateSQLUser = New DevExpress.XtraEditors.PanelControl()
        Me.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.lblConnectionType = New System.Windows.Forms.Label()
        Me.cboConnectionType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtdefaultlibrary = New DevExpress.XtraEditors.TextEdit()
        CType(Me.txtServerName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ckOverrideDefaultLibrary.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlAuthenticateSQLUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAuthenticateSQLUser.SuspendLayout()
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboConnectionType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtdefaultlibrary.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtServerName
        '
        Me.txtServerName.EditValue = ""
        Me.txtServerName.Location = New System.Drawing.Point(114, 18)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, CType(resources.GetObject("txtServerName.Properties.Buttons"), System.Drawing.Image), Nothing)})
        Me.txtServerName.Properties.MaxLength = 32
        Me.txtServerName.Size = New System.Drawing.Size(189, 22)
        Me.txtServerName.TabIndex = 0
        '
        'lblSQLServerName
        '
        Me.lblSQLServerName.BackColor = System.Drawing.Color.Transparent
        Me.lblSQLServerName.Location = New System.Drawing.Point(15, 18)
        Me.lblSQLServerName.Name = "lblSQLServerName"
        Me.lblSQLServerName.Size = New System.Drawing.Size(80, 16)
        Me.lblSQLServerName.TabIndex = 1
        Me.lblSQLServerName.Text = "iSeries Server:"
        '
        'lblUserID
        '
        Me.lblUserID.Location = New System.Drawing.Point(8, 11)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(72, 16)
        Me.lblUserID.TabIndex = 2
        Me.lblUserID.Text = "User ID:"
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
        Me.lblSQLPassword.Text = "User Password:"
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
        'ckOverrideDefaultLibrary
        '
        Me.ckOverrideDefaultLibrary.Location = New System.Drawing.Point(16, 145)
        Me.ckOverrideDefaultLibrary.Name = "ckOverrideDefaultLibrary"
        Me.ckOverrideDefaultLibrary.Properties.Caption = "Override Default Library"
        Me.ckOverrideDefaultLibrary.Size = New System.Drawing.Size(136, 18)
        Me.ckOverrideDefaultLibrary.TabIndex = 1
        '
        'lblDefaultDatabase
        '
        Me.lblDefaultDatabase.BackColor = System.Drawing.Color.Transparent
        Me.lblDefaultDatabase.Location = New System.Drawing.Point(34, 166)
        Me.lblDefaultDatabase.Name = "lblDefaultDatabase"
        Me.lblDefaultDatabase.Size = New System.Drawing.Size(53, 16)
        Me.lblDefaultDatabase.TabIndex = 7
        Me.lblDefaultDatabase.Text = "Library:"
        '
        'pnlAuthenticateSQLUser
        '
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.lblUserID)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.txtUserID)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.lblSQLPassword)
        Me.pnlAuthenticateSQLUser.Controls.Add(Me.txtUserPassword)
        Me.pnlAuthenticateSQLUser.Location = New System.Drawing.Point(18, 72)
        Me.pnlAuthenticateSQLUser.Name = "pnlAuthenticateSQLUser"
        Me.pnlAuthenticateSQLUser.Size = New System.Drawing.Size(301, 64)
        Me.pnlAuthenticateSQLUser.TabIndex = 10
        '
        'ErrorProvider
        '
        Me.ErrorProvider.ContainerControl = Me
        '
        'lblConnectionType
        '
        Me.lblConnectionType.BackColor = System.Drawing.Color.Transparent
        Me.lblConnectionType.Location = New System.Drawing.Point(15, 45)
        Me.lblConnectionType.Name = "lblConnectionType"
        Me.lblConnectionType.Size = New System.Drawing.Size(99, 16)
        Me.lblConnectionType.TabIndex = 12
        Me.lblConnectionType.Text = "Connection Type:"
        '
        'cboConnectionType
        '
        Me.cboConnectionType.Location = New System.Drawing.Point(114, 46)
        Me.cboConnectionType.Name = "cboConnectionType"
        Me.cboConnectionType.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboConnectionType.Size = New System.Drawing.Size(100, 20)
        Me.cboConnectionType.TabIndex = 13
        '
        'txtdefaultlibrary
        '
        Me.txtdefaultlibrary.EditValue = ""
        Me.txtdefaultlibrary.Location = New System.Drawing.Point(114, 163)
        Me.txtdefaultlibrary.Name = "txtdefaultlibrary"
        Me.txtdefaultlibrary.Properties.MaxLength = 12
        Me.txtdefaultlibrary.Size = New System.Drawing.Size(100, 20)
        Me.txtdefaultlibrary.TabIndex = 14
        '
        'iSeriesConnection
        '
        Me.Controls.Add(Me.txtdefaultlibrary)
        Me.Controls.Add(Me.cboConnectionType)
        Me.Controls.Add(Me.lblConnectionType)
        Me.Controls.Add(Me.pnlAuthenticateSQLUser)
        Me.Controls.Add(Me.lblDefaultDatabase)
        Me.Controls.Add(Me.ckOverrideDefaultLibrary)
        Me.Controls.Add(Me.lblSQLServerName)
        Me.Controls.Add(Me.txtServerName)
        Me.Name = "ISeriesConnection"
        Me.Size = New System.Drawing.Size(328, 200)
        CType(Me.txtServerName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ckOverrideDefaultLibrary.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlAuthenticateSQLUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAuthenticateSQLUser.ResumeLayout(False)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboConnectionType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtdefaultlibrary.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace

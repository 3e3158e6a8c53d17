Namespace license
Partial Class FrmLicenseActivationForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents LblLicenseCode As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LblLicenseType As System.Windows.Forms.Label
    Friend WithEvents CBOLicenseType As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ctlLicenseCode As Desaware.MachineLicense.CodeEntryControl
    Friend WithEvents btnActivate As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btncancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents txtLicContact As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtLicCompany As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtLicAddr1 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtLicaddr2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtliccity As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtlicstate As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtLicPhone As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtLicEmail As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblExplain As System.Windows.Forms.Label
    Friend WithEvents lblzip As System.Windows.Forms.Label
    Friend WithEvents lblstate As System.Windows.Forms.Label
    Friend WithEvents lblcity As System.Windows.Forms.Label
    Friend WithEvents lbladdr2 As System.Windows.Forms.Label
    Friend WithEvents lblemail As System.Windows.Forms.Label
    Friend WithEvents lblphone As System.Windows.Forms.Label
    Friend WithEvents lbladdr1 As System.Windows.Forms.Label
    Friend WithEvents lblcompany As System.Windows.Forms.Label
    Friend WithEvents LBLContact As System.Windows.Forms.Label
    Friend WithEvents txtLicZip As DevExpress.XtraEditors.TextEdit
    Friend WithEvents btnForceRemove As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lbllicenseStatus As System.Windows.Forms.RichTextBox
    Friend WithEvents lbllicstat As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmLicenseActivationForm))
        Me.ctlLicenseCode = New Desaware.MachineLicense.CodeEntryControl
        Me.LblLicenseCode = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtLicEmail = New DevExpress.XtraEditors.TextEdit
        Me.txtLicPhone = New DevExpress.XtraEditors.TextEdit
        Me.txtLicZip = New DevExpress.XtraEditors.TextEdit
        Me.txtlicstate = New DevExpress.XtraEditors.TextEdit
        Me.txtliccity = New DevExpress.XtraEditors.TextEdit
        Me.txtLicaddr2 = New DevExpress.XtraEditors.TextEdit
        Me.txtLicAddr1 = New DevExpress.XtraEditors.TextEdit
        Me.txtLicCompany = New DevExpress.XtraEditors.TextEdit
        Me.txtLicContact = New DevExpress.XtraEditors.TextEdit
        Me.lblzip = New System.Windows.Forms.Label
        Me.lblstate = New System.Windows.Forms.Label
        Me.lblcity = New System.Windows.Forms.Label
        Me.lbladdr2 = New System.Windows.Forms.Label
        Me.lblemail = New System.Windows.Forms.Label
        Me.lblphone = New System.Windows.Forms.Label
        Me.lbladdr1 = New System.Windows.Forms.Label
        Me.lblcompany = New System.Windows.Forms.Label
        Me.LBLContact = New System.Windows.Forms.Label
        Me.LblLicenseType = New System.Windows.Forms.Label
        Me.CBOLicenseType = New DevExpress.XtraEditors.ComboBoxEdit
        Me.btnActivate = New DevExpress.XtraEditors.SimpleButton
        Me.btncancel = New DevExpress.XtraEditors.SimpleButton
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider
        Me.lblExplain = New System.Windows.Forms.Label
        Me.btnForceRemove = New DevExpress.XtraEditors.SimpleButton
        Me.lbllicenseStatus = New System.Windows.Forms.RichTextBox
        Me.lbllicstat = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        CType(Me.txtLicEmail.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicPhone.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicZip.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtlicstate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtliccity.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicaddr2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicAddr1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicCompany.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLicContact.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CBOLicenseType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ctlLicenseCode
        '
        Me.ctlLicenseCode.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ctlLicenseCode.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.ctlLicenseCode.License = Nothing
        Me.ctlLicenseCode.Location = New System.Drawing.Point(128, 80)
        Me.ctlLicenseCode.Name = "ctlLicenseCode"
        Me.ctlLicenseCode.Size = New System.Drawing.Size(353, 20)
        Me.ctlLicenseCode.TabIndex = 2
        '
        'LblLicenseCode
        '
        Me.LblLicenseCode.BackColor = System.Drawing.Color.Transparent
        Me.LblLicenseCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLicenseCode.Location = New System.Drawing.Point(32, 80)
        Me.LblLicenseCode.Name = "LblLicenseCode"
        Me.LblLicenseCode.Size = New System.Drawing.Size(80, 15)
        Me.LblLicenseCode.TabIndex = 1
        Me.LblLicenseCode.Text = "License Code:"
        Me.LblLicenseCode.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.txtLicEmail)
        Me.GroupBox1.Controls.Add(Me.txtLicPhone)
        Me.GroupBox1.Controls.Add(Me.txtLicZip)
        Me.GroupBox1.Controls.Add(Me.txtlicstate)
        Me.GroupBox1.Controls.Add(Me.txtliccity)
        Me.GroupBox1.Controls.Add(Me.txtLicaddr2)
        Me.GroupBox1.Controls.Add(Me.txtLicAddr1)
        Me.GroupBox1.Controls.Add(Me.txtLicCompany)
        Me.GroupBox1.Controls.Add(Me.txtLicContact)
        Me.GroupBox1.Controls.Add(Me.lblzip)
        Me.GroupBox1.Controls.Add(Me.lblstate)
        Me.GroupBox1.Controls.Add(Me.lblcity)
        Me.GroupBox1.Controls.Add(Me.lbladdr2)
        Me.GroupBox1.Controls.Add(Me.lblemail)
        Me.GroupBox1.Controls.Add(Me.lblphone)
        Me.GroupBox1.Controls.Add(Me.lbladdr1)
        Me.GroupBox1.Controls.Add(Me.lblcompany)
        Me.GroupBox1.Controls.Add(Me.LBLContact)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(8, 112)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(336, 272)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Registration information "
        '
        'txtLicEmail
        '
        Me.txtLicEmail.EditValue = ""
        Me.txtLicEmail.Location = New System.Drawing.Point(96, 240)
        Me.txtLicEmail.Name = "txtLicEmail"
        Me.txtLicEmail.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicEmail.Properties.MaxLength = 80
        Me.txtLicEmail.Size = New System.Drawing.Size(224, 22)
        Me.txtLicEmail.TabIndex = 11
        '
        'txtLicPhone
        '
        Me.txtLicPhone.EditValue = ""
        Me.txtLicPhone.Location = New System.Drawing.Point(96, 216)
        Me.txtLicPhone.Name = "txtLicPhone"
        Me.txtLicPhone.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicPhone.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicPhone.Properties.MaxLength = 30
        Me.txtLicPhone.Size = New System.Drawing.Size(224, 22)
        Me.txtLicPhone.TabIndex = 10
        '
        'txtLicZip
        '
        Me.txtLicZip.EditValue = ""
        Me.txtLicZip.Location = New System.Drawing.Point(96, 168)
        Me.txtLicZip.Name = "txtLicZip"
        Me.txtLicZip.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicZip.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicZip.Properties.MaxLength = 20
        Me.txtLicZip.Size = New System.Drawing.Size(224, 22)
        Me.txtLicZip.TabIndex = 9
        '
        'txtlicstate
        '
        Me.txtlicstate.EditValue = ""
        Me.txtlicstate.Location = New System.Drawing.Point(96, 144)
        Me.txtlicstate.Name = "txtlicstate"
        Me.txtlicstate.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtlicstate.Properties.Appearance.Options.UseBackColor = True
        Me.txtlicstate.Properties.MaxLength = 15
        Me.txtlicstate.Size = New System.Drawing.Size(224, 22)
        Me.txtlicstate.TabIndex = 8
        '
        'txtliccity
        '
        Me.txtliccity.EditValue = ""
        Me.txtliccity.Location = New System.Drawing.Point(96, 120)
        Me.txtliccity.Name = "txtliccity"
        Me.txtliccity.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtliccity.Properties.Appearance.Options.UseBackColor = True
        Me.txtliccity.Properties.MaxLength = 30
        Me.txtliccity.Size = New System.Drawing.Size(224, 22)
        Me.txtliccity.TabIndex = 7
        '
        'txtLicaddr2
        '
        Me.txtLicaddr2.EditValue = ""
        Me.txtLicaddr2.Location = New System.Drawing.Point(96, 96)
        Me.txtLicaddr2.Name = "txtLicaddr2"
        Me.txtLicaddr2.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicaddr2.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicaddr2.Properties.MaxLength = 50
        Me.txtLicaddr2.Size = New System.Drawing.Size(224, 22)
        Me.txtLicaddr2.TabIndex = 6
        '
        'txtLicAddr1
        '
        Me.txtLicAddr1.EditValue = ""
        Me.txtLicAddr1.Location = New System.Drawing.Point(96, 72)
        Me.txtLicAddr1.Name = "txtLicAddr1"
        Me.txtLicAddr1.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicAddr1.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicAddr1.Properties.MaxLength = 50
        Me.txtLicAddr1.Size = New System.Drawing.Size(224, 22)
        Me.txtLicAddr1.TabIndex = 5
        '
        'txtLicCompany
        '
        Me.txtLicCompany.EditValue = ""
        Me.txtLicCompany.Location = New System.Drawing.Point(96, 48)
        Me.txtLicCompany.Name = "txtLicCompany"
        Me.txtLicCompany.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.txtLicCompany.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicCompany.Properties.MaxLength = 50
        Me.txtLicCompany.Size = New System.Drawing.Size(224, 22)
        Me.txtLicCompany.TabIndex = 4
        '
        'txtLicContact
        '
        Me.txtLicContact.EditValue = ""
        Me.txtLicContact.Location = New System.Drawing.Point(96, 24)
        Me.txtLicContact.Name = "txtLicContact"
        Me.txtLicContact.Properties.Appearance.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.txtLicContact.Properties.Appearance.Options.UseBackColor = True
        Me.txtLicContact.Properties.MaxLength = 50
        Me.txtLicContact.Size = New System.Drawing.Size(224, 22)
        Me.txtLicContact.TabIndex = 3
        '
        'lblzip
        '
        Me.lblzip.BackColor = System.Drawing.Color.Transparent
        Me.lblzip.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblzip.Location = New System.Drawing.Point(40, 168)
        Me.lblzip.Name = "lblzip"
        Me.lblzip.Size = New System.Drawing.Size(48, 23)
        Me.lblzip.TabIndex = 12
        Me.lblzip.Text = "Zip:"
        Me.lblzip.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblstate
        '
        Me.lblstate.BackColor = System.Drawing.Color.Transparent
        Me.lblstate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblstate.Location = New System.Drawing.Point(0, 144)
        Me.lblstate.Name = "lblstate"
        Me.lblstate.Size = New System.Drawing.Size(88, 16)
        Me.lblstate.TabIndex = 10
        Me.lblstate.Text = "State:"
        Me.lblstate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblcity
        '
        Me.lblcity.BackColor = System.Drawing.Color.Transparent
        Me.lblcity.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcity.Location = New System.Drawing.Point(48, 120)
        Me.lblcity.Name = "lblcity"
        Me.lblcity.Size = New System.Drawing.Size(40, 16)
        Me.lblcity.TabIndex = 8
        Me.lblcity.Text = "City:"
        Me.lblcity.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbladdr2
        '
        Me.lbladdr2.BackColor = System.Drawing.Color.Transparent
        Me.lbladdr2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbladdr2.Location = New System.Drawing.Point(24, 96)
        Me.lbladdr2.Name = "lbladdr2"
        Me.lbladdr2.Size = New System.Drawing.Size(64, 23)
        Me.lbladdr2.TabIndex = 6
        Me.lbladdr2.Text = "Address2:"
        Me.lbladdr2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblemail
        '
        Me.lblemail.BackColor = System.Drawing.Color.Transparent
        Me.lblemail.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblemail.Location = New System.Drawing.Point(8, 240)
        Me.lblemail.Name = "lblemail"
        Me.lblemail.Size = New System.Drawing.Size(84, 23)
        Me.lblemail.TabIndex = 18
        Me.lblemail.Text = "Email:"
        Me.lblemail.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblphone
        '
        Me.lblphone.BackColor = System.Drawing.Color.Transparent
        Me.lblphone.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblphone.Location = New System.Drawing.Point(8, 216)
        Me.lblphone.Name = "lblphone"
        Me.lblphone.Size = New System.Drawing.Size(84, 23)
        Me.lblphone.TabIndex = 16
        Me.lblphone.Text = "Phone:"
        Me.lblphone.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbladdr1
        '
        Me.lbladdr1.BackColor = System.Drawing.Color.Transparent
        Me.lbladdr1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbladdr1.Location = New System.Drawing.Point(24, 72)
        Me.lbladdr1.Name = "lbladdr1"
        Me.lbladdr1.Size = New System.Drawing.Size(64, 23)
        Me.lbladdr1.TabIndex = 4
        Me.lbladdr1.Text = "Address1:"
        Me.lbladdr1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblcompany
        '
        Me.lblcompany.BackColor = System.Drawing.Color.Transparent
        Me.lblcompany.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcompany.Location = New System.Drawing.Point(24, 48)
        Me.lblcompany.Name = "lblcompany"
        Me.lblcompany.Size = New System.Drawing.Size(64, 23)
        Me.lblcompany.TabIndex = 2
        Me.lblcompany.Text = "Company:"
        Me.lblcompany.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LBLContact
        '
        Me.LBLContact.BackColor = System.Drawing.Color.Transparent
        Me.LBLContact.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLContact.Location = New System.Drawing.Point(24, 24)
        Me.LBLContact.Name = "LBLContact"
        Me.LBLContact.Size = New System.Drawing.Size(64, 23)
        Me.LBLContact.TabIndex = 0
        Me.LBLContact.Text = "Contact:"
        Me.LBLContact.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblLicenseType
        '
        Me.LblLicenseType.BackColor = System.Drawing.Color.Transparent
        Me.LblLicenseType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLicenseType.Location = New System.Drawing.Point(48, 48)
        Me.LblLicenseType.Name = "LblLicenseType"
        Me.LblLicenseType.Size = New System.Drawing.Size(64, 15)
        Me.LblLicenseType.TabIndex = 5
        Me.LblLicenseType.Text = "Product: "
        Me.LblLicenseType.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CBOLicenseType
        '
        Me.CBOLicenseType.EditValue = ""
        Me.CBOLicenseType.Location = New System.Drawing.Point(128, 48)
        Me.CBOLicenseType.Name = "CBOLicenseType"
        Me.CBOLicenseType.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.CBOLicenseType.Properties.Appearance.Options.UseBackColor = True
        Me.CBOLicenseType.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CBOLicenseType.Properties.DropDownRows = 10
        Me.CBOLicenseType.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.CBOLicenseType.Size = New System.Drawing.Size(520, 22)
        Me.CBOLicenseType.TabIndex = 1
        '
        'btnActivate
        '
        Me.btnActivate.Location = New System.Drawing.Point(528, 80)
        Me.btnActivate.Name = "btnActivate"
        Me.btnActivate.Size = New System.Drawing.Size(120, 21)
        Me.btnActivate.TabIndex = 12
        Me.btnActivate.Text = "Activate"
        '
        'btncancel
        '
        Me.btncancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btncancel.Location = New System.Drawing.Point(528, 368)
        Me.btncancel.Name = "btncancel"
        Me.btncancel.Size = New System.Drawing.Size(120, 21)
        Me.btncancel.TabIndex = 15
        Me.btncancel.Text = "Close"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'lblExplain
        '
        Me.lblExplain.BackColor = System.Drawing.Color.Transparent
        Me.lblExplain.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplain.Location = New System.Drawing.Point(16, 8)
        Me.lblExplain.Name = "lblExplain"
        Me.lblExplain.Size = New System.Drawing.Size(624, 32)
        Me.lblExplain.TabIndex = 13
        Me.lblExplain.Text = "Select product, enter the license code or leave blank for a demonstration license" & _
            ", click the ""Activate"" button."
        Me.lblExplain.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'btnForceRemove
        '
        Me.btnForceRemove.Location = New System.Drawing.Point(528, 104)
        Me.btnForceRemove.Name = "btnForceRemove"
        Me.btnForceRemove.Size = New System.Drawing.Size(120, 21)
        Me.btnForceRemove.TabIndex = 17
        Me.btnForceRemove.Text = "Remove License"
        '
        'lbllicenseStatus
        '
        Me.lbllicenseStatus.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lbllicenseStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbllicenseStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbllicenseStatus.Location = New System.Drawing.Point(352, 152)
        Me.lbllicenseStatus.Name = "lbllicenseStatus"
        Me.lbllicenseStatus.ReadOnly = True
        Me.lbllicenseStatus.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.lbllicenseStatus.Size = New System.Drawing.Size(296, 208)
        Me.lbllicenseStatus.TabIndex = 19
        Me.lbllicenseStatus.Text = "License Status"
        '
        'lbllicstat
        '
        Me.lbllicstat.BackColor = System.Drawing.Color.Transparent
        Me.lbllicstat.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbllicstat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbllicstat.Location = New System.Drawing.Point(352, 136)
        Me.lbllicstat.Name = "lbllicstat"
        Me.lbllicstat.Size = New System.Drawing.Size(296, 16)
        Me.lbllicstat.TabIndex = 20
        Me.lbllicstat.Text = "License Status"
        Me.lbllicstat.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'FrmLicenseActivationForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.ControlLight
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.CancelButton = Me.btncancel
        Me.ClientSize = New System.Drawing.Size(658, 394)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbllicstat)
        Me.Controls.Add(Me.lbllicenseStatus)
        Me.Controls.Add(Me.btnForceRemove)
        Me.Controls.Add(Me.lblExplain)
        Me.Controls.Add(Me.btncancel)
        Me.Controls.Add(Me.btnActivate)
        Me.Controls.Add(Me.CBOLicenseType)
        Me.Controls.Add(Me.LblLicenseType)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.LblLicenseCode)
        Me.Controls.Add(Me.ctlLicenseCode)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(664, 416)
        Me.MinimumSize = New System.Drawing.Size(664, 416)
        Me.Name = "FrmLicenseActivationForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "License Activation Manager "
        Me.TransparencyKey = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.txtLicEmail.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicPhone.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicZip.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtlicstate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtliccity.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicaddr2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicAddr1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicCompany.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLicContact.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CBOLicenseType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace

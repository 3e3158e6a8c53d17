' Stand-in for DevExpress WinForms (DevExpress.XtraEditors): the editors as thin subclasses of the Windows Forms controls.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors
    ''' <summary>An editor that takes its settings from a Properties object.</summary>
    Friend Interface IEditOwner
        Sub ApplyProperties()
    End Interface

    Public Class XtraUserControl
        Inherits UserControl
    End Class

    ''' <summary>A text box whose Text and EditValue are one value; Modified tells of edits by the user only.</summary>
    Public Class TextEdit
        Inherits TextBox
        Implements IEditOwner
        Private ReadOnly _Properties As RepositoryItemTextEdit
        Private _codeChange As Boolean
        Public Shadows Event Modified As EventHandler

        Public Sub New()
            _Properties = CreateProperties()
            _Properties.Owner = Me
        End Sub

        Protected Overridable Function CreateProperties() As RepositoryItemTextEdit
            Return New RepositoryItemTextEdit
        End Function

        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return _Properties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return Text
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, String.Empty, value.ToString())
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                _codeChange = True
                Try
                    MyBase.Text = value
                Finally
                    _codeChange = False
                End Try
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If Not _codeChange Then RaiseEvent Modified(Me, EventArgs.Empty)
        End Sub

        Friend Overridable Sub ApplyProperties() Implements IEditOwner.ApplyProperties
            MaxLength = If(_Properties.MaxLength > 0, _Properties.MaxLength, 32767)
            PasswordChar = _Properties.PasswordChar
            If _Properties.Appearance.Options.UseBackColor Then BackColor = _Properties.Appearance.BackColor
        End Sub
    End Class

    ''' <summary>A TextEdit with buttons inside its right edge; a click raises ButtonClick.</summary>
    Public Class ButtonEdit
        Inherits TextEdit
        Private _shown As Integer
        Public Event ButtonClick As ButtonPressedEventHandler

        Protected Overrides Function CreateProperties() As RepositoryItemTextEdit
            Return New RepositoryItemButtonEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return CType(MyBase.Properties, RepositoryItemButtonEdit)
            End Get
        End Property

        Friend Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            Do While _shown < Properties.Buttons.Count
                Dim eb As EditorButton = Properties.Buttons(_shown)
                Dim b As New Button With {.Dock = DockStyle.Right, .Width = 20, .TabStop = False, .Cursor = Cursors.Default}
                If eb.Image IsNot Nothing Then b.Image = eb.Image Else b.Text = If(eb.Kind = ButtonPredefines.Combo, "v", "...")
                AddHandler b.Click, Sub() RaiseEvent ButtonClick(Me, New ButtonPressedEventArgs)
                Controls.Add(b)
                _shown += 1
            Loop
        End Sub
    End Class

    ''' <summary>A combo box over Properties.Items. SelectedIndex is -1 when nothing is selected, and an index past the
    ''' list selects nothing; Modified tells of edits and choices by the user only.</summary>
    Public Class ComboBoxEdit
        Inherits ComboBox
        Implements IEditOwner
        Private ReadOnly _Properties As RepositoryItemComboBox
        Public Event Modified As EventHandler

        Public Sub New()
            _Properties = New RepositoryItemComboBox(MyBase.Items)
            _Properties.Owner = Me
        End Sub

        Public ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return _Properties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return If(SelectedIndex >= 0, SelectedItem, Text)
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, String.Empty, value.ToString())
            End Set
        End Property

        Public Overrides Property SelectedIndex As Integer
            Get
                Return MyBase.SelectedIndex
            End Get
            Set(value As Integer)
                If value >= Items.Count Then value = -1
                MyBase.SelectedIndex = value
            End Set
        End Property

        Protected Overrides Sub OnTextUpdate(e As EventArgs)
            MyBase.OnTextUpdate(e)
            RaiseEvent Modified(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnSelectionChangeCommitted(e As EventArgs)
            MyBase.OnSelectionChangeCommitted(e)
            RaiseEvent Modified(Me, EventArgs.Empty)
        End Sub

        Friend Sub ApplyProperties() Implements IEditOwner.ApplyProperties
            DropDownStyle = If(_Properties.TextEditStyle = TextEditStyles.HideTextEditor, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
            MaxLength = _Properties.MaxLength
            MaxDropDownItems = Math.Max(1, _Properties.DropDownRows)
            If _Properties.Appearance.Options.UseBackColor Then BackColor = _Properties.Appearance.BackColor
        End Sub
    End Class

    ''' <summary>A check box captioned by Properties.Caption; Modified tells of toggles by the user only.</summary>
    Public Class CheckEdit
        Inherits CheckBox
        Implements IEditOwner
        Public ReadOnly Property Properties As New RepositoryItemCheckEdit
        Public Event Modified As EventHandler

        Public Sub New()
            Properties.Owner = Me
            ApplyProperties()
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            RaiseEvent Modified(Me, EventArgs.Empty)
        End Sub

        Friend Sub ApplyProperties() Implements IEditOwner.ApplyProperties
            Text = Properties.Caption
        End Sub
    End Class

    ''' <summary>A label that sizes itself to its text.</summary>
    Public Class LabelControl
        Inherits Label

        Public Sub New()
            AutoSize = True
        End Sub
    End Class

    ''' <summary>A bordered panel; disabling it disables its children.</summary>
    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize

        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class SimpleButton
        Inherits Button

        Public Sub New()
            ' The designers make buttons 21 px high; Mono's Button shows no caption below 22 px unless the text may
            ' use the border area.
            Padding = New Padding(0, -2, 0, -2)
        End Sub
    End Class

    ''' <summary>A list box; with no data source, SelectedValue is the selected item itself.</summary>
    Public Class ListBoxControl
        Inherits ListBox
        Implements ISupportInitialize

        Public Shadows ReadOnly Property SelectedValue As Object
            Get
                Return SelectedItem
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A filter editor; only its list of columns is used.</summary>
    Public Class FilterControl
        Inherits Control
        Public ReadOnly Property FilterColumns As New FilterColumnCollection
    End Class
End Namespace

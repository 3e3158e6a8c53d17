' Stand-in for DevExpress WinForms (DevExpress.XtraEditors.Repository): the Properties objects of the editors.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Repository
    ''' <summary>Settings of an editor. Each change is applied to the owning control, or once at EndInit inside a designer's BeginInit/EndInit.</summary>
    Public Class RepositoryItem
        Implements ISupportInitialize
        Friend Owner As IEditOwner
        Private _initDepth As Integer

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _initDepth += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _initDepth > 0 Then _initDepth -= 1
            OnChanged()
        End Sub

        Protected Sub OnChanged()
            If _initDepth = 0 AndAlso Owner IsNot Nothing Then Owner.ApplyProperties()
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Private _MaxLength As Integer
        Private _PasswordChar As Char
        Public ReadOnly Property Appearance As New AppearanceObject

        Public Property MaxLength As Integer
            Get
                Return _MaxLength
            End Get
            Set(value As Integer)
                _MaxLength = value
                OnChanged()
            End Set
        End Property

        Public Property PasswordChar As Char
            Get
                Return _PasswordChar
            End Get
            Set(value As Char)
                _PasswordChar = value
                OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Buttons As New EditorButtonCollection

        Public Sub New()
            Buttons.Changed = AddressOf OnChanged
        End Sub
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit
        Private _TextEditStyle As TextEditStyles
        Public ReadOnly Property Items As ComboBoxItemCollection
        Public Property DropDownRows As Integer = 7

        Public Sub New()
            Me.New(New ArrayList)
        End Sub

        Friend Sub New(list As IList)
            Items = New ComboBoxItemCollection(list)
        End Sub

        Public Property TextEditStyle As TextEditStyles
            Get
                Return _TextEditStyle
            End Get
            Set(value As TextEditStyles)
                _TextEditStyle = value
                OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Private _Caption As String = "Check"

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value
                OnChanged()
            End Set
        End Property
    End Class
End Namespace

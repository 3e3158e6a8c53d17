' Stand-in for DevExpress WinForms (DevExpress.XtraEditors.Controls): editor buttons and their event.
Imports System.Collections.ObjectModel

Namespace DevExpress.XtraEditors.Controls
    Public Enum ButtonPredefines
        Ellipsis
        Combo
        Glyph
    End Enum

    Public Enum TextEditStyles
        Standard
        HideTextEditor
    End Enum

    ''' <summary>A button shown inside a ButtonEdit: "..." by default, or the given glyph image.</summary>
    Public Class EditorButton
        Public ReadOnly Property Kind As ButtonPredefines
        Public ReadOnly Property Image As Image

        Public Sub New()
            Me.New(ButtonPredefines.Ellipsis, Nothing, Nothing)
        End Sub

        Public Sub New(kind As ButtonPredefines)
            Me.New(kind, Nothing, Nothing)
        End Sub

        Public Sub New(kind As ButtonPredefines, image As Image, toolTip As DevExpress.Utils.SuperToolTip)
            Me.Kind = kind
            Me.Image = image
        End Sub
    End Class

    Public Class EditorButtonCollection
        Inherits Collection(Of EditorButton)
        Friend Changed As Action

        Public Sub AddRange(buttons As EditorButton())
            For Each b As EditorButton In buttons
                Add(b)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As EditorButton)
            MyBase.InsertItem(index, item)
            If Changed IsNot Nothing Then Changed()
        End Sub
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ButtonPressedEventHandler(sender As Object, e As ButtonPressedEventArgs)
End Namespace

Namespace DevExpress.XtraEditors.Controls
    ''' <summary>The items of a combo box editor: the ComboBox's own list, or a free list for a repository item.</summary>
    Public Class ComboBoxItemCollection
        Private ReadOnly _list As IList

        Friend Sub New(list As IList)
            _list = list
        End Sub

        Public Function Add(item As Object) As Integer
            Return _list.Add(item)
        End Function

        Public Sub AddRange(items As ICollection)
            For Each item As Object In items
                _list.Add(item)
            Next
        End Sub

        Public Sub Clear()
            _list.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return _list(index)
            End Get
        End Property
    End Class
End Namespace

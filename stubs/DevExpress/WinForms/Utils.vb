' Stand-in for DevExpress WinForms (DevExpress.Utils, DevExpress.LookAndFeel): tool tips, appearance and skins as the callers use them.
Namespace DevExpress.Utils
    ''' <summary>Tool tip of an editor button; only passed as Nothing.</summary>
    Public Class SuperToolTip
    End Class

    ''' <summary>Colours of an editor, applied to the control when the owning Properties end their initialisation.</summary>
    Public Class AppearanceObject
        Public Property BackColor As Color
        Public ReadOnly Property Options As New AppearanceOptions
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    ''' <summary>Skin settings; Windows Forms keeps its own look, so these are only kept.</summary>
    Public Class UserLookAndFeel
        Public Property SkinName As String = "DevExpress Style"
        Public Property UseWindowsXPTheme As Boolean
    End Class

    ''' <summary>Application-wide skin component placed on a designer surface.</summary>
    Public Class DefaultLookAndFeel
        Inherits Component
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub
    End Class
End Namespace

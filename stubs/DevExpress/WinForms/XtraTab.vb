' Stand-in for DevExpress WinForms (DevExpress.XtraTab): a tab control whose pages can be disabled or hidden.

Namespace DevExpress.XtraTab
    ''' <summary>A TabControl; TabPages holds every page, hidden ones included, and the tab strip shows the visible ones.</summary>
    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize
        Public Shadows ReadOnly Property TabPages As XtraTabPageCollection

        Public Sub New()
            TabPages = New XtraTabPageCollection(Me)
        End Sub

        Friend Sub ShowPages()
            MyBase.TabPages.Clear()
            For Each page As XtraTabPage In TabPages
                If page.PageVisible Then MyBase.TabPages.Add(page)
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class XtraTabPage
        Inherits TabPage
        Friend Owner As XtraTabControl
        Private _PageVisible As Boolean = True

        Public Property PageEnabled As Boolean
            Get
                Return Enabled
            End Get
            Set(value As Boolean)
                Enabled = value
            End Set
        End Property

        Public Property PageVisible As Boolean
            Get
                Return _PageVisible
            End Get
            Set(value As Boolean)
                _PageVisible = value
                If Owner IsNot Nothing Then Owner.ShowPages()
            End Set
        End Property
    End Class

    Public Class XtraTabPageCollection
        Implements IEnumerable
        Private ReadOnly _owner As XtraTabControl
        Private ReadOnly _pages As New List(Of XtraTabPage)

        Friend Sub New(owner As XtraTabControl)
            _owner = owner
        End Sub

        ''' <summary>Appends a page captioned text and returns it.</summary>
        Public Function Add(text As String) As XtraTabPage
            Dim page As New XtraTabPage With {.Text = text, .Owner = _owner}
            _pages.Add(page)
            _owner.ShowPages()
            Return page
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _pages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As XtraTabPage
            Get
                Return _pages(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _pages.GetEnumerator()
        End Function
    End Class
End Namespace

Imports DevExpress
Namespace UIControls
Public Class SMTPConnection

#Region "Const UseDataBaseDefaultText"

    Const ConstUseDataBaseDefaultText As String = "<Use Default>"

#End Region

    ''' <summary>
    ''' Controls stay Nothing until InitializeComponent runs, so access them only afterward.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 

    End Sub

End Class
End Namespace

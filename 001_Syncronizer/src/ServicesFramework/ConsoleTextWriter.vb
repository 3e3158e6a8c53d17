Imports System.IO
Imports System.Text

Namespace ServicesFramework
    ''' <summary>
    ''' Console output for the log window: keeps what is written and raises OnTextChanged with the
    ''' whole text after each write.
    ''' </summary>
    Public Class ConsoleTextWriter
        Inherits TextWriter

        Public Event OnTextChanged(ByVal [text] As String)

        Private _text As New StringBuilder

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return Encoding.Unicode
            End Get
        End Property

        Public Overrides Sub Write(ByVal value As Char)
            Append(value.ToString)
        End Sub

        Public Overrides Sub Write(ByVal value As String)
            Append(value)
        End Sub

        Public Overrides Sub Write(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
            Append(New String(buffer, index, count))
        End Sub

        Private Sub Append(ByVal value As String)
            If String.IsNullOrEmpty(value) Then Exit Sub
            SyncLock _text
                _text.Append(value)
                RaiseEvent OnTextChanged(_text.ToString)
            End SyncLock
        End Sub
    End Class
End Namespace

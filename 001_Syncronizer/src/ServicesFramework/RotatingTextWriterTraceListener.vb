Imports System.IO

Namespace ServicesFramework
    ''' <summary>
    ''' Trace listener that writes a log file and, once the file has grown past MaxFileSize, moves
    ''' it to "name.1.ext" (replacing the previous one) and starts a new file. The file stays open
    ''' for shared reading, writing and deleting, so the log can be read or deleted meanwhile.
    ''' </summary>
    Public Class RotatingTextWriterTraceListener
        Inherits TextWriterTraceListener

        Private _fileName As String
        Private Const MaxFileSize As Long = 10 * 1024 * 1024

        Public Sub New(ByVal fileName As String)
            MyBase.New()
            _fileName = fileName
        End Sub

        Public Overrides Sub Write(ByVal message As String)
            SyncLock Me
                OpenFile()
                MyBase.Write(message)
            End SyncLock
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
            SyncLock Me
                OpenFile()
                MyBase.WriteLine(message)
            End SyncLock
        End Sub

        ' Opens the file on first use, and rotates it when it has grown past the size.
        Private Sub OpenFile()
            If Not Writer Is Nothing Then
                Writer.Flush()
                If CType(Writer, StreamWriter).BaseStream.Length < MaxFileSize Then Exit Sub
                Writer.Close()
                Writer = Nothing
                Dim oldFile As String = Path.Combine(Path.GetDirectoryName(_fileName), _
                    Path.GetFileNameWithoutExtension(_fileName) & ".1" & Path.GetExtension(_fileName))
                If File.Exists(oldFile) Then File.Delete(oldFile)
                If File.Exists(_fileName) Then File.Move(_fileName, oldFile)
            End If
            Dim stream As New FileStream(_fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
            Writer = New StreamWriter(stream)
        End Sub
    End Class
End Namespace

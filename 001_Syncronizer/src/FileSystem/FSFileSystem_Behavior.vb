' Builds the file-system helper and sets its starting directory. Only the parameterless form also
' seeds the default masks, "*.*" for files and "*" for directories. It also appends one file's raw
' bytes onto the end of another.
Imports System.IO
Imports System.Collections.Specialized

Namespace FileSystem
Partial Public Class FSFileSystem

#Region " FileSystem behaviors ; define constructors/destructure"

    ''' <summary>
    ''' The starting directory is the process's current working directory at the time of
    ''' construction.
    ''' </summary>
    Public Sub New()
        _FSFileMasks = New StringCollection
        _FSFileMasks.Add(_FSDefaultFileMask)
        _FSDirectoryMasks = New StringCollection
        _FSDirectoryMasks.Add(_FSDefaultDirectoryMask)
        _FSInitialDirectory = New DirectoryInfo(System.Environment.CurrentDirectory)
    End Sub

    ''' <summary>
    ''' The string is wrapped in a DirectoryInfo and handed to the DirectoryInfo overload, so both
    ''' share one path.
    ''' </summary>
    Public Sub New(ByVal BaseDirectory As String)
        Me.New(New DirectoryInfo(BaseDirectory))
    End Sub

    Public Sub New(ByVal InitialDirectory As DirectoryInfo)
        _FSInitialDirectory = InitialDirectory
    End Sub

#End Region

#Region " File Append/Delete/Create/Move/Rename "

    ''' <summary>
    ''' File1 is opened in Append mode, which creates it if missing. All of File2 is read into
    ''' memory and written at File1's end. FileShare.None keeps other openers out of both files
    ''' while the copy runs.
    ''' </summary>
    Public Overloads Sub FSFileBinaryAppend(ByVal File1 As String, ByVal File2 As String, _
                                            Optional ByVal DeleteSourceFile As Boolean = False)
        Dim workFile As FileStream = New FileStream(File1, FileMode.Append, FileAccess.Write, FileShare.None)
        Dim appendableFile As FileStream = New FileStream(File2, FileMode.Open, FileAccess.Read, FileShare.None)
        ' The upper bound is Length - 1, so the array holds exactly Length bytes. A 10-byte file
        ' gives indices 0 to 9, and an empty file gives a bound of -1, which is a zero-length
        ' array.
        Dim BinContent(appendableFile.Length - 1) As Byte
        appendableFile.Read(BinContent, 0, appendableFile.Length)
        workFile.Write(BinContent, 0, BinContent.Length)
        workFile.Close()
        appendableFile.Close()

        ' The delete comes after both streams are closed, so this object no longer holds a handle
        ' on File2.
        If DeleteSourceFile Then
            File.Delete(File2)
        End If

    End Sub
#End Region

End Class
End Namespace

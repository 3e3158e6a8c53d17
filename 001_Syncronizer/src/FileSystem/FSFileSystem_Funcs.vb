' Collects the files and subdirectories under a starting directory that match semicolon-separated
' masks, optionally recursing, into instance lists. Access-denied messages go into instance lists
' too. FSGetFiles and FSGetFolders normalize the path and call FSFolderFileSearch, which stores
' the directory, masks and recursion flag and replaces all four result lists.
' FSGetFileFolderSearch then walks the tree and fills those lists. Because every search swaps in
' new lists, results belong to the latest search only. Helpers also confirm or build folder paths,
' purge a directory tree, look up drive information and format a timestamp.
Imports System
Imports System.IO
Imports System.IO.DirectoryInfo
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace FileSystem
Partial Public Class FSFileSystem

#Region " Functions/Sub-routines to retrieve Filesystem statistics "

    ''' <summary>
    ''' The search fills the file list as well, and FSFiles returns it until the next search.
    ''' </summary>
    Public Function FSGetFolders(Optional ByVal InitalDirectory As String = Nothing, Optional ByVal FileMask As String = Nothing, Optional ByVal DirectoryMask As String = Nothing, Optional ByVal IncludeSubDirectories As Boolean = False) As ArrayList
        Dim normalizedPath As String = FSNormalizeFolderPath(InitalDirectory)
        ' A missing or empty path becomes Nothing, so the search keeps the stored initial
        ' directory, or the current directory if none is stored.
        FSFolderFileSearch(If(normalizedPath Is Nothing, Nothing, New DirectoryInfo(normalizedPath)), FileMask, DirectoryMask, IncludeSubDirectories, True, False)
        Return _FSDirectories
    End Function

    Public Function FSGetFiles(Optional ByVal InitalDirectory As String = Nothing, Optional ByVal FileMask As String = Nothing, Optional ByVal DirectoryMask As String = Nothing, Optional ByVal IncludeSubDirectories As Boolean = False) As ArrayList
        Dim normalizedPath As String = FSNormalizeFolderPath(InitalDirectory)
        FSFolderFileSearch(If(normalizedPath Is Nothing, Nothing, New DirectoryInfo(normalizedPath)), FileMask, DirectoryMask, IncludeSubDirectories, False)
        Return _FSFiles
    End Function

#Region " Directories/files builders and dumps "

    ''' <summary>
    ''' An explicit directory overwrites the stored FSInitialDirectory, so it becomes the default
    ''' for later calls.
    ''' </summary>
    Private Sub FSFolderFileSearch(Optional ByVal InitalDirectory As DirectoryInfo = Nothing, Optional ByVal FileMask As String = Nothing, Optional ByVal DirectoryMask As String = Nothing, Optional ByVal RecurseSubDirectories As Boolean = False, Optional ByVal DirectoriesOnly As Boolean = False, Optional ByVal FilesOnly As Boolean = False)
        _FSFiles = New ArrayList
        _FSDirectories = New ArrayList
        _FSExceptionDirectories = New ArrayList
        _FSExceptionFiles = New ArrayList

        ' A Boolean is never Nothing, so this always copies the argument and replaces any value
        ' set through FSIncludeSubFolders.
        If Not IsNothing(RecurseSubDirectories) Then
            _FSDirectoryRecursion = RecurseSubDirectories
        End If

        If Not IsNothing(InitalDirectory) Then
            _FSInitialDirectory = InitalDirectory
        End If

        If IsNothing(_FSInitialDirectory) Then
            _FSInitialDirectory = New DirectoryInfo(System.Environment.CurrentDirectory)
        End If

        ' A missing or empty file mask falls back to the single default "*.*".
        If IsNothing(FileMask) OrElse FileMask.Length = 0 Then
            _FSFileMasks = New StringCollection
            _FSFileMasks.Add(_FSDefaultFileMask)
        Else
            ' For example, "*.txt;*.log;" loses its trailing ";" and becomes the two masks "*.txt"
            ' and "*.log".
            _FSFileMasks = FSMultiParseMask(FileMask)
        End If

        If IsNothing(DirectoryMask) OrElse DirectoryMask.Length = 0 Then
            _FSDirectoryMasks = New StringCollection
            _FSDirectoryMasks.Add(_FSDefaultDirectoryMask)
        Else
            _FSDirectoryMasks = FSMultiParseMask(DirectoryMask)
        End If

        ' The message is recorded before the throw, so FSExceptionDirectories still shows why the
        ' search failed.
        If Not _FSInitialDirectory.Exists Then
            _FSExceptionDirectories.Add(_FSInitialDirectory.FullName & " does not exist")
            Throw New System.IO.DirectoryNotFoundException("No directory found under " & _FSInitialDirectory.FullName)
        End If

        FSGetFileFolderSearch(_FSInitialDirectory)

    End Sub

    ''' <summary>
    ''' Only the ends are trimmed of ";". So "*.a;;*.b" splits into three entries, the middle one
    ''' empty.
    ''' </summary>
    Private Shared Function FSMultiParseMask(ByVal Mask As String) As StringCollection
        If IsNothing(Mask) Then Return Nothing
        Mask = Mask.Trim(";")
        If Mask.Length = 0 Then Return Nothing

        Dim rtn As StringCollection = New StringCollection
        rtn.AddRange(Mask.Split(";"))
        Return rtn
    End Function

    ''' <summary>
    ''' Each file mask is searched separately. A file matching two masks, such as a.txt under
    ''' "*.txt" and "*.*", is added twice.
    ''' </summary>
    Private Sub FSGetFileFolderSearch(ByVal BaseDirectory As DirectoryInfo)
        Try
            For Each searchEntry As String In _FSFileMasks
                _FSFiles.AddRange(BaseDirectory.GetFiles(searchEntry))
            Next
        Catch exFA As UnauthorizedAccessException
            ' An access failure while listing files is recorded, and the directory pass below
            ' still runs.
            _FSExceptionFiles.Add(exFA.Message)
        End Try

        Try
            ' This level's matches go into a local set first, so recursion descends only into
            ' them. The directory mask applies at every depth, so a subfolder whose name does not
            ' match is neither listed nor searched.
            Dim dirSet As ArrayList = New ArrayList
            For Each searchEntry As String In _FSDirectoryMasks
                dirSet.AddRange(BaseDirectory.GetDirectories(searchEntry))
            Next
            _FSDirectories.AddRange(dirSet)

            If _FSDirectoryRecursion Then
                For Each dir As DirectoryInfo In dirSet
                    FSGetFileFolderSearch(dir)
                Next
            End If

        Catch exDA As UnauthorizedAccessException
            ' Each recursive call has its own handlers, so a denied subtree is logged there and
            ' its siblings are still visited.
            _FSExceptionDirectories.Add(exDA.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' For example, "C:\data" becomes "C:\data\", while "C:\data\" is returned trimmed and
    ''' otherwise unchanged.
    ''' </summary>
    Public Function FSNormalizeFolderPath(ByVal InputPath As String) As String
        ' Insures that directory string ends with a "\"
        If InputPath Is Nothing OrElse InputPath = String.Empty Then
            Return Nothing
        End If

        ' The check reads the untrimmed final character, and the trim is applied only afterwards.
        If Not InputPath.Substring(InputPath.Length - 1, 1) = "\" Then
            Return InputPath.Trim & "\"
        End If

        Return InputPath.Trim
    End Function

    ''' <summary>
    ''' Returns True if the folder exists or every missing level was created. With BuildIfMissing
    ''' False it returns False at the first missing level, creating nothing.
    ''' </summary>
    Public Function FSConfirmFolderExist(ByVal FolderName As String, ByVal BuildIfMissing As Boolean) As Boolean
        If FolderName Is Nothing OrElse FolderName.Trim = String.Empty Then
            Throw New ArgumentException("Invalid Folder Name", "FolderName")
        End If

        ' First simple case.. does  the folder exist right now?
        If Directory.Exists(FolderName) Then
            Return True
        End If

        Dim workString As String = Nothing
        Dim pathSplitString() As String = Nothing

        ' Does it have list path specified.  If so, we will consider it
        ' to be a single simple path name ONLY.  Not a drilldown path
        workString = Path.GetDirectoryName(FolderName & "\")

        ' what if it is an unqualified path
        If Not Path.IsPathRooted(FolderName) Then
            ' For a relative path the current directory is prefixed. For example, "logs" under
            ' C:\work becomes "C:\work\logs\", whose trailing separator yields an empty last
            ' segment.
            workString = FSNormalizeFolderPath(Directory.GetCurrentDirectory & "\" & workString)
        End If
        ' After mapping separators to "\", "C:\a\b" splits into "C:", "a" and "b".
        pathSplitString = workString.Replace(Path.DirectorySeparatorChar, "\"c).Split("\")

        ' Ok, at this point, we have an absolute path specified.
        Dim workDirectoryName As String = "" ' Used as a simple name
        Dim workDirectoryBuilder As String = Nothing ' Used to build the name of the working directory (drill-down)
        ' Start the process of building the folder name
        For Each PathDir In pathSplitString
            workDirectoryName = PathDir
            ' The drive segment "C:" seeds the builder through the Else branch. "a" then tests and
            ' creates "C:\a", and "b" tests and creates "C:\a\b". Empty segments also take the
            ' Else branch, and the string comparison with String.Empty means only a non-blank name
            ' is tested.
            If Not IsNothing(workDirectoryName) AndAlso workDirectoryName.Trim > String.Empty AndAlso Not workDirectoryName.EndsWith(":") AndAlso workDirectoryBuilder IsNot Nothing Then
                ' The test folder does not currently exist.  attempt to create it.
                If Not Directory.Exists(workDirectoryBuilder & "\" & workDirectoryName) Then
                    If BuildIfMissing Then
                        Try
                            Directory.CreateDirectory(workDirectoryBuilder & "\" & workDirectoryName)
                        Catch exCreateAttempt As Exception
                            ' Any creation error, such as access denied, propagates to the caller.
                            Throw exCreateAttempt
                        End Try
                    Else
                        Return False
                    End If
                End If
                workDirectoryBuilder = workDirectoryBuilder & "\" & workDirectoryName ' The next test
            Else
                workDirectoryBuilder = workDirectoryName
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Deletes files first, then each subfolder recursively, then the folder itself, because
    ''' Directory.Delete here needs an empty folder. A failed delete silently ends that level, and a
    ''' parent level still goes on to its next subfolder.
    ''' </summary>
    Public Sub FSPurgeDirectory(ByVal DirectoryName As String)
        If Directory.Exists(DirectoryName) Then
            For Each deleteMe As String In Directory.GetFiles(DirectoryName)
                Try
                    File.Delete(deleteMe)
                Catch ex As Exception
                    Exit Sub
                End Try
            Next
            For Each deleteMe As String In Directory.GetDirectories(DirectoryName)
                FSPurgeDirectory(deleteMe)
            Next
            ' Delete the directory after the files have been deleted.
            Try
                Directory.Delete(DirectoryName)
            Catch ex As Exception
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' "C:" or "C:\x" yields the drive for letter C. Another rooted path is passed to DriveInfo
    ''' whole, and a relative path returns Nothing. Input needs at least two characters for the
    ''' Substring check.
    ''' </summary>
    Public Function FSGetVolumeInformation(ByVal VolumePath As String) As DriveInfo
        Dim ValidVolumes As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim drv As DriveInfo = Nothing
        If VolumePath IsNot Nothing AndAlso VolumePath.Trim <> String.Empty Then
            If VolumePath.Substring(1, 1) = ":" Then
                drv = New DriveInfo(VolumePath.Substring(0, 1))
            ElseIf Path.IsPathRooted(VolumePath) Then
                drv = New DriveInfo(VolumePath)
            End If
        Else
            Throw New Exception("Volume path Specified is invalid.")
        End If
        Return drv

    End Function

    ''' <summary>
    ''' The result is 17 digits in year, month, day, hour, minute, second and millisecond order.
    ''' Zero padding keeps the width fixed, so month 3 gives "03" and millisecond 7 gives "007", and
    ''' the strings sort chronologically.
    ''' </summary>
    Public Function FSGetDateTimeStamp(ByVal RunDate As DateTime) As String
        Return _
            String.Concat(New String() {RunDate.Year.ToString.PadLeft(4, "0"), _
                                        RunDate.Month.ToString.PadLeft(2, "0"), _
                                        RunDate.Day.ToString.PadLeft(2, "0"), _
                                        RunDate.Hour.ToString.PadLeft(2, "0"), _
                                        RunDate.Minute.ToString.PadLeft(2, "0"), _
                                        RunDate.Second.ToString.PadLeft(2, "0"), _
                                        RunDate.Millisecond.ToString.PadLeft(3, "0")})
    End Function
#End Region

End Class
End Namespace

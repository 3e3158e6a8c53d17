Imports System
Imports System.IO
Imports System.IO.DirectoryInfo
Imports System.IO.FileInfo
Imports System.Collections
Imports System.Collections.Specialized

Namespace FileSystem
Partial Public Class FSFileSystem

#Region " Filesystem Module Variable declarations "

    ''' <summary>
    ''' These defaults are used whenever a search gets no mask, and they match every file and every
    ''' folder.
    ''' </summary>
    Private Const _FSDefaultFileMask As String = "*.*"
    Private Const _FSDefaultDirectoryMask As String = "*"

    ' Define the base directory that will house the FS Search routines
    Private _FSInitialDirectory As DirectoryInfo
    Private _FSDirectoryMasks As StringCollection
    Private _FSFileMasks As StringCollection

    ' Defines the results of Search 
    Private _FSDirectories As ArrayList = New ArrayList
    ''' <summary>
    ''' Along with the folder list above, this list is replaced by every search. Files are FileInfo
    ''' objects and folders are DirectoryInfo objects.
    ''' </summary>
    Private _FSFiles As ArrayList = New ArrayList

    ' Defines the directory Search as recursive
    Private _FSDirectoryRecursion As Boolean

    ' Defines exceptions in Directory Traverse/Search as a result of access errors()
    Private _FSExceptionDirectories As ArrayList = New ArrayList
    ''' <summary>
    ''' These lists hold message text only, not paths or exception objects.
    ''' </summary>
    Private _FSExceptionFiles As ArrayList = New ArrayList

    ' Progress Status
    Private _FSStatusCommandPercentComplete As Integer
    Private _FSSurveyScanPercentComplete As Integer
    Private _FSDirectoryScanPercentComplete As Integer

    ''' <summary>
    ''' Values are powers of two so options can be combined with Or, e.g. 1 Or 4 = 5.
    ''' </summary>
    Public Enum EnumFSSurveyOptions As Long
        ExtendedDriveInformation = 1
        ExtendedDirectoryInformation = 2
        ExtendedFileInformation = 4
        CalculateFileCRC32values = 8
        FetchInformationImmediately = 16
        None = 0
    End Enum

#End Region

End Class
End Namespace

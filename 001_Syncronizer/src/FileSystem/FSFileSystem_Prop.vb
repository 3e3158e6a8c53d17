' Exposes the search settings and the result lists of the last FSGetFiles or FSGetFolders call.
' The result getters return the live lists, which are replaced, not cleared, by the next search.
' Exception lists hold message strings, not exception objects.
Imports System.IO
Imports System.Collections
Imports System.Collections.Specialized

Namespace FileSystem
Partial Public Class FSFileSystem

#Region " FileSystem Property Sub-routines for storage and retrival of Filesystem statistics "

    Public Property FSIncludeSubFolders() As Boolean
        Get
            ' Each public search overwrites this flag from its own IncludeSubDirectories argument.
            Return _FSDirectoryRecursion
        End Get
        Set(ByVal value As Boolean)
            _FSDirectoryRecursion = value
        End Set
    End Property

    Public Property FSInitialDirectory() As DirectoryInfo
        Get
            ' Used by the next search only when that search is given no directory.
            Return _FSInitialDirectory
        End Get
        Set(ByVal Value As DirectoryInfo)
            _FSInitialDirectory = Value
        End Set
    End Property

    Public Property FSDirectoryMask() As StringCollection
        Get
            ' Both public searches rebuild the mask collections from their arguments, so a value
            ' set here is replaced before those searches use it.
            Return _FSDirectoryMasks
        End Get
        Set(ByVal Value As StringCollection)
            _FSDirectoryMasks = Value
        End Set
    End Property

    Public Property FSFileMask() As StringCollection
        Get
            Return _FSFileMasks
        End Get
        Set(ByVal Value As StringCollection)
            _FSFileMasks = Value
        End Set
    End Property

    Public ReadOnly Property FSDirectories() As ArrayList
        Get
            Return _FSDirectories
        End Get
    End Property

    Public ReadOnly Property FSFiles() As ArrayList
        Get
            Return _FSFiles
        End Get
    End Property


    Public ReadOnly Property FSExceptionFiles() As ArrayList
        Get
            Return _FSExceptionFiles
        End Get
    End Property

    Public ReadOnly Property FSExceptionDirectories() As ArrayList
        Get
            Return _FSExceptionDirectories
        End Get
    End Property
#End Region

End Class
End Namespace

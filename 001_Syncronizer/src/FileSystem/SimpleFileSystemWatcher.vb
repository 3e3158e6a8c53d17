' Watches one directory for names matching a filter. On any change, create, delete or rename it
' sets a ManualResetEvent supplied by the caller, then writes a verbose trace line. The caller
' waits on that event and must reset it itself, because a ManualResetEvent stays signalled.
' Watching starts in the constructor, and Enabled and Disabled switch events on and off.
Imports System
Imports System.IO
Imports System.Security.Permissions
Imports System.Threading.ManualResetEvent

Namespace FileSystem

    Public Class SimpleFileSystemWatcher
        ''' <summary>
        ''' Used only for the trace lines written by the handlers.
        ''' </summary>
        Private r As New Syncronizer.ServicesFramework.ServiceReporter
        Dim _FileSystemWatcher As FileSystemWatcher
        Protected _ManualResetEvent As Threading.ManualResetEvent

        Public ReadOnly Property FileSystemWatcher() As FileSystemWatcher
            Get
                Return _FileSystemWatcher
            End Get
        End Property

        ''' <summary>
        ''' A bad path raises ApplicationException only when the directory does not exist. Otherwise
        ''' the assignment error is ignored.
        ''' </summary>
        Public Sub New(ByVal Pathname As String, ByVal Filename As String, ByVal ManualResetEvent As Threading.ManualResetEvent)
            _FileSystemWatcher = New FileSystemWatcher
            Try
                _FileSystemWatcher.Path = Pathname
            Catch ex As Exception
                If Not Directory.Exists(Pathname) Then
                    Throw New ApplicationException("FileSystem watcher path specified no longer exists: " & Pathname & " does not exist")
                End If
            End Try

            ' Watch for changes in LastAccess and LastWrite times, and the renaming of files or directories.
            _FileSystemWatcher.NotifyFilter = NotifyFilters.LastAccess Or NotifyFilters.LastWrite Or NotifyFilters.FileName Or NotifyFilters.DirectoryName

            ' The filter is a single name or wildcard pattern, applied within Pathname.
            _FileSystemWatcher.Filter = Filename
            _ManualResetEvent = ManualResetEvent

            ' Add event handlers.
            AddHandler _FileSystemWatcher.Changed, AddressOf OnChanged
            ' Creations share the change handler, so both set the event the same way.
            AddHandler _FileSystemWatcher.Created, AddressOf OnChanged
            AddHandler _FileSystemWatcher.Deleted, AddressOf OnDeleted
            AddHandler _FileSystemWatcher.Renamed, AddressOf OnRenamed

            'Begin watching.
            _FileSystemWatcher.EnableRaisingEvents = True
        End Sub

        Public Sub Enabled()
            _FileSystemWatcher.EnableRaisingEvents = True
        End Sub

        Public Sub Disabled()
            _FileSystemWatcher.EnableRaisingEvents = False
        End Sub


        ' Define the event handlers.
        Private Sub OnChanged(ByVal source As Object, ByVal e As FileSystemEventArgs)
            ' Specify what is done when a file is changed or created.
            _ManualResetEvent.Set()
            ' The event is set before tracing, and trace errors are swallowed, so a logging
            ' failure cannot block the signal.
            Try
                ' ChangeType is logged as its WatcherChangeTypes number, 4 for Changed and 1 for
                ' Created.
                r.TraceWrite(" FileWatcher Change Event: " & e.FullPath & " " & CInt(e.ChangeType), TraceLevel.Verbose)
            Catch ex As Exception

            End Try
        End Sub

        Private Sub OnDeleted(ByVal source As Object, ByVal e As FileSystemEventArgs)
            ' Specify what is done when a file is deleted.
            _ManualResetEvent.Set()
            Try
                r.TraceWrite(" FileWatch Delete Event: " & e.FullPath & " " & CInt(e.ChangeType), TraceLevel.Verbose)
            Catch ex As Exception

            End Try
        End Sub

        Private Sub OnRenamed(ByVal source As Object, ByVal e As RenamedEventArgs)
            ' Specify what is done when a file is renamed.
            _ManualResetEvent.Set()
            Try
                ' Both the old and new full paths are logged, so a rename out of the filter is
                ' still visible.
                r.TraceWrite(String.Format(" FileWatch Rename Event: {0} renamed to {1}", e.OldFullPath, e.FullPath), TraceLevel.Verbose)
            Catch ex As Exception

            End Try
        End Sub
    End Class
End Namespace

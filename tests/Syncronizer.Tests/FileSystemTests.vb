Imports System.IO
Imports System.Threading
Imports Syncronizer.FileSystem

Public Class FileSystemTests

    ' A fresh folder under the run folder (.ci/run sets SYNC_RUN_DIR).
    Private Shared Function NewFolder() As String
        Dim root As String = If(Environment.GetEnvironmentVariable("SYNC_RUN_DIR"), Path.GetTempPath())
        Return Directory.CreateDirectory(Path.Combine(root, "fs" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private Shared Function Names(list As ArrayList) As String()
        Return list.Cast(Of FileSystemInfo)().Select(Function(f) f.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub ListsFilesAndFoldersByMasks()
        Dim dir As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(dir, "alpha", "inner"))
        Directory.CreateDirectory(Path.Combine(dir, "beta"))
        For Each f As String In {"a.txt", "b.log", "c.dat", "alpha/d.txt", "alpha/inner/e.log"}
            File.WriteAllText(Path.Combine(dir, f), f)
        Next
        Dim fs As New FSFileSystem()
        Assert.Equal({"a.txt", "b.log"}, Names(fs.FSGetFiles(dir, "*.txt;*.log")))
        Assert.Equal({"a.txt", "b.log", "d.txt", "e.log"}, Names(fs.FSGetFiles(dir, ";*.txt;*.log;", Nothing, True)))
        Assert.Equal({"alpha", "beta"}, Names(fs.FSGetFolders(dir)))
        Assert.Equal({"alpha", "inner"}, Names(fs.FSGetFolders(dir, Nothing, "alpha;inner", True)))
        Assert.Throws(Of DirectoryNotFoundException)(Function() fs.FSGetFiles(Path.Combine(dir, "missing")))
    End Sub

    <Fact>
    Public Sub ConfirmsBuildsPurgesAndAppends()
        Dim dir As String = NewFolder(), deep As String = Path.Combine(dir, "one", "t", "three")
        Dim fs As New FSFileSystem()
        Assert.False(fs.FSConfirmFolderExist(deep, False))
        Assert.False(Directory.Exists(Path.Combine(dir, "one")))
        Assert.True(fs.FSConfirmFolderExist(deep, True))
        Assert.True(Directory.Exists(deep))
        Dim first As String = Path.Combine(deep, "first.bin"), second As String = Path.Combine(deep, "second.bin")
        File.WriteAllBytes(first, {1, 2})
        File.WriteAllBytes(second, {3})
        fs.FSFileBinaryAppend(first, second, True)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(first))
        Assert.False(File.Exists(second))
        fs.FSPurgeDirectory(Path.Combine(dir, "one"))
        Assert.False(Directory.Exists(Path.Combine(dir, "one")))
    End Sub

    <Fact>
    Public Sub RelativeFolderIsBuiltUnderTheCurrentFolder()
        Dim dir As String = NewFolder(), was As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(dir)
        Try
            Assert.True(New FSFileSystem().FSConfirmFolderExist("relA/relB", True))
        Finally
            Directory.SetCurrentDirectory(was)
        End Try
        Assert.True(Directory.Exists(Path.Combine(dir, "relA", "relB")))
    End Sub

    <Fact>
    Public Sub GivesVolumeAndDateStamp()
        Dim dir As String = NewFolder()
        Dim fs As New FSFileSystem()
        Dim drive As DriveInfo = fs.FSGetVolumeInformation(dir)
        Assert.True(drive.TotalSize > 0)
        Assert.StartsWith(drive.RootDirectory.FullName, dir)
        Assert.Equal("20240305090708009", fs.FSGetDateTimeStamp(New DateTime(2024, 3, 5, 9, 7, 8, 9)))
    End Sub

    <Fact>
    Public Sub WatcherSignalsEachChangeAndTraces()
        Dim dir As String = NewFolder(), signal As New ManualResetEvent(False)
        Dim text As String = TracingTests.Capture(
            Sub()
                Dim w As New SimpleFileSystemWatcher(dir, "*.*", signal)
                ' Mono reports the move as a creation and a deletion.
                Dim steps As Action() = {Sub() File.WriteAllText(Path.Combine(dir, "new.txt"), "x"),
                                         Sub() File.Move(Path.Combine(dir, "new.txt"), Path.Combine(dir, "moved.txt")),
                                         Sub() File.Delete(Path.Combine(dir, "moved.txt"))}
                For Each [step] As Action In steps
                    signal.Reset()
                    [step]()
                    Assert.True(signal.WaitOne(5000))
                Next
                Thread.Sleep(200)
                w.Disabled()
            End Sub)
        Assert.Contains("FileWatcher Change Event", text)
        Assert.Contains("FileWatch Delete Event", text)
    End Sub

End Class

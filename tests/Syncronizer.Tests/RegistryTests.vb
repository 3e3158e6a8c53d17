Imports Microsoft.Win32
Imports Syncronizer.Windows

' Mono's file registry lives in $MONO_REGISTRY_PATH (set by .ci/run); each test uses its own key.
Public Class RegistryTests

    Private Shared Function NewPath() As String
        Return "Software\UtilTests\" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub BuildsDeepPathThenReadsWritesAndDeletes()
        Dim root As String = NewPath(), path As String = root & "\Sync\Deep\Er"
        Dim reg As New WindowsRegistry With {.RegistryHive = RegistryHive.LocalMachine}
        Dim built As RegistryKey = reg.BuildRegistryPath(path)
        Assert.EndsWith(path.ToLower(), built.Name.ToLower())
        built.Close()
        reg.RegistryPath = path
        Assert.True(reg.SetRegistryValue("Name", "Value"))
        Assert.True(reg.SetRegistryValue(RegistryHive.LocalMachine, path, "Count", 5))
        Assert.True(reg.SetRegistryKeyMultiSZ("Multi", New String() {"a", "b"}))
        Assert.Equal("Value", reg.GetRegistryValue("Name"))
        Assert.Equal(New String() {"a", "b"}, reg.GetRegistryKeyMultiSZ("Multi"))
        Registry.LocalMachine.OpenSubKey(path, True).SetValue("Bytes", New Byte() {1, 2}, RegistryValueKind.Binary)
        Assert.Equal(New Byte() {1, 2}, reg.GetRegistryValue(RegistryHive.LocalMachine, path, "Bytes"))
        Dim all As Hashtable = reg.GetRegistryFolderValues(RegistryHive.LocalMachine, path)
        Assert.Equal(4, all.Count)
        Assert.Equal(5, all("Count"))
        Assert.True(reg.DeleteValue(RegistryHive.LocalMachine, path, "Name"))
        Assert.False(reg.GetRegistryFolderValues(RegistryHive.LocalMachine, path).ContainsKey("Name"))
        Assert.True(reg.DeleteKey(RegistryHive.LocalMachine, root))
        Assert.Null(Registry.LocalMachine.OpenSubKey(root))
        ' Deleting what is gone fails and records why.
        Assert.False(reg.DeleteKey(RegistryHive.LocalMachine, root))
        Assert.NotNull(reg.GetLastException)
        Assert.False(reg.DeleteValue(RegistryHive.LocalMachine, path, "Name"))
    End Sub

    <Fact>
    Public Sub NewValueOfTheDefaultKindTakesItsKindFromTheValue()
        Dim path As String = NewPath()
        Dim reg As New WindowsRegistry()
        reg.BuildRegistryPath(RegistryHive.LocalMachine, path).Close()
        Assert.True(reg.SetRegistryValue(RegistryHive.LocalMachine, path, "Text", "plain text"))
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(path)
            Assert.Equal(RegistryValueKind.String, k.GetValueKind("Text"))
            Assert.Equal("plain text", k.GetValue("Text"))
        End Using
    End Sub

    <Fact>
    Public Sub MultiStringUsesTheHiveItIsGiven()
        Dim path As String = NewPath()
        Dim reg As New WindowsRegistry With {.RegistryHive = RegistryHive.LocalMachine}
        reg.BuildRegistryPath(RegistryHive.Users, path).Close()
        Assert.True(reg.SetRegistryKeyMultiSZ(RegistryHive.Users, path, "Multi", New String() {"x"}))
        Assert.Equal(New String() {"x"}, reg.GetRegistryKeyMultiSZ(RegistryHive.Users, path, "Multi"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(path))
    End Sub

    <Fact>
    Public Sub ShellPropertySheetEntriesAreAddedCheckedAndRemoved()
        Const approved As String = "Software\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
        Registry.LocalMachine.CreateSubKey(approved).Close() ' present on every Windows machine
        Dim id As Guid = Guid.NewGuid(), name As String = "Sheet" & id.ToString("N")
        Dim handler As String = "exefile\shellex\PropertySheetHandlers\" & name
        Dim shx As New WindowsShellex()
        Assert.True(shx.ShellXAddPropertySheet(name, id))
        Assert.Equal("{" & id.ToString() & "}", Registry.ClassesRoot.OpenSubKey(handler).GetValue(Nothing))
        Assert.False(shx.IsPropertySheetsInstalledOnThisComputer(id))
        Assert.True(shx.ShellxAddApprovePropertySheet(id, name))
        Assert.True(shx.IsPropertySheetsInstalledOnThisComputer(id))
        Assert.True(shx.ShellXRemoveApprovePropertySheet(id))
        Assert.False(shx.IsPropertySheetsInstalledOnThisComputer(id))
        Assert.True(shx.ShellXRemovePropertySheet(name))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(handler))
        ' No System32 or RegAsm here: installing a DLL that is not beside the library fails as coded.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() shx.InstallPropertySheetDLL(name & ".dll", True))
        Assert.StartsWith("Unable to install property sheet into system directory", ex.Message)
        Assert.True(shx.InstallPropertySheetDLL(name & ".dll", False))
    End Sub

End Class

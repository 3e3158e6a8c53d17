Imports System.IO
Imports Microsoft.Win32
Imports DevExpress.Xpo
Imports Syncronizer.Agent.Common
Imports Syncronizer.Repository

' Repository sessions opened from the registry configuration (AgentHelper) or by name, change tracking, proxy settings.
Public Class RepositorySessionTests
    Private Const Folder As String = "Software\Bradelin\Syncronizer"

    ''' <summary>Writes the repository settings as the SQL connection keeps them, for a new database; returns its name.</summary>
    Private Shared Function Configure() As String
        Dim db As String = RepositoryTests.NewDatabase()
        Dim values As New Hashtable
        Assert.True(New Syncronizer.Data.SQLConnection("127.0.0.1", db, False, "sa", "pw", 2).SaveConfiguration(values))
        ' The folder is made first: WindowsRegistry.BuildRegistryPath builds only one missing level.
        Registry.LocalMachine.CreateSubKey(Folder).Close()
        Assert.True(New Syncronizer.Windows.WindowsRegistry().SetRegistryFolderValues(RegistryHive.LocalMachine, Folder, values, True))
        ' Mono writes registry changes to disk a few seconds later; another process reads them now.
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(Folder, True)
            key.Flush()
        End Using
        Return db
    End Function

    Private Shared Function Users(ByVal s As Session) As String()
        Return New XPCollection(Of User)(s).Select(Function(u) u.ID).OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>Runs the example program (another process, same settings); returns what it printed.</summary>
    Private Shared Function RunExample(ByVal ParamArray args As String()) As String
        Dim exe As String = Path.Combine(TestBin, "Repository.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(start)
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, output)
            Return output
        End Using
    End Function

    <Fact>
    Public Sub NamedRepositoryIsCreatedAndReadBackThroughALaterSession()
        Dim db As String = RepositoryTests.NewDatabase()
        Dim first As New RepositorySession("127.0.0.1", "sa", "pw", db)
        Dim u As New User(first) With {.ID = "jdoe"}
        u.Save()
        Assert.Equal({"jdoe"}, Users(New RepositorySession("127.0.0.1", "sa", "pw", db)))
        Assert.True(XpoDefault.Session.IsConnected)
    End Sub

    <Fact>
    Public Sub ConfiguredRepositoryOpensAndAnotherProcessSeesItsUsers()
        Dim db As String = Configure()
        Dim ah As New AgentHelper(False)
        Assert.True(ah.LoadConfigurationFromRegistry())
        Assert.Equal("pw", ah.AgentPassword)
        Assert.IsType(Of InvalidOperationException)(Record.Exception(Function() New RepositorySession()))

        Dim made As Session = RepositoryTests.Open(db)
        Dim u As New User(made) With {.ID = "jdoe"}
        u.Groups.Add(New Group(made) With {.ID = "staff"})
        u.Save()
        Assert.Equal({"jdoe"}, Users(New RepositorySession()))
        Assert.Contains("jdoe: staff", RunExample())
        RunExample("ann")
        Assert.Equal({"ann", "jdoe"}, Users(New RepositorySession()))
    End Sub

    <Fact>
    Public Sub UnconfiguredMachineIsRefused()
        Registry.LocalMachine.CreateSubKey(Folder).Close()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(Folder, True)
            key.DeleteValue("SQLDBServer", False)
            key.DeleteValue("SQLDBName", False)
        End Using
        Assert.Equal("Server Not Configured.", Record.Exception(Function() New RepositorySession()).Message)
        Assert.Equal("Syncronizer is not configured.", Record.Exception(Function() New RepositoryTrackingSession()).Message)
    End Sub

    <Fact>
    Public Sub TrackingSessionReportsEachTableChangedElsewhere()
        Dim db As String = Configure()
        Dim tracking As New RepositoryTrackingSession()
        Dim changed As New List(Of String)
        AddHandler tracking.CollectionChanged, Sub(name) changed.Add(name)
        tracking.Catchup()
        Assert.Empty(changed)

        RunExample("ann")
        tracking.Catchup()
        Assert.Equal({"User"}, changed)

        changed.Clear()
        Dim g As New Group(RepositoryTests.Open(db)) With {.ID = "staff"}
        g.Save()
        tracking.Catchup()
        tracking.Catchup()
        Assert.Equal({"Group"}, changed)
    End Sub

    <Fact>
    Public Sub ProxySettingsReadTheRowOfEachSetting()
        Dim s As Session = RepositoryTests.Open(RepositoryTests.NewDatabase())
        For Each r As (Assembly As String, Name As String, Value As String, OU As String) In {
                ("", "ProxyIP", "proxy.local", Nothing), ("", "ProxyPort", "3128", Nothing), ("", "EnableProxy", "True", Nothing),
                ("", "EnableSocks5Proxy", "yes", Nothing), ("", "Socks4ProxyIP", "ou.local", "ou-1"), (Nothing, "ProxyUser", "other", Nothing)}
            Dim setting As New ConfigurationSetting(s) With {.AssemblyName = r.Assembly, .SettingName = r.Name, .Value = r.Value, .OUGuid = r.OU}
            setting.Save()
        Next
        Dim proxy As New ProxySettings(s)
        Assert.Equal({"proxy.local", "3128", "", ""}, {proxy.ProxyIP, proxy.ProxyPort, proxy.Socks4ProxyIP, proxy.ProxyUser})
        Assert.True(proxy.ProxyEnabled)
        Assert.False(proxy.Socks5ProxyEnabled)
        Assert.False(proxy.Socks4ProxyEnabled)
    End Sub

End Class

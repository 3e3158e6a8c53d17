Imports System.DirectoryServices
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraTab
Imports Syncronizer.Target

''' <summary>The plug-in host (003 OUConfigurationContainer) with the LanguageSupport plug-in that .ci/run installs into
''' the plug-ins folder (README), against the directory stand-in.</summary>
Public Class PluginHostTests
    Private Const PageEntry As String = ",{011c3894-c2fd-4d9a-a30b-bca5f6a3aee5}"
    Private Const SalesOU As String = "OU=Sales,DC=example,DC=com"
    Private Shared ReadOnly PluginsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Identity Syncronizer\plugins\"

    Private Shared Function ShownHost(Optional session As DevExpress.Xpo.Session = Nothing) As OUConfigurationContainer
        Dim host As New OUConfigurationContainer(session, "0b5e2c1a-9d1f-4c36-8a57-2f4f1b8c9d10", SalesOU) With {.SQLDBServer = "127.0.0.1,1433", .SQLDBName = "Repository"}
        host.Show()
        Application.DoEvents()
        Return host
    End Function

    Private Shared Function TabOf(host As Form, title As String) As XtraTabPage
        Return PartOf(Of XtraTabControl)(host, "tabAnalyzer").TabPages.Cast(Of XtraTabPage)().Single(Function(p) p.Text = title)
    End Function

    Private Shared Function Specifier(code As String, display As String) As DirectoryEntry
        Return New DirectoryEntry("LDAP://CN=" & display & ",CN=" & code & ",CN=DisplaySpecifiers,CN=Configuration,DC=example,DC=com", "EXAMPLE\Administrator", "Passw0rd!")
    End Function

    Private Shared Function PagesOf(code As String, display As String) As String()
        Return Specifier(code, display).Properties("adminPropertyPages").Cast(Of Object)().Select(Function(v) v.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub HostComposesLanguageSupportFromPluginsFolder()
        ' French carries the page in the directory beforehand, so the tab lists it as installed.
        Dim french As DirectoryEntry = Specifier("40C", "user-Display")
        Dim before As String() = PagesOf("40C", "user-Display")
        french.Properties("adminPropertyPages").Add("9" & PageEntry)
        french.CommitChanges()
        Try
            Dim session As New DevExpress.Xpo.Session()
            Using host As OUConfigurationContainer = ShownHost(session)
                Dim tab As Control = TabOf(host, "Language Support").Controls(0)
                Dim plugin As IConfigurationControl = tab
                Assert.Equal("Syncronizer.Target.LanguageSupport", tab.GetType().Assembly.GetName().Name)
                Assert.Same(session, plugin.xpoSession)
                Assert.Equal({SalesOU, "Repository", "127.0.0.1,1433"}, {plugin.OUDN, plugin.SqlDB, plugin.SqlServer})
                Assert.Equal(110, PartOf(Of ListBox)(tab, "lstAvailableLanguages").Items.Count)
                Assert.Equal({"French (France)"}, PartOf(Of ListBox)(tab, "lstInstalledLanguages").Items.Cast(Of String)())
                ' OK applies every tab (the plug-in has nothing pending) and closes the dialog.
                PartOf(Of Button)(host, "OK").PerformClick()
                Assert.False(host.Visible)
            End Using
        Finally
            french.Properties("adminPropertyPages").Value = before
            french.CommitChanges()
        End Try
    End Sub

    <Fact>
    Public Sub TabInstallsAndRemovesTheLanguagePage()
        Using host As OUConfigurationContainer = ShownHost()
            Dim tab As Control = TabOf(host, "Language Support").Controls(0)
            Dim available As ListBox = PartOf(Of ListBox)(tab, "lstAvailableLanguages")
            Dim installed As ListBox = PartOf(Of ListBox)(tab, "lstInstalledLanguages")
            Dim before = {PagesOf("407", "user-Display"), PagesOf("407", "group-Display")}
            ' An account that may not write: the directory is unchanged and the language is not listed.
            PartOf(Of Control)(tab, "txtAdminName").Text = "jdoe"
            PartOf(Of Control)(tab, "txtAdminPassword").Text = "Jdoe-Pass1"
            available.SelectedItem = "German (Germany)"
            PartOf(Of Button)(tab, "btnInstallOne").PerformClick()
            Assert.Equal(before, {PagesOf("407", "user-Display"), PagesOf("407", "group-Display")})
            Assert.DoesNotContain("German (Germany)", installed.Items.Cast(Of String)())
            PartOf(Of Control)(tab, "txtAdminName").Text = "EXAMPLE\Administrator"
            PartOf(Of Control)(tab, "txtAdminPassword").Text = "Passw0rd!"
            Dim click = Sub(list As ListBox, button As String)
                            list.SelectedItem = "German (Germany)"
                            PartOf(Of Button)(tab, button).PerformClick()
                        End Sub
            ' Installing adds the page to the user and group display specifiers with the next order number.
            Dim added = Sub()
                            For i As Integer = 0 To 1
                                Dim d As String = {"user-Display", "group-Display"}(i)
                                Dim order As Integer = before(i).Max(Function(v) CInt(v.Split(","c)(0))) + 1
                                Assert.Equal(before(i).Concat({order & PageEntry}), PagesOf("407", d))
                            Next
                        End Sub
            Dim removed = Sub() Assert.Equal(before, {PagesOf("407", "user-Display"), PagesOf("407", "group-Display")})

            click(available, "btnInstallOne") ' "<" installs the selected language
            added()
            Assert.Contains("German (Germany)", installed.Items.Cast(Of String)())
            click(installed, "btnUninstallOne") ' ">" uninstalls the selected languages
            removed()
            Assert.DoesNotContain("German (Germany)", installed.Items.Cast(Of String)())
            click(available, "btnInstallAll") ' "<<" installs the selected languages
            added()
            click(installed, "btnUninstallAll") ' ">>" uninstalls the selected one
            removed()
            Assert.DoesNotContain("German (Germany)", installed.Items.Cast(Of String)())
            ' Cancel closes the dialog.
            PartOf(Of Button)(host, "Cancel").PerformClick()
            Assert.False(host.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub HostWithoutPluginsFolderOpensWithoutTabs()
        Dim moved As String = PluginsFolder.TrimEnd("\"c) & ".away"
        Directory.Move(PluginsFolder, moved)
        Try
            Using host As OUConfigurationContainer = ShownHost()
                Assert.Empty(PartOf(Of XtraTabControl)(host, "tabAnalyzer").TabPages)
            End Using
        Finally
            Directory.Move(moved, PluginsFolder)
        End Try
    End Sub

    <Fact>
    Public Sub UnlicensedTabIsHiddenOnForceRefresh()
        Dim copy As String = PluginsFolder & "Syncronizer.Target.UnlicensedTab.dll"
        File.Copy(Path.Combine(TestBin, "Syncronizer.Target.UnlicensedTab.dll"), copy, True)
        Try
            Using host As OUConfigurationContainer = ShownHost()
                Dim unlicensed As XtraTabPage = TabOf(host, "Licensed Feature")
                Assert.True(unlicensed.PageVisible)
                ' Entering a key makes the plug-in raise ForceRefresh; the licence stand-in refuses, so the tab goes.
                CType(unlicensed.Controls(0), IConfigurationControl).SetLicenseKey("", "")
                Assert.False(unlicensed.PageVisible)
                Assert.False(unlicensed.PageEnabled)
                Assert.Equal({"Language Support"}, PartOf(Of TabControl)(host, "tabAnalyzer").TabPages.Cast(Of TabPage)().Select(Function(p) p.Text))
            End Using
        Finally
            File.Delete(copy)
        End Try
    End Sub
End Class

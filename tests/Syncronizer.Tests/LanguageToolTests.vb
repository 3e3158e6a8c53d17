Imports System.DirectoryServices
Imports System.Reflection
Imports System.Windows.Forms
Imports LanguageSupportTool
Imports Syncronizer.Windows

' The language support tool (005): Form1 and its Select Language dialog, against the AD stand-in (stubs/ad)
' that .ci/run starts. The handlers show message boxes; Answering closes them.
Public Class LanguageToolTests

    Private Const Page As String = "{011c3894-c2fd-4d9a-a30b-bca5f6a3aee5}"
    Private Shared ReadOnly Sheets() As WindowsShellex.ADObjectTypes = {WindowsShellex.ADObjectTypes.User,
        WindowsShellex.ADObjectTypes.Group, WindowsShellex.ADObjectTypes.Contact, WindowsShellex.ADObjectTypes.OrganizationalUnit}

    ' adminPropertyPages of one display specifier of one language, read afresh from the directory.
    Private Shared Function Pages(ByVal sheet As WindowsShellex.ADObjectTypes, ByVal code As String) As String()
        Dim name As String = If(sheet = WindowsShellex.ADObjectTypes.OrganizationalUnit, "organizationalUnit", sheet.ToString().ToLower())
        Using e As New DirectoryEntry("LDAP://CN=" & name & "-Display,CN=" & code & ",CN=DisplaySpecifiers,CN=Configuration,DC=example,DC=com")
            Return e.Properties("adminPropertyPages").Cast(Of String).ToArray()
        End Using
    End Function

    ' The tool, started (Form1_Load lists the installed languages) with the admin account typed in.
    Private Shared Function Tool() As Form1
        Dim f As New Form1()
        f.Show()
        f.txtUser.Text = "EXAMPLE\Administrator"
        f.txtPassword.Text = "Passw0rd!"
        Return f
    End Function

    ' Runs a handler while a user answers what it opens: picks language in Select Language, closes message boxes
    ' (keeping their text, which Mono's message box holds in msgbox_text).
    Private Shared Function Answering(ByVal language As String, ByVal handler As Action) As List(Of String)
        Dim messages As New List(Of String), ticks As Integer
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   ticks += 1
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       If ticks > 200 AndAlso f.Modal Then
                                           f.Close() ' a dialog that never goes on fails the test instead of hanging it
                                       ElseIf TypeOf f Is languageList Then
                                           CType(f, languageList).ListBox1.SelectedItem = language
                                           CType(f, languageList).Button1.PerformClick()
                                       ElseIf f.Modal Then
                                           messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            handler()
        End Using
        Return messages
    End Function

    ' Runs a test on a new UI thread: a quit another test left in its thread's queue would end every dialog at once.
    Private Shared Sub OnOwnThread(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              body()
                                          Catch ex As Exception
                                              failure = ex
                                          End Try
                                      End Sub)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    <Fact>
    Public Sub StartListsTheLanguagesWhoseUserDisplayCarriesThePage()
        Dim setup As Form1 = Tool()
        setup.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.User, True, "40C")
        Dim f As Form1 = Tool()
        Try
            Dim directory = New Dictionary(Of String, String) From {{"English (US)", "409"}, {"German (Standard)", "407"}, {"French (Standard)", "40C"}}.
                Where(Function(l) Pages(WindowsShellex.ADObjectTypes.User, l.Value).Any(Function(p) p.EndsWith("," & Page))).Select(Function(l) l.Key)
            Assert.Contains("French (Standard)", directory)
            Assert.Equal(directory.ToArray(), f.ListBox1.Items.Cast(Of String).ToArray())
        Finally
            setup.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.User, False, "40C")
            f.Close() : setup.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AddInstallsThePageWithTheNextOrderAndRefusesAListedLanguage()
        OnOwnThread(Sub()
            Dim before = Sheets.Select(Function(s) Pages(s, "407")).ToArray()
            Dim f As Form1 = Tool()
            Try
                Dim messages = Answering("German (Standard)", AddressOf f.Button2.PerformClick)
                Assert.Equal({"user", "group", "contact", "ou"}.Select(Function(s) "German (Standard) " & s & " tab installed in current domain"), messages)
                Assert.Equal({"German (Standard)"}, f.ListBox1.Items.Cast(Of String))
                For i As Integer = 0 To Sheets.Length - 1
                    Dim added = Pages(Sheets(i), "407").Except(before(i)).ToArray()
                    Assert.Equal({(before(i).Max(Function(p) CInt(p.Split(","c)(0))) + 1) & "," & Page}, added)
                Next
                Assert.Equal({"German (Standard) has already been installed in this domain."}, Answering("German (Standard)", AddressOf f.Button2.PerformClick))
                Assert.Equal(before(0).Length + 1, Pages(WindowsShellex.ADObjectTypes.User, "407").Length)
            Finally
                For Each s In Sheets
                    f.ADInstallShellPropertyPage(s, False, "407")
                Next
                f.Close()
            End Try
        End Sub)
    End Sub

    <Fact>
    Public Sub AddWithoutWriteAccessReportsEachFailure()
        OnOwnThread(Sub()
            Dim before = Sheets.Select(Function(s) Pages(s, "407")).ToArray()
            Dim f As Form1 = Tool()
            f.txtUser.Text = "jdoe"
            f.txtPassword.Text = "Jdoe-Pass1"
            Dim messages = Answering("German (Standard)", AddressOf f.Button2.PerformClick)
            Assert.Equal({"user", "group", "contact", "ou"}.Select(Function(s) "German (Standard) " & s & " tab not installed in current domain"), messages)
            Assert.DoesNotContain("German (Standard)", f.ListBox1.Items.Cast(Of String))
            Assert.Equal(before, Sheets.Select(Function(s) Pages(s, "407")).ToArray())
            f.Close()
        End Sub)
    End Sub

    <Fact>
    Public Sub RemoveTakesThePageOffTheFourSpecifiersAndTheList()
        OnOwnThread(Sub()
            Dim before = Sheets.Select(Function(s) Pages(s, "40C")).ToArray()
            Dim setup As Form1 = Tool()
            For Each s In Sheets
                setup.ADInstallShellPropertyPage(s, True, "40C")
            Next
            Dim f As Form1 = Tool()
            f.ListBox1.SelectedItem = "French (Standard)"
            Dim messages = Answering(Nothing, AddressOf f.Button1.PerformClick)
            Assert.Equal({"user", "group", "contact", "ou"}.Select(Function(s) "French (Standard) " & s & " tab removed in current domain"), messages)
            Assert.DoesNotContain("French (Standard)", f.ListBox1.Items.Cast(Of String))
            Assert.Equal(before, Sheets.Select(Function(s) Pages(s, "40C")).ToArray())
            f.Close() : setup.Close()
        End Sub)
    End Sub

    <Fact>
    Public Sub SelectLanguageGivesTheChosenLanguageAndItsCode()
        Using dialog As New languageList()
            dialog.Show()
            dialog.Button1.PerformClick()
            Assert.True(dialog.Visible)
            dialog.ListBox1.SelectedItem = "Chinese (Hong Kong)"
            dialog.Button1.PerformClick()
            Assert.Equal(New KeyValuePair(Of String, String)("Chinese (Hong Kong)", "C04"), dialog.Selection)
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.False(dialog.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub CloseClosesTheTool()
        Dim f As Form1 = Tool()
        f.Button3.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

End Class

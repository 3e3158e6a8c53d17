Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Syncronizer.Controls
Imports Syncronizer.UIControls

''' <summary>Shows controls in a form under Xvfb and finds their parts as a user would see them.</summary>
Friend Module ShownForms
    ''' <summary>Shows the control in a form (so its Load handler runs), runs the check, then closes the form.</summary>
    Sub ShownInForm(c As Control, check As Action)
        Using f As New Form With {.ClientSize = New System.Drawing.Size(c.Width + 20, c.Height + 20)}
            f.Controls.Add(c)
            f.Show()
            Application.DoEvents()
            check()
        End Using
    End Sub

    Function PartOf(Of T As Control)(owner As Control, name As String) As T
        Return CType(owner.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>The error mark the control's (private) ErrorProvider shows next to a part.</summary>
    Function ErrorMarkOf(owner As Control, name As String) As String
        Dim ep As ErrorProvider = owner.GetType().GetProperty("ErrorProvider", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
        Return ep.GetError(PartOf(Of Control)(owner, name))
    End Function
    ''' <summary>Clicks the test button of the panel's server box; the message boxes it opens are closed by a timer and
    ''' returned as {caption, text}.</summary>
    Function TestButtonBoxes(panel As Control) As String()()
        Return UiThread.Run(Function() TestButtonBoxesHere(panel))
    End Function

    Private Function TestButtonBoxesHere(panel As Control) As String()()
        Dim boxes As New List(Of String())
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
                                            boxes.Add({box.Text, CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))})
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            PartOf(Of TextBox)(panel, "txtServerName").Controls.OfType(Of Button)().Single().PerformClick()
        End Using
        Return boxes.ToArray()
    End Function
End Module

Public Class ConnectionPanelsTests

    <Fact>
    Public Sub SqlPanelRequiresServerUserAndDatabase()
        Dim p As New SQLConnection
        Dim diag As New StringBuilder
        Assert.False(p.ValidateInput(False, diag))
        Assert.Equal("Server Name is not specified." & vbCr & "UserID is Required" & vbCr & "Default Database is required" & vbCr, diag.ToString())
        Assert.Equal("Server name is required.", ErrorMarkOf(p, "txtServerName"))
        Assert.Equal("UserID is required.", ErrorMarkOf(p, "txtUserID"))
        Assert.Equal("Default Database is required.", ErrorMarkOf(p, "txtDefaultDatabase"))
        ' Windows authentication needs no user, and listing databases (NoDefaultDBCheck) needs no database.
        p.DBServer = "sql1"
        p.DBUseNTAuthentication = True
        diag.Clear()
        Assert.True(p.ValidateInput(True, diag))
        Assert.False(p.ValidateInput(False, diag))
        Assert.Equal("Default Database is required" & vbCr, diag.ToString())
        Assert.Equal("", ErrorMarkOf(p, "txtUserID"))
        p.DbDatabasename = "Sync"
        Assert.True(p.ValidateInput())
        Assert.Equal("Sync", p.DbDatabasename)
        Assert.True(p.LoadConfiguration("sql2", "Other", False, "sa", "pw", 2))
        Assert.Equal({"sql2", "Other", "sa"}, {p.DBServer, p.DbDatabasename, p.DBUserID})
    End Sub

    <Fact>
    Public Sub SqlPanelUseDefaultLeavesDatabaseNameEmpty()
        Dim p As New SQLConnection With {.DBServer = "sql1", .DBUseNTAuthentication = True}
        ShownInForm(p, Sub()
                     ' Load lists "<Use Default>" first and selects it while no database is set; it stands for "".
                     Assert.Equal("", p.DbDatabasename)
                     Assert.True(p.ValidateInput())
                     Assert.True(p.ValidateInput())
                     Assert.Equal("<Use Default>", PartOf(Of ComboBox)(p, "txtDefaultDatabase").Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub SqlPanelRetestsOnlyAfterUserEdit()
        Dim p As New SQLConnection
        ShownInForm(p, Sub()
                     ' Values set by code are no edits: IsValid gives the last result without a test.
                     p.DBServer = "sql1"
                     Assert.False(p.IsModified)
                     Assert.False(p.IsValid)
                     Assert.Null(p.LastException)
                     ' The user types a server name: the next IsValid read tests again (and stops at the missing user).
                     Dim box As TextBox = PartOf(Of TextBox)(p, "txtServerName")
                     box.SelectAll()
                     box.Paste("sql2")
                     Assert.True(p.IsModified)
                     Assert.False(p.IsValid)
                     Assert.Equal("Required Parameters are missing or incorrect.", p.LastException.Message)
                     Assert.Equal("sql2", p.DBServer)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ISeriesPanelValidatesAndRetestsAfterUserEdit()
        Dim p As New iSeriesConnection
        Dim diag As New StringBuilder
        Assert.False(p.ValidateInput(False, diag))
        Assert.Equal("Server Name is not specified." & vbCr & "UserID is Required" & vbCr, diag.ToString())
        Assert.Equal("iSeries Host Name required.", ErrorMarkOf(p, "txtServerName"))
        ' Overriding the default library needs no user but a library, unless library prompts are off.
        p.ISeriesConnection = New Data.iSeriesConnection With {.ISeriesServer = "as400", .ISeriesUseLibraryDefault = True}
        diag.Clear()
        Assert.False(p.ValidateInput(False, diag))
        Assert.Equal("Default Library is required" & vbCr, diag.ToString())
        Assert.Equal("Default Library is required.", ErrorMarkOf(p, "txtdefaultlibrary"))
        p.NoLibraryPrompts = True
        Assert.True(p.ValidateInput())

        Dim q As New iSeriesConnection
        ShownInForm(q, Sub()
                     Assert.False(q.IsModified)
                     Assert.False(q.IsValid)
                     Assert.Equal("", ErrorMarkOf(q, "txtUserID"))
                     PartOf(Of TextBox)(q, "txtServerName").Paste("as400")
                     Assert.True(q.IsModified)
                     Assert.False(q.IsValid)
                     Assert.Equal("UserID is required.", ErrorMarkOf(q, "txtUserID"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ISeriesPanelLibraryEditMarksItModified()
        Dim q As New iSeriesConnection
        ShownInForm(q, Sub()
                     PartOf(Of TextBox)(q, "txtdefaultlibrary").Paste("RVILIB")
                     Assert.True(q.IsModified)
                 End Sub)
    End Sub

    ' Against the SQL Server stand-in (stubs/sqlserver, login syncadmin).
    <Fact>
    Public Sub SqlPanelTestsConnectionAndListsDatabases()
        Dim p As New SQLConnection With {.DBServer = "127.0.0.1," & Environment.GetEnvironmentVariable("SYNC_SQLSERVER_PORT"), .DBUserID = "syncadmin", .DBPassword = "Syncr0nizer!"}
        ShownInForm(p, Sub()
                     Assert.Equal({New String() {"SQL Connection-Test SQL Connection", "Connection Established"}}, TestButtonBoxes(p))
                     Assert.Equal({New String() {"SQL Connection-Test SQL Connection", "Connection Established"}}, TestButtonBoxes(p))
                     Dim box As ComboBox = PartOf(Of ComboBox)(p, "txtDefaultDatabase")
                     box.Focus()
                     Assert.Equal({"<Use Default>", "master", "tempdb", "model", "msdb"}, box.Items.Cast(Of String)().Take(5))
                     ' The user picks one.
                     box.SelectedIndex = 1
                     p.DBPassword = "wrong"
                     Dim failed As String()() = TestButtonBoxes(p)
                     Assert.Equal("SQL Connection-Test SQL Connection", failed.Single()(0))
                     Assert.StartsWith("Connection Failed" & vbCr & vbCr & "Login failed for user 'syncadmin'.", failed(0)(1))
                 End Sub)
    End Sub

    ' Against the IBM i stand-in (stubs/iseries, settings SYNC_ISERIES_*).
    <Fact>
    Public Sub ISeriesPanelTestsConnection()
        Dim p As New iSeriesConnection With {.ISeriesConnection = New Data.iSeriesConnection(Environment.GetEnvironmentVariable("SYNC_ISERIES_HOST"), Environment.GetEnvironmentVariable("SYNC_ISERIES_USER"), "wrong")}
        ShownInForm(p, Sub()
                     Dim failed As String()() = TestButtonBoxes(p)
                     Assert.Equal("iSeries Connection", failed.Single()(0))
                     Assert.StartsWith("Connection Failed ERROR [08001]", failed(0)(1))
                     Assert.Contains("password authentication failed", failed(0)(1))
                     ' The corrected password is used by the next test.
                     PartOf(Of TextBox)(p, "txtUserPassword").Text = Environment.GetEnvironmentVariable("SYNC_ISERIES_PASSWORD")
                     Assert.Equal({New String() {"iSeries Connection", "Connection Established"}}, TestButtonBoxes(p))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SmtpPanelShowsItsFields()
        Dim p As New SMTPConnection
        ShownInForm(p, Sub()
                     Assert.Equal("25", PartOf(Of TextBox)(p, "txtSMTPPort").Text)
                     Assert.Equal("*"c, PartOf(Of TextBox)(p, "txtSMTPUserPassword").PasswordChar)
                     Assert.Equal("Use Default Credentials", PartOf(Of CheckBox)(p, "ckUseDefaultCredentials").Text)
                     Assert.Equal("SMTP Server:", PartOf(Of Label)(p, "lblSMTPServer").Text)
                     Assert.True(PartOf(Of Label)(p, "lblSMTPServer").Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub FilterHelperAddsAnUnboundColumnPerEntry()
        Dim choices As New Microsoft.VisualBasic.Collection
        choices.Add("Open")
        choices.Add("Closed")
        Dim columns As New List(Of DevExpressFilterHelper.DevExpressFilterColumnList) From {
            New DevExpressFilterHelper.DevExpressFilterColumnList("State", "Status", GetType(String)) With {.ColumnComboSelection = choices},
            New DevExpressFilterHelper.DevExpressFilterColumnList("Created", "Created on", GetType(Date)),
            New DevExpressFilterHelper.DevExpressFilterColumnList("Name", "User name", GetType(String))}
        Dim filter As New DevExpress.XtraEditors.FilterControl
        Call New DevExpressFilterHelper().AddUnboundColumnToList(columns, filter)

        Assert.Equal({"Status", "Created on", "User name"}, filter.FilterColumns.Select(Function(c) c.ColumnCaption))
        Assert.Equal({"State", "Created", "Name"}, filter.FilterColumns.Select(Function(c) c.FieldName))
        Dim combo = Assert.IsType(Of DevExpress.XtraEditors.Repository.RepositoryItemComboBox)(filter.FilterColumns(0).ColumnEditor)
        Assert.Equal(2, combo.Items.Count)
        Assert.Equal("Closed", combo.Items(1))
        Assert.IsType(Of DevExpress.XtraEditors.Repository.RepositoryItemDateEdit)(filter.FilterColumns(1).ColumnEditor)
        Assert.IsType(Of DevExpress.XtraEditors.Repository.RepositoryItemTextEdit)(filter.FilterColumns(2).ColumnEditor)
    End Sub

End Class

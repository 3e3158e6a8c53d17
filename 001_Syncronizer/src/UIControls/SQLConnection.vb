' A DevExpress user control for editing SQL Server connection settings (server, authentication
' mode, user, password and default database) and checking them against the server. The public
' properties read and write the editor controls directly, so the editors hold the settings; only
' the retry count is kept in a field. Edit events set IsModified, which clears the tested flag,
' and reading IsValid then runs TestConnection. TestConnection and the database list handler both
' validate input, then build or refresh a Data.SQLConnection from the current values and call
' Connect. After a test that passed validation, CurrentSQLConnection is always Nothing.
Imports DevExpress.XtraEditors.Container
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.Xpo
Imports System.Text
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports Syncronizer.Data

Namespace UIControls
Public Class SQLConnection
    Inherits DevExpress.XtraEditors.XtraUserControl
    ''' <summary>
    ''' Shown in the database combo for "no specific database"; DbDatabasename turns it into an
    ''' empty string.
    ''' </summary>
    Const ConstUseDataBaseDefaultText As String = "<Use Default>"

    Private _dbconnection As SQLConnection

    ''' <summary>
    ''' This writes the field, not the IsModified property, so _IsTested is not cleared here; the
    ''' checkbox's Modified handler below clears it.
    ''' </summary>
    Private Sub ckUseNTAuthentication_CheckedChanged(sender As Object, e As EventArgs) Handles ckUseNTAuthentication.CheckedChanged
        pnlAuthenticateSQLUser.Enabled = Not ckUseNTAuthentication.Checked
        _IsModified = True
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Public Property MsgBoxTitle As String = "SQL Connection"

#Region "Properties"

   
    ''' <summary>
    ''' _IsTested is set only once a connect attempt starts, and _IsValid holds that attempt's
    ''' result.
    ''' </summary>
    Private _IsTested As Boolean
    Private _IsValid As Boolean
    Private _LastException As Exception
    ''' <summary>
    ''' Runs a test only when there are edits and no test since them. Without edits it returns the
    ''' cached result, which is False before any test. If validation fails, _IsTested stays False,
    ''' so each read while modified runs TestConnection again.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If _IsModified And Not _IsTested Then
                TestConnection()
            End If
            Return _IsValid
        End Get
    End Property
    Public ReadOnly Property LastException As Exception
        Get
            Return _LastException
        End Get
    End Property

    Private _IsModified As Boolean
    ''' <summary>
    ''' Setting True discards the previous test result; setting False keeps it.
    ''' </summary>
    Public Property IsModified As Boolean
        Get
            Return _IsModified
        End Get
        Set(value As Boolean)
            If value Then
                _IsTested = False
            End If
            _IsModified = value
        End Set
    End Property

    Private _CurrentSQLConnection As Data.SQLConnection
    ''' <summary>
    ''' Setting a non-Nothing value copies its fields into the editors and the retry count. Setting
    ''' Nothing only stores it and leaves the editors unchanged.
    ''' </summary>
    Property CurrentSQLConnection As Data.SQLConnection
        Get
            Return _CurrentSQLConnection
        End Get
        Set(value As Data.SQLConnection)
            _CurrentSQLConnection = value
            If Not _CurrentSQLConnection Is Nothing Then
                Me.DBServer = value.SQLDBServer
                Me.DBConnectionRetry = value.SQLConnectionRetry
                Me.DbDatabasename = value.SQLDBName
                Me.DBPassword = value.SQLDBPassword
                Me.DBUseNTAuthentication = value.SQLDbUseDefaultCredentials
                Me.DBUserID = value.SQLDBUserID
            End If
        End Set
    End Property
    Property DBServer As String
        Get
            Return txtServerName.Text
        End Get
        Set(value As String)
            txtServerName.Text = value
        End Set
    End Property
    Property DBUseNTAuthentication As Boolean
        Get
            Return ckUseNTAuthentication.Checked
        End Get
        Set(value As Boolean)
            ckUseNTAuthentication.Checked = value
        End Set
    End Property
    Property DBPassword As String
        Get
            Return txtUserPassword.Text
        End Get
        Set(value As String)
            txtUserPassword.Text = value
        End Set
    End Property
    Property DBUserID As String
        Get
            Return txtUserID.Text
        End Get
        Set(value As String)
            txtUserID.Text = value
        End Set
    End Property
    Property DbDatabasename As String
        Get
            ' The box keeps "<Use Default>" (any case), which gives "": the login's default database.
            If txtDefaultDatabase.Text.ToUpper.Trim = ConstUseDataBaseDefaultText.ToUpper Then Return String.Empty
            Return txtDefaultDatabase.Text
        End Get
        Set(value As String)
            txtDefaultDatabase.Text = value
        End Set
    End Property
    ''' <summary>
    ''' The only connection setting not held in an editor control.
    ''' </summary>
    Private _DbConnectionRetry As Int32
    Public Property DBConnectionRetry As Int32
        Get
            Return _DbConnectionRetry
        End Get
        Set(value As Int32)
            _DbConnectionRetry = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns True. It clears _IsModified but leaves _IsTested and the last result as they were.
    ''' </summary>
    Function LoadConfiguration(DBServer As String, ByVal DBName As String, ByVal DBUseDefaultCredentials As Boolean, _
                               ByVal DBuserID As String, ByVal DBPassword As String, ByVal DbConnectionRetry As Int32) As Boolean
        txtServerName.Text = DBServer
        txtUserID.Text = DBuserID
        txtUserPassword.Text = DBPassword
        txtDefaultDatabase.Text = DBName
        ckUseNTAuthentication.Checked = DBUseDefaultCredentials
        Me.DBConnectionRetry = DbConnectionRetry
        ' The checkbox assignment above can raise CheckedChanged, which sets _IsModified. Clearing
        ' it last makes a freshly loaded configuration count as unmodified.
        _IsModified = False
        Return True
    End Function

    ''' <summary>
    ''' Checks every rule instead of stopping at the first failure, setting an error icon per
    ''' failing editor. When DiagnosticText is supplied, it appends one line per failure.
    ''' NoDefaultDBCheck skips the database rule, for use while the database list itself is being
    ''' fetched.
    ''' </summary>
    Function ValidateInput(Optional ByVal NoDefaultDBCheck As Boolean = False, _
                           Optional ByRef DiagnosticText As StringBuilder = Nothing) As Boolean
        Dim IsError As Boolean = False
        ' Load sets BlinkIfDifferentError, but every validation switches to NeverBlink and never
        ' restores it.
        ErrorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
        ErrorProvider.SetError(txtServerName, "")
        ' IsRequired compares the untrimmed text, so a server name of only spaces passes, while
        ' the user ID check below trims.
        If Not IsRequired(txtServerName) Then
            IsError = True
            ErrorProvider.SetError(txtServerName, "Server name is required.")
            If Not DiagnosticText Is Nothing Then
                DiagnosticText.Append("Server Name is not specified." & vbCr)
            End If
        End If
        ErrorProvider.SetError(txtUserID, "")
        ' A user ID is needed only for SQL authentication. The password is never checked, so an
        ' empty password is accepted.
        If Not ckUseNTAuthentication.Checked Then
            If txtUserID.Text.Trim = String.Empty Then
                ErrorProvider.SetError(txtUserID, "UserID is required.")
                If Not DiagnosticText Is Nothing Then
                    DiagnosticText.Append("UserID is Required" & vbCr)
                End If
                IsError = True
            End If
        End If
        If Not NoDefaultDBCheck Then
            ErrorProvider.SetError(txtDefaultDatabase, "")
            ' This checks the raw text, so "<Use Default>" counts as filled in.
            If txtDefaultDatabase.Text.Trim = "" Then
                ErrorProvider.SetError(txtDefaultDatabase, "Default Database is required.")
                If Not DiagnosticText Is Nothing Then
                    DiagnosticText.Append("Default Database is required" & vbCr)
                End If
                IsError = True
            End If
        End If


        If Not IsError Then
            ' The DB properties read and write these same editors, so these assignments change
            ' nothing.
            DBServer = txtServerName.Text
            DBPassword = txtUserPassword.Text
            DBUseNTAuthentication = ckUseNTAuthentication.Checked
            DBUserID = txtUserID.Text
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Adds the "&lt;Use Default&gt;" item and selects index 0 when no database name is set. It
    ''' then pushes the current property values back into the editors and syncs the credentials
    ''' panel with the checkbox.
    ''' </summary>
    Private Sub DBCConnectionSQL_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtDefaultDatabase.Properties.Items.Add(ConstUseDataBaseDefaultText)
        If Not Me.DbDatabasename Is Nothing Then
            If Me.DbDatabasename = String.Empty Then
                txtDefaultDatabase.SelectedIndex = 0
            End If
        End If
        ErrorProvider.BlinkStyle = ErrorBlinkStyle.BlinkIfDifferentError
        pnlAuthenticateSQLUser.Enabled = Not ckUseNTAuthentication.Checked
        If DbDatabasename.Trim() = String.Empty Then
            txtDefaultDatabase.SelectedIndex = 0
        Else
            txtDefaultDatabase.Text = DbDatabasename
        End If
        txtServerName.Text = DBServer
        txtUserID.Text = DBUserID
        txtUserPassword.Text = DBPassword
        ckUseNTAuthentication.Checked = DBUseNTAuthentication
    End Sub


    ''' <summary>
    ''' The server editor's button runs a test on demand and shows the result. On failure it appends
    ''' the exception message when one was recorded.
    ''' </summary>
    Private Sub txtServerName_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles txtServerName.ButtonClick
        If TestConnection() Then
            MsgBox("Connection Established", , MsgBoxTitle + "-Test SQL Connection")
        Else
            Dim Msg As String = String.Empty
            If Not _LastException Is Nothing Then
                Msg = vbCr & vbCr & _LastException.Message
            End If
            MsgBox("Connection Failed" & Msg, , MsgBoxTitle & "-Test SQL Connection")
        End If
    End Sub

    ''' <summary>
    ''' Resets the result and runs full validation, including the default database rule. It then
    ''' reuses or creates a Data.SQLConnection with the current values. Connect returns an open
    ''' connection or Nothing; with Nothing, the reason is taken from that object's LastException. A
    ''' success opens and closes one connection. The Finally block always disconnects and drops the
    ''' object, so any CurrentSQLConnection set by a caller is gone after the test.
    ''' </summary>
    Function TestConnection() As Boolean
        Dim _SqlConnection As System.Data.SqlClient.SqlConnection
        Dim _Exception As System.Exception
        Cursor = Cursors.WaitCursor
        _LastException = Nothing
        _IsValid = False
        _IsTested = False
        If ValidateInput() Then
            ' DbDatabasename gives "" for "<Use Default>", so the server uses the login's default
            ' database.
            If _CurrentSQLConnection Is Nothing Then
                _CurrentSQLConnection = New Data.SQLConnection(DBServer, DbDatabasename, DBUseNTAuthentication, DBUserID, DBPassword, DBConnectionRetry)
            Else
                _CurrentSQLConnection.GetConfiguration(DBServer, DbDatabasename, DBUseNTAuthentication, DBUserID, DBPassword, DBConnectionRetry)
            End If
            Try
                ' Set before Connect so that an exception from Connect still counts as tested, and
                ' IsValid will not retry until the next edit.
                _IsTested = True
                _SqlConnection = _CurrentSQLConnection.Connect()
                If _SqlConnection Is Nothing Then
                    _LastException = _CurrentSQLConnection.LastException
                Else
                    _IsValid = True
                    _SqlConnection.Close()
                    _SqlConnection = Nothing
                End If

            Catch _Exception
                _LastException = _Exception
            Finally
                Cursor = Cursors.Default
                _CurrentSQLConnection.Disconnect()
                _CurrentSQLConnection = Nothing
            End Try
        Else
            ' Lets callers and the test button report why no connection was tried.
            _LastException = New Exception("Required Parameters are missing or incorrect.")
            Cursor = Cursors.Default
        End If
        Cursor = Cursors.Default
        Return _IsValid
    End Function
   
    ''' <summary>
    ''' Any non-empty text passes, spaces included, and the editor's error is set or cleared to
    ''' match.
    ''' </summary>
    Function IsRequired(ByVal ScreenControl As Control) As Boolean
        If ScreenControl.Text = String.Empty Then
            ErrorProvider.SetError(ScreenControl, "Required Value")
            Return False
        End If
        ErrorProvider.SetError(ScreenControl, String.Empty)
        Return True
    End Function

    ''' <summary>
    ''' When the database combo gains focus, it connects with the current server and credentials and
    ''' refills the list. "&lt;Use Default&gt;" stays first, followed by each name from
    ''' GetDatabaseList. Unlike TestConnection, it keeps _CurrentSQLConnection and leaves _IsValid
    ''' and _IsTested unchanged. If validation or connecting fails, the previous list stays.
    ''' </summary>
    Private Sub txtDefaultDatabase_GotFocus(sender As Object, e As EventArgs) Handles txtDefaultDatabase.GotFocus
        If ValidateInput(True) Then
            Dim _SqlConnection As System.Data.SqlClient.SqlConnection
            Dim _DBNames() As String
            Dim _DBName As String
            Dim ex As Exception
            Cursor = Cursors.WaitCursor
            If _CurrentSQLConnection Is Nothing Then
                _CurrentSQLConnection = New Data.SQLConnection(DBServer, DbDatabasename, DBUseNTAuthentication, DBUserID, DBPassword, DBConnectionRetry)
            Else
                _CurrentSQLConnection.GetConfiguration(DBServer, DbDatabasename, DBUseNTAuthentication, DBUserID, DBPassword, DBConnectionRetry)
            End If
            Try
                _SqlConnection = _CurrentSQLConnection.Connect()
                If Not _SqlConnection Is Nothing Then
                    _DBNames = _CurrentSQLConnection.GetDatabaseList
                    txtDefaultDatabase.Properties.Items.Clear()
                    txtDefaultDatabase.Properties.Items.Add(ConstUseDataBaseDefaultText)
                    For Each _DBName In _DBNames
                        txtDefaultDatabase.Properties.Items.Add(_DBName)
                    Next
                    _SqlConnection.Close()
                End If
            Catch ex
                If _SqlConnection IsNot Nothing Then _SqlConnection.Close()
                Cursor = Cursors.Default
            Finally
                Cursor = Cursors.Default
            End Try
        Else
        End If
    End Sub


#End Region

#Region "Screen Events"

    ''' <summary>
    ''' Each Modified handler goes through the IsModified property, so a user edit discards the last
    ''' test result and the next IsValid read retests.
    ''' </summary>
    Private Sub txtDefaultDatabase_Modified(sender As Object, e As EventArgs) _
       Handles txtDefaultDatabase.Modified
        IsModified = True
    End Sub

    Private Sub txtServerName_Modified(sender As Object, e As EventArgs) Handles txtServerName.Modified
        IsModified = True
    End Sub

    Private Sub txtUserID_Modified(sender As Object, e As EventArgs) Handles txtUserID.Modified
        IsModified = True
    End Sub

    Private Sub txtUserPassword_Modified(sender As Object, e As EventArgs) Handles txtUserPassword.Modified
        IsModified = True
    End Sub

    Private Sub ckUseNTAuthentication_Modified(sender As Object, e As EventArgs) Handles ckUseNTAuthentication.Modified
        IsModified = True
    End Sub

#End Region

End Class
End Namespace

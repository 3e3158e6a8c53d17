' A DevExpress user control for editing and testing iSeries connection settings (server, default
' library, user, password and a library-override flag). Settings flow into the text boxes from the
' ISeriesConnection property setter or the Load handler. ValidateInput checks the required fields,
' marks each failure on the ErrorProvider, and copies the boxes back into the connection object
' only if every check passes. TestConnection validates, loads the configuration into the
' connection, connects, and records the outcome in _IsValid, _IsTested and _LastException. Edits
' to the text boxes set IsModified, which clears _IsTested so the next IsValid read runs the test
' again.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Namespace UIControls
Public Class iSeriesConnection : Inherits XtraUserControl

    Public Property NoLibraryPrompts As Boolean
        Get
            Return _NoLibraryPrompts
        End Get
        Set(value As Boolean)
            _NoLibraryPrompts = value
            ' Hiding the library controls also makes ValidateInput skip its default-library check.
            If _NoLibraryPrompts = True Then
                txtdefaultlibrary.Visible = False
                lblDefaultDatabase.Visible = False
                ckOverrideDefaultLibrary.Visible = False
            Else
                txtdefaultlibrary.Visible = True
                lblDefaultDatabase.Visible = True
                ckOverrideDefaultLibrary.Visible = True
            End If
        End Set
    End Property
    Private _NoLibraryPrompts As Boolean
    Public Property MsgBoxTitle As String = "iSeries Connection"
    ''' <summary>
    ''' Runs TestConnection only when the settings are modified and not yet tested. Otherwise it
    ''' returns the cached result, which stays False until a test succeeds.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If _IsModified And _IsTested = False Then
                TestConnection()
            End If
            Return _IsValid
        End Get
    End Property
    Private _IsTested As Boolean
    Private _IsValid As Boolean
    Public ReadOnly Property LastException As Exception
        Get
            Return _LastException
        End Get
    End Property
    Private _LastException As Exception
    Public Property IsModified As Boolean
        Get
            Return _IsModified
        End Get
        Set(value As Boolean)
            ' Only a True value resets _IsTested. Setting False keeps the previous test result.
            If value Then
                _IsTested = False
            End If
            _IsModified = value
        End Set
    End Property
    Private _IsModified As Boolean
    Private _dbconnection As Data.SQLConnection

    Private _ISeriesConnection As New Data.ISeriesConnection
    Public Property ISeriesConnection() As Data.ISeriesConnection
        Get
            Return _ISeriesConnection
        End Get
        Set(ByVal value As Data.ISeriesConnection)
            _ISeriesConnection = value
            ' A Nothing value is stored, but the text boxes keep their current contents.
            If Not _ISeriesConnection Is Nothing Then
                txtServerName.Text = value.ISeriesServer
                txtdefaultlibrary.Text = value.ISeriesLibrary
                txtUserID.Text = value.ISeriesUser
                txtUserPassword.Text = value.ISeriesPassword
                ckOverrideDefaultLibrary.Checked = value.ISeriesUseLibraryDefault
            End If

        End Set
    End Property
    ''' <summary>
    ''' Each failed check appends one vbCr-terminated line to DiagnosticText. For example, with the
    ''' override box checked, a blank user ID and the library "QGPL", all checks pass, because the
    ''' user ID is only required when the box is unchecked.
    ''' </summary>
    Public Overloads Function ValidateInput(Optional ByVal NoDefaultDBCheck As Boolean = False,
                                            Optional ByRef DiagnosticText As System.Text.StringBuilder = Nothing) As Boolean
        Dim _IsError As Boolean = False
        ' NeverBlink here replaces the BlinkIfDifferentError style set in the Load handler once
        ' validation has run.
        Me.ErrorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
        Me.ErrorProvider.SetError(txtServerName, "")

        ' IsRequired compares the text without trimming, so a server name of spaces passes. The
        ' user ID and library checks below do trim.
        If IsRequired(txtServerName) = False Then
            _IsError = True
            ErrorProvider.SetError(txtServerName, "iSeries Host Name required.")
            If Not DiagnosticText Is Nothing Then
                DiagnosticText.Append("Server Name is not specified." + vbCr)
            End If
        End If
        Me.ErrorProvider.SetError(txtUserID, "")
        If ckOverrideDefaultLibrary.Checked = False Then
            If txtUserID.Text.Trim = String.Empty Then
                Me.ErrorProvider.SetError(txtUserID, "UserID is required.")
                If Not DiagnosticText Is Nothing Then
                    DiagnosticText.Append("UserID is Required" + vbCr)
                End If
                _IsError = True
            End If
        End If

        If _NoLibraryPrompts = False Then
            If ckOverrideDefaultLibrary.Checked Then
                Me.ErrorProvider.SetError(txtdefaultlibrary, "")
                If txtdefaultlibrary.Text.Trim = "" Then
                    Me.ErrorProvider.SetError(txtdefaultlibrary, "Default Library is required.")
                    If Not DiagnosticText Is Nothing Then
                        DiagnosticText.Append("Default Library is required" + vbCr)
                    End If
                    _IsError = True
                End If
            End If
        End If
        ' The connection object is updated only on success, so a failed validation leaves its
        ' stored settings untouched. The connection type is not written here.
        If _IsError = False Then
            _ISeriesConnection.ISeriesServer = txtServerName.Text
            _ISeriesConnection.ISeriesPassword = txtUserPassword.Text
            _ISeriesConnection.ISeriesUseLibraryDefault = ckOverrideDefaultLibrary.Checked
            _ISeriesConnection.ISeriesUser = txtUserID.Text
            _ISeriesConnection.ISeriesLibrary = txtdefaultlibrary.Text
            Return True
        Else
            Return False
        End If


    End Function

    Private Sub iSeriesConnection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtdefaultlibrary.Visible = True
        lblDefaultDatabase.Visible = True
        ckOverrideDefaultLibrary.Visible = True
        Me.ErrorProvider.BlinkStyle = ErrorBlinkStyle.BlinkIfDifferentError

        txtServerName.Text = _ISeriesConnection.ISeriesServer
        ckOverrideDefaultLibrary.Checked = _ISeriesConnection.ISeriesUseLibraryDefault
        txtdefaultlibrary.Text = _ISeriesConnection.ISeriesLibrary
        txtUserID.Text = _ISeriesConnection.ISeriesUser
        txtUserPassword.Text = _ISeriesConnection.ISeriesPassword
        cboConnectionType.Properties.Items.AddRange({"ASNA Datagate", "ODBC", "Star SQL"})
        Select Case CInt(_ISeriesConnection.ISeriesConnectionType)
            Case CInt(Data.ISeriesConnection.ISeriesConnectionMethod.ASNADataGate)
                cboConnectionType.SelectedIndex = 0
            Case CInt(Data.ISeriesConnection.ISeriesConnectionMethod.ODBC)
                cboConnectionType.SelectedIndex = 1
            Case CInt(Data.ISeriesConnection.ISeriesConnectionMethod.StarSQL)
                cboConnectionType.SelectedIndex = 2
        End Select
        cboConnectionType.Visible = False
        lblConnectionType.Visible = False
        cboConnectionType.SelectedIndex = 2 'configures for star sql only
    End Sub

    Private Sub txtServerName_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles txtServerName.ButtonClick
        ' TestConnection shows the wait cursor and updates IsValid's cached state as a side effect
        ' of this button click.
        If TestConnection() Then
            MsgBox("Connection Established", MsgBoxStyle.OkOnly, MsgBoxTitle)
        Else
            Dim exmessage As String = String.Empty
            If Not _LastException Is Nothing Then exmessage = _LastException.Message
            MsgBox("Connection Failed " & exmessage, MsgBoxStyle.OkOnly, MsgBoxTitle)
        End If
    End Sub

    ''' <summary>
    ''' If validation fails, _IsTested is reset to False, so IsValid retries on a later read. A
    ''' validation failure never reaches the Catch, so _LastException stays Nothing and the button
    ''' message shows no detail.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Me.Cursor = Cursors.WaitCursor
        _LastException = Nothing
        If Me.ValidateInput Then
            Try
                Dim connectionMethod As Data.iSeriesConnection.ISeriesConnectionMethod
                ' If SelectedIndex matches no case, for example -1, connectionMethod keeps its
                ' default zero value.
                Select Case cboConnectionType.SelectedIndex
                    Case 0 ' "ASNA Datagate"
                        connectionMethod = Data.iSeriesConnection.ISeriesConnectionMethod.ASNADataGate
                    Case 1 ' "ODBC"
                        connectionMethod = Data.iSeriesConnection.ISeriesConnectionMethod.ODBC
                    Case 2 ' "Star SQL"
                        connectionMethod = Data.iSeriesConnection.ISeriesConnectionMethod.StarSQL
                End Select

                Me.ISeriesConnection.LoadConfiguration(txtServerName.Text, txtdefaultlibrary.Text, ckOverrideDefaultLibrary.Checked,
                                              txtUserID.Text, txtUserPassword.Text, connectionMethod)
                ' When Connect returns False, the Throw sends control to the Catch. There the
                ' copied LastException is replaced by the new exception, which carries the same
                ' message.
                If Me.ISeriesConnection.Connect = False Then
                    _LastException = ISeriesConnection.LastException
                    Throw New Exception(ISeriesConnection.LastException.Message)
                End If
                _IsValid = True
                _IsTested = True
            Catch ex As Exception
                _LastException = ex
                Me.Cursor = Cursors.Default
                _IsValid = False
                ' _IsTested is set True even on failure, so IsValid returns this cached False
                ' until another edit sets IsModified again.
                _IsTested = True

            End Try
        Else
            _IsValid = False
            _IsTested = False
        End If
        Me.Cursor = Cursors.Default
        Return _IsValid
    End Function

    ''' <summary>
    ''' Either sets "Required Value" on the control or clears its error, so repeated calls never
    ''' leave a stale message. Only an exactly empty Text fails.
    ''' </summary>
    Public Function IsRequired(ByVal ScreenControl As Control) As Boolean

        If ScreenControl.Text = String.Empty Then
            ErrorProvider.SetError(ScreenControl, "Required Value")
            Return False
        Else
            ErrorProvider.SetError(ScreenControl, String.Empty)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Each Modified handler routes through the IsModified setter, so any edit forces a fresh
    ''' connection test on the next IsValid read.
    ''' </summary>
    Private Sub txtdefaultlibrary_Modified(sender As Object, e As EventArgs) Handles txtdefaultlibrary.Modified
        Me.IsModified = True
    End Sub

    Private Sub txtServerName_Modified(sender As Object, e As EventArgs) Handles txtServerName.Modified
        Me.IsModified = True
    End Sub

    Private Sub txtUserID_Modified(sender As Object, e As EventArgs) Handles txtUserID.Modified
        Me.IsModified = True
    End Sub

    Private Sub txtUserPassword_Modified(sender As Object, e As EventArgs) Handles txtUserPassword.Modified
        Me.IsModified = True
    End Sub
End Class
End Namespace

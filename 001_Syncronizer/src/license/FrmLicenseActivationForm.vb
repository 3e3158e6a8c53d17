' A Windows form that lets a user view, activate or remove the license of each installed component
' held by a License object. Loading fills a combo box with the installed components, picks the
' component to act on, shows each one's verification text and prefills the registration fields
' from stored data. DefaultComponent is the shared state: the combo box, the code checks,
' activation and removal all act on whichever component it names. Activation first runs
' ValidateForm, which also copies the fields into LicenseRegistrationInfo, then passes that info
' to the license, activates and refreshes the status text.
Imports Desaware.MachineLicense
Namespace license
Public Class FrmLicenseActivationForm
    ''' <summary>
    ''' The license every handler works on; if the constructor receives Nothing, Load creates a new
    ''' one.
    ''' </summary>
    Private CLientLicense As License
    Private LicenseStatusText As System.Text.StringBuilder
    ''' <summary>
    ''' Result of the last activation; btnActivate_Click reads its result code to choose the success
    ''' or failure message.
    ''' </summary>
    Private LicenseStatusInfo As New License.LicenseStatusBlock
    ''' <summary>
    ''' Filled from the license on load, overwritten field by field in ValidateForm, and assigned
    ''' back to the license just before activation.
    ''' </summary>
    Private LicenseRegistrationInfo As New License.LicenseRegistrationInformation
    ''' <summary>
    ''' Component currently acted on; set by the constructor, by UpdateLicenseStatus when falling
    ''' back, and by the combo box handler.
    ''' </summary>
    Private DefaultComponent As License.EnumComponents

    ''' <summary>
    ''' When no component is given, Tranzactor is used. Both fields are stored before
    ''' InitializeComponent runs.
    ''' </summary>
    Public Sub New(ByVal lclientLicense As License, Optional ByVal lComponent As License.EnumComponents = License.EnumComponents.Tranzactor)

        CLientLicense = lclientLicense
        DefaultComponent = lComponent
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub LicenseRegistrationForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Cursor changes are wrapped so a failure there never stops the form from loading.
        Try
            Cursor = System.Windows.Forms.Cursors.WaitCursor
        Catch ex As Exception

        End Try
        If CLientLicense Is Nothing Then
            CLientLicense = New License
        End If
        ' Runs before the fields are prefilled, so the combo box and DefaultComponent are settled
        ' first.
        UpdateLicenseStatus()
        Try
            ' Any exception while reading or copying registration info is swallowed, so boxes
            ' after the failing field stay as they were and loading carries on.
            LicenseRegistrationInfo = CLientLicense.LicenseGetRegistrationInfo()
            If Not CLientLicense.LicenseRegistrationInfo Is Nothing Then
                txtLicCompany.Text = LicenseRegistrationInfo.CompanyName.Trim
                txtLicAddr1.Text = LicenseRegistrationInfo.CompanyAddr1.Trim
                ' In VB comparing a string to Nothing is also true for an empty string, so both
                ' cases clear the box and Trim is never called on Nothing.
                If LicenseRegistrationInfo.CompanyAddr2 = Nothing Then
                    txtLicaddr2.Text = String.Empty
                Else
                    txtLicaddr2.Text = LicenseRegistrationInfo.CompanyAddr2.Trim
                End If
                txtLicZip.Text = LicenseRegistrationInfo.Zipcode.Trim
                txtliccity.Text = LicenseRegistrationInfo.City.Trim
                txtlicstate.Text = LicenseRegistrationInfo.State.Trim
                txtLicPhone.Text = LicenseRegistrationInfo.BusinessPhone.Trim
                txtLicEmail.Text = LicenseRegistrationInfo.EmailAddress.Trim
                txtLicContact.Text = LicenseRegistrationInfo.ContactName.Trim
            End If
        Catch ex As Exception

        End Try

        ErrorProvider1.BlinkStyle = ErrorBlinkStyle.NeverBlink
        ' Called last in Load, after the status text and fields are filled.
        FlushWarnings()
        Try
            Cursor = System.Windows.Forms.Cursors.Default
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the combo box and status label from scratch, so it can be called again after
    ''' activation or removal to show the new state.
    ''' </summary>
    Private Sub UpdateLicenseStatus()
        Dim LicenseText As New System.Text.StringBuilder
        Dim LicensesLicenseStatusInfo As New License.LicenseStatusBlock
        Dim LLicenseRegistrationInfo As New License.LicenseRegistrationInformation
        Dim EnumForBaseProduct As License.EnumComponents
        ' True until the first installed component is seen, so EnumForBaseProduct ends up holding
        ' the first installed one.
        Dim bBaseModule As Boolean = True

        LLicenseRegistrationInfo = CLientLicense.LicenseGetRegistrationInfo()
        CBOLicenseType.Properties.Items.Clear()
        For Each lcodes As License.ComponentInfo In CLientLicense.ComponentKeys
            If CLientLicense.LicenseIsComponentInstalled(lcodes) Then
                CBOLicenseType.Properties.Items.Add(lcodes.ComponentTitle)
                If bBaseModule Then
                    EnumForBaseProduct = lcodes.ComponentEnum
                    bBaseModule = False
                End If

                If DefaultComponent = lcodes.ComponentEnum Then
                    ' The item was just appended, so its index is Count - 1; for example the third
                    ' installed component gets index 2. Setting the index raises
                    ' SelectedIndexChanged, which clears the code entry.
                    CBOLicenseType.SelectedIndex = CBOLicenseType.Properties.Items.Count - 1
                End If
                LicensesLicenseStatusInfo = CLientLicense.LicenseVerify(lcodes)
                ' Each component's text is followed by two carriage returns, leaving a blank line
                ' between components in the label.
                LicenseText.Append(LicensesLicenseStatusInfo.LicenseDisplayText & vbCr & vbCr)
            End If
        Next
        ' If the default component is not installed, nothing was selected; the first entry is
        ' chosen and the first installed component becomes the default.
        If CBOLicenseType.SelectedIndex < 0 Then
            CBOLicenseType.SelectedIndex = 0
            DefaultComponent = EnumForBaseProduct
        End If
        lbllicenseStatus.Text = LicenseText.ToString

    End Sub


    Private Sub FlushWarnings()
        For Each lcodes As License.ComponentInfo In CLientLicense.ComponentKeys
            If CLientLicense.LicenseIsComponentInstalled(lcodes) Then
                ' The returned value is ignored; the call is made once per installed component
                ' with all three flags set.
                CLientLicense.IsProductLicensed(lcodes.ComponentEnum, True, True, True)
            End If
        Next

    End Sub
    Private Function ValidateForm() As Boolean
        'make sure stuff is filled in
        Dim bRet As Boolean = True
        ErrorProvider1.SetError(txtLicContact, "")
        If txtLicContact.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicContact, "Please enter a contact name.")
            bRet = False
        End If
        LicenseRegistrationInfo.ContactName = txtLicContact.Text.Trim

        ErrorProvider1.SetError(txtLicCompany, "")
        If txtLicCompany.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicCompany, "Please enter a company name.")
            bRet = False
        End If
        LicenseRegistrationInfo.CompanyName = txtLicCompany.Text

        ErrorProvider1.SetError(txtLicAddr1, "")
        If txtLicAddr1.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicAddr1, "Please enter an address.")
            bRet = False
        End If
        LicenseRegistrationInfo.CompanyAddr1 = txtLicAddr1.Text

        LicenseRegistrationInfo.CompanyAddr2 = txtLicaddr2.Text

        ErrorProvider1.SetError(txtliccity, "")
        If txtliccity.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtliccity, "Please enter a city.")
            bRet = False
        End If
        LicenseRegistrationInfo.City = txtliccity.Text

        ErrorProvider1.SetError(txtlicstate, "")
        If txtlicstate.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtlicstate, "Please enter a state.")
            bRet = False
        End If
        LicenseRegistrationInfo.State = txtlicstate.Text

        ErrorProvider1.SetError(txtLicZip, "")
        If txtLicZip.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicZip, "Please enter a postal zip code.")
            bRet = False
        End If
        LicenseRegistrationInfo.Zipcode = txtLicZip.Text

        ErrorProvider1.SetError(txtLicEmail, "")
        If txtLicEmail.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicEmail, "Please enter an Email addresss.")
            bRet = False
        End If
        LicenseRegistrationInfo.EmailAddress = txtLicEmail.Text

        ErrorProvider1.SetError(txtLicPhone, "")
        If txtLicPhone.Text.Trim = String.Empty Then
            ErrorProvider1.SetError(txtLicPhone, "Please enter a Phone Number.")
            bRet = False
        End If
        LicenseRegistrationInfo.BusinessPhone = txtLicPhone.Text

        ' The code is only checked when it is non-blank (any non-empty string compares greater
        ' than ""), so a blank code does not fail validation.
        If Not ctlLicenseCode.InstallCode Is Nothing AndAlso ctlLicenseCode.InstallCode.Trim > "" Then
            If CLientLicense.LicenseCheckEnteredCode(DefaultComponent, ctlLicenseCode.InstallCode) = False Then
                ErrorProvider1.SetError(ctlLicenseCode, "The license code you entered is invalid. " _
                    & CLientLicense.LicenseErrorMessage)
                bRet = False
            Else

                ErrorProvider1.SetError(ctlLicenseCode, "")
            End If
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Checks the code as soon as the entry control reports it, giving feedback before Activate is
    ''' pressed; a blank code just clears the error.
    ''' </summary>
    Private Sub ctlLicenseCode_LicenseCodeEntered(ByVal Sender As Object, ByVal e As Desaware.MachineLicense.CodeEntryEventArgs) Handles ctlLicenseCode.LicenseCodeEntered
        If ctlLicenseCode.InstallCode.Trim > "" Then
            If CLientLicense.LicenseCheckEnteredCode(DefaultComponent, ctlLicenseCode.InstallCode) = False Then
                ErrorProvider1.SetError(ctlLicenseCode, "The license code you entered is invalid. " _
                    & CLientLicense.LicenseErrorMessage)
            Else
                ErrorProvider1.SetError(ctlLicenseCode, String.Empty)
            End If
        Else
            ErrorProvider1.SetError(ctlLicenseCode, String.Empty)
        End If
    End Sub

    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        Dim slicResultString As System.Text.StringBuilder
        If ValidateForm() = False Then Exit Sub
        Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' The collected registration info must be on the license before LicenseActivate is called.
        CLientLicense.LicenseRegistrationInfo = LicenseRegistrationInfo
        LicenseStatusInfo = CLientLicense.LicenseActivate(CLientLicense.ComponentKeys(DefaultComponent), ctlLicenseCode.InstallCode, True)
        ' Status is refreshed before the message box, so the label already reflects the outcome.
        UpdateLicenseStatus()
        Cursor = System.Windows.Forms.Cursors.Default
        slicResultString = CLientLicense.LicenseInterpetError(LicenseStatusInfo)

        ' Zero means success; any other result code shows the interpreted error as a failure.
        If LicenseStatusInfo.LicenseResultCode <> 0 Then
            MsgBox(slicResultString.ToString & vbCr, 0 & 16, _
                CLientLicense.ComponentKeys(DefaultComponent).ComponentTitle & " License Activation Failure.")
        Else
            MsgBox(slicResultString.ToString, MsgBoxStyle.Information, CLientLicense.ComponentKeys(DefaultComponent).ComponentTitle & " License Activated.")
        End If
    End Sub

    ''' <summary>
    ''' The entered code belongs to the previously selected component, so it is cleared. The title
    ''' is mapped back to its enum; if titles repeat, the last match wins.
    ''' </summary>
    Private Sub CBOLicenseType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBOLicenseType.SelectedIndexChanged
        ctlLicenseCode.ClearText()

        For Each lcodes As License.ComponentInfo In CLientLicense.ComponentKeys
            If lcodes.ComponentTitle = CBOLicenseType.Text Then
                DefaultComponent = lcodes.ComponentEnum
            End If
        Next
    End Sub

    Private Sub btnForceRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnForceRemove.Click
        If MsgBox("Are you sure you want to delete the license file: " & vbCr & vbCr _
                     & CLientLicense.ComponentKeys(DefaultComponent).ComponentTitle & vbCr & vbCr _
                     & "OK = Delete License" & vbCr _
                     & "Cancel = Don't delete the license", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok Then
            ' The status text is refreshed and a confirmation shown only when the delete call
            ' returns True.
            If CLientLicense.LicenseForceLicenseDelete(CLientLicense.ComponentKeys(DefaultComponent)) Then
                Cursor = System.Windows.Forms.Cursors.WaitCursor
                UpdateLicenseStatus()
                Cursor = System.Windows.Forms.Cursors.Default
                MsgBox("License was removed", , CLientLicense.ComponentKeys(DefaultComponent).ComponentTitle & " License Removal")
            End If
        End If
    End Sub

    Private Sub ctlLicenseCode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ctlLicenseCode.KeyPress
        ' Any keystroke clears the code error until the next check.
        ErrorProvider1.SetError(ctlLicenseCode, String.Empty)
    End Sub

End Class
End Namespace

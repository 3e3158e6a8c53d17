Imports System.Runtime.ExceptionServices
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>Licensing behind the always-refusing licence stand-in (registry and event log from .ci/run's settings).</summary>
Public Class LicenseTests
    Private Const NotLicensedEvent As String = " is not licensed. Please enter a valid license key using the license manager."

    ''' <summary>Marks the given components installed, as the installer does, and sets the Windows registration key every
    ''' Windows machine has; returns a fresh License.</summary>
    Private Shared Function Installed(ParamArray resx As String()) As license.License
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\IdentitySyncronizer", False)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\IdentitySyncronizer")
            For Each r As String In resx
                k.SetValue(r & "_Installed", "installed")
            Next
        End Using
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion").Close()
        Return New license.License
    End Function

    Private Shared Function LogMessages() As String()
        If Not EventLog.Exists("Application") Then Return {}
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Select(Function(e) e.Message).ToArray()
    End Function

    ''' <summary>Runs showModal; once a T is up, drive(it) runs and the T is closed. Message boxes opened meanwhile are
    ''' closed and their captions collected in boxes (by a second timer: Mono does not re-enter a busy timer).</summary>
    Private Shared Function Modal(Of T As Form)(showModal As Func(Of DialogResult), drive As Action(Of T), boxes As List(Of String)) As DialogResult
        Return UiThread.Run(Function() ModalHere(showModal, drive, boxes))
    End Function

    Private Shared Function ModalHere(Of T As Form)(showModal As Func(Of DialogResult), drive As Action(Of T), boxes As List(Of String)) As DialogResult
        Dim failure As Exception = Nothing
        Dim driven As Boolean
        Using driver As New Timer With {.Interval = 100}, closer As New Timer With {.Interval = 100}
            AddHandler driver.Tick, Sub()
                                        Dim dlg As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                        If dlg Is Nothing OrElse driven Then Return
                                        driven = True
                                        Try
                                            drive(dlg)
                                        Catch ex As Exception
                                            failure = ex
                                        End Try
                                        dlg.Close()
                                    End Sub
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
                                            boxes.Add(box.Text)
                                            box.Close()
                                        Next
                                    End Sub
            driver.Start()
            closer.Start()
            Dim result As DialogResult = showModal()
            If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
            Assert.True(driven, GetType(T).Name & " was not shown")
            Return result
        End Using
    End Function

    <Fact>
    Public Sub IsProductLicensedRefusesAndLogsOrPrompts()
        Dim lic As license.License = Installed("Tranzactor", "Tranzactor_TL2000")
        Dim logged As Integer = LogMessages().Length
        ' Non-interactive, installed or not, it logs that the component is not licensed.
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, lic.IsProductLicensed(license.License.EnumComponents.Tranzactor_TL2000, False))
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, lic.IsProductLicensed(license.License.EnumComponents.Tranzactor_AS2, False))
        Assert.Equal({"Tranzactor TL2000 Plugins" & NotLicensedEvent, "Tranzactor AS2 Component" & NotLicensedEvent}, LogMessages().Skip(logged))
        Assert.Equal({"Syncronizer", "Syncronizer"}, New EventLog("Application").Entries.Cast(Of EventLogEntry)().Skip(logged).Select(Function(e) e.Source))
        ' Interactive, it opens the activation dialog and verifies again once it is closed.
        Dim status As license.License.EnumLicenseStatus
        Modal(Of license.FrmLicenseActivationForm)(Function()
                                                       status = lic.IsProductLicensed(license.License.EnumComponents.Tranzactor, True)
                                                       Return DialogResult.None
                                                   End Function,
                                                   Sub(dlg) Assert.Equal("Tranzactor", dlg.CBOLicenseType.Text), New List(Of String))
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, status)
    End Sub

    <Fact>
    Public Sub VerifyActivateCheckAndDeleteAreRefused()
        Dim lic As license.License = Installed("Tranzactor")
        Dim tranzactor As license.License.ComponentInfo = lic.ComponentKeys(license.License.EnumComponents.Tranzactor)
        Dim verified = lic.LicenseVerify(tranzactor)
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, verified.LicenseStatus)
        Assert.Equal(CLng(license.License.EnumValidationStatus.LicValidateMissingInstallKey), verified.LicenseResultCode)
        Assert.Equal("Tranzactor not Licensed.", verified.LicenseDisplayText)

        Dim withKey = lic.LicenseActivate(tranzactor, "ABCD-1234-EFGH")
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, withKey.LicenseStatus)
        Assert.Equal(CLng(license.License.EnumValidationStatus.LicInstallErrInvalidCode), withKey.LicenseResultCode)
        Assert.StartsWith("The license could not be installed. " & vbCr & vbCr & "The code you supplied was invalid.", lic.LicenseInterpetError(withKey).ToString())

        Dim demo = lic.LicenseActivate(tranzactor, "")
        Assert.Equal(license.License.EnumLicenseStatus.NotLicensed, demo.LicenseStatus)
        Assert.Equal(CLng(license.License.EnumValidationStatus.LicValidateMissingInstallKey), demo.LicenseResultCode)
        Assert.Equal("No Demo Available", demo.LicenseResultMessage)

        Dim absent = lic.LicenseActivate(lic.ComponentKeys(license.License.EnumComponents.Tranzactor_AS2), "ABCD-1234-EFGH")
        Assert.Equal(CLng(license.License.EnumValidationStatus.LicInstallErrNoOperationCalled), absent.LicenseResultCode)
        Assert.Equal("The component Tranzactor AS2 Component is not installed on this computer.", absent.LicenseResultMessage)

        Assert.False(lic.LicenseCheckEnteredCode(license.License.EnumComponents.Tranzactor, "ABCD-1234-EFGH"))
        Assert.False(lic.LicenseForceLicenseDelete(tranzactor))
        Assert.Equal("License does not exist.", lic.LicenseErrorMessage)
    End Sub

    <Fact>
    Public Sub RegistrationInformationIsSavedAndReadBack()
        Installed("Tranzactor").LicenseRegistrationInfo = New license.License.LicenseRegistrationInformation With {
            .ContactName = "Ann Lee", .CompanyName = "Acme", .CompanyAddr1 = "1 Main St", .CompanyAddr2 = "Suite 2",
            .City = "Springfield", .State = "IL", .Zipcode = "62701", .BusinessPhone = "555-0100", .EmailAddress = "ann@acme.test"}
        Dim back = New license.License().LicenseRegistrationInfo
        Assert.Equal({"Ann Lee", "Acme", "1 Main St", "Suite 2", "Springfield", "IL", "62701", "555-0100", "ann@acme.test"},
                     {back.ContactName, back.CompanyName, back.CompanyAddr1, back.CompanyAddr2, back.City, back.State, back.Zipcode, back.BusinessPhone, back.EmailAddress})
    End Sub

    <Fact>
    Public Sub ActivationDialogShowsStatusValidatesAndIsRefused()
        Dim lic As license.License = Installed("Tranzactor", "Tranzactor_TL2000")
        Dim boxes As New List(Of String)
        Dim result = Modal(Of license.FrmLicenseActivationForm)(AddressOf lic.RunLicenseManager, Sub(dlg)
            Assert.Equal(2, dlg.CBOLicenseType.Properties.Items.Count)
            Assert.Equal("Tranzactor not Licensed." & vbCr & vbCr & "Tranzactor TL2000 Plugins not Licensed." & vbCr & vbCr, dlg.lbllicenseStatus.Text.Replace(vbLf, vbCr))
            ' Nothing filled in: each required field is marked, and nothing is activated.
            dlg.btnActivate.PerformClick()
            Assert.Equal("Please enter a contact name.", dlg.ErrorProvider1.GetError(dlg.txtLicContact))
            Assert.Equal("Please enter a Phone Number.", dlg.ErrorProvider1.GetError(dlg.txtLicPhone))
            Assert.Empty(boxes)
            For Each box As TextBox In {dlg.txtLicContact, dlg.txtLicCompany, dlg.txtLicAddr1, dlg.txtliccity, dlg.txtlicstate, dlg.txtLicZip, dlg.txtLicEmail, dlg.txtLicPhone}
                box.Text = "x"
            Next
            ' A typed code is checked with the licence server on Activate.
            dlg.CBOLicenseType.SelectedIndex = 1
            dlg.ctlLicenseCode.Paste("ABCD-1234-EFGH")
            dlg.btnActivate.PerformClick()
            Assert.StartsWith("The license code you entered is invalid.", dlg.ErrorProvider1.GetError(dlg.ctlLicenseCode))
            Assert.Empty(boxes)
            ' No code asks for a demo, which the licence server refuses.
            dlg.ctlLicenseCode.ClearText()
            dlg.btnActivate.PerformClick()
            Assert.Equal({"Tranzactor TL2000 Plugins License Activation Failure."}, boxes)
        End Sub, boxes)
        Assert.Equal(DialogResult.Cancel, result)
    End Sub

End Class

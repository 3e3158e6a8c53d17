Imports Desaware.MachineLicense
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports Syncronizer.ServicesFramework
Imports System.Windows.Forms

Namespace license
Public Class License

    Private ClientLicense As New Desaware.MachineLicense.ClientLicense
    Private CustomData As New Specialized.StringDictionary

    Public ComponentKeys() As ComponentInfo = _
        {New ComponentInfo("Tranzactor", EnumComponents.Tranzactor, _
                           "Tranzactor"), _
         New ComponentInfo("Tranzactor_TL2000", EnumComponents.Tranzactor_TL2000, _
                           "Tranzactor TL2000 Plugins"), _
         New ComponentInfo("Tranzactor_AS2", EnumComponents.Tranzactor_AS2, _
                           "Tranzactor AS2 Component")}

    Private _LicenseErrorMessage As String = String.Empty

    ''This interface Sets or returns the registration parameters
    Property LicenseRegistrationInfo() As LicenseRegistrationInformation
        Get
            Return LicenseGetRegistrationInfo()

        End Get
        Set(ByVal value As LicenseRegistrationInformation)
            'Set the company's registration information
            LicenseBuildRegistrationInfo(value)
        End Set
    End Property

    'This function returns the last error message issued by the license manager
    ReadOnly Property LicenseErrorMessage() As String
        Get
            Return Me._LicenseErrorMessage
        End Get
    End Property

    Class LicenseStatusBlock
        Public LicenseComponent As EnumComponents
        Public LicenseStatus As EnumLicenseStatus = EnumLicenseStatus.NotLicensed
        Public LicenseName As String = ""
        Public LicenseDemoDaysRemaining As Integer = 0
        Public LicenseDemoExpiration As Integer = 99999
        Public LicenseTemporary As Boolean = False
        Public LicenseExpirationDate As Date = Date.MaxValue
        Public LicenseSerialNumber As String = String.Empty
        Public LicenseInstalldate As Date = Date.MinValue
        Public LicenseDisplayText As String = String.Empty
        Public LicenseResultCode As Long
        Public LicenseResultMessage As String
    End Class

    Class LicenseRegistrationInformation
        Public ContactName As String = ""
        Public CompanyName As String = ""
        Public CompanyAddr1 As String = ""
        Public CompanyAddr2 As String = ""
        Public City As String = ""
        Public State As String = ""
        Public Zipcode As String = ""
        Public BusinessPhone As String = ""
        Public EmailAddress As String = ""
    End Class

    Class ComponentInfo
        Public ComponentResx As String
        Public ComponentEnum As EnumComponents
        Public ComponentTitle As String
        Public ComponentRESXResourceString As Object

        Public Sub New(ByVal xComponentResx As String, _
                     ByVal xComponentEnum As EnumComponents, _
                     ByVal xComponenttitle As String, _
                     Optional ByVal XResource As Object = Nothing)
            ComponentResx = xComponentResx
            ComponentEnum = xComponentEnum
            ComponentTitle = xComponenttitle
            ComponentRESXResourceString = XResource
        End Sub
    End Class

    Enum EnumComponents
        Tranzactor
        Tranzactor_TL2000
        Tranzactor_AS2
    End Enum

    '********************************************************************
    'Start - List the more commonly used error and results codes
    Enum EnumLicenseStatus
        'This indicates the application is licensed.
        'There could be various reasons why an application is
        'licensed. First, the user has an unlimited time license.
        'Alternately, they may have a limited time license and 
        'have not reached the date where the license would not expire.
        'Third, they have a limited time license may be currently
        'in a demo state. Finally, the desktop machine could not get 
        'to the internet and a temporary license was issued.
        Licensed = 1

        'This indicates that the application is no longer licensed.
        'The user needs to contact their sales representative for 
        'more informaiton.
        NotLicensed = 0

        'This indicates that the application is in demo mode.
        'The componemt will function until such time the demo
        'period is up. The user can enter a valid license key 
        'for the component anytime to convert the component
        'from a demo into a full license.
        Demo = 2

        'This indicates the run through the licensing system is
        'a hold license. This generally occurs when after installation.
        'At the server side, the license is deemed verified. However,
        'the license is not valid until the initial syncronization cycle
        'is performed. In many cases, a deferred license will change to
        'a normal license when the initial syncronization cycle
        'is completed. However, the activation will not occur until the
        'system syncronizes with the license activation server.
        Deferred

        'This indicates that the license server did not verify the
        'installation code of the license to the machine. Checking
        'the InstallError property can generally verify the 
        'issue of the problem. Possible, there is a serious condition
        'where the original client software was reinstalled two or 
        'more times and it placed the request to the server again.
        'consult with your technical support representative to reset
        'the machine code to resolve this condition.
        Revoked

        'This indicates the license type is invalid. This usually 
        'suggests that there is an error in the product code. A different
        'license type was selected then what the installer installed. 
        'The solution: verify that you installed the correct product.
        '
        'Do one of the following: 
        '1. Check the software CD for the correct edition
        '2. Contact your technical representative to correct the problem
        ' 
        LicenseTypeInvalid

        'This is an extemely unusual condition. It suggests the machine
        'is corrupted or a major component of the process has failed. 
        'For example, a scheduled merge module was placed on the computer
        'replacing the actual licensing methods. 
        'Please ask the user to reinstall the program or contact 
        'the technical support department.

        InvalidLicense = 7


    End Enum

    Enum EnumValidationStatus
        ''' <summary>
        ''' The software is licensed normally.
        ''' </summary>
        Success

        ''' <summary>
        ''' " The software is licensed temporarily."
        ''' </summary>
        LicValidateTempSuccess

        ''' <summary>
        ''' The software used an invalid platform mapping or the application is not
        ''' supported on the specified platform. 
        ''' </summary>
        LicValidateMissingOrIncorrectApplication

        ''' <summary>
        ''' The product's signature failed authentication. Ensure that your
        ''' product was properly signed.
        ''' </summary>
        LicValidateSignatureFailure

        ''' <summary>
        ''' The product's license certificate is invalid. Please contact
        ''' technical support.
        ''' </summary>
        LicValidateInvalidCertificate

        ''' <summary>
        ''' The product's license certificate is missing, the software
        ''' was never installed, or the required code was not entered.
        ''' </summary>
        LicValidateMissingInstallKey

        ''' <summary>
        ''' The user's system has changed. This usually only happens if
        ''' the computer's motherboard has been replaced.
        ''' </summary>
        LicValidateIncorrectSystem

        ''' <summary>
        ''' The product is in demo mode and the trial period has expired.
        ''' </summary>
        LicValidateDemoExpired

        ''' <summary>
        ''' A demo version that requires Internet access to validate the
        ''' expiration date, however, this computer could not connect to
        ''' the internet for that validation, so the date cannot be
        ''' confirmed and the demo has expired.
        ''' </summary>
        LicValidateDemoNoInternetDate

        ''' <summary>
        ''' Product is licensed, but is configured for deferred activation.
        ''' The end-user must wait for the allowed period or is informed
        ''' that the license may not be used in the installed environment.
        ''' </summary>
        LicInstallErrCodeReuseWarning = 51

        ''' <summary>
        ''' Product is licensed, but the error indicates a problem with the
        ''' server in that the licensing is disabled on the server. The
        ''' product can work in demo mode, but once the product is validated
        ''' on the server, the license will activate.
        ''' </summary>
        LicInstallErrCodeDeferServerError

        ''' <summary>
        ''' An asynchronous license activation request is in progress.
        ''' </summary>
        LicInstallErrCodeAsyncRequestStarted

        ''' <summary>
        ''' Product is licensed, but not activated because a license
        ''' server could not be established.
        ''' </summary>
        LicInstallErrCodeNoLicenseServer

        ''' <summary>
        ''' Demo request was made on a system that previously requested a demo License
        ''' on a different edition of the software. See the MP product for additional
        ''' information.
        ''' </summary>
        LicInstallErrCodeDemoInstallOnPrevRegisteredSystem = 55

        ''' <summary>
        ''' The install failed with an unknown error
        ''' </summary>
        LicInstallErrFatal = 149

        ''' <summary>
        ''' The license code entered by the user was incorrect
        ''' or else not entered at all.
        ''' </summary>
        LicInstallErrInvalidCode

        ''' <summary>
        ''' The license was already being used on another computer
        ''' and has reached the maximum installation count.
        ''' </summary>
        LicInstallErrCodeReuseBlocked

        ''' <summary>
        ''' Invalid certificate received from server.
        ''' </summary>
        LicInstallErrInvalidCertificate

        ''' <summary>
        ''' Call to server returned an error. Product must be deferred.
        ''' </summary>
        LicInstallErrServerError

        ''' <summary>
        ''' Installing wrong application on this computer.
        ''' </summary>
        LicInstallErrNoSuchApplication

        ''' <summary>
        ''' Attempt to install demo on same system where the product
        ''' is already licensed. This can be caused by license cheating
        ''' by the client. In most cases, this shouldn't happen. However
        ''' if the demo is called after the license removal this can happen.
        ''' </summary>
        LicInstallErrDemoInstallOnRegisteredSystem

        ''' <summary>
        ''' The trial license was downloaded from the internet, but its 
        ''' trial period has expired. The license will be revoked.
        ''' </summary>
        LicInstallErrDemoExpired

        ''' <summary>
        ''' There was an error while saving the certificate on the certificate
        ''' store.
        ''' </summary>
        LicInstallErrCertSaveError

        ''' <summary>
        ''' No operation called
        ''' </summary>
        LicInstallErrNoOperationCalled
    End Enum

    '********************************************************************

    Function IsProductInstalled(ByVal ProductComponent As EnumComponents) As Boolean
        For Each Component As ComponentInfo In ComponentKeys
            If Component.ComponentEnum = ProductComponent Then
                Return LicenseIsComponentInstalled(Component)
            End If
        Next
        Return Nothing
    End Function

    Shared Sub WriteEvent(ByVal LogLine As String)
        Call WriteEvent(Reflection.Assembly.GetExecutingAssembly.GetName.Name, LogLine)
    End Sub

    Shared Sub WriteEvent(ByVal CallerName As String, _
                          ByVal LogLine As String)
        If Not EventLog.SourceExists(CallerName) Then
            EventLog.CreateEventSource(CallerName, _
                                                   "Application")

        End If
        Dim Elog As New EventLog
        Elog.Source = CallerName
        Elog.WriteEntry(LogLine, EventLogEntryType.Warning)

    End Sub

    Public Function IsProductLicensed(ByVal ProductComponent As EnumComponents, _
                                      Optional ByVal Interactive As Boolean = True, _
                                      Optional ByVal ForceWarningCheck As Boolean = False, _
                                      Optional ByVal DoNotPromptForLicenseKey As Boolean = False) As EnumLicenseStatus


        'This function tests to see if the application is licensed.
        'If not true, it displays a message
        'The ForceWarningCheck if set to true , forces the warning check
        'This allows the callier to call the function periodically to 
        'check to see if the license has expired. This technique is used to 
        'detect if the license expired while the software was running. 

        R.TraceEnter("Tranzport.Common.Utilities.license.IsProductLicensed")
        Dim LicenseStatusInfo As New LicenseStatusBlock
        LicenseStatusInfo.LicenseComponent = ProductComponent
        Try
            LicenseStatusInfo = LicenseVerify(ComponentKeys(CInt(ProductComponent)))
        Catch ex As Exception
            Return EnumLicenseStatus.InvalidLicense
        End Try

        'Determine whether this is the 1st or repeated request
        Dim RegK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim Regls As Microsoft.Win32.RegistryKey = Nothing
        Dim lastWarning As String = ""
        Dim FirstInstallation As Boolean = False
        Try
            Regls = RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer", True)
            lastWarning = Regls.GetValue(ComponentKeys(ProductComponent).ComponentResx.Trim() & "_Installed", String.Empty)
            If Not lastWarning = String.Empty Then
                FirstInstallation = True
            End If
            If ForceWarningCheck Then
                lastWarning = String.Empty
            End If
        Catch ex As Exception
            lastWarning = Now.ToShortDateString.ToString
        End Try

        If Not lastWarning = Now.ToShortDateString Then

            'Demo license will expire, 
            Try
                If LicenseStatusInfo.LicenseTemporary Then
                    If DateAdd(DateInterval.Day, 25, LicenseStatusInfo.LicenseInstalldate) <= Now() Then
                        LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicValidateTempSuccess
                        Dim ErrorMsg As StringBuilder = LicenseInterpetError(LicenseStatusInfo)
                        If Interactive Then
                            MsgBox(ErrorMsg.ToString, MsgBoxStyle.Critical, "Warning! -- Temporary License will expire on " & DateAdd(DateInterval.Day, 30, LicenseStatusInfo.LicenseInstalldate))
                            Trace.WriteLine(ComponentKeys(ProductComponent).ComponentTitle & " temporary license will expire on " & DateAdd(DateInterval.Day, 30, LicenseStatusInfo.LicenseInstalldate) & " ----> " & ErrorMsg.ToString())
                        Else
                            WriteEvent(ComponentKeys(ProductComponent).ComponentTitle & " temporary license will expire on " & DateAdd(DateInterval.Day, 30, LicenseStatusInfo.LicenseInstalldate) & " ----> " & ErrorMsg.ToString())
                            Trace.WriteLine(ComponentKeys(ProductComponent).ComponentTitle & " temporary license will expire on " & DateAdd(DateInterval.Day, 30, LicenseStatusInfo.LicenseInstalldate) & " ----> " & ErrorMsg.ToString)
                        End If
                    End If
                End If
                If LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo And LicenseStatusInfo.LicenseDemoDaysRemaining <= 5 Then
                    LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicValidateDemoExpired
                    Dim ErrorMsg As StringBuilder = LicenseInterpetError(LicenseStatusInfo)
                    If Interactive Then
                        MsgBox(ErrorMsg.ToString, MsgBoxStyle.Critical, "Warning! -- Demo License About to Expire")
                        Trace.WriteLine(Now.ToString("MM/dd HH:mm:ss") & " Warning! -- Demo License " & ComponentKeys(ProductComponent).ComponentTitle & " About to Expire")
                    Else
                        WriteEvent(ComponentKeys(ProductComponent).ComponentTitle & " Demo license is to expire." & ErrorMsg.ToString())
                        Trace.WriteLine(Now.ToString("MM/dd HH:mm:ss") & " Warning! -- Demo License " & ComponentKeys(ProductComponent).ComponentTitle & " About to Expire")
                    End If
                End If

            Catch ex As Exception
                Trace.WriteLineIf(R.ts.TraceError, "IsProductLicensed Error " & ex.Message)

            End Try

            Try
                If FirstInstallation Then
                    Regls.SetValue(ComponentKeys(ProductComponent).ComponentResx.Trim & "_Installed", Now.ToShortDateString())
                End If
            Catch ex As Exception

            End Try
        End If

        If LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed Then
            If Not DoNotPromptForLicenseKey Then
                'If we failed the license vertification and & if interactive is set...(promt for lic key)
                If Interactive Then
                    Dim clic As New License
                    Dim dlg As FrmLicenseActivationForm = New FrmLicenseActivationForm(clic, ProductComponent)
                    dlg.ShowDialog()

                    ' re-test for license verification at this point
                    LicenseStatusInfo = LicenseVerify(ComponentKeys(ProductComponent))
                Else
                    WriteEvent(ComponentKeys(ProductComponent).ComponentTitle & " is not licensed. Please enter a valid license key using the license manager.")
                End If
            Else
                WriteEvent(ComponentKeys(ProductComponent).ComponentTitle & " is not licensed. Please enter a valid license key using the license manager.")
            End If
        End If

        If Not Regls Is Nothing Then
            Try
                Regls.Close()
            Catch
            End Try
        End If

        R.TraceLeave("Tranzport.Common.Utilities.license.IsProductLicensed")

        Return LicenseStatusInfo.LicenseStatus


    End Function

    Function RunLicenseManager() As DialogResult
        Dim clic As New License
        Dim dlg As FrmLicenseActivationForm = New FrmLicenseActivationForm(clic, EnumComponents.Tranzactor)
        Return dlg.ShowDialog()
    End Function

    Private R As New ServiceReporter
    Function LicenseVerify(ByVal Component As ComponentInfo) As LicenseStatusBlock
        'This function reads the activation status of the named component
        'and returns the last activated status of the button and the 
        'expiration date.

        Dim LicenseStatusInfo As New LicenseStatusBlock
        LicenseStatusInfo.LicenseComponent = Component.ComponentEnum
        LicenseStatusInfo.LicenseName = ComponentKeys(Component.ComponentEnum).ComponentTitle
        'Set the license error message to none.
        _LicenseErrorMessage = String.Empty

        'Set the Clientlicense agent to the resx file identifier
        'so we know which set of files we will be working with for this
        'particular component

        If Not LicenseIsComponentInstalled(Component) Then
            'Exit when the Component not installed. 
            'This usually indicates to the calller they tried to license a 
            'nonexistent component
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed
            Return LicenseStatusInfo
        End If

        Try
            ClientLicense.ResourceName = Component.ComponentResx


        Catch ex As Exception
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.LicenseTypeInvalid
            LicenseStatusInfo.LicenseResultCode = Err.Number + 50
            _LicenseErrorMessage = ex.Message
        End Try

        'sets to 15 seconds.
        ClientLicense.ServerTimeout = 15000

        '' Get Licensing status
        LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed

        Try
            LicenseStatusInfo.LicenseResultCode = ClientLicense.VerifyLicense
        Catch ex As Exception
            System.Diagnostics.Trace.Write("Hello Developer -->You can't debug license code without the desaware client install with a valid code! -- okieday? Pat" & ex.ToString)
            _LicenseErrorMessage = ex.Message
            LicenseStatusInfo.LicenseResultCode = Err.Number + 50
            LicenseStatusInfo.LicenseDisplayText = LicenseBuildDisplayLine(LicenseStatusInfo, ComponentKeys(Component.ComponentEnum))
        End Try


        If ClientLicense.DemoVersion And ClientLicense.DemoDaysRemaining = 0 Then
            ' Demo Not Available 
            '  delte the ' license file 
            LicenseForceLicenseDelete(Component)
            LicenseStatusInfo.LicenseResultCode = ClientLicense.VerifyLicense()

        End If

        If LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicValidateTempSuccess And DateAdd(DateInterval.Day, 31, ClientLicense.InstallationDate) < Now Then
            ' Temp licensein effect for more than 31 days,start safe side  re-verificaion 
            LicenseForceLicenseDelete(Component)
            LicenseStatusInfo.LicenseResultCode = ClientLicense.VerifyLicense()

        End If

        If ClientLicense.Licensed Or LicenseSystemShutdown() Then
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed
        End If
        If ClientLicense.DemoVersion Then
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo
        End If

        If (ClientLicense.Licensed = False And ClientLicense.DemoVersion = False) = False Then
            If ClientLicense.DeferredLicense = True Then
                LicenseStatusInfo.LicenseTemporary = True
            End If

        End If

        LicenseStatusInfo.LicenseExpirationDate = ClientLicense.ExpirationDate
        If LicenseStatusInfo.LicenseExpirationDate = ClientLicense.InstallationDate Then
            LicenseStatusInfo.LicenseExpirationDate = Date.MaxValue
        End If

        LicenseStatusInfo.LicenseDemoDaysRemaining = ClientLicense.DemoDaysRemaining
        LicenseStatusInfo.LicenseDemoExpiration = ClientLicense.DemoExpiration

        LicenseStatusInfo.LicenseSerialNumber = ClientLicense.InstallationSerial
        LicenseStatusInfo.LicenseInstalldate = ClientLicense.InstallationDate
        LicenseStatusInfo.LicenseTemporary = ClientLicense.DeferredLicense

        If LicenseStatusInfo.LicenseSerialNumber Is Nothing Then
            LicenseStatusInfo.LicenseSerialNumber = "None"
        End If

        ''Set the deferral state

        LicenseStatusInfo.LicenseTemporary = ClientLicense.DeferredLicense
        LicenseStatusInfo.LicenseDisplayText = LicenseBuildDisplayLine(LicenseStatusInfo, ComponentKeys(Component.ComponentEnum))
        
        LicenseGetRegistrationInfo()

        Return LicenseStatusInfo


    End Function

    Private Function LicenseBuildDisplayLine(ByVal LicenseStatusinfo As LicenseStatusBlock, ByVal component As ComponentInfo) As String
        'This function builds the display line text from the component
        'you can use this function or not to display the license text
        'in your about dialog. For example, You can use your own text
        'just as long as you determine the license status correctly.

        Dim Tempwrd = ""
        If LicenseStatusinfo.LicenseTemporary Then
            Tempwrd = " temporary "
        End If

        Select Case LicenseStatusinfo.LicenseStatus
            Case EnumLicenseStatus.NotLicensed
                Return component.ComponentTitle.Trim & " not Licensed."

            Case EnumLicenseStatus.Licensed
                If Not LicenseStatusinfo.LicenseExpirationDate = Date.MaxValue Then

                    Return component.ComponentTitle.Trim & Tempwrd _
                           & " license installed on " & LicenseStatusinfo.LicenseInstalldate.ToShortDateString _
                           & " with serial # " & LicenseStatusinfo.LicenseSerialNumber & " Expires on " _
                           & LicenseStatusinfo.LicenseExpirationDate.ToShortDateString
                Else

                    Return component.ComponentTitle.Trim & Tempwrd _
                           & " licensed on " & LicenseStatusinfo.LicenseInstalldate.ToShortDateString _
                           & " with serial # " & LicenseStatusinfo.LicenseSerialNumber

                End If
            Case EnumLicenseStatus.Demo
                Return component.ComponentTitle.Trim & Tempwrd _
                        & " demo License with " _
                        & Math.Abs(LicenseStatusinfo.LicenseDemoExpiration - LicenseStatusinfo.LicenseDemoDaysRemaining - 1 - LicenseStatusinfo.LicenseDemoExpiration).ToString _
                        & " of " & LicenseStatusinfo.LicenseDemoExpiration & " days remaining."

            Case EnumLicenseStatus.Deferred
                Return component.ComponentTitle.Trim & " License pending verification with " _
                    & Math.Abs(LicenseStatusinfo.LicenseDemoExpiration - LicenseStatusinfo.LicenseDemoDaysRemaining - 1 - LicenseStatusinfo.LicenseDemoExpiration).ToString _
                    & " of " & LicenseStatusinfo.LicenseDemoExpiration & " days remaining."

            Case EnumLicenseStatus.Revoked, EnumLicenseStatus.LicenseTypeInvalid, EnumLicenseStatus.InvalidLicense      ' possible reinstall leading to abuse 
                Return component.ComponentTitle.Trim & " License server license error " & LicenseStatusinfo.LicenseStatus.ToString()

        End Select
    End Function


    Function LicenseActivate(ByVal Component As ComponentInfo, _
                             ByVal LicenseKey As String, _
                             Optional ByVal SyncAllowedDeferred As Boolean = False _
                            ) As LicenseStatusBlock

        Dim LicenseStatusInfo As New LicenseStatusBlock
        LicenseStatusInfo.LicenseComponent = Component.ComponentEnum
        _LicenseErrorMessage = String.Empty

        'Check to ensure we are attempting to license a component
        'whose component somehow made it into the machine

        If Not LicenseIsComponentInstalled(Component) Then
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed
            _LicenseErrorMessage = "The component " & Component.ComponentTitle.Trim & " is not installed on this computer."
            LicenseStatusInfo.LicenseDisplayText = _LicenseErrorMessage
            LicenseStatusInfo.LicenseExpirationDate = Date.MaxValue
            LicenseStatusInfo.LicenseDemoExpiration = 0
            LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrNoOperationCalled
            LicenseStatusInfo.LicenseResultMessage = _LicenseErrorMessage
            LicenseStatusInfo.LicenseTemporary = False
            LicenseStatusInfo.LicenseSerialNumber = String.Empty
            Return LicenseStatusInfo
        End If

        Try
            ClientLicense.ResourceName = Component.ComponentResx

        Catch ex As Exception
            LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.LicenseTypeInvalid
            _LicenseErrorMessage = ex.Message
            LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicValidateMissingOrIncorrectApplication
            Throw New Exception("Incorrect Application")
        End Try

        ClientLicense.ServerTimeout = 30000

        '' Get Licensing status
        LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed

        ClientLicense.CustomData = CType(CustomData, Specialized.StringDictionary)

        Try
            Dim InstallMode As Desaware.MachineLicense.InstallationModes = InstallationModes.CanLicense

            If Not SyncAllowedDeferred Then
                InstallMode = InstallationModes.None
            End If
            If LicenseKey Is Nothing OrElse LicenseKey.Trim = String.Empty Then

                ' Installing  Demo
                If ClientLicense.VerifyLicense() = Desaware.MachineLicense.ValidationStatus.LicValidateSuccess Then
                    If ClientLicense.Licensed Then
                        LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrCodeDemoInstallOnPrevRegisteredSystem
                        LicenseStatusInfo.LicenseResultMessage = "Already Licensed"
                        LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed
                        Exit Try
                    End If
                End If

                LicenseStatusInfo.LicenseResultCode = ClientLicense.InstallDemo(InstallationModes.CanLicense) + 50
                LicenseStatusInfo.LicenseResultMessage = ClientLicense.GetResultDescription(ClientLicense.InstallError)

                'set the error message
                _LicenseErrorMessage = LicenseStatusInfo.LicenseResultMessage

                If LicenseStatusInfo.LicenseResultCode = 50 Then
                    'Check to see if the demo is running on a temporary license.
                    ClientLicense.VerifyLicense()

                End If

                'Check for temporary state
                'Normal Demo License

                If LicenseStatusInfo.LicenseResultCode = 50 Then
                    LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo

                    'Check Results for deferred license and
                    'Set results for temporary license
                Else
                    If ClientLicense.VerifyLicense() = Desaware.MachineLicense.ValidationStatus.LicValidateTempSuccess Then
                        LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo
                        LicenseStatusInfo.LicenseSerialNumber = "None"
                        LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrCodeDeferServerError
                    End If
                End If

            Else

                'Installing normal License
                LicenseStatusInfo.LicenseResultCode = ClientLicense.InstallLicense(LicenseKey, InstallationModes.CanLicense) + 50
                LicenseStatusInfo.LicenseResultMessage = ClientLicense.GetResultDescription(ClientLicense.InstallError)

                'Check to see if the demo is running on a temporary license.
                If LicenseStatusInfo.LicenseResultCode = 50 Then _
                    ClientLicense.VerifyLicense()

                'Normal Demo License
                If LicenseStatusInfo.LicenseResultCode = 50 Or LicenseStatusInfo.LicenseResultCode = 51 Then
                    LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed

                    'Nondemo license set to temporary
                Else
                    If ClientLicense.VerifyLicense() = Desaware.MachineLicense.ValidationStatus.LicValidateTempSuccess Then
                        LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed
                        LicenseStatusInfo.LicenseSerialNumber = "None"
                        LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrCodeDeferServerError
                    End If
                End If


            End If
        Catch ex As Exception
            MsgBox("Developer: Copy the Debug DSLC License from the 3rd Party Components to debug this code. " & ex.Message)
            LicenseStatusInfo.LicenseResultMessage = ex.Message
            LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrFatal
            Return LicenseStatusInfo
        End Try

        'calculates true result code with internally generated removed 


        If LicenseStatusInfo.LicenseResultCode = 50 Then
            LicenseStatusInfo.LicenseResultCode = 0
        End If
        If LicenseStatusInfo.LicenseResultCode < 99 Then
            If ClientLicense.DemoVersion Then
                LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo
            End If
            If ClientLicense.Licensed Then
                LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed
            End If
        End If

        LicenseStatusInfo.LicenseExpirationDate = ClientLicense.ExpirationDate
        LicenseStatusInfo.LicenseInstalldate = ClientLicense.InstallationDate

        If LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed _
            And ClientLicense.ExpirationDate.ToShortDateString() = ClientLicense.InstallationDate.ToShortDateString Then

            LicenseStatusInfo.LicenseExpirationDate = Date.MaxValue
        End If

        LicenseStatusInfo.LicenseDemoExpiration = ClientLicense.DemoExpiration
        LicenseStatusInfo.LicenseDemoDaysRemaining = ClientLicense.DemoDaysRemaining
        LicenseStatusInfo.LicenseSerialNumber = ClientLicense.InstallationSerial
        If (LicenseStatusInfo.LicenseSerialNumber Is Nothing) And LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Licensed Then
            LicenseStatusInfo.LicenseSerialNumber = "None"
            LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicInstallErrCodeDeferServerError
        End If

        If LicenseKey Is Nothing OrElse LicenseKey.Trim = String.Empty Then
            If ClientLicense.ExpirationDate.ToShortDateString() = ClientLicense.InstallationDate.ToShortDateString And _
                LicenseStatusInfo.LicenseStatus <> EnumLicenseStatus.Licensed Then
                LicenseStatusInfo.LicenseResultCode = EnumValidationStatus.LicValidateMissingInstallKey
                LicenseStatusInfo.LicenseResultMessage = "No Demo Available"
                LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.NotLicensed
            End If
        End If


        LicenseStatusInfo.LicenseDisplayText = LicenseBuildDisplayLine(LicenseStatusInfo, Component)

        Return LicenseStatusInfo

    End Function


    Friend Function LicenseForceLicenseDelete(ByVal Component As ComponentInfo) As Boolean
        Try
            ClientLicense.ResourceName = Component.ComponentResx
            If IO.File.Exists(ClientLicense.LicenseFilePath) Then
                IO.File.Delete(ClientLicense.LicenseFilePath)
            Else
                _LicenseErrorMessage = "License does not exist."
                Return False
            End If
            Return True
        Catch ex As Exception
            _LicenseErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Friend Function LicenseBuildRegistrationInfo( _
        ByVal LicenseRegistrationInfo As LicenseRegistrationInformation) As Boolean

        'If the company information field is nothing, then create it.
        If CustomData Is Nothing Then
            CustomData = New Specialized.StringDictionary
        End If

        CustomData.Clear()

        ' Build the Custom Data Field for the Registration Request
        CustomData.Add("CompanyContactName", LicenseRegistrationInfo.ContactName)
        CustomData.Add("CompanyName", LicenseRegistrationInfo.CompanyName)
        CustomData.Add("CompanyAddr1", LicenseRegistrationInfo.CompanyAddr1)
        If LicenseRegistrationInfo.CompanyAddr2.Trim > String.Empty Then
            CustomData.Add("CompanyAddr2", LicenseRegistrationInfo.CompanyAddr2)
        End If
        CustomData.Add("CompanyCity", LicenseRegistrationInfo.City)
        CustomData.Add("CompanyState", LicenseRegistrationInfo.State)
        CustomData.Add("CompanyZipCode", LicenseRegistrationInfo.Zipcode)
        CustomData.Add("CompanyEmailAddress", LicenseRegistrationInfo.EmailAddress)
        CustomData.Add("CompanyBusinessPhone", LicenseRegistrationInfo.BusinessPhone)

        ' Create or open the registry Key for the Product
        Dim RegK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine

        Try

            ' Create or open the registry Key for the Product
            Dim Regls As Microsoft.Win32.RegistryKey

            Regls = RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer", True)

            Try
                Regls.CreateSubKey("Registration").Close()
            Catch ex As Exception

            End Try
            If Not Regls Is Nothing Then
                Regls.Close()
            End If

            Try
                Regls = RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer\Registration", True)
            Catch ex As Exception
                Exit Function
            End Try

            Try
                ' Determine if the Product Installation Key Exists

                Regls.SetValue("LicBusinessPhone", LicenseRegistrationInfo.BusinessPhone.ToString())
                Regls.SetValue("LicCity", LicenseRegistrationInfo.City.ToString())
                Regls.SetValue("LicState", LicenseRegistrationInfo.State.ToString())
                Regls.SetValue("LicZipCode", LicenseRegistrationInfo.Zipcode.ToString())
                Regls.SetValue("LicAddr1", LicenseRegistrationInfo.CompanyAddr1.ToString())
                Regls.SetValue("LicAddr2", LicenseRegistrationInfo.CompanyAddr2.ToString())
                Regls.SetValue("LicCompany", LicenseRegistrationInfo.CompanyName.ToString())
                Regls.SetValue("LicEmail", LicenseRegistrationInfo.EmailAddress.ToString())
                Regls.SetValue("LicContact", LicenseRegistrationInfo.ContactName.ToString())


            Catch ex As Exception

            End Try
            'Close the registry hive which should flush any remaining keys
            Regls.Close()

        Catch ex As Exception

        End Try
    End Function

    Friend Function LicenseGetRegistrationInfo() As LicenseRegistrationInformation
        Dim LicenseRegistrationInfo As New LicenseRegistrationInformation
        ' The the NT OS registration information first 
        Dim RegK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine

        Try
            ' Open the high level operating system registration Information
            Dim Regls As Microsoft.Win32.RegistryKey = _
                RegK.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")

            ' Retrieve the information from the registry
            LicenseRegistrationInfo.CompanyName = Regls.GetValue("RegisteredOrganization", String.Empty)
            LicenseRegistrationInfo.ContactName = Regls.GetValue("RegisteredOwner", String.Empty)
            Regls.Close()

            'Open the specific registration information
            Regls = RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer\Registration")

            LicenseRegistrationInfo.BusinessPhone = Regls.GetValue("LicBusinessPhone", String.Empty)
            LicenseRegistrationInfo.City = Regls.GetValue("LicCity", String.Empty)
            LicenseRegistrationInfo.State = Regls.GetValue("LicState", String.Empty)
            LicenseRegistrationInfo.Zipcode = Regls.GetValue("LicZipCode", String.Empty)
            LicenseRegistrationInfo.CompanyAddr1 = Regls.GetValue("LicAddr1", String.Empty)
            Try
                LicenseRegistrationInfo.CompanyAddr2 = Regls.GetValue("LicAddr2", String.Empty)
            Catch
            End Try
            LicenseRegistrationInfo.CompanyName = Regls.GetValue("LicCompany", String.Empty)
            LicenseRegistrationInfo.ContactName = Regls.GetValue("LicContact", String.Empty)
            LicenseRegistrationInfo.EmailAddress = Regls.GetValue("LicEmail", String.Empty)

        Catch ex As Exception

        End Try

        Return LicenseRegistrationInfo

    End Function

    Friend Function LicenseSystemShutdown() As Boolean

        Dim RegK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine

        Try

            Dim Regls As Microsoft.Win32.RegistryKey = _
                RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer")

            ' Retrieve the information from the registry
            Dim licensekey As String = Regls.GetValue("MasterLicenseCode", String.Empty)

            If licensekey = String.Empty Then
                Return False
            End If
            ' verify the computer is not disabled....the value is there and matches


            Dim bytes() As String = {"P", "L", "A", "C", "E", "H", "O", "L", "D", "E", "R"}
            Dim str As String = String.Empty

            For Each s As String In bytes
                s = Chr(Asc(s.Substring(0)) Xor 143 Xor 242 Xor 187)
                str += Hex(s)
            Next


            If str = licensekey Then
                Return True
            Else
                Return False
            End If

        Catch
            Return False
        End Try

    End Function

    Friend Function LicenseIsComponentInstalled(ByVal Component As ComponentInfo) As Boolean

        Dim RegK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine

        Try
            Dim Regls As Microsoft.Win32.RegistryKey = _
                 RegK.OpenSubKey("SOFTWARE\IdentitySyncronizer")
            If Regls.GetValue(Component.ComponentResx.Trim & "_Installed", String.Empty) <> String.Empty Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Function LicenseCheckEnteredCode(ByVal Component As EnumComponents, ByVal licenseCode As String) As Boolean
        'This function verifies the entered license code for the named component.

        Try
            'Set the Clientlicense agent to the resx file identifier
            'so we know which set of files we will be working with for this
            'particular component
            ClientLicense.ResourceName = ComponentKeys(Component).ComponentResx

            Return ClientLicense.VerifyInstallationCode(licenseCode)


        Catch ex As Exception
            _LicenseErrorMessage = ex.Message
            Return False
        End Try

    End Function

    Friend Function LicenseInterpetError(ByVal LicenseStatusInfo As LicenseStatusBlock) As StringBuilder
        'This function provides a nicely formatted discription of the installation status.
        Dim ErrText As New StringBuilder

        If LicenseStatusInfo.LicenseResultCode <> 0 Then
            Select Case LicenseStatusInfo.LicenseResultCode
                Case EnumValidationStatus.LicInstallErrDemoExpired
                    ErrText.Append("The Demo license could not be installed." & vbCr & vbCr)
                    ErrText.Append("The license server has detected that you already have requested a demo for" & vbCr)
                    ErrText.Append("this machine previously. You can only install one demo license for this   " & vbCr)
                    ErrText.Append("product. If you need to continue the demo, please contact your technical  " & vbCr)
                    ErrText.Append("support representative." & vbCr)

                Case EnumValidationStatus.LicInstallErrInvalidCertificate, EnumValidationStatus.LicInstallErrNoSuchApplication, _
                    EnumValidationStatus.LicInstallErrServerError, EnumValidationStatus.LicInstallErrCertSaveError, _
                    EnumValidationStatus.LicInstallErrNoOperationCalled, EnumValidationStatus.LicValidateSignatureFailure, _
                    EnumValidationStatus.LicValidateMissingOrIncorrectApplication, EnumValidationStatus.LicValidateDemoNoInternetDate, _
                    EnumValidationStatus.LicInstallErrFatal, EnumValidationStatus.LicInstallErrCodeNoLicenseServer

                    ErrText.Append("The license could not be installed. " & vbCr & vbCr)
                    ErrText.Append("An error occurred while processing your request. The license certificate on " & vbCr)
                    ErrText.Append("your system could be corrupt. First, remove the license from the system     " & vbCr)
                    ErrText.Append("using the license manager, then retry the request. " & vbCr & vbCr)
                    ErrText.Append("Second, ensure that the program can read/write to the " & vbCr & Me.ClientLicense.LicenseFilePath & " file." & vbCr & vbCr)
                    ErrText.Append("If you still have problems, report the following information to your technical " & vbCr)
                    ErrText.Append("representative: " & vbCr & vbCr)
                    ErrText.Append("     Product: " & LicenseStatusInfo.LicenseComponent.ToString & vbCr)
                    ErrText.Append("     Code:    " & LicenseStatusInfo.LicenseResultCode.ToString & vbCr)
                    ErrText.Append("     Message: " & LicenseStatusInfo.LicenseResultMessage.ToString & vbCr)
                    ErrText.Append("     Serial:  " & LicenseStatusInfo.LicenseSerialNumber.ToString & vbCr & vbCr)
                    ErrText.Append("Also include the license code you were trying to activate.")

                Case EnumValidationStatus.LicInstallErrCodeDeferServerError, EnumValidationStatus.LicValidateTempSuccess
                    ErrText.Append("A temporary license has been installed because the server could not be contacted." & vbCr & vbCr)
                    ErrText.Append("The temporary license will allow you to use the program until the license can be activated. " & vbCr)
                    ErrText.Append("The license server will retry the request to activate the license. Once contacted, " & vbCr)
                    ErrText.Append("the temporary license will be replaced with a valid activation license." & vbCr & vbCr)
                    If Not LicenseStatusInfo.LicenseStatus = EnumLicenseStatus.Demo Then
                        ErrText.Append("The temporary license will remain in effect for 30 days. After 30 days, the temporary license" & vbCr)
                        ErrText.Append("will expire. If this machine can not contact the internet, you will have to obtain a license file " & vbCr)
                        ErrText.Append("from your technical support representative before the expiration date to continue using " & vbCr)
                        ErrText.Append("the product component." & vbCr & vbCr)
                    Else
                        ErrText.Append("The demo will continue to function for the trial period. The exception to this rule is " & vbCr)
                        ErrText.Append("when the license server detects a demo was already installed previously. In this case  " & vbCr)
                        ErrText.Append("the demo license will be revoked immediately. Otherwise, you will be able to " & vbCr)
                        ErrText.Append("use the product until " & LicenseStatusInfo.LicenseExpirationDate.ToShortDateString & "." & vbCr)
                    End If
                    ErrText.Append(vbCr & "Troubleshooting hints: " & vbCr & vbCr)
                    ErrText.Append("  1. Verify that you can reach the license server at URL " & ClientLicense.LicenseServers(0) & vbCr)
                    ErrText.Append("  2. Check TCP/IP settings on your network card, are you missing a DNS server or Gateway address?" & vbCr)
                    ErrText.Append("  3. Verify internet connectivity, can you surf the net with Internet Expolorer" & vbCr)
                    ErrText.Append("  4. Is any anti-virus or firewall software blocking this site on your computer?" & vbCr)

                Case EnumValidationStatus.LicValidateDemoExpired
                    ErrText.Append("The demonstration period for " & LicenseStatusInfo.LicenseName.Trim & " product has or is about to expire. In order to use the product, " & vbCr)
                    ErrText.Append("you will need to purchase a license key from your technical representative." & vbCr & vbCr)
                    ErrText.Append("The demo license will expire on " & LicenseStatusInfo.LicenseExpirationDate.ToShortDateString & vbCr)

                Case EnumValidationStatus.LicInstallErrInvalidCode
                    ErrText.Append("The license could not be installed. " & vbCr & vbCr)
                    ErrText.Append("The code you supplied was invalid. Check the license code provided against" & vbCr)
                    ErrText.Append("what was entered in the license manager. Is it possible you entered the wrong" & vbCr)
                    ErrText.Append("code for this component? Each component contains a unique code to activate the license. " & vbCr)

                Case EnumValidationStatus.LicInstallErrCodeDemoInstallOnPrevRegisteredSystem '55
                    ErrText.Append("A demo license is installed, but the license server indicates you have a valid full license. " & vbCr)
                    ErrText.Append("It is suggested that you enter a valid license key. If you don't know the license key, please " & vbCr)
                    ErrText.Append("contact your technical representative." & vbCr & vbCr)
                    ErrText.Append("The demonstration license allows you to use the product for a full " & _
                        Math.Abs(LicenseStatusInfo.LicenseDemoExpiration - LicenseStatusInfo.LicenseDemoDaysRemaining - LicenseStatusInfo.LicenseDemoExpiration - 1).ToString & " days. " & vbCr)

                Case EnumValidationStatus.LicInstallErrCodeReuseBlocked
                    ErrText.Append("The license could not be installed. The license was installed too many times on different" & vbCr)
                    ErrText.Append("machines. In order to install the product, you need to obtain a new license key" & vbCr)
                    ErrText.Append("from your technical representative or contact your technical representative to reset" & vbCr)
                    ErrText.Append("count in the license server. " & vbCr & vbCr)
                    ErrText.Append("Licensing of this component is on a per machine basis. The ability to use this code on more" & vbCr)
                    ErrText.Append("than one machine concurrently is a violation of the software agreement." & vbCr)

                Case EnumValidationStatus.LicInstallErrCodeReuseWarning
                    ErrText.Append("The license was installed. However, the license system detected " & vbCr)
                    ErrText.Append("that the license was installed on more than one unique machine. This is " & vbCr)
                    ErrText.Append("permitted for the reason of server upgrades. However, In order to install " & vbCr)
                    ErrText.Append("the product on multiple machines, you need to obtain a new license key" & vbCr)
                    ErrText.Append("for each machine." & vbCr & vbCr)
                    ErrText.Append("Contact your technical representative to obtain additional licenses." & vbCr & vbCr)
                    ErrText.Append("Licensing of this component is on a per machine basis. Use of the product on more" & vbCr)
                    ErrText.Append("than one machine concurrently is a violation of the software agreement." & vbCr)

                Case EnumValidationStatus.LicValidateIncorrectSystem
                    ErrText.Append("The license could not be installed. The license was installed on another machine and " & vbCr)
                    ErrText.Append("this is a node locked license. " & vbCr & vbCr)
                    ErrText.Append("In order to install the product, you need to obtain a new license key" & vbCr)
                    ErrText.Append("or have your technical representative reset the license server. " & vbCr & vbCr)
                    ErrText.Append("Licensing of this component is on a per machine basis. Use of the product on more" & vbCr)
                    ErrText.Append("than one machine concurrently is a violation of the software agreement." & vbCr)

                Case EnumValidationStatus.LicValidateMissingInstallKey
                    ErrText.Append("The license could not be installed. The license server indicates that a demo " & vbCr)
                    ErrText.Append("is not available for this product." & vbCr & vbCr)
                    ErrText.Append("In order to install the product, you need to obtain a license key from your " & vbCr)
                    ErrText.Append("technical representative. " & vbCr)

            End Select
        Else
            If LicenseStatusInfo.LicenseStatus = 2 Then
                ErrText.Append("Demonstration License Installation Completed." & vbCr & vbCr)
                ErrText.Append("The demonstration license allows you to use the product " & vbCr)
                ErrText.Append("for a full " & _
                    Math.Abs(LicenseStatusInfo.LicenseDemoExpiration - LicenseStatusInfo.LicenseDemoDaysRemaining - LicenseStatusInfo.LicenseDemoExpiration - 1).ToString & " days. After, you will need to purchase a  " & vbCr)
                ErrText.Append("full license from your technical representative." & vbCr & vbCr)
                ErrText.Append("The demonstration license will expire on " & LicenseStatusInfo.LicenseExpirationDate.ToShortDateString & vbCr)
            End If

            If LicenseStatusInfo.LicenseStatus = 1 Then
                ErrText.Append("Full license installation completed and activated. " & vbCr & vbCr)
                ErrText.Append("   Licensed Component: " & ComponentKeys(LicenseStatusInfo.LicenseComponent).ComponentTitle & vbCr)
                ErrText.Append("   License Serial: " & LicenseStatusInfo.LicenseSerialNumber & vbCr)

                If Not LicenseStatusInfo.LicenseExpirationDate = Date.MaxValue Then

                    ErrText.Append("   License Expiration: " & LicenseStatusInfo.LicenseExpirationDate.ToShortDateString & vbCr)
                End If

            End If

            If LicenseStatusInfo.LicenseStatus = 4 Then
                ErrText.Append("License has been revoked by the license server. Please contact your " & vbCr)
                ErrText.Append("technical representative for assistance. ")
            End If
        End If

        Return ErrText

    End Function

End Class
End Namespace

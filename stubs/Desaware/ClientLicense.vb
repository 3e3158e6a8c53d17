' Stand-in for Desaware.MachineLicense (ClientLicense): a licence client and its licence server that always refuse.
' Nothing here is licensed: verification finds no installed licence, no demo and no temporary licence; installing a
' licence or a demo and checking an installation code are refused; no licence file is ever written.
Imports System.Collections.Specialized
Imports System.IO

Namespace Desaware.MachineLicense
    Public Enum ValidationStatus
        LicValidateSuccess = 0
        LicValidateTempSuccess = 1
        LicValidateMissingInstallKey = 5
    End Enum

    Public Enum InstallationModes
        None
        CanLicense
    End Enum

    Public Class ClientLicense
        ' Install results (the caller adds 50): the code is not valid; the server offers nothing for this product.
        Private Const InstallErrInvalidCode As Integer = 100
        Private Const InstallErrNoSuchApplication As Integer = 104

        ''' <summary>The product whose licence is checked; it names the licence file.</summary>
        Public Property ResourceName As String = String.Empty
        Public Property ServerTimeout As Integer
        ''' <summary>Registration fields sent with an installation request.</summary>
        Public Property CustomData As StringDictionary
        ''' <summary>The result of the last InstallLicense or InstallDemo.</summary>
        Public ReadOnly Property InstallError As Integer
        Public ReadOnly Property LicenseServers As String() = {"none (licence stand-in, no server)"}

        Public ReadOnly Property Licensed As Boolean = False
        Public ReadOnly Property DemoVersion As Boolean = False
        Public ReadOnly Property DeferredLicense As Boolean = False
        Public ReadOnly Property DemoDaysRemaining As Integer = 0
        Public ReadOnly Property DemoExpiration As Integer = 0
        ''' <summary>No licence was ever installed, so both dates are Date.MinValue (no expiry).</summary>
        Public ReadOnly Property InstallationDate As Date = Date.MinValue
        Public ReadOnly Property ExpirationDate As Date = Date.MinValue
        Public ReadOnly Property InstallationSerial As String = Nothing

        ''' <summary>Where the licence file of ResourceName would be; the stand-in never writes one.</summary>
        Public ReadOnly Property LicenseFilePath As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MachineLicense", ResourceName & ".lic")
            End Get
        End Property

        Public Function VerifyLicense() As ValidationStatus
            Return ValidationStatus.LicValidateMissingInstallKey
        End Function

        Public Function VerifyInstallationCode(code As String) As Boolean
            Return False
        End Function

        Public Function InstallLicense(code As String, mode As InstallationModes) As Integer
            _InstallError = InstallErrInvalidCode
            Return _InstallError
        End Function

        Public Function InstallDemo(mode As InstallationModes) As Integer
            _InstallError = InstallErrNoSuchApplication
            Return _InstallError
        End Function

        Public Function GetResultDescription(result As Integer) As String
            Select Case result
                Case InstallErrInvalidCode
                    Return "The licence code is not valid for " & ResourceName & "."
                Case InstallErrNoSuchApplication
                    Return "The licence server offers no licence or demo for " & ResourceName & "."
                Case Else
                    Return "Result " & result & "."
            End Select
        End Function
    End Class
End Namespace

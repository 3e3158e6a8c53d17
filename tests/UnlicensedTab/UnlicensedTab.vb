' Test plug-in for PluginHostTests (copied into the plug-ins folder by the test): a configuration tab of the licensed
' component Tranzactor. Its licence state is the product's own licence check (which the licence stand-in always
' refuses); entering a key raises ForceRefresh so that the host checks every tab's licence again.
Imports System.ComponentModel.Composition
Imports Syncronizer.license
Imports Syncronizer.Target

<Export(GetType(IConfigurationControl))>
<ExportMetadata("Licensed Feature", "TargetType")>
Public Class UnlicensedTab
    Inherits System.Windows.Forms.UserControl
    Implements IConfigurationControl

    Public Event ForceRefresh() Implements IConfigurationControl.ForceRefresh
    Public Property xpoSession As DevExpress.Xpo.Session Implements IConfigurationControl.xpoSession
    Public Property SqlServer As String Implements IConfigurationControl.SqlServer
    Public Property SqlUserID As String Implements IConfigurationControl.SqlUserID
    Public Property SqlPassword As String Implements IConfigurationControl.SqlPassword
    Public Property SqlDB As String Implements IConfigurationControl.SqlDB
    Public Property OUGuid As String Implements IConfigurationControl.OUGuid
    Public Property OUDN As String Implements IConfigurationControl.OUDN
    Public ReadOnly Property LicenseKey As String = "" Implements IConfigurationControl.LicenseKey
    Public ReadOnly Property PluginAssembly As String = "Syncronizer.Target.UnlicensedTab" Implements IConfigurationControl.PluginAssembly
    Public ReadOnly Property PluginName As String = "Licensed Feature" Implements IConfigurationControl.PluginName

    Public ReadOnly Property IsLicensed As Boolean Implements IConfigurationControl.IsLicensed
        Get
            Return New License().IsProductLicensed(License.EnumComponents.Tranzactor, False, False, True) = License.EnumLicenseStatus.Licensed
        End Get
    End Property

    Public Sub Apply() Implements IConfigurationControl.Apply
    End Sub

    Public Shadows Sub Load() Implements IConfigurationControl.Load
    End Sub

    Public Sub SetLicenseKey(Key As String, SubscriptionReferenceNumber As String) Implements IConfigurationControl.SetLicenseKey
        RaiseEvent ForceRefresh()
    End Sub
End Class

''' <summary>
''' Contract for a configuration control that loads and applies settings through an XPO session, SQL
''' connection settings and OUGuid/OUDN values. It exposes plugin and license details, accepts a
''' license key with a subscription reference, and raises ForceRefresh.
''' </summary>
Public Interface IConfigurationControl
    Sub Apply()
    Sub Load()

    Event ForceRefresh()

    Property xpoSession As DevExpress.Xpo.Session

    Property SqlServer As String
    Property SqlUserID As String
    Property SqlPassword As String
    Property SqlDB As String
    Property OUGuid As String
    Property OUDN As String

    ReadOnly Property LicenseKey As String
    ReadOnly Property PluginAssembly As String
    ReadOnly Property PluginName As String
    ReadOnly Property IsLicensed As Boolean

    Sub SetLicenseKey(Key As String, SubscriptionReferenceNumber As String)

End Interface

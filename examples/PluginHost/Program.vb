' Example for 003's plug-in host: does the host's part. It opens the repository named by the registry configuration
' (HKLM\Software\Bradelin\Syncronizer, as examples/Repository writes it) and shows the configuration dialog of one
' organizational unit, which composes the plug-ins in <ProgramFiles>\Identity Syncronizer\plugins\ into its tabs.
'   PluginHost [<OU distinguished name>]      (default OU=Sales,DC=example,DC=com)
Module Program
    Sub Main(ByVal args As String())
        Dim session As DevExpress.Xpo.Session = New Syncronizer.Repository.RepositorySession()
        Dim settings As New Syncronizer.Agent.Common.AgentHelper(False)
        settings.LoadConfigurationFromRegistry()
        Dim ouName As String = If(args.Length > 0, args(0), "OU=Sales,DC=example,DC=com")
        Dim ouGuid As String = New System.DirectoryServices.DirectoryEntry("LDAP://" & ouName).Guid.ToString()
        Dim host As New Syncronizer.Target.OUConfigurationContainer(session, ouGuid, ouName) With {
            .SQLDBServer = settings.AgentDBServer, .SQLDBUserID = settings.AgentUserID,
            .SQLDBPassword = settings.AgentPassword, .SQLDBName = settings.AgentDBName,
            .ClientSize = New Drawing.Size(940, 700)}
        Application.Run(host)
    End Sub
End Module

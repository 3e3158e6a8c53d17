' Example for 002: opens the repository named by the registry configuration (HKLM\Software\Bradelin\Syncronizer,
' read by 004's AgentHelper inside RepositorySession), saves a user and lists the users with their groups.
'   Repository configure <server> <user> <password> <database>   writes that configuration and creates the database
'   Repository [<user id>]                                        saves the user (if given) and lists the users
Imports Syncronizer.Repository

Module Program
    Private Const Folder As String = "Software\Bradelin\Syncronizer"

    Function Main(ByVal args As String()) As Integer
        Try
            If args.Length = 5 AndAlso args(0) = "configure" Then
                ' The settings as the SQL connection keeps them (password encrypted), written into the product's folder.
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Folder).Close()
                Dim values As New Hashtable
                Dim settings As New Syncronizer.Data.SQLConnection(args(1), args(4), False, args(2), args(3), 2)
                settings.SaveConfiguration(values)
                Dim registry As New Syncronizer.Windows.WindowsRegistry
                If Not registry.SetRegistryFolderValues(Microsoft.Win32.RegistryHive.LocalMachine, Folder, values, True) Then Throw registry.GetLastException
                Dim created As New RepositorySession(args(1), args(2), args(3), args(4))
                Console.WriteLine("configured " & args(4))
                Return 0
            End If
            Dim session As New RepositorySession()
            If args.Length > 0 Then
                Dim user As New User(session) With {.ID = args(0)}
                user.Save()
            End If
            For Each user As User In New DevExpress.Xpo.XPCollection(Of User)(session)
                Console.WriteLine(user.ID & ": " & String.Join(", ", user.Groups.Cast(Of Group)().Select(Function(g) g.ID)))
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module

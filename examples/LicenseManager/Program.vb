' Example: the licence activation dialog of Syncronizer.license, here behind the always-refusing licence stand-in.
' It lists the components marked installed in HKLM\SOFTWARE\IdentitySyncronizer and their licence status.
Module Program
    Sub Main()
        Dim result As DialogResult = New Syncronizer.license.License().RunLicenseManager()
        Console.WriteLine("License manager closed: " & result.ToString())
    End Sub
End Module

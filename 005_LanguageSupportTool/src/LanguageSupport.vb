' Provides a configuration control that, for each language in codes, adds or removes one fixed
' property-page GUID in the adminPropertyPages attribute of the user-Display and group-Display
' objects under CN=<code>,CN=DisplaySpecifiers in the Active Directory configuration naming
' context. Load fills the code table and the available list. It then asks the directory, code by
' code, whether the user object already carries the GUID, and lists those languages as installed.
' The install and uninstall buttons go through AddLanguage or RemoveLanguage, which call
' ADInstallShellPropertyPage once for the user object and once for the group object and succeed
' only when both calls do. Writes use the administrator name and password typed into the control,
' while the installed check runs without them against the current domain.
Imports System.ComponentModel.Composition
Imports Syncronizer.Windows
Imports Syncronizer.Windows.WindowsShellex
Imports DevExpress.Xpo

''' <summary>
''' Exported through MEF under the IConfigurationControl contract with two metadata entries, so a
''' host that imports that contract can find and load this control.
''' </summary>
<Export(GetType(Syncronizer.Target.IConfigurationControl))> _
<ExportMetadata("ConfigControl", "ControlType")> _
<ExportMetadata("Language Support", "TargetType")> _
Public Class LanguageSupport
    Inherits System.Windows.Forms.UserControl
    Implements Syncronizer.Target.IConfigurationControl

    ''' <summary>
    ''' Maps each display name to the code used as the CN of its container under DisplaySpecifiers;
    ''' the lists show the names and the button handlers look the codes up here. Tsongo and Tsonga
    ''' share 431, so when that code is installed both names are listed as installed.
    ''' </summary>
    Private codes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Identity of the property page written into and searched for in adminPropertyPages.
    ''' Guid.ToString gives the hyphenated form without braces, so the Contains tests match entries
    ''' written as "n,{guid}".
    ''' </summary>
    Private guid As New Guid("{011c3894-c2fd-4d9a-a30b-bca5f6a3aee5}")

    Public Event ForceRefresh As Syncronizer.Target.IConfigurationControl.ForceRefreshEventHandler Implements Syncronizer.Target.IConfigurationControl.ForceRefresh

    ''' <summary>
    ''' Every button writes to the directory at once, so no pending change is left for Apply to
    ''' commit.
    ''' </summary>
    Public Sub Apply() Implements Syncronizer.Target.IConfigurationControl.Apply
        ' nothing to do here
    End Sub

    ''' <summary>
    ''' Must run only once per instance: Dictionary.Add throws ArgumentException for a key already
    ''' present, and codes is never cleared. Load makes one directory lookup per code, so its time
    ''' grows with the size of the table.
    ''' </summary>
    Public Sub Load() Implements Syncronizer.Target.IConfigurationControl.Load
        codes.Add("Afrikaans", "436")
        codes.Add("Armenian", "42B")
        codes.Add("Arabic (Egypt)", "C01")
        codes.Add("Arabic (Saudi Arabia)", "401")
        codes.Add("Arabic (Iraq)", "801")
        codes.Add("Albanian", "41C")
        codes.Add("Belarusian", "423")
        codes.Add("Bengali (India)", "445")
        codes.Add("Bengali (Bangladesh)", "845")
        codes.Add("Bulgarian", "402")
        codes.Add("Burmese", "455")
        codes.Add("Catalan", "403")
        codes.Add("Chinese (Taiwan)", "404")
        codes.Add("Chinese (China)", "804")
        codes.Add("Chinese (Hong Kong)", "C04")
        codes.Add("Czech", "405")
        codes.Add("Danish", "406")
        codes.Add("Dutch (Belgium)", "813")
        codes.Add("Dutch (Netherlands)", "413")
        codes.Add("Divehi Dhivehi Maldivian", "465")
        codes.Add("English (US)", "409")
        codes.Add("English (Australia)", "C09")
        codes.Add("English (UK)", "809")
        codes.Add("Estonian", "425")
        codes.Add("Edo", "466")
        codes.Add("Faroese", "438")
        codes.Add("Farsi (Persian)", "429")
        codes.Add("Filipino", "464")
        codes.Add("Finnish", "40B")
        codes.Add("French (France)", "40C")
        codes.Add("French (Belgium)", "80C")
        codes.Add("French (Canada)", "C0C")
        codes.Add("Frisian (Netherlands)", "462")
        codes.Add("Galician", "456")
        codes.Add("German (Germany)", "407")
        codes.Add("German (Austria)", "C07")
        codes.Add("German (Switzerland)", "807")
        codes.Add("Georgian", "437")
        codes.Add("Guarani (Paraguay)", "474")
        codes.Add("Greek", "408")
        codes.Add("Gujarati", "447")
        codes.Add("Hebrew", "40D")
        codes.Add("Hungarian", "40E")
        codes.Add("Hindi", "439")
        codes.Add("Indonesian", "421")
        codes.Add("Igbo (Nigeria)", "470")
        codes.Add("Icelandic", "40F")
        codes.Add("Italian (Italy)", "410")
        codes.Add("Italian (Switzerland)", "810")
        codes.Add("Japanese", "411")
        codes.Add("Kashmiri", "460")
        codes.Add("Korean", "412")
        codes.Add("Kyrgyz (Cyrillic)", "440")
        codes.Add("Khmer", "453")
        codes.Add("Konkani", "457")
        codes.Add("Latin", "476")
        codes.Add("Lao", "454")
        codes.Add("Latvian", "426")
        codes.Add("Lithuanian", "427")
        codes.Add("Maori", "481")
        codes.Add("Manipuri", "458")
        codes.Add("Mongolian", "450")
        codes.Add("Maltese", "43A")
        codes.Add("Marathi", "44E")
        codes.Add("Malay (Malaysia)", "43E")
        codes.Add("Malay (Brunei)", "83E")
        codes.Add("Nepali", "461")
        codes.Add("Norwegian (Bokml)", "414")
        codes.Add("Norwegian (Nynorsk)", "814")
        codes.Add("Oriya", "448")
        codes.Add("Polish", "415")
        codes.Add("Portuguese (Brazil)", "416")
        codes.Add("Portuguese (Portugal)", "816")
        codes.Add("Punjabi", "446")
        codes.Add("Raeto", "417")
        codes.Add("Romanian", "418")
        codes.Add("Romanian (Moldova)", "818")
        codes.Add("Russian", "419")
        codes.Add("Russian (Moldova)", "819")
        codes.Add("Sanskrit", "44F")
        codes.Add("Serbian (Cyrillic)", "C1A")
        codes.Add("Serbian (Latin)", "81A")
        codes.Add("Sesotho", "430")
        codes.Add("Setsuana", "432")
        codes.Add("Sindhi", "459")
        codes.Add("Slovenian", "424")
        codes.Add("Somali", "477")
        codes.Add("Spanish (Spain)", "C0A")
        codes.Add("Spanish (Mexico)", "80A")
        codes.Add("Swahili", "441")
        codes.Add("Swedish (Finland)", "81D")
        codes.Add("Swedish (Sweden)", "41D")
        codes.Add("Tamil", "449")
        codes.Add("Tajik", "428")
        codes.Add("Tatar", "444")
        codes.Add("Tibetan", "451")
        codes.Add("Turkish", "41F")
        codes.Add("Turkmen", "442")
        codes.Add("Tsongo", "431")
        codes.Add("Thai", "41E")
        codes.Add("Tsonga", "431")
        codes.Add("Urdu", "420")
        codes.Add("Ukrainian", "422")
        codes.Add("Uzbek (Cyrillic)", "843")
        codes.Add("Uzbek (Latin)", "443")
        codes.Add("Venda", "433")
        codes.Add("Welsh", "452")
        codes.Add("Xhosa", "434")
        codes.Add("Yiddish", "43D")
        codes.Add("Zulu", "435")

        ' Every name is offered, installed or not; AddLanguage later refuses a name that is
        ' already in the installed list.
        For Each lang As String In codes.Keys
            lstAvailableLanguages.Items.Add(lang)
        Next

        'populate the installed languages
        '------------------------------------------------------------------------
        Dim languageIndex As Integer = 0
        ' Any failure inside the Try is swallowed. A code whose display specifier cannot be read
        ' is left out of the installed list, after isActiveDirectoryShellPropertyPageInstalled has
        ' shown its message box.
        For Each langCode As String In codes.Values
            Try
                If isActiveDirectoryShellPropertyPageInstalled(ADObjectTypes.User, langCode) Then
                    ' Keys and Values of a Dictionary enumerate in the same order, so
                    ' languageIndex indexes the key that belongs to langCode. Only the user tab
                    ' is checked, so a language whose group tab alone is present is not listed.
                    Me.lstInstalledLanguages.Items.Add(codes.Keys.ToList(languageIndex))
                End If
            Catch
            End Try

            ' The index is advanced outside the Try, so it stays in step with the key order even
            ' when a lookup throws.
            languageIndex += 1
        Next
        ' The lists are filled, so the buttons and lists the designer disabled can be used now.
        For Each c As Control In Controls : c.Enabled = True : Next
    End Sub

    Public Property xpoSession As DevExpress.Xpo.Session Implements Syncronizer.Target.IConfigurationControl.xpoSession

    ''' <summary>
    ''' The SQL backing fields are typed Object while the properties are String, so each getter
    ''' relies on an implicit Object-to-String conversion.
    ''' </summary>
    Private _SQLServer As Object
    Public Property SqlServer As String Implements Syncronizer.Target.IConfigurationControl.SqlServer
        Get
            Return _SQLServer
        End Get
        Set(ByVal value As String)
            _SQLServer = value
        End Set
    End Property

    Private _SQLUserID As Object
    Public Property SqlUserID As String Implements Syncronizer.Target.IConfigurationControl.SqlUserID
        Get
            Return _SQLUserID
        End Get
        Set(ByVal value As String)
            _SQLUserID = value
        End Set
    End Property

    Private _SQLPassword As Object
    Public Property SqlPassword As String Implements Syncronizer.Target.IConfigurationControl.SqlPassword
        Get
            Return _SQLPassword
        End Get
        Set(ByVal value As String)
            _SQLPassword = value
        End Set
    End Property

    Private _SQLDB As Object
    Public Property SqlDB As String Implements Syncronizer.Target.IConfigurationControl.SqlDB
        Get
            Return _SQLDB
        End Get
        Set(ByVal value As String)
            _SQLDB = value
        End Set
    End Property

    Private _ActiveDirectoryDomain As String
    ''' <summary>
    ''' Not part of the interface. If it is still Nothing, ADInstallShellPropertyPage sets it to the
    ''' logged-on user's domain name on first use, and that value is kept for later calls.
    ''' </summary>
    Public Property ActiveDirectoryDomain As String
        Get
            Return _ActiveDirectoryDomain
        End Get
        Set(ByVal value As String)
            _ActiveDirectoryDomain = value
        End Set
    End Property

    Private _OUGuid As String
    Public Property OUGuid As String Implements Syncronizer.Target.IConfigurationControl.OUGuid
        Get
            Return _OUGuid
        End Get
        Set(ByVal value As String)
            _OUGuid = value
        End Set
    End Property

    Private _OUDN As String
    Public Property OUDN As String Implements Syncronizer.Target.IConfigurationControl.OUDN
        Get
            Return _OUDN
        End Get
        Set(ByVal value As String)
            _OUDN = value
        End Set
    End Property

    ''' <summary>
    ''' Returned as PluginAssembly.
    ''' </summary>
    Const PropertySheetName As String = "Syncronizer.Configuration.LanguageSupport"

    ''' <summary>
    ''' Removes the GUID from the user display specifier of one code and then from the group one,
    ''' each in its own Try, so the group is still tried after the user step fails. A step that
    ''' threw leaves its flag False. With Install False the helper returns True or throws, so
    ''' failures show up through the Catch messages.
    ''' </summary>
    Private Function RemoveLanguage(ByRef LangNumber As String, ByRef language As String) As Boolean
        Dim UserStatus As Boolean
        Dim GroupStatus As Boolean
        Try
            If ADInstallShellPropertyPage(ADObjectTypes.User, False, LangNumber) Then
                UserStatus = True
            Else
                UserStatus = False
                MsgBox(language & " user tab not removed in current domain")
            End If
        Catch ex As Exception
            MsgBox("Error occurred while installing " & language & vbCrLf & vbCrLf & ex.Message)
        End Try
        Try
            If ADInstallShellPropertyPage(ADObjectTypes.Group, False, LangNumber) Then
                GroupStatus = True
            Else
                GroupStatus = False
                MsgBox(language & " group tab not removed in current domain")
            End If
        Catch ex As Exception
            MsgBox("Error occurred while removing " & language & vbCrLf & vbCrLf & ex.Message)
        End Try

        ' Example: user removal succeeds but the group lookup throws, giving UserStatus True and
        ' GroupStatus False, so the result is False and the caller keeps the name in the installed
        ' list.
        If UserStatus And GroupStatus Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' A name already in the installed list is refused with a message, and the function returns its
    ''' default, False. A partial result, where only one object was updated, also returns False. A
    ''' later retry does no harm because ADInstallShellPropertyPage never appends the GUID a second
    ''' time.
    ''' </summary>
    Private Function AddLanguage(ByRef LangNumber As String, ByRef language As String) As Boolean
        Dim UserStatus As Boolean
        Dim GroupStatus As Boolean

        If Me.lstInstalledLanguages.Items.Contains(language) Then
            MsgBox(language & " has already been installed in this domain.")
        Else
            Try
                If ADInstallShellPropertyPage(ADObjectTypes.User, True, LangNumber) Then
                    UserStatus = True
                Else
                    UserStatus = False
                End If
            Catch ex As Exception
                MsgBox("Error occurred while installing user tab" & language & vbCrLf & vbCrLf & ex.Message)
            End Try
            Try
                If ADInstallShellPropertyPage(ADObjectTypes.Group, True, LangNumber) Then
                    GroupStatus = True
                Else
                    GroupStatus = False
                End If
            Catch ex As Exception
                MsgBox("Error occurred while installing group tab" & language & vbCrLf & vbCrLf & ex.Message)
            End Try
            If UserStatus And GroupStatus Then
                AddLanguage = True
            Else
                AddLanguage = False
            End If
        End If

    End Function
  
#Region "Pluigin Code"


    ''' <summary>
    ''' Adds the GUID (Install True) or removes it (Install False) in adminPropertyPages of one
    ''' display specifier, using the credentials in the admin text boxes. It returns False only when
    ''' an install write fails. An attribute that already holds the GUID is left untouched and True
    ''' is returned, and so is a removal that finds nothing. A failed lookup is rethrown as
    ''' ApplicationException for the caller to report.
    ''' </summary>
    Public Function ADInstallShellPropertyPage(ByVal AdobjectType As ADObjectTypes, ByVal Install As Boolean, ByVal code As String) As Boolean
        Dim util As New Syncronizer.Windows.ActiveDirectoryUtilities
        util.ADAdminUser = txtAdminName.Text
        util.ADAdminPassword = txtAdminPassword.Text


        ' Defaults once to the logged-on user's domain; a domain the host set beforehand is kept.
        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = System.Environment.UserDomainName
        End If
        util.ADDomain = ActiveDirectoryDomain


        'Utility function to configure a property page
        Dim de As System.DirectoryServices.DirectoryEntry = Nothing
        Dim sName As String = Nothing
        sName = ADGetShellPropertySheetName(AdobjectType)
        Try
            ' The arguments are placed out of order: {0} is the name, {2} the code and {1} the
            ' naming context. Example: User and "409" give
            ' CN=user-Display,CN=409,CN=DisplaySpecifiers,<configuration naming context>.
            de = util.GetDirectoryEntry( _
                String.Format("CN={0},CN={2},CN=DisplaySpecifiers,{1}", sName, util.GetConfigurationNamingContext, code))
        Catch de_ex As Exception
            Throw New System.ApplicationException(String.Format("Procedure 2: Unable to access Active Directory. {0}", de_ex.Message))
        End Try

        Dim p As System.DirectoryServices.PropertyValueCollection
        p = util.GetProperty(de, "AdminPropertyPages", "")
        Dim s() As String
        ' PropertyValueCollection.Value is a single object when the attribute holds one value and
        ' an array when it holds several, so both shapes are copied into the string array s.
        If TypeOf p.Value Is String Then
            ReDim s(0)
            s(0) = p.Value
        Else

            ReDim s(p.Value.getupperbound(0))
            Dim i As Integer = -1
            For Each linvalue As String In p.Value
                i += 1
                s(i) = p.Value(i).ToString
            Next
        End If


        ' After the loop, iCount is the highest leading order number among the entries, and
        ' bGuidExists tells whether any entry already names this GUID.
        Dim iCount As Integer = 0
        Dim bGuidExists As Boolean = False
        For Each element As Object In s
            Dim items() As String
            items = element.Split(",")

            ' Val reads the leading number of an entry such as "2,{...}" as 2; a part that is not
            ' numeric counts as 0.
            If iCount < Val(items(0)) Then
                iCount = Val(items(0))
            End If

            If element.Contains(guid.ToString) Then
                bGuidExists = True
            End If

        Next

        If Not (bGuidExists) And Install Then
            Try
                ' Example: entries "1,{a}" and "2,{b}" give iCount 2, so "3,{guid}" is appended
                ' after them; ReDim Preserve keeps the existing entries in place.
                ReDim Preserve s(s.GetUpperBound(0) + 1)
                s(s.GetUpperBound(0)) = iCount + 1 & ",{" & guid.ToString & "}"
                p.Value = s
                util.SetProperty(de, "adminPropertyPages", p)
                de.CommitChanges()

            Catch ex As Exception
                ' A failed write closes the entry and tells the caller.
                de.Close()
                Return False
            End Try
        End If

        'Remove the entry if the guid exists and the install parameter is set
        'to false.
        If bGuidExists And Not (Install) Then
            ' arr is one slot shorter than s. It receives every entry that does not name the GUID,
            ' in the same order and with their order numbers unchanged. When the GUID entry was
            ' the only one, arr is an empty array.
            Dim i As Integer = -1
            Dim arr(s.GetUpperBound(0) - 1) As String
            Dim bChanged As Boolean = False
            For X As Integer = 0 To s.GetUpperBound(0)

                If Not (s(X).Contains(guid.ToString)) Then
                    i += 1
                    arr.SetValue(s(X), i)
                Else
                    bChanged = True

                End If
            Next
            ' The attribute is written back only when an entry was dropped, so a removal that
            ' finds nothing changes nothing in the directory.
            If bChanged Then
                s = arr
                p.Value = s
                util.SetProperty(de, "adminPropertyPages", p)
                de.CommitChanges()
            End If

        End If

        ' Reached after a successful write in either branch and when nothing changed; the
        ' failed-install path has already closed the entry and returned.
        If Not de Is Nothing Then
            de.Close()
            de = Nothing
        End If

        util = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Reports whether this GUID appears in adminPropertyPages of the given display specifier for
    ''' one code. It works against the current domain without the admin credentials. Any lookup
    ''' error shows a message box and is then rethrown as ApplicationException.
    ''' </summary>
    Public Function isActiveDirectoryShellPropertyPageInstalled(ByVal AdObjectType As Syncronizer.Windows.WindowsShellex.ADObjectTypes, ByVal code As String) As Boolean
        Dim util As New Syncronizer.Windows.ActiveDirectoryUtilities
        Dim de As System.DirectoryServices.DirectoryEntry = Nothing
        util.ADDomainDN = util.GetCurrentDomainDN
        Try
            de = util.GetDirectoryEntry("CN=DisplaySpecifiers," + util.GetConfigurationNamingContext())
        Catch ex As Exception
            MsgBox("Exception occurred loading installed components. " & ex.Message)
            Throw New System.ApplicationException("Unable to access Active Directory. " & ex.Message)
        End Try

        Dim sName As String = Nothing
        sName = ADGetShellPropertySheetName(AdObjectType)


        Try
            de = util.GetDirectoryEntry( _
                "CN=" + sName + ",CN=" & code & ",CN=DisplaySpecifiers," + util.GetConfigurationNamingContext())
        Catch de_ex As Exception
            MsgBox("Exception occurred loading installed components. " & de_ex.Message)
            Throw New System.ApplicationException("Unable to access Active Directory. " & de_ex.Message)
        End Try

        Dim p As System.DirectoryServices.PropertyValueCollection
        p = util.GetProperty(de, "adminPropertyPages", "")
        Dim installed As Boolean = False
        ' Enumerating the collection yields each value whether the attribute holds one value or
        ' many, so no shape check is needed here; the first match ends the loop.
        For Each s As String In p
            If s.Contains(guid.ToString) Then
                installed = True
                Exit For
            End If
        Next

        util = Nothing
        Return installed
    End Function


#End Region

    ''' <summary>
    ''' Installs each name selected in the available list. A name joins the installed list only when
    ''' both tabs were installed, and the Contains check keeps it from appearing twice.
    ''' </summary>
    Private Sub btnInstallAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstallAll.Click
        For Each s As String In lstAvailableLanguages.SelectedItems
            If AddLanguage(codes(s), s) Then
                If Not Me.lstInstalledLanguages.Items.Contains(s) Then
                    Me.lstInstalledLanguages.Items.Add(s)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the list's SelectedValue as the language name, both for the code lookup and for the
    ''' entry added to the installed list.
    ''' </summary>
    Private Sub btnInstallOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstallOne.Click
        If AddLanguage(codes(lstAvailableLanguages.SelectedValue), lstAvailableLanguages.SelectedValue) Then
            If Not Me.lstInstalledLanguages.Items.Contains(Me.lstAvailableLanguages.SelectedValue) Then
                Me.lstInstalledLanguages.Items.Add(Me.lstAvailableLanguages.SelectedValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Names whose removal failed stay in the installed list, because only successful ones are
    ''' collected in lst.
    ''' </summary>
    Private Sub btnUninstallOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUninstallOne.Click
        Dim lst As New List(Of String)
        For Each s As String In Me.lstInstalledLanguages.SelectedItems
            If RemoveLanguage(codes(s), s) Then
                lst.Add(s)
            End If
        Next

        ' Items are removed after the first loop, because changing Items while SelectedItems is
        ' being enumerated would break that enumeration.
        For Each s As String In lst
            lstInstalledLanguages.Items.Remove(s)
        Next
        lst = Nothing

    End Sub

    ''' <summary>
    ''' Removes the one name given by SelectedValue, and drops it from the list only when both tabs
    ''' were removed.
    ''' </summary>
    Private Sub btnUninstallAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUninstallAll.Click
        If RemoveLanguage(codes(lstInstalledLanguages.SelectedValue), lstInstalledLanguages.SelectedValue) Then
            lstInstalledLanguages.Items.Remove(lstInstalledLanguages.SelectedValue)
        End If
    End Sub

    ''' <summary>
    ''' Maps an object type to the display specifier object name used in the directory path; any
    ''' other value gives Nothing.
    ''' </summary>
    Private Function ADGetShellPropertySheetName(ByVal adobjecttype As Syncronizer.Windows.WindowsShellex.ADObjectTypes) As String
        Select Case adobjecttype
            Case ADObjectTypes.Group
                Return "group-Display"
            Case ADObjectTypes.User
                Return "user-Display"
            Case ADObjectTypes.Computer
                Return "computer-Display"
            Case Else
                Return Nothing
        End Select


    End Function

    ''' <summary>
    ''' The license members return fixed values: an empty key here, a SetLicenseKey that stores
    ''' nothing, and an IsLicensed that is always True.
    ''' </summary>
    Public ReadOnly Property LicenseKey As String Implements Syncronizer.Target.IConfigurationControl.LicenseKey
        Get
            Return ""
        End Get
    End Property

    Protected Sub SetLicenseKey(ByVal Key As String, ByVal SubscriptionReference As String) Implements Syncronizer.Target.IConfigurationControl.SetLicenseKey
    End Sub

    Public ReadOnly Property PluginAssembly As String Implements Syncronizer.Target.IConfigurationControl.PluginAssembly
        Get
            Return PropertySheetName
        End Get
    End Property

    Public ReadOnly Property PluginName As String Implements Syncronizer.Target.IConfigurationControl.PluginName
        Get
            Return ""
        End Get
    End Property

    Private _isLicensed As Object
    Public ReadOnly Property IsLicensed As Boolean Implements Syncronizer.Target.IConfigurationControl.IsLicensed
        Get
            Return True ' use of this plugin is not license restricted
        End Get
    End Property

End Class

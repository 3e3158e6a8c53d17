' Adds or removes a shell property page entry, marked by a fixed GUID, in the Active Directory
' display specifiers of one language container at a time. On load the form fills a name-to-code
' table and lists each language whose user display specifier already holds the GUID. The add
' button asks for a language and calls ADInstallShellPropertyPage with Install set to True for the
' user, group, contact and OU specifiers. The remove button makes the same four calls with Install
' set to False. That routine reads adminPropertyPages, appends or drops the GUID entry, and
' commits the change.
Imports System.Collections.Generic
Imports System.Linq

Imports System.DirectoryServices
Imports Syncronizer.Windows

Public Class Form1

    ''' <summary>
    ''' Set by ADInstallShellPropertyPage before it rethrows a lookup failure or returns False after
    ''' a failed commit.
    ''' </summary>
    Private _LastException As Exception


    ''' <summary>
    ''' Maps the language name shown in ListBox1 to the container code used as a CN under
    ''' DisplaySpecifiers. Form1_Load fills it, and Button1 uses the selected list item as the key,
    ''' so list entries must match these keys exactly.
    ''' </summary>
    Dim codes As New Dictionary(Of String, String)

    ''' <summary>
    ''' The GUID is matched as a substring of each adminPropertyPages value. Guid.ToString gives the
    ''' hyphenated form without braces, so the match works whether or not the stored value has
    ''' braces; new entries add the braces.
    ''' </summary>
    Private shellPageGuid As Guid = New Guid("{011c3894-c2fd-4d9a-a30b-bca5f6a3aee5}")

    ''' <summary>
    ''' If still Nothing when ADInstallShellPropertyPage first runs, it is set to
    ''' Environment.UserDomainName and kept for later calls.
    ''' </summary>
    Public Property ActiveDirectoryDomain() As String
       
    ''' <summary>
    ''' Uses the text box credentials and ActiveDirectoryDomain to open the display specifier for
    ''' the object type inside the container named by code. With Install True it appends the GUID
    ''' entry if missing; with Install False it removes it if present. It returns True when no
    ''' change was needed, and False only when the install commit fails. If the entry cannot be
    ''' opened, it throws ApplicationException.
    ''' </summary>
    Public Function ADInstallShellPropertyPage(ByVal AdobjectType As WindowsShellex.ADObjectTypes, ByVal Install As Boolean, code As String) As Boolean

        Dim util As New Syncronizer.Windows.ActiveDirectoryUtilities
        util.ADAdminUser = Me.txtUser.Text
        util.ADAdminPassword = Me.txtPassword.Text

        If ActiveDirectoryDomain Is Nothing Then
            ActiveDirectoryDomain = Environment.UserDomainName

        End If

        
        util.ADDomain = ActiveDirectoryDomain


        Dim a_entry As DirectoryEntry = Nothing
        Dim SheetName As String = Nothing


        SheetName = ADGetShellPropertySheetName(AdobjectType)

        Try
            ' Placeholders are filled out of order, giving for example
            ' "CN=user-Display,CN=409,CN=DisplaySpecifiers," followed by the configuration naming
            ' context.
            a_entry = util.GetDirectoryEntry(String.Format("CN={0},CN={2},CN=DisplaySpecifiers,{1}", SheetName, util.GetConfigurationNamingContext(), code))
        Catch ex As Exception
            _LastException = ex
            Throw New ApplicationException(String.Format("Procedure 2: Unable to access Active Directory. {0}", ex.Message))
        End Try

        Dim pVal As DirectoryServices.PropertyValueCollection
        pVal = util.GetProperty(a_entry, "AdminPropertyPages", "")

        Dim adminPages() As String

        ' PropertyValueCollection.Value returns a single object for one value and an object array
        ' for several. Both cases are normalised into the adminPages string array here.
        If TypeOf pVal.Value Is String Then
            ReDim adminPages(0)
            adminPages(0) = pVal.Value

        Else
            ' Late-bound GetUpperBound on the returned array sizes adminPages to the same length.
            ' The loop then copies each value by position through pIndex.
            ReDim adminPages(pVal.Value.getupperbound(0))

            Dim pIndex As Integer = -1
            For Each p As String In pVal.Value
                pIndex += 1
                adminPages(pIndex) = pVal.Value(pIndex).ToString
            Next

        End If

        Dim index As Integer = 0
        Dim adminentryfound As Boolean = False

        ' Finds the highest leading order number and whether any value holds the GUID. With
        ' "1,{x}" and "3,{y}", index ends at 3 and a new entry is numbered 4. Val returns 0 for a
        ' non-numeric prefix.
        For Each page As Object In adminPages
            Dim line() As String = page.Split(",")
            If index < Val(line(0)) Then index = Val(line(0))
            If page.Contains(shellPageGuid.ToString) Then
                adminentryfound = True
            End If
        Next


        ' If the GUID is already present, nothing is written and the method falls through to
        ' return True.
        If adminentryfound = False And Install = True Then

            Try
                ' Grows the array by one slot while keeping existing values, so the new entry
                ' takes the last position.
                ReDim Preserve adminPages(adminPages.GetUpperBound(0) + 1)
                adminPages(adminPages.GetUpperBound(0)) = CStr(index + 1) & ",{" & shellPageGuid.ToString & "}"

                pVal.Value = adminPages
                util.SetProperty(a_entry, "adminPropertyPages", pVal)
                a_entry.CommitChanges()
            Catch ex As Exception
                ' The error is kept in _LastException; the entry is closed and the caller told.
                _LastException = ex
                a_entry.Close()
                Return False
            End Try

        End If

        ' When removal is asked for but the GUID is absent, nothing is written and True is
        ' returned.
        If adminentryfound = True And Install = False Then
            Dim tmpIndex As Integer = -1
            ' Sized to one fewer than adminPages, which fits exactly one matching entry. With
            ' three values and the GUID at index 1, values 0 and 2 fill slots 0 and 1.
            Dim tmpAdminPages(adminPages.GetUpperBound(0) - 1) As String
            Dim entryRemoved As Boolean = False

            For I As Integer = 0 To adminPages.GetUpperBound(0)
                If Not adminPages(I).Contains(shellPageGuid.ToString) Then
                    tmpIndex += 1
                    tmpAdminPages.SetValue(adminPages(I), tmpIndex)
                Else
                    entryRemoved = True
                End If
            Next

            If entryRemoved = True Then
                adminPages = tmpAdminPages
                pVal.Value = adminPages
                util.SetProperty(a_entry, "adminPropertyPages", pVal)
                a_entry.CommitChanges()
            End If

        End If


        ' Reached on every path that does not return early or throw, so the entry is closed once
        ' here.
        If Not a_entry Is Nothing Then
            a_entry.Close()
            a_entry = Nothing
        End If

        util = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Returns the display specifier CN for each handled object type. Any other value returns
    ''' Nothing, which leaves the first CN of the built DN empty.
    ''' </summary>
    Private Function ADGetShellPropertySheetName(ByVal adobjecttype As WindowsShellex.ADObjectTypes) As String


        Select Case adobjecttype
            Case WindowsShellex.ADObjectTypes.Group
                Return "group-Display"
            Case WindowsShellex.ADObjectTypes.User
                Return "user-Display"
            Case WindowsShellex.ADObjectTypes.Computer
                Return "computer-Display"
            Case WindowsShellex.ADObjectTypes.Contact
                Return "contact-Display"
            Case WindowsShellex.ADObjectTypes.OrganizationalUnit
                Return "organizationalUnit-Display"
        End Select


        Return Nothing

    End Function

    ''' <summary>
    ''' Selection.Key is the language name shown in the list, and Selection.Value is the container
    ''' code passed to the installer. Each object type is tried in its own Try, so one failure still
    ''' lets the rest run; an exception leaves that flag False.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click

        Dim langListForm As New languageList

        Select Case langListForm.ShowDialog()
            Case DialogResult.OK
                ' A language already in the list is refused before any directory change is made.
                If Me.ListBox1.Items.Contains(langListForm.Selection.Key) Then
                    MsgBox(langListForm.Selection.Key & " has already been installed in this domain.")
                    Exit Sub
                End If

                Dim userInstalled As Boolean
                Dim groupInstalled As Boolean
                Dim contactInstalled As Boolean
                Dim ouInstalled As Boolean


                Try
                    If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.User, True, langListForm.Selection.Value) Then
                        userInstalled = True
                        MsgBox(langListForm.Selection.Key & " user tab installed in current domain")
                    Else
                        userInstalled = False
                        MsgBox(langListForm.Selection.Key & " user tab not installed in current domain")
                    End If

                Catch ex As Exception
                    MsgBox("Error occurred while installing user tab" & langListForm.Selection.Key & vbCrLf & vbCrLf & ex.Message)
                End Try

                Try
                    If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, True, langListForm.Selection.Value) Then
                        groupInstalled = True
                        MsgBox(langListForm.Selection.Key & " group tab installed in current domain")
                    Else
                        groupInstalled = False
                        MsgBox(langListForm.Selection.Key & " group tab not installed in current domain")
                    End If
                Catch ex As Exception
                    MsgBox("Error occurred while installing group tab" & langListForm.Selection.Key & vbCrLf & vbCrLf & ex.Message)
                End Try

                Try
                    If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Contact, True, langListForm.Selection.Value) Then
                        contactInstalled = True
                        MsgBox(langListForm.Selection.Key & " contact tab installed in current domain")
                    Else
                        contactInstalled = False
                        MsgBox(langListForm.Selection.Key & " contact tab not installed in current domain")
                    End If

                Catch ex As Exception
                    MsgBox("Error occurred while installing contact tab" & langListForm.Selection.Key & vbCrLf & vbCrLf & ex.Message)
                End Try


                Try
                    If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.OrganizationalUnit, True, langListForm.Selection.Value) Then
                        ouInstalled = True
                        MsgBox(langListForm.Selection.Key & " ou tab installed in current domain")
                    Else
                        ouInstalled = False
                        MsgBox(langListForm.Selection.Key & " ou tab not installed in current domain")
                    End If
                Catch ex As Exception
                    MsgBox("Error occurred while installing ou tab" & langListForm.Selection.Key & vbCrLf & vbCrLf & ex.Message)
                End Try

                ' The language is listed only when all four installs return True.
                If groupInstalled = True And userInstalled = True And contactInstalled = True And ouInstalled = True Then

                    Me.ListBox1.Items.Add(langListForm.Selection.Key)
                End If
        End Select


    End Sub


    ''' <summary>
    ''' Looks up the container code for the selected list item and removes the page from the same
    ''' four object types. With no selection, each dictionary lookup throws inside its Try and a
    ''' message is shown.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        Dim userRemoved As Boolean
        Dim groupRemoved As Boolean
        Dim contactRemoved As Boolean
        Dim ouRemoved As Boolean


        Try
            If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.User, False, codes(Me.ListBox1.SelectedItem)) Then
                userRemoved = True
                MsgBox(Me.ListBox1.SelectedItem & " user tab removed in current domain")
            Else
                userRemoved = False
                MsgBox(Me.ListBox1.SelectedItem & " user tab not removed in current domain")
            End If

        Catch ex As Exception
            MsgBox("Error occurred while installing " & Me.ListBox1.SelectedItem & vbCrLf & vbCrLf & ex.Message)
        End Try

        Try
            If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Group, False, codes(Me.ListBox1.SelectedItem)) Then
                groupRemoved = True
                MsgBox(Me.ListBox1.SelectedItem & " group tab removed in current domain")
            Else
                groupRemoved = False
                MsgBox(Me.ListBox1.SelectedItem & " group tab not removed in current domain")
            End If
        Catch ex As Exception
            MsgBox("Error occurred while removing " & Me.ListBox1.SelectedItem & vbCrLf & vbCrLf & ex.Message)
        End Try

        Try
            If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.Contact, False, codes(Me.ListBox1.SelectedItem)) Then
                contactRemoved = True
                MsgBox(Me.ListBox1.SelectedItem & " contact tab removed in current domain")
            Else
                contactRemoved = False
                MsgBox(Me.ListBox1.SelectedItem & " contact tab not removed in current domain")
            End If

        Catch ex As Exception
            MsgBox("Error occurred while removing " & Me.ListBox1.SelectedItem & vbCrLf & vbCrLf & ex.Message)
        End Try


        Try
            If Me.ADInstallShellPropertyPage(WindowsShellex.ADObjectTypes.OrganizationalUnit, False, codes(Me.ListBox1.SelectedItem)) Then
                ouRemoved = True
                MsgBox(Me.ListBox1.SelectedItem & " ou tab removed in current domain")
            Else
                ouRemoved = False
                MsgBox(Me.ListBox1.SelectedItem & " ou tab not removed in current domain")
            End If
        Catch ex As Exception
            MsgBox("Error occurred while removing " & Me.ListBox1.SelectedItem & vbCrLf & vbCrLf & ex.Message)
        End Try

        ' The list entry is dropped when the user and group removals both succeed. The contact and
        ' OU results do not affect it.
        If groupRemoved = True And userRemoved = True Then
            Me.ListBox1.Items.Remove(Me.ListBox1.SelectedItem)
        End If

    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        ' Dictionary.Add throws on a duplicate key, so each name here must be unique.
        codes.Add("Arabic (Saudi Arabia)", "401")
        codes.Add("Chinese (Taiwan)", "404")
        codes.Add("Chinese (China)", "804")
        codes.Add("Chinese (Hong Kong)", "C04")
        codes.Add("Czech", "405")
        codes.Add("Danish", "406")
        codes.Add("German (Standard)", "407")
        codes.Add("Greek", "408")
        codes.Add("English (US)", "409")
        codes.Add("English (UK)", "809")
        codes.Add("Finnish", "40B")
        codes.Add("French (Standard)", "40C")
        codes.Add("Hebrew", "40D")
        codes.Add("Hungarian", "40E")
        codes.Add("Italian (Standard)", "410")
        codes.Add("Japanese", "411")
        codes.Add("Korean", "412")
        codes.Add("Dutch", "413")
        codes.Add("Norwegian", "414")
        codes.Add("Polish", "415")
        codes.Add("Portuguese (Brazil)", "416")
        codes.Add("Portuguese (Portugal)", "816")
        codes.Add("Russian", "419")
        codes.Add("Swedish (Sweden)", "41D")
        codes.Add("Swedish (Finland)", "81D")
        codes.Add("Turkish", "41F")
        codes.Add("Spanish", "C0A")

        ' i tracks the position in Values so the matching key can be read by index. Dictionary
        ' keeps its Keys and Values enumerations in the same order.
        Dim i As Integer = 0

        For Each s As String In codes.Values

            Try
                ' Only the user display specifier decides whether a language is listed. A failed
                ' lookup shows a message box inside the check, then its exception is swallowed
                ' here, and the loop moves on.
                If isActiveDirectoryShellPropertyPageInstalled(Syncronizer.Windows.WindowsShellex.ADObjectTypes.User, s) = True Then
                    Me.ListBox1.Items.Add(codes.Keys.ToList()(i))

                End If
            Catch
            End Try

            i += 1

        Next

    End Sub

    ''' <summary>
    ''' Returns True when any adminPropertyPages value of the given specifier contains the GUID. It
    ''' uses the current domain DN and does not set the credentials from the text boxes.
    ''' </summary>
    Function isActiveDirectoryShellPropertyPageInstalled(ByVal AdObjectType As Syncronizer.Windows.WindowsShellex.ADObjectTypes, ByVal code As String) As Boolean

        Dim util As New Syncronizer.Windows.ActiveDirectoryUtilities

        util.ADDomainDN = util.GetCurrentDomainDN()

        Dim de As DirectoryEntry = Nothing

        Try
            ' This entry is closed and replaced below. The call only confirms that DisplaySpecifiers
            ' can be reached before the per-sheet lookup.
            de = util.GetDirectoryEntry("CN=DisplaySpecifiers," & util.GetConfigurationNamingContext)

        Catch ex As Exception
            MsgBox("Exception occurred loading installed components. " & ex.Message)
            Throw New ApplicationException("Unable to access Active Directory. " & ex.Message)
        End Try

        Dim s As String = Nothing

        s = ADGetShellPropertySheetName(AdObjectType)

        de.Close()
        Try
            ' The container path matches the one ADInstallShellPropertyPage builds, so both
            ' routines inspect the same entry.
            de = util.GetDirectoryEntry("CN=" & s & ",CN=" & code & ",CN=DisplaySpecifiers," & util.GetConfigurationNamingContext)

        Catch ex As Exception
            MsgBox("Exception occurred loading installed components. " & ex.Message)
            Throw New ApplicationException("Unable to access Active Directory. " & ex.Message)
        End Try

        Dim pageValues As DirectoryServices.PropertyValueCollection
        pageValues = util.GetProperty(de, "adminPropertyPages", "")

        Dim installed As Boolean = False

        ' Each value is read as a string, and the loop stops at the first one that contains the
        ' GUID.
        For Each el As String In pageValues
            If el.Contains(shellPageGuid.ToString) Then
                installed = True
                Exit For
            End If
        Next

        de.Close()
        util = Nothing

        Return installed

    End Function

    ''' <summary>
    ''' Closes the form, which ends the program if this is its main form.
    ''' </summary>
    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click

        Me.Close()

    End Sub
End Class

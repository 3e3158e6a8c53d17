' Wraps one IBM i user profile and manages it by building CL command strings (CRTUSRPRF,
' CHGUSRPRF, DLTUSRPRF) and passing them to the shared iSeriesConnection's ExecuteCommand,
' returning its Boolean result. The constructor fixes the trimmed profile name once, and every
' operation rechecks it against the 10-character limit before sending anything. Password and
' profile values are screened with PluginiSeries.IsCommandValue. An ArgumentException is thrown
' before ExecuteCommand runs, so a rejected input never reaches the connection. Exists is the only
' member that turns exceptions into a plain False.
Imports Syncronizer.Data

Public Class iSeriesUser
    ''' <summary>
    ''' Connection supplied by the caller. Every command this object builds is run through it.
    ''' </summary>
    Private iSeries As iSeriesConnection

    Private _Id As String
    ''' <summary>
    ''' Limit on IBM i object names. It is applied to the trimmed ID in the constructor and again in
    ''' each operation.
    ''' </summary>
    Private _maxObjectLength As Int32 = 10

    ''' <summary>
    ''' The ID is trimmed before the length check, so " ABC " is accepted and stored as "ABC". An
    ''' 11-character name throws here, before the connection is stored.
    ''' </summary>
    Public Sub New(ByRef connection As iSeriesConnection, ByVal userId As String)
        If userId.Trim.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries User ID cannot be longer than ten digits.")
        End If
        iSeries = connection
        _ID = userId.Trim
    End Sub


    ReadOnly Property Id() As String
        Get
            Return _Id
        End Get
    End Property

    ReadOnly Property MaxObjectLength As Int32
        Get
            Return _maxObjectLength
        End Get
    End Property

    ''' <summary>
    ''' Probes for the profile with a CHGUSRPRF that changes no parameters. The command's outcome
    ''' stands in for existence.
    ''' </summary>
    ReadOnly Property Exists() As Boolean
        Get
            Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ")"

            If Me.Id.Trim = String.Empty Then
                Return False
            End If

            If Me.Id.Length > MaxObjectLength Then
                Return False
            End If

            Dim bReturn As Boolean = False
            ' Any exception from the connection, for example when the profile is missing, is
            ' swallowed and reported as False rather than propagated.
            Try
                bReturn = iSeries.ExecuteCommand(cmd)
            Catch ex As Exception
            End Try

            Return bReturn

        End Get
    End Property

    ''' <summary>
    ''' Sets only the password. The value is inserted trimmed, so "  pw1 " is sent as PASSWORD(pw1).
    ''' </summary>
    Public Function ChangePassword(ByVal Password As String) As Boolean
        Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ") PASSWORD(" & Password.Trim & ")"

        ' The emptiness test uses the untrimmed password, while the command and the character
        ' check use the trimmed one.
        If Me.Id.Trim = String.Empty Or Password = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized. ")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        ' Runs before ExecuteCommand, so a password with disallowed characters throws and is never
        ' sent.
        If Not PluginiSeries.IsCommandValue(Password.Trim) Then Throw New System.ArgumentException("Password contains characters not allowed in an iSeries command.")

        Return iSeries.ExecuteCommand(cmd)

    End Function

    ''' <summary>
    ''' Sets STATUS(*ENABLED) and leaves all other profile attributes as they are.
    ''' </summary>
    Public Function Enable() As Boolean
        Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ") STATUS(*ENABLED)"

        If Me.Id.Trim = String.Empty Then
            Throw New System.ArgumentException("User not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries object names cannot exceed 10 digits.")
        End If

        Return iSeries.ExecuteCommand(cmd)

    End Function

    ''' <summary>
    ''' Mirror of Enable that sets STATUS(*DISABLED).
    ''' </summary>
    Public Function Disable() As Boolean
        Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ") STATUS(*DISABLED)"

        If Me.Id.Trim = String.Empty Then
            Throw New System.ArgumentException("User not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries object names cannot exceed 10 digits.")
        End If

        Return iSeries.ExecuteCommand(cmd)

    End Function

    ''' <summary>
    ''' OWNOBJOPT(*CHGOWN QDFTOWN) transfers objects owned by the deleted profile to QDFTOWN, so the
    ''' delete does not stop on owned objects.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim cmd As String = "DLTUSRPRF USRPRF(" & Me.Id.Trim & ") OWNOBJOPT(*CHGOWN QDFTOWN)"

        If Me.Id.Trim = String.Empty Then
            Throw New System.ArgumentException("User not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        Return iSeries.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Minimal creation: the profile starts disabled with limited capability (LMTCPB(*YES)) and
    ''' fixed TEXT, so Enable must be called before it can sign on.
    ''' </summary>
    Public Function Create(ByVal password As String) As Boolean
        Dim cmd As String = "CRTUSRPRF USRPRF(" & Me.Id.Trim & ") PASSWORD(" & password.Trim & ") STATUS(*DISABLED) LMTCPB(*YES) TEXT('Created via Active Directory')"

        If Me.Id.Trim = String.Empty Or password = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If
        If Not PluginiSeries.IsCommandValue(password.Trim) Then Throw New System.ArgumentException("Password contains characters not allowed in an iSeries command.")
        Return iSeries.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Full creation with STATUS(*ENABLED). Every attribute is given explicitly, and the
    ''' Library/Object pairs are combined into qualified names.
    ''' </summary>
    Public Function Create(ByVal password As String, ByVal initialProgram As String, ByVal initialProgramLibrary As String, ByVal jobDesc As String, ByVal jobDescLibrary As String, ByVal owner As String, ByVal groupProfile As String, ByVal accountingCode As String, ByVal outputQue As String, ByVal outputQueLibrary As String, ByVal description As String, ByVal initialMenu As String, ByVal initialMenuLibrary As String, ByVal limitCapability As String, ByVal attentionProgram As String, ByVal attentionProgramLibrary As String, ByVal specialAuthority As String) As Boolean
        Dim cmd As String
        Dim spcautority As String = String.Empty
        Dim initialProgramStr, outputQueStr, attentionProgramStr As String

        ' Turns a semicolon list into the space-separated SPCAUT list. "*ALLOBJ; *SECADM;" yields
        ' " *ALLOBJ *SECADM", which the format call trims to "*ALLOBJ *SECADM". Pieces that are
        ' exactly empty, such as the one after a trailing semicolon, are skipped.
        For Each item As String In specialAuthority.Split(Char.Parse(";"))
            If item <> String.Empty Then
                spcautority &= " " & item.Trim
            End If
        Next

        ' Empty or *NONE both become *NONE. Any other name is qualified with its library, so PGM1
        ' in LIBA becomes LIBA/PGM1.
        If initialProgram = "*NONE" Or initialProgram = String.Empty Then
            initialProgramStr = "*NONE"
        Else
            initialProgramStr = initialProgramLibrary & "/" & initialProgram
        End If

        ' The special values *WRKSTN and *DEV are passed through unqualified. An empty value also
        ' passes through as is, producing OUTQ().
        If outputQue = "*WRKSTN" Or outputQue = "*DEV" Or outputQue = String.Empty Then
            outputQueStr = outputQue
        Else
            outputQueStr = outputQueLibrary & "/" & outputQue
        End If

        ' *NONE, *SYSVAL and empty pass through unchanged. Other names are qualified as
        ' library/program.
        If attentionProgram = "*NONE" Or attentionProgram = "*SYSVAL" Or attentionProgram = String.Empty Then
            attentionProgramStr = attentionProgram
        Else
            attentionProgramStr = attentionProgramLibrary & "/" & attentionProgram
        End If
        ' Doubling single quotes keeps the description inside TEXT('...'). For example, it's
        ' becomes TEXT('it''s'). JOBD and INLMNU are always emitted as library/object, even when
        ' the library is empty.
        cmd = String.Format("CRTUSRPRF USRPRF({0}) PASSWORD({1}) INLPGM({2}) JOBD({3}/{4}) OWNER({5}) GRPPRF({6}) ACGCDE({7}) OUTQ({8}) TEXT('{9}') INLMNU({10}/{11}) STATUS(*ENABLED) LMTCPB({12}) ATNPGM({13}) SPCAUT({14}) ", _
                       Me.Id.Trim, _
                       password.Trim, _
                       initialProgramStr, _
                       jobDescLibrary, _
                       jobDesc, _
                       owner, _
                       groupProfile, _
                       accountingCode, _
                       outputQueStr, _
                       description.Replace("'", "''"), _
                       initialMenuLibrary, _
                       initialMenu, _
                       limitCapability, _
                       attentionProgramStr, _
                       spcautority.Trim)

        ' The command string is already built, but these checks run before anything is executed. A
        ' failure throws, and no command reaches the connection.
        If Me.Id.Trim = String.Empty Or password = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        ' Every substituted value except the description must pass IsCommandValue. Spaces are
        ' removed from the special-authority list first, because they are only the separators
        ' between entries.
        If Not {password.Trim, initialProgramStr, jobDesc, jobDescLibrary, owner, groupProfile, accountingCode, outputQueStr, initialMenu, initialMenuLibrary, limitCapability, attentionProgramStr, spcautority.Replace(" ", "")}.All(AddressOf PluginiSeries.IsCommandValue) Then
            Throw New System.ArgumentException("A profile value contains characters not allowed in an iSeries command.")
        End If

        Return iSeries.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Same value rules as the full Create, but it issues CHGUSRPRF on an existing profile. Every
    ''' listed attribute is overwritten, including the password, and the enabled flag chooses the
    ''' STATUS value.
    ''' </summary>
    Public Function UpdateUser(ByVal password As String, ByVal enabled As Boolean, ByVal initialProgram As String, ByVal initialProgramLibrary As String, ByVal jobDesc As String, ByVal jobDescLibrary As String, ByVal owner As String, ByVal groupProfile As String, ByVal accountingCode As String, ByVal outputQue As String, ByVal outputQueLibrary As String, ByVal description As String, ByVal initialMenu As String, ByVal initialMenuLibrary As String, ByVal limitCapability As String, ByVal attentionProgram As String, ByVal attentionProgramLibrary As String, ByVal specialAuthority As String) As Boolean
        Dim cmd As String
        Dim spcautority As String = String.Empty
        Dim initialProgramStr, outputQueStr, attentionProgramStr, enabledStr As String

        For Each item As String In specialAuthority.Split(Char.Parse(";"))
            If item <> String.Empty Then
                spcautority &= " " & item.Trim
            End If
        Next

        If initialProgram = "*NONE" Or initialProgram = String.Empty Then
            initialProgramStr = "*NONE"
        Else
            initialProgramStr = initialProgramLibrary & "/" & initialProgram
        End If

        If outputQue = "*WRKSTN" Or outputQue = "*DEV" Or outputQue = String.Empty Then
            outputQueStr = outputQue
        Else
            outputQueStr = outputQueLibrary & "/" & outputQue
        End If

        If attentionProgram = "*NONE" Or attentionProgram = "*SYSVAL" Or attentionProgram = String.Empty Then
            attentionProgramStr = attentionProgram
        Else
            attentionProgramStr = attentionProgramLibrary & "/" & attentionProgram
        End If

        ' Maps the Boolean flag to the CL status keyword.
        If enabled Then
            enabledStr = "*ENABLED"
        Else
            enabledStr = "*DISABLED"
        End If

        ' STATUS uses argument {15}, the last one passed, so that enabledStr could be appended
        ' without renumbering the other placeholders.
        cmd = String.Format("CHGUSRPRF USRPRF({0}) PASSWORD({1}) INLPGM({2}) JOBD({3}/{4}) OWNER({5}) GRPPRF({6}) ACGCDE({7}) OUTQ({8}) TEXT('{9}') INLMNU({10}/{11}) STATUS({15}) LMTCPB({12}) ATNPGM({13}) SPCAUT({14}) ", _
                        Me.Id.Trim, _
                        password.Trim, _
                        initialProgramStr, _
                        jobDescLibrary, _
                        jobDesc, _
                        owner, _
                        groupProfile, _
                        accountingCode, _
                        outputQueStr, _
                        description.Replace("'", "''"), _
                        initialMenuLibrary, _
                        initialMenu, _
                        limitCapability, _
                        attentionProgramStr, _
                        spcautority.Trim, _
                        enabledStr)
        If Me.Id.Trim = String.Empty Or password = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized.")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If

        ' Same screening as in Create. On failure an exception is thrown, so the CHGUSRPRF is
        ' never sent.
        If Not {password.Trim, initialProgramStr, jobDesc, jobDescLibrary, owner, groupProfile, accountingCode, outputQueStr, initialMenu, initialMenuLibrary, limitCapability, attentionProgramStr, spcautority.Replace(" ", "")}.All(AddressOf PluginiSeries.IsCommandValue) Then
            Throw New System.ArgumentException("A profile value contains characters not allowed in an iSeries command.")
        End If

        Return iSeries.ExecuteCommand(cmd)

    End Function

    ''' <summary>
    ''' Adds an EIM target association for this profile. *CRTEIMID asks the system to create the EIM
    ''' identifier if it does not exist.
    ''' </summary>
    Public Function AddEimAssoc() As Boolean
        Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ") EIMASSOC(*USRPRF *TGTSRC *ADD *CRTEIMID)"
        If Me.Id.Trim = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized. ")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If
        Return iSeries.ExecuteCommand(cmd)
    End Function

    ''' <summary>
    ''' Counterpart of AddEimAssoc that uses *REMOVE to drop the association this profile's target
    ''' association.
    ''' </summary>
    Public Function RemoveEimAssoc() As Boolean
        Dim cmd As String = "CHGUSRPRF USRPRF(" & Me.Id.Trim & ") EIMASSOC(*USRPRF *TGTSRC *REMOVE *CRTEIMID)"
        If Me.Id.Trim = String.Empty Then
            Throw New System.ArgumentException("User or Password not specified or properly initialized. ")
        End If

        If Me.Id.Length > MaxObjectLength Then
            Throw New System.ArgumentException("iSeries user names cannot exceed 10 digits.")
        End If
        Return iSeries.ExecuteCommand(cmd)
    End Function

End Class

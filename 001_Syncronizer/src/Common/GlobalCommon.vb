' Collects shared helpers: a persisted record of a user's window layout stored through DevExpress
' XPO, a reader for an assembly's standard attributes and embedded resources, and date helpers for
' week numbers and timestamps. The three types do not call each other. AssemblyInfo works on one
' assembly, either given to it or chosen lazily on first use. DateTimeUtilites keeps the last
' timestamp it returned, so GetTimeStamp only avoids repeats among calls on the same instance.
Imports DevExpress.Xpo
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing




Namespace Common

#Region "General Classes"
    ''' <summary>
    ''' XPO persistent object that holds one user's window position, size and top-most flag for a
    ''' named application. Each property is a plain backing field.
    ''' </summary>
    Public Class ApplicationUserState
        Inherits DevExpress.Xpo.XPObject


        Public Sub New()
            MyBase.New()
        End Sub


        Public Sub New(ByVal session As Session)
            MyBase.New(session)
        End Sub


        Public Overrides Sub AfterConstruction()
            MyBase.AfterConstruction()
        End Sub

        ''' <summary>
        ''' Throws before the base save runs when ApplicationName is empty, so a record without an
        ''' application name is never written.
        ''' </summary>
        Protected Overrides Sub OnSaving()
            If _applicationName = String.Empty Then
                Throw New Exception("Mandatory value missing: ApplicationName")
            End If
            MyBase.OnSaving()
        End Sub

        Private _applicationName As String
        Public Property ApplicationName() As String
            Get
                Return _applicationName
            End Get
            Set(ByVal value As String)
                _applicationName = value
            End Set
        End Property


        Private _topMost As Boolean
        Public Property TopMost() As Boolean
            Get
                Return _topMost
            End Get
            Set(ByVal value As Boolean)
                _topMost = value
            End Set
        End Property


        Private _userId As String
        Public Property UserId() As String
            Get
                Return _userId
            End Get
            Set(ByVal value As String)
                _userId = value
            End Set
        End Property


        Private _windowHeight As Integer
        Public Property WindowHeight() As Integer
            Get
                Return _windowHeight
            End Get
            Set(ByVal value As Integer)
                _windowHeight = value
            End Set
        End Property
        Private _windowWidth As Integer
        Public Property WindowWidth() As Integer
            Get
                Return _windowWidth
            End Get
            Set(ByVal value As Integer)
                _windowWidth = value
            End Set
        End Property

        Private _windowXCoordinate As Integer
        Public Property WindowXCoordinate() As Integer
            Get
                Return _windowXCoordinate
            End Get
            Set(ByVal value As Integer)
                _windowXCoordinate = value
            End Set
        End Property


        Private _windowYCoordinate As Integer
        Public Property WindowYCoordinate() As Integer
            Get
                Return _windowYCoordinate
            End Get
            Set(ByVal value As Integer)
                _windowYCoordinate = value
            End Set
        End Property

    End Class

#End Region


Public Class AssemblyInfo
 
    Public Sub New()

    End Sub
    Public Sub New(ByVal Assmbly As System.Reflection.Assembly)
        _TargetAssembly = Assmbly
    End Sub

    Private _TargetAssembly As System.Reflection.Assembly
    ''' <summary>
    ''' Falls back to the assembly that contains this class the first time it is read while unset.
    ''' The attribute readers below rely on this: they call TargetAssembly in the IsDefined test
    ''' before reading the _TargetAssembly field directly, so the field is already filled by then.
    ''' </summary>
    Public Property TargetAssembly() As System.Reflection.Assembly
        Get
            If _TargetAssembly Is Nothing Then
                _TargetAssembly = System.Reflection.Assembly.GetExecutingAssembly
            End If
            Return _TargetAssembly
        End Get
        Set(ByVal value As System.Reflection.Assembly)
            _TargetAssembly = value
        End Set
    End Property
   

    ''' <summary>
    ''' Returns String.Empty when the attribute is absent, while the other attribute readers return
    ''' Nothing in that case. Callers that test for Nothing need to know which reader they called.
    ''' </summary>
    Public Function AssemblyTitle() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyTitleAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyTitleAttribute))
            Dim asmTitle As System.Reflection.AssemblyTitleAttribute = CType(CustomAttribute, System.Reflection.AssemblyTitleAttribute)
            Return asmTitle.Title()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Same pattern as AssemblyTitle: IsDefined with inherit set to True guards the lookup, so the
    ''' CType cast only runs when the attribute exists.
    ''' </summary>
    Public Function AssemblyCompany() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyCompanyAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyCompanyAttribute))
            Dim asmCompany As System.Reflection.AssemblyCompanyAttribute = CType(CustomAttribute, System.Reflection.AssemblyCompanyAttribute)
            Return asmCompany.Company()
        Else
            Return Nothing
        End If
    End Function

    Public Function AssemblyDescription() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyDescriptionAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyDescriptionAttribute))
            Dim asmDescription As System.Reflection.AssemblyDescriptionAttribute = CType(CustomAttribute, System.Reflection.AssemblyDescriptionAttribute)
            Return asmDescription.Description
        Else
            Return Nothing
        End If
    End Function

    Public Function AssemblyCopyright() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyCopyrightAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyCopyrightAttribute))
            Dim asmCopyright As System.Reflection.AssemblyCopyrightAttribute = CType(CustomAttribute, System.Reflection.AssemblyCopyrightAttribute)
            Return asmCopyright.Copyright
        Else
            Return Nothing
        End If
    End Function

    Public Function AssemblyProduct() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyProductAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyProductAttribute))
            Dim asmProduct As System.Reflection.AssemblyProductAttribute = CType(CustomAttribute, System.Reflection.AssemblyProductAttribute)
            Return asmProduct.Product
        Else
            Return Nothing
        End If
    End Function

    Public Function AssemblyTrademark() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyTrademarkAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyTrademarkAttribute))
            Dim asmTrademark As System.Reflection.AssemblyTrademarkAttribute = CType(CustomAttribute, System.Reflection.AssemblyTrademarkAttribute)
            Return asmTrademark.Trademark
        Else
            Return Nothing
        End If
    End Function

    Public Function AssemblyFileVersion() As String
        If TargetAssembly.IsDefined(GetType(System.Reflection.AssemblyFileVersionAttribute), True) Then
            Dim CustomAttribute As System.Attribute = Attribute.GetCustomAttribute(_TargetAssembly, GetType(System.Reflection.AssemblyFileVersionAttribute))
            Dim asmVersion As System.Reflection.AssemblyFileVersionAttribute = CType(CustomAttribute, System.Reflection.AssemblyFileVersionAttribute)
            Return asmVersion.Version
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks for embedded ressources on the Executing Assembly, if not found returns Nothing
    ''' </summary>
    ''' <param name="Resourcename"></param>
    ''' <value>System.IO.Stream</value>
    ''' <returns>System.IO.Stream</returns>
    ''' <remarks>Rebuilds resource name with the full namespace and attempts to open an embedded resource
    ''' use  Me.WindowIcon = New Icon(ass.GetManifestResourceStream("Images.Bullet.ico")))
    ''' Namespace are case sensitive
    ''' </remarks>
    Public ReadOnly Property GetManifestResourceStream(ByVal Resourcename As String) As System.IO.Stream
        Get
            Try

                ' Embedded resources are named by the assembly's simple name, then a dot, then the
                ' folder path and file name. For example, "Images.Bullet.ico" in an assembly named
                ' App becomes "App.Images.Bullet.ico".
                Dim FullResourceName As String = TargetAssembly.GetName.Name & "." & Resourcename
                Return TargetAssembly.GetManifestResourceStream(FullResourceName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property GetEntryAssemblyPath() As String
        Get
            ' CodeBase is a file URI, so it is converted to a local path before the directory part
            ' is taken. The result is the folder of the program that started the process, not the
            ' folder of TargetAssembly.
            Return System.IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetEntryAssembly.CodeBase).LocalPath)
        End Get
    End Property

End Class
Public Class DateTimeUtilites
    Public Structure SystemTime
        Public wYear As Short
        Public wMonth As Short
        Public wDayofWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMillisecond As Short
    End Structure

    ''' <summary>
    ''' Win32 call that fills the structure with the current UTC time, including milliseconds. The
    ''' field order of SystemTime has to match the native layout.
    ''' </summary>
    Public Declare Auto Sub GetSystemTime Lib "Kernel32.dll" (ByRef sysTime As DateTimeUtilites.SystemTime)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always uses the en-US calendar, week rule and first day of week, not the current thread's
    ''' culture, so the number does not change with the machine's locale settings. The week number
    ''' is returned as text.
    ''' </summary>
    Public Function DateToWeekNumber(ByVal InputDate As Date) As String

        Dim calendar As Globalization.Calendar
        Dim en As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
        calendar = en.Calendar
        Dim weekRule As Globalization.CalendarWeekRule = en.DateTimeFormat.CalendarWeekRule
        Dim firstDayOfWeek As DayOfWeek = en.DateTimeFormat.FirstDayOfWeek
        Return calendar.GetWeekOfYear(InputDate, weekRule, firstDayOfWeek).ToString()

    End Function

    ''' <summary>
    ''' Starts at day 1 of the month and moves forward one day until the weekday matches, which
    ''' takes at most six steps. For example, if the 1st is a Wednesday and Sunday is asked for, the
    ''' result is the 5th.
    ''' </summary>
    Public Shared Function FirstDateOfMonth(ByVal dtDateIn As Date, ByVal dtDayOfWeek As DayOfWeek) As Date
        Dim dtReturn As Date = New Date(dtDateIn.Year, dtDateIn.Month, 1)
        Do Until dtReturn.DayOfWeek = dtDayOfWeek
            dtReturn = DateAdd(DateInterval.Day, 1, dtReturn)
        Loop
        Return dtReturn
    End Function

    Public Function WeekNumberToDate(ByVal WeekNumber As Integer, ByVal Year As Integer) As Date
        ' The string "01/01/" parses to January 1 under either day-first or month-first culture
        ' settings.
        Dim dtReturn As Date = FirstDateOfMonth(CDate("01/01/" & CStr(Year)), DayOfWeek.Sunday)
        ' Week 1 holds January 1, so the weeks start on the Sunday on or before that day; week 1
        ' itself gives January 1, the first day DateToWeekNumber numbers 1.
        If dtReturn.Day > 1 Then dtReturn = DateAdd(DateInterval.Day, -7, dtReturn)
        ' Adds whole weeks to the week-1 Sunday. For example, if January 1 is a Thursday, the
        ' first Sunday is the 4th, stepping back gives December 28 of the prior year, and week 2
        ' gives January 4.
        Dim weekReturn As Date = DateAdd(DateInterval.WeekOfYear, WeekNumber - 1, dtReturn)
        ' Only week 1, or a week number of 0 or less, can land in the prior year, and it is
        ' clamped to January 1.
        If weekReturn.Year < Year Then weekReturn = CDate("01/01/" & CStr(Year))
        Return weekReturn
    End Function

    ''' <summary>
    ''' Last value GetTimeStamp returned; the comparison in its loop depends on this value.
    ''' </summary>
    Private _LastTimeStamp As String = String.Empty

    Function GetTimeStamp() As String
        Dim sysTime As New SystemTime
        Dim FirstTime As Boolean = True
        Dim d As String = String.Empty
        ' FirstTime is never set to False, so the loop repeats until the clock shows a value
        ' different from the last one returned. Two calls within the same millisecond therefore
        ' busy-wait until the next millisecond.
        Do

            GetSystemTime(sysTime)


            ' The year is not padded; month, day, hour, minute and second are padded to two digits
            ' and milliseconds to three. With a four-digit year the stamp has 17 characters, and
            ' plain string order matches time order.
            d = sysTime.wYear & sysTime.wMonth.ToString.Trim.PadLeft(2, "0") & _
                sysTime.wDay.ToString.Trim.PadLeft(2, "0") & _
                sysTime.wHour.ToString.PadLeft(2, "0") & _
                sysTime.wMinute.ToString.PadLeft(2, "0") & _
                sysTime.wSecond.ToString.PadLeft(2, "0") & _
                sysTime.wMillisecond.ToString.PadLeft(3, "0")
            If _LastTimeStamp <> d Then
                _LastTimeStamp = d
                Exit Do
            End If
        Loop Until FirstTime = False
        Return _LastTimeStamp
    End Function
End Class
End Namespace

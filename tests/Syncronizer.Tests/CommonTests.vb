Imports System.IO
Imports Syncronizer.Common

' Common.AssemblyInfo and Common.DateTimeUtilites (GetTimeStamp through the win32 stand-in's GetSystemTime).
Public Class CommonTests

    <Fact>
    Public Sub AssemblyInfoReadsAttributesResourcesAndEntryFolder()
        Dim info As New AssemblyInfo()
        Assert.Equal({"Syncronizer", "Syncronizer", "Syncronizer", "1.0.0.0"}, {info.AssemblyTitle, info.AssemblyCompany, info.AssemblyProduct, info.AssemblyFileVersion})
        Assert.StartsWith("Copyright", info.AssemblyCopyright)
        Assert.Null(info.AssemblyDescription)
        Assert.Null(info.AssemblyTrademark)
        Dim tool As New AssemblyInfo(GetType(LanguageSupportTool.Form1).Assembly)
        Using s As Stream = tool.GetManifestResourceStream("Form1.resources")
            Assert.True(s.Length > 0)
        End Using
        Assert.Null(tool.GetManifestResourceStream("Missing.resources"))
        ' The tests' domain has no entry assembly: in a domain of its own the repository example becomes it (it lists
        ' the configured repository's users, or says there is none). Running it in the tests' domain, or unloading
        ' its domain, makes Mono abort the test host at a later directory test (ThreadAbortException assertion).
        Dim example As String = Path.Combine(TestBin, "Repository.exe")
        Dim domain As AppDomain = NewDomain("entry")
        domain.ExecuteAssembly(example, New String() {})
        domain.DoCallBack(AddressOf KeepEntryPath)
        Assert.Equal(Path.GetDirectoryName(example), CStr(domain.GetData("path")))
    End Sub

    Private Shared Sub KeepEntryPath()
        AppDomain.CurrentDomain.SetData("path", New AssemblyInfo().GetEntryAssemblyPath)
    End Sub

    <Fact>
    Public Sub WeekNumbersAndFirstWeekdayOfMonth()
        Dim d As New DateTimeUtilites()
        Assert.Equal({"1", "2", "53"}, {d.DateToWeekNumber(#1/1/2025#), d.DateToWeekNumber(#1/5/2025#), d.DateToWeekNumber(#12/31/2024#)})
        Assert.Equal({#1/1/2025#, #1/5/2025#, #3/2/2025#, #1/8/2023#}, {d.WeekNumberToDate(1, 2025), d.WeekNumberToDate(2, 2025), d.WeekNumberToDate(10, 2025), d.WeekNumberToDate(2, 2023)})
        Assert.Equal({#2/3/2025#, #6/1/2025#}, {DateTimeUtilites.FirstDateOfMonth(#2/14/2025#, DayOfWeek.Monday), DateTimeUtilites.FirstDateOfMonth(#6/10/2025#, DayOfWeek.Sunday)})
    End Sub

    <Fact>
    Public Sub TimeStampIsUtcIn17DigitsAndNewEachCall()
        Dim d As New DateTimeUtilites()
        Dim before As Date = Date.UtcNow.AddSeconds(-1)
        Dim first As String = d.GetTimeStamp(), second As String = d.GetTimeStamp()
        Assert.Matches("^\d{17}$", first)
        Assert.NotEqual(first, second)
        Assert.InRange(Date.ParseExact(first, "yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture), before, Date.UtcNow.AddSeconds(1))
    End Sub

End Class

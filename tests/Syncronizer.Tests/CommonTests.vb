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
        ' The test host has no entry assembly: the example service becomes it (its service branch returns at once).
        Dim example As String = New Uri(GetType(ExampleService.TickService).Assembly.CodeBase).LocalPath
        If Reflection.Assembly.GetEntryAssembly Is Nothing Then AppDomain.CurrentDomain.ExecuteAssembly(example, New String() {})
        Assert.Equal(Path.GetDirectoryName(example), info.GetEntryAssemblyPath)
    End Sub

    <Fact>
    Public Sub WeekNumbersAndFirstWeekdayOfMonth()
        Dim d As New DateTimeUtilites()
        Assert.Equal({"1", "2", "53"}, {d.DateToWeekNumber(#1/1/2025#), d.DateToWeekNumber(#1/5/2025#), d.DateToWeekNumber(#12/31/2024#)})
        Assert.Equal({#1/5/2025#, #3/9/2025#}, {d.WeekNumberToDate(1, 2025), d.WeekNumberToDate(10, 2025)})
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

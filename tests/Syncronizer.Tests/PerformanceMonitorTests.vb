Imports Syncronizer.Windows

' Mono keeps custom counter categories in its own shared memory, and deletes only categories
' whose counters were never opened.
Public Class PerformanceMonitorTests

    <Fact>
    Public Sub CountersAreCreatedWrittenAndDeleted()
        Dim cat As String = "UtilTests" & Guid.NewGuid().ToString("N")
        Dim pm As New PerformanceMonitor()
        pm.CreateCounter("Hits")
        pm.CreateCounter("Stamp", PerformanceCounterType.NumberOfItems64)
        pm.CreateCategory(cat & "Gone", "util tests", PerformanceCounterCategoryType.SingleInstance)
        pm.DeleteCategory(cat & "Gone")
        Assert.False(PerformanceCounterCategory.Exists(cat & "Gone"))
        pm.CreateCategory(cat, "util tests", PerformanceCounterCategoryType.SingleInstance)
        Assert.True(PerformanceCounterCategory.Exists(cat))
        pm.IncrementCounter("Hits", cat)
        pm.IncrementCounter("Hits", cat, 4)
        Assert.Equal(5L, pm.perfCounter.RawValue)
        pm.NextValue("Hits", cat)
        pm.OverwriteCounter("Hits", cat, 42)
        Assert.Equal(42L, pm.perfCounter.RawValue)
        Dim before As Long = CLng(Now.ToString("yyyyMMddHHmmssfff"))
        pm.WriteTimeToCounter("Stamp", cat)
        Dim stamp As Long = pm.perfCounter.RawValue
        Assert.InRange(stamp, before, CLng(Now.ToString("yyyyMMddHHmmssfff")))
        Dim ticks As Long = Stopwatch.GetTimestamp()
        pm.SetTimestamp("Stamp", cat)
        Assert.InRange(pm.perfCounter.RawValue, ticks, Stopwatch.GetTimestamp())
        ' Writing to a category that is not there yet registers it first.
        pm.OverwriteCounter("Late", cat & "Late", 7)
        Assert.True(PerformanceCounterCategory.Exists(cat & "Late"))
        Assert.Equal(7L, pm.perfCounter.RawValue)
    End Sub

End Class

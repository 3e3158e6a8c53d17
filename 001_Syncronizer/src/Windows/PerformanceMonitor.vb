' Registers custom performance counter categories and writes values to their counters.
' CreateCounter only queues definitions in Counters, and CreateCategory registers a category from
' the whole queue. Counters is never cleared, so a later category also receives the earlier
' definitions. Each write method first checks that the category exists; if it does not, it queues
' Name as a NumberOfItems32 counter and creates the category. It then opens a writable
' PerformanceCounter, keeps it in perfCounter and changes its raw value. A category that already
' exists is never given new counters.
Namespace Windows
Public Class PerformanceMonitor

    ''' <summary>
    ''' Holds the pending definitions that the next CreateCategory call registers; Counter is the
    ''' most recently queued one.
    ''' </summary>
    Public Counters As CounterCreationDataCollection
    Public Counter As CounterCreationData
    Public perfCounter As PerformanceCounter
    Public lastException As String
    Private _Name As String
    Private _Category As String
    Private _Description As String
    Private _CategoryType As PerformanceCounterCategoryType


    Public Sub New()
        Counter = New CounterCreationData
        Counters = New CounterCreationDataCollection
    End Sub

    Public Sub CreateCounter(ByVal Name As String)
        Counter = New CounterCreationData
        Counter.CounterType = PerformanceCounterType.NumberOfItems32
        Counter.CounterName = Name
        Counters.Add(Counter)
    End Sub

    Public Sub CreateCounter(ByVal Name As String, ByVal Type As PerformanceCounterType)
        Counter = New CounterCreationData
        Counter.CounterType = Type
        Counter.CounterName = Name
        Counters.Add(Counter)
    End Sub

    ''' <summary>
    ''' The category is always registered as single-instance with every queued definition. Any
    ''' failure, such as the category already existing, is swallowed, so the write methods go on to
    ''' open the counter regardless.
    ''' </summary>
    Public Sub CreateCategory(ByVal Category As String, ByVal Description As String, ByVal CategoryType As PerformanceCounterCategoryType)
        Try
            PerformanceCounterCategory.Create(Category, Description, PerformanceCounterCategoryType.SingleInstance, Counters)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike CreateCategory, this method lets failures such as a missing category reach the
    ''' caller.
    ''' </summary>
    Public Sub DeleteCategory(ByVal Category As String)
        PerformanceCounterCategory.Delete(Category)
    End Sub

    ''' <summary>
    ''' Records the current date/time to a perfmon counter in YYYYMMDDHHMMSSfff format to create a timestamp
    ''' </summary>
    ''' <param name="Name">The tag of the performance counter you are recording the timestamp to.</param>
    ''' <param name="Category">The category counter to record the timestamp to.</param>
    Public Sub WriteTimeToCounter(ByVal Name As String, ByVal Category As String)
        ' A missing category is registered here with Name and the definitions queued before it.
        If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
        perfCounter = New PerformanceCounter(Category, Name, False)
        ' The digits are in yyyyMMddHHmmssfff order, 17 in all, so later times give larger values.
        ' The largest possible value is still below Long.MaxValue, which has 19 digits. Every
        ' part comes from the same instant.
        Dim time As Date = Now
        perfCounter.RawValue = CLng(String.Concat(time.Year.ToString, _
                                    time.Month.ToString.PadLeft(2, "0"c), _
                                    time.Day.ToString.PadLeft(2, "0"c), _
                                    time.Hour.ToString.PadLeft(2, "0"c), _
                                    time.Minute.ToString.PadLeft(2, "0"c), _
                                    time.Second.ToString.PadLeft(2, "0"c), _
                                    time.Millisecond.ToString.PadLeft(3, "0"c)))
    End Sub

    Public Sub IncrementCounter(ByVal Name As String, ByVal Category As String)
        If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
        perfCounter = New PerformanceCounter(Category, Name, False)
        ' If Increment throws, the counter is written as 1, as if this were the first count.
        Try
            perfCounter.Increment()
        Catch
            perfCounter.RawValue = 1
        End Try
    End Sub

    Public Sub IncrementCounter(ByVal Name As String, ByVal Category As String, ByVal IncrementBy As Long)
        If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
        perfCounter = New PerformanceCounter(Category, Name, False)
        ' The fallback also writes 1 rather than IncrementBy, so a failed increment by 5 leaves
        ' the counter at 1.
        Try
            perfCounter.IncrementBy(IncrementBy)
        Catch
            perfCounter.RawValue = 1
        End Try
    End Sub

    Public Sub OverwriteCounter(ByVal Name As String, ByVal Category As String, ByVal CounterValue As Long)
        ' Category creation, opening the counter and the write all sit inside this Try, so nothing
        ' here reaches the caller. The other write methods have no handler around opening the
        ' counter.
        Try
            If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
            perfCounter = New PerformanceCounter(Category, Name, False)
            perfCounter.RawValue = CounterValue
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetTimestamp(ByVal Name As String, ByVal Category As String)
        If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
        perfCounter = New PerformanceCounter(Category, Name, False)
        ' GetTimestamp returns ticks of the high-resolution timer, not a wall-clock time. The gap
        ' between two stamps divided by Stopwatch.Frequency gives seconds, so this value measures
        ' intervals, unlike the digits from WriteTimeToCounter.
        perfCounter.RawValue = System.Diagnostics.Stopwatch.GetTimestamp
    End Sub

    Public Sub NextValue(ByVal Name As String, ByVal Category As String)
        If Not PerformanceCounterCategory.Exists(Category) Then CreateCounter(Name) : CreateCategory(Category, Category, PerformanceCounterCategoryType.SingleInstance)
        perfCounter = New PerformanceCounter(Category, Name, False)
        ' The calculated value is discarded. perfCounter keeps this instance, and its sample, only
        ' until the next write method replaces it.
        perfCounter.NextValue()
    End Sub

End Class
End Namespace

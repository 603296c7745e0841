Imports Xunit
Imports PelneVex
Imports SyncSQLDBLib
Imports SyncFilesRoot
Imports SPIBase = DorleTra.MELRADEXCommon

''' <summary>A schedule's next run as the worker reckons it after a run (SyncScheduling.Reschedule).</summary>
Public Class SyncSchedulingTests

    ''' <summary>A repeat window from 22:00 until 02:00 the next day; the run ends at 01:00, in the
    ''' tail of the window that began yesterday, and the weekday mask leaves out yesterday but not
    ''' today: the next run is the start of today's window.</summary>
    <Fact>
    Public Sub Reschedule_InTheTailOfAWindowOverMidnight_WhenYesterdayIsMaskedOut_RunsAtTheStartOfTodaysWindow()
        InitWorker()
        Dim Weekdays As Char() = "1111111".ToCharArray
        Weekdays(Weekday(Today.AddDays(-1)) - 1) = "0"c
        Dim Item As New Schedule With {.ScheduleName = "Nightly", .Status = SureSyncEnums.ScheduleStatus_Waiting, .SchedInterval = 1,
                                       .Weekdays = New String(Weekdays), .Days = "", .Weeks = "", .Months = "",
                                       .Repeat = 2, .RepeatInterval = 3600, .RunTime = 22 * 3600, .RepeatUntil = 2 * 3600,
                                       .NextExecution = Today.AddHours(1), .Terminate = SPIBase.DBDateZero}
        Dim Severity As SPIBase.EventSeverity
        Dim Category As SPIBase.EventCategory
        Dim Text As String = ""
        SyncScheduling.Reschedule(Severity, Category, Text, Item)
        Assert.Equal(Today.AddHours(22), Item.NextExecution)
    End Sub

    ''' <summary>Date masks that no day meets (only the 30th, only in February): the search for the
    ''' next run ends, at DBDateSafeMax, the date that stands for no run.</summary>
    <Fact>
    Public Sub Reschedule_WhenNoDayMeetsTheDateMasks_EndsAtDBDateSafeMax()
        InitWorker()
        Dim Item As New Schedule With {.ScheduleName = "Never", .Status = SureSyncEnums.ScheduleStatus_Waiting, .SchedInterval = 1,
                                       .Weekdays = "", .Days = New String("0"c, 29) & "100", .Weeks = "", .Months = "010000000000",
                                       .Repeat = 0, .RunTime = 8 * 3600, .NextExecution = Today, .Terminate = SPIBase.DBDateZero}
        Dim Severity As SPIBase.EventSeverity
        Dim Category As SPIBase.EventCategory
        Dim Text As String = ""
        Assert.True(Threading.Tasks.Task.Run(Sub() SyncScheduling.Reschedule(Severity, Category, Text, Item)).Wait(TimeSpan.FromSeconds(30)))
        Assert.Equal(SPIBase.DBDateSafeMax, Item.NextExecution.Date)
    End Sub
End Class

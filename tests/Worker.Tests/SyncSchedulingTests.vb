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
End Class

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Text

Namespace SyncFilesRoot
Module SyncScheduling

    Private Const ModuleName As String = "SyncScheduling"

    Public Sub LoadMonitorIntervals( _
        ByVal MonitorId As Int32, _
        ByVal IntervalList As List(Of TInterval))

        'This function loads the intervals for a monitor from the database
        'because the entire data set is only for the Server in study mode,
        'and a study from another Server might have been loaded most recently.
        'It is called from the Monitor Interval property page during setup
        'and from the RepopulateJob function in the JobSched class just before
        'the job queue is set up.

        Dim SPITD As Int32 = cSPI.SPIEnter(ModuleName & ".LoadMonitorIntervals")

        Try

            cSyncCommon.LockTables.WaitOne()

            Dim IntervalData As List(Of SyncSQLDBLib.MonitorInterval)
            Using dbc As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                Dim q As DbQuery(Of SyncSQLDBLib.MonitorInterval) = dbc.MonitorIntervals.AsNoTracking

                IntervalData = (From i As SyncSQLDBLib.MonitorInterval In q _
                                    Where i.ScheduleId = MonitorId _
                                    Order By i.StartTime _
                                    Select i).ToList

                ' The list is cleared only after the query has run, so a failed query leaves the
                ' caller's list as it was.
                IntervalList.Clear()

                For Each IRow As SyncSQLDBLib.MonitorInterval In IntervalData
                    Dim TheInterval As New TInterval
                    Call LoadTInterval(IRow, TheInterval)
                    IntervalList.Add(TheInterval)
                Next

            End Using

        Catch ex As Exception
            Throw

        Finally
            cSPI.SPIExit(SPITD)

            cSyncCommon.LockTables.ReleaseMutex()

        End Try

    End Sub

    Private Sub LoadTInterval( _
        ByVal IntervalRow As SyncSQLDBLib.MonitorInterval, _
        ByVal Interval As TInterval)

        'This procedure converts a row of data from the 
        'MonitorInterval table into the TInterval structure 
        'used to work with the data during run time.

        Try

            With Interval

                .ScheduleId = IntervalRow.ScheduleId
                .StartTime = IntervalRow.StartTime
                .EndTime = IntervalRow.EndTime
                ' An EndTime of 0 means the interval runs to the end of the day.
                If .EndTime = 0 Then
                    .EndTime = SecondsPerDay
                End If
                .PriorityID = IntervalRow.PriorityId
                .FilterFileSize = IntervalRow.FilterFileSize
                .IntervalId = IntervalRow.IntervalId
                .Flags = IntervalRow.Flags
                .Deleted = False

                Dim Weekdays As String = IntervalRow.Weekdays
                ' A mask with no "1" in it, including an empty one, is treated as all eight
                ' positions set.
                If InStr(Weekdays, "1") = 0 Then
                    Weekdays = "11111111"
                End If

                For I = 1 To 8
                    .Weekdays(I) = CInt(Mid$(Weekdays, I, 1))
                Next

                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg(.ToString & vbCrLf & JobSet.PriorityDefs(PriorityIdx), True)

            End With

        Catch ex As Exception
            Throw

        End Try

    End Sub

    Public Enum JobMissedOptions
        Resched = 0
        Run = 1
        RunIfInRange = 2
    End Enum

    Public Sub GetNextExecutionDateAndTime( _
        ByRef Schedule As TSchedList)

        'NOTE:  This procedure depends very much on the Schedule.BaseTime to 
        '       be the time the schedule/monitor last ran and not the original 
        '       run time, but only when a schedule was run on time or is not 
        '       to be run the *current* base time.

        Dim SPITD As Int32 = cSPI.SPIEnter(ModuleName & ".GetNextExecutionDateAndTime")

        'Reset the base date if it's in the past
        If Schedule.BaseDate < Today Then
            ' A stale base date restarts from today at the configured RunTime.
            Schedule.BaseDate = Today
            Schedule.BaseTime = Schedule.SchedulesRow.RunTime
        End If

        'Backup to the start of the minute...
        Schedule.BaseTime = Fix(Schedule.BaseTime / SecondsPerMinute) * SecondsPerMinute
        'Signifies if an override has been imposed on the monitor
        Dim InRangeOverride As Int32 = 0

        'If the schedule is repeating and the repeat end time comes before
        'the start of the schedule, then decrement the base date by 1 if the
        'current base date is between midnight and the end of the repeat time.
        If Schedule.SchedulesRow.Repeat Then
            ' When RepeatUntil is earlier than RunTime the repeat window crosses midnight, for
            ' example from 22:00 until 02:00. A base time before RepeatUntil falls in the tail of
            ' the previous day's window, so the date search starts from yesterday and
            ' InRangeOverride adds that day back.
            If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime Then
                If Schedule.BaseTime < Schedule.SchedulesRow.RepeatUntil Then
                    Schedule.BaseDate = Schedule.BaseDate.AddDays(-1)
                    InRangeOverride = 1
                ElseIf Schedule.BaseTime < Schedule.SchedulesRow.RunTime() Then
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                End If
            Else
                If Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                End If
            End If
        Else

            ' A one-shot time that has already passed today moves to tomorrow.
            If Schedule.BaseTime < Now.TimeOfDay.TotalSeconds And Schedule.BaseDate = Today Then
                Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
            End If

        End If

        'The loop is necessary when changing schedule start dates and/or
        'going from one interval to the next in multi-interval schedules
        Do

            'Save the original date and time each time
            With Schedule
                .SchedulesRow.NextExecution = GetNextExecutionDate(Schedule)
                ' The date masks moved the run to a later day, so today's base time no longer
                ' applies and that day starts at RunTime.
                If .SchedulesRow.NextExecution <> .BaseDate Then
                    .BaseTime = .SchedulesRow.RunTime
                    InRangeOverride = 0
                End If
                .BaseDate = .SchedulesRow.NextExecution.Date
                ' The day added here is taken out of BaseDate at the line above, so BaseDate stays
                ' on the day the window started. InRangeOverride is cleared so that only the first
                ' pass gets this extra day.
                .SchedulesRow.NextExecution = .SchedulesRow.NextExecution.AddDays(InRangeOverride)
                InRangeOverride = 0

                'Adds a valid time (i.e. 8:05:00 AM, not 15 seconds) to the ExecDate
                .SchedulesRow.NextExecution = CDate(.SchedulesRow.NextExecution.AddSeconds(.BaseTime).ToString("g"))

                ' Terminate is an end date only when it is later than DBDateZero plus one day.
                ' Schedules flagged sfIncludeSubordinateTriggers are never put on hold here. The
                ' end date is compared with the next candidate date, so a run falling on or after
                ' Terminate holds the schedule.
                If .SchedulesRow.Terminate > DBDateZero.AddDays(1) _
                AndAlso (.SchedulesRow.Flags And SyncSQLDBLib.Entity.ScheduleFlags.sfIncludeSubordinateTriggers) = 0 _
                AndAlso .SchedulesRow.Terminate <= .BaseDate _
                Then

                    'Disable schedules which expire
                    .SchedulesRow.Repeat = 0
                    .SchedulesRow.SchedInterval = 0
                    .SchedulesRow.Status = SureSyncEnums.ScheduleStatus_Hold
                    ' With Terminate cleared and Repeat and SchedInterval at zero, this check does
                    ' not fire again for the row.
                    .SchedulesRow.Terminate = DBDateZero

                    cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", _
                     .SchedulesRow.Status, .SchedulesRow.ScheduleName), True)

                    cSyncCommon.LogEvent(SPIBase.EventSeverity.evsInfo, _
                     SPIBase.EventCategory.evcSyncFiles, SPI_Msg(2318, .SchedulesRow.ScheduleName))

                    Exit Do
                End If
            End With

            'If it's an interval schedule, compute the next execution date/time
            If Schedule.SchedulesRow.Repeat > 0 _
            AndAlso Schedule.SchedulesRow.RepeatInterval Then

                Dim RepeatEnd As DateTime
                'Use current Start time or the new time based on the new 
                'interval (decremented earlier during the BaseDate adjustment)
                RepeatEnd = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RepeatUntil)

                'If repeat end comes before start time, bump end time by 1 day
                If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime _
                OrElse Schedule.SchedulesRow.RepeatUntil = 0 Then
                    RepeatEnd = RepeatEnd.AddDays(1)
                End If

                'The most common or little interval, that of every N minutes
                If Schedule.SchedulesRow.Repeat = 1 Then

                    'Subsequent passes should use the base date
                    Schedule.SchedulesRow.NextExecution = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RunTime).ToString("g")

                    ' This steps forward from RunTime by RepeatInterval seconds until the time is
                    ' not before Now. For example, RunTime 08:00, an interval of 900 and Now at
                    ' 08:20 give 08:15 and then 08:30.
                    While Schedule.SchedulesRow.NextExecution < Now

                        Schedule.SchedulesRow.NextExecution = CDate(Schedule.SchedulesRow.NextExecution.AddSeconds(Schedule.SchedulesRow.RepeatInterval).ToString("g"))

                        ' Once past the repeat window, the search moves to the next day at
                        ' RunTime, and the date masks are checked again from there.
                        If Schedule.SchedulesRow.NextExecution >= RepeatEnd Then
                            Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                            'Base time changes each iteration, reset it to the run time
                            Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                            GoTo NextPass
                        End If

                    End While

                Else

                    ' For other repeat kinds the time set before the loop is kept, unless it lies
                    ' past the repeat window.
                    If Schedule.SchedulesRow.NextExecution >= RepeatEnd Then
                        Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                        'Base time changes each iteration, reset it to the run time
                        Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                        GoTo NextPass

                    End If

                End If

            ElseIf Schedule.SchedulesRow.SchedInterval Then

                ' A non-repeating time that has already passed is moved to the next matching day.
                If Schedule.SchedulesRow.NextExecution < Now Then

                    Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                    'Base time changes each iteration, reset it to the run time
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                    GoTo NextPass

                End If

            End If

            ' This is reached only when a time has been accepted or no further day is needed.
            Exit Do

            'As noted above, the Loop here is only needed when the date must be incremented
            'or when going from interval to the next execution interval.
NextPass:
        Loop

        With Schedule.SchedulesRow
            ' This also runs after the hold path, so NextSchedExec always matches NextExecution.
            .NextSchedExec = .NextExecution
        End With

        cSPI.SPIExit(SPITD)

    End Sub

    Public Function GetNextExecutionDate( _
        ByRef Schedule As TSchedList _
         ) As Date

        Dim WeekOfMonth As Int32
        Dim EndTime As Date
        Dim SPITD As Int32 = cSPI.SPIEnter(ModuleName & ".GetNextExecutionDate")

        ' The search starts at midnight of BaseDate and moves forward one day at a time. The date
        ' it returns always has a zero time part. Flags that allow no date before DBDateSafeMax
        ' end the search there, so that date stands for no run.
        EndTime = Schedule.BaseDate.Date

        Do

            ' Weekday returns 1 for Sunday through 7 for Saturday, which matches indexes 1 to 7 of
            ' Weekdays.
            If Not Schedule.SchedByWeekday OrElse Schedule.Weekdays(Weekday(EndTime)) Then

                If Not Schedule.SchedByDay OrElse Schedule.Days(EndTime.Day) _
                OrElse (Schedule.Days(32) AndAlso Month(EndTime.AddDays(1)) <> Month(EndTime)) Then

                    If Schedule.SchedByWeek Then
                        ' Day 1 to 7 is week 1, 8 to 14 is week 2, and 29 to 31 is week 5. For
                        ' example, (15 - 1) \ 7 + 1 = 3.
                        WeekOfMonth = (EndTime.Day - 1) \ 7 + 1
                        If Schedule.Weeks(WeekOfMonth) _
                        OrElse (Schedule.Weeks(5) AndAlso Month(EndTime.AddDays(7)) <> Month(EndTime)) Then
                            If Not Schedule.SchedByMonth OrElse Schedule.Months(Month(EndTime)) Then
                                Exit Do
                            End If
                        End If
                    ElseIf Not Schedule.SchedByMonth OrElse Schedule.Months(Month(EndTime)) Then
                        Exit Do
                    End If

                End If

            End If

            EndTime = EndTime.AddDays(1)

        Loop While EndTime < DBDateSafeMax

        GetNextExecutionDate = EndTime

        cSPI.SPIExit(SPITD)

    End Function

    Public Sub LoadTSchedList( _
        ByRef ScheduleItem As SyncSQLDBLib.Schedule, _
        ByRef Schedule As TSchedList)

        'Converts a Schedule row into the TSchedList structure
        'used to compute the next execution date and time.

        Try

            Schedule.Initialize()
            Schedule.SchedulesRow = ScheduleItem

            Dim I As Int32
            Dim Pattern As String

            With ScheduleItem

                Dim StartDate As DateTime = .NextExecution
                ' A NextExecution on or before DBDateZero was never set. The start is then today
                ' at midnight, so BaseTime is 0.
                If .NextExecution.Date <= DBDateZero Then
                    StartDate = Date.Today
                End If
                Schedule.BaseDate = StartDate.Date
                Schedule.BaseTime = StartDate.TimeOfDay.TotalSeconds

                Pattern = .Weekdays
                ' When SchedInterval is 0, or the mask has no "1", every day qualifies. The By
                ' flags stay False only when no position is "0".
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    Pattern = "1111111"
                End If
                Schedule.SchedByWeekday = InStr(Pattern, "0") <> 0
                For I = 1 To 7
                    Schedule.Weekdays(I) = CByte(Mid(Pattern, I, 1))
                Next

                Pattern = .Weeks
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    Pattern = "11111"
                End If
                Schedule.SchedByWeek = InStr(Pattern, "0") <> 0
                For I = 1 To 5
                    Schedule.Weeks(I) = CByte(Mid(Pattern, I, 1))
                Next

                Pattern = .Days
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    ' There are 32 positions, and position 32 means the last day of the month.
                    Pattern = New String("1"c, 32)
                End If
                Schedule.SchedByDay = InStr(Pattern, "0") <> 0
                For I = 1 To 32
                    Schedule.Days(I) = CByte(Mid(Pattern, I, 1))
                Next

                Pattern = .Months
                If .SchedInterval = 0 Or InStr(Pattern, "1") = 0 Then
                    Pattern = New String("1"c, 12)
                End If
                Schedule.SchedByMonth = InStr(Pattern, "0") <> 0
                For I = 1 To 12
                    Schedule.Months(I) = CByte(Mid(Pattern, I, 1))
                Next

            End With

        Catch ex As Exception
            ' Errors are reported, not rethrown, so Schedule may be left only partly loaded.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)

        End Try

    End Sub

    ''' <summary>
    ''' After a run: the schedule's next execution from its own timing (LoadTSchedList and
    ''' GetNextExecutionDateAndTime), and the schedule waits for it unless it is held. The entry
    ''' that tells of it is handed back for the job's log.
    ''' </summary>
    Public Sub Reschedule(ByRef Severity As SPIBase.EventSeverity, ByRef Category As SPIBase.EventCategory, ByRef EntryText As String,
                          ByVal ScheduleItem As SyncSQLDBLib.Schedule)
        Dim SPITD As Int32 = cSPI.SPIEnter(ModuleName & ".Reschedule")
        Try
            Dim Schedule As TSchedList
            LoadTSchedList(ScheduleItem, Schedule)
            GetNextExecutionDateAndTime(Schedule)
            If ScheduleItem.Status <> SureSyncEnums.ScheduleStatus_Hold Then
                ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting
                Severity = SPIBase.EventSeverity.sev_Info
                Category = SPIBase.EventCategory.evcSyncFiles
                EntryText = String.Format("Schedule {0} next runs at {1:g}.", ScheduleItem.ScheduleName, ScheduleItem.NextExecution)
            End If
        Finally
            cSPI.SPIExit(SPITD)
        End Try
    End Sub

    ''' <summary>
    ''' After a run of a SQL backup schedule: the schedule of the backup kind that ran (the
    ''' primary's type bits: the log or differential child, else the primary's own full backup
    ''' time, kept in NextSchedExec) moves on, and the primary takes the earliest of the three
    ''' times with that kind's type bit. ForceFullBackup makes the next run a full backup now.
    ''' </summary>
    Public Sub RescheduleSQL(ByRef Severity As SPIBase.EventSeverity, ByRef Category As SPIBase.EventCategory, ByRef EntryText As String,
                             ByVal ScheduleItem As SyncSQLDBLib.Schedule, ByVal SchedLog As SyncSQLDBLib.Schedule, ByVal SchedDiff As SyncSQLDBLib.Schedule,
                             ByVal ForceFullBackup As Boolean)
        Dim SPITD As Int32 = cSPI.SPIEnter(ModuleName & ".RescheduleSQL")
        Try
            Const LogType As Long = SureSyncEnums.SchedulesFlags.Flags_SQLTransactionLogBkupType
            Const DiffType As Long = SureSyncEnums.SchedulesFlags.Flags_SQLDiffBkupType
            Dim FullNext As Date = ScheduleItem.NextSchedExec
            If (ScheduleItem.Flags And LogType) <> 0 Then
                Reschedule(Severity, Category, EntryText, SchedLog)
            ElseIf (ScheduleItem.Flags And DiffType) <> 0 Then
                Reschedule(Severity, Category, EntryText, SchedDiff)
            Else
                Reschedule(Severity, Category, EntryText, ScheduleItem)
                FullNext = ScheduleItem.NextSchedExec
            End If
            ScheduleItem.NextSchedExec = FullNext
            Dim NewType As Long = 0
            ScheduleItem.NextExecution = If(ForceFullBackup, Now, FullNext)
            If Not ForceFullBackup Then
                If (SchedDiff.Repeat <> 0 OrElse SchedDiff.SchedInterval <> 0) AndAlso SchedDiff.NextExecution < ScheduleItem.NextExecution Then
                    ScheduleItem.NextExecution = SchedDiff.NextExecution
                    NewType = DiffType
                End If
                If (SchedLog.Repeat <> 0 OrElse SchedLog.SchedInterval <> 0) AndAlso SchedLog.NextExecution < ScheduleItem.NextExecution Then
                    ScheduleItem.NextExecution = SchedLog.NextExecution
                    NewType = LogType
                End If
            End If
            ScheduleItem.Flags = CInt((ScheduleItem.Flags And Not (LogType Or DiffType)) Or NewType)
            If ScheduleItem.Status <> SureSyncEnums.ScheduleStatus_Hold Then ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting
        Finally
            cSPI.SPIExit(SPITD)
        End Try
    End Sub

    Public Structure TSchedList

        ''' <summary>
        ''' Array fields of a new structure are Nothing until this runs. Each array gets index 0
        ''' plus the used range, and index 0 is never read.
        ''' </summary>
        Public Sub Initialize()
            ReDim Weekdays(7)
            ReDim Days(32)
            ReDim Weeks(5)
            ReDim Months(12)
        End Sub

        ''' <summary>
        ''' The source must already be initialized, because Array.Copy needs its arrays. The mask
        ''' arrays are copied element by element into new arrays.
        ''' </summary>
        Function Copy() As TSchedList

            Dim Schedule As TSchedList

            With Schedule
                .Initialize()
                .BaseDate = BaseDate
                .BaseTime = BaseTime
                Array.Copy(Days, .Days, Days.Length)
                .IntervalCount = IntervalCount
                Array.Copy(Months, .Months, Months.Length)
                .SchedByDay = SchedByDay
                .SchedByMonth = SchedByMonth
                .SchedByWeek = SchedByWeek
                .SchedByWeekday = SchedByWeekday
                .SchedulesRow = SchedulesRow
                Array.Copy(Weekdays, .Weekdays, Weekdays.Length)
                Array.Copy(Weeks, .Weeks, Weeks.Length)
            End With

            Return Schedule

        End Function

        Dim SchedulesRow As SyncSQLDBLib.Schedule
        Dim IntervalCount As Int32
        Dim BaseDate As DateTime
        Dim BaseTime As Double
        Dim SchedByWeekday As Boolean
        Dim SchedByDay As Boolean
        Dim SchedByWeek As Boolean
        Dim SchedByMonth As Boolean
        'Array ranges are:  Weekday 1 to 7 (ignore zero), Day 1-31 (0 ignore), Week 1-5 (ignore 0)
        <VBFixedArray(7)> Dim Weekdays() As Byte
        <VBFixedArray(32)> Dim Days() As Byte
        <VBFixedArray(5)> Dim Weeks() As Byte
        <VBFixedArray(12)> Dim Months() As Byte

    End Structure

    Public Class TInterval

        Public IntervalId As Int32
        Public PriorityID As Int32
        Public ScheduleId As Int32
        ''' <summary>
        ''' Indexes 1 to 8 are filled from the mask, and index 0 is unused.
        ''' </summary>
        Public Weekdays(8) As Int32
        Public StartTime As Double
        Public EndTime As Double
        Public FilterFileSize As Int64
        Public Deleted As Boolean
        Public Flags As Int32

        Function Copy() As TInterval

            Dim I As TInterval = New TInterval

            With I
                .Deleted = Deleted
                .EndTime = EndTime
                .FilterFileSize = FilterFileSize
                .Flags = Flags
                .IntervalId = IntervalId
                .PriorityID = PriorityID
                .ScheduleId = ScheduleId
                .StartTime = StartTime
                ' A new array is filled, so the copy's mask can change without affecting the
                ' source.
                Array.Copy(Weekdays, .Weekdays, Weekdays.Length)
                Return I
            End With
        End Function

        Public Overrides Function ToString() As String

            Dim SB As StringBuilder = New StringBuilder(16)

            For I = 1 To UBound(Weekdays)
                SB.Append(Weekdays(I).ToString)
            Next

            Return String.Format("TInterval IntervalId={0}, PriorityID={1}, ScheduleId={2}, Weekdays={3}, StartTime={4:n0}, EndTime={5:n0}" & Environment.NewLine & _
                                 "    FilterFileSize={6:n0}, Deleted={7}, Flags={8}", _
                IntervalId, PriorityID, ScheduleId, SB, StartTime, EndTime, FilterFileSize, Deleted, Flags.ToString)

        End Function

        Public Sub New()
            IntervalId = -1
        End Sub
    End Class


End Module
End Namespace

' Works out when sync schedules next run and loads monitor time windows from the in-memory
' database tables. LoadTSchedList turns a schedule row's digit strings into the TSchedList allow
' arrays, plus a base date and a base time in seconds. GetNextExecutionDateAndTime then normalizes
' that base and calls GetNextExecutionDate repeatedly to find the next allowed calendar date. It
' applies the run time, the repeat window and the termination date, and writes the result back
' into the row. LoadMonitorIntervals fills a TInterval array from the MonitorIntervals rows that
' match an id, calling LoadTInterval once per row. LoadMonitorIntervals,
' GetNextExecutionDateAndTime and GetNextExecutionDate each pair SPI_RoutinePush with
' SPI_RoutinePop.
Option Strict On
Option Explicit On

Imports SyncDBLib
Imports SPIDBLib.SPIAdoNet

Namespace SyncFilesRoot
    Module MSPISyncScheduling
        Private Const ModuleName As String = "MSPISyncScheduling"

        Public Enum JobMissedOptions
            Resched = 0
            Run = 1
            RunIfInRange = 2
        End Enum

        ''' <summary>
        ''' Decoded form of one schedule row: the row itself, the date and seconds after midnight to
        ''' search from, and allow arrays used from index 1, each with a flag saying whether that
        ''' unit filters at all.
        ''' </summary>
        Public Structure TSchedList
            Public SchedulesRow As DBTables.SchedulesRow
            Public IntervalCount As Integer                                 '  Number of intervals currently in the array
            Public BaseDate As Date
            Public BaseTime As Double
            Public SchedByWeekday As Boolean
            Public SchedByDay As Boolean
            Public SchedByWeek As Boolean
            Public SchedByMonth As Boolean
            <VBFixedArray(7)> Public Weekdays() As Byte                     '  Array indicating the Allowed Weekdays (0-6)
            <VBFixedArray(32)> Public Days() As Byte                        '  Array indicating the Allowed Days within Str(Month(0-30))
            <VBFixedArray(5)> Public Weeks() As Byte                        '  Array indicating the Allowed Weeks within the Month (0-4)
            <VBFixedArray(12)> Public Months() As Byte                      '  Array indicating the Allowed Months
            ''' <summary>
            ''' A structure cannot initialize its array fields, so a New TSchedList has them as
            ''' Nothing until this runs. Bounds of 7, 32, 5 and 12 give slot 0 plus the slots 1
            ''' upward that LoadTSchedList fills.
            ''' </summary>
            Public Sub Initialize()
                ReDim Weekdays(7)                                           '  Array indicating the Allowed Weekdays (0-6)
                ReDim Days(32)                                              '  Array indicating the Allowed Days within Str(Month(0-30))
                ReDim Weeks(5)                                              '  Array indicating the Allowed Weeks within the Month (0-4)
                ReDim Months(12)                                            '  Array indicating the Allowed Months
            End Sub
            ''' <summary>
            ''' The arrays are copied element by element, so the copy's allow lists change
            ''' independently, while SchedulesRow is assigned the same row object as the source.
            ''' </summary>
            Public Function Copy() As TSchedList
                Dim A As New TSchedList
                A.Initialize()
                A.BaseDate = Me.BaseDate
                A.BaseTime = Me.BaseTime
                System.Array.Copy(Days, A.Days, Days.Length)
                A.IntervalCount = Me.IntervalCount
                System.Array.Copy(Months, A.Months, Months.Length)
                A.SchedByDay = Me.SchedByDay
                A.SchedByMonth = Me.SchedByMonth
                A.SchedByWeek = Me.SchedByWeek
                A.SchedByWeekday = Me.SchedByWeekday
                A.SchedulesRow = Me.SchedulesRow
                System.Array.Copy(Weekdays, A.Weekdays, Weekdays.Length)
                System.Array.Copy(Weeks, A.Weeks, Weeks.Length)
                Return A
            End Function
        End Structure

        ''' <summary>
        ''' One time window of a monitor: start and end in seconds after midnight, a priority, a
        ''' file-size filter, and Weekdays filled at indexes 1 to 8 from the row's digit string.
        ''' </summary>
        Public Class TInterval
            Public IntervalId As Integer
            Public PriorityID As Integer
            Public ScheduleId As Integer
            Public Weekdays() As Integer
            Public StartTime As Double
            Public EndTime As Double
            Public FilterFileSize As Long
            Public Deleted As Boolean
            Public Flags As Integer
            Public Function Copy() As TInterval
                Dim Intvl As New TInterval
                With Intvl
                    .Deleted = Me.Deleted
                    .EndTime = Me.EndTime
                    .FilterFileSize = Me.FilterFileSize
                    .Flags = Me.Flags
                    .IntervalId = Me.IntervalId
                    .PriorityID = Me.PriorityID
                    .ScheduleId = Me.ScheduleId
                    .StartTime = Me.StartTime
                    System.Array.Copy(Weekdays, .Weekdays, Weekdays.Length)
                End With
                Return Intvl
            End Function
            ''' <summary>
            ''' Weekdays gets slots 0 to 8 so that LoadTInterval can write 1 to 8. IntervalId stays
            ''' -1 until LoadTInterval sets it from a row.
            ''' </summary>
            Public Sub New()
                ReDim Weekdays(8)
                IntervalId = -1
            End Sub
            Public Overrides Function ToString() As String
                Dim WkD As New System.Text.StringBuilder(16)
                Dim I As Integer
                ' Slot 0 is skipped, so an interval allowed on every slot prints as 11111111.
                For I = 1 To UBound(Weekdays)
                    WkD.Append(Weekdays(I).ToString)
                Next
                Return String.Format("TInterval IntervalId={0}, PriorityID={1}, ScheduleId={2}, Weekdays={3}, StartTime={4}, EndTime={5}, FilterFileSize={6}, Deleted={7}, Flags={8}", IntervalId, PriorityID, ScheduleId, WkD, StartTime, EndTime, FilterFileSize, Deleted, Flags.ToString)
            End Function
        End Class
        '-----------------------------------------------------------------------
        Public Function LoadMonitorIntervals(ByVal MonitorId As Integer, ByRef IntervalArray() As TInterval) As Integer
            '-----------------------------------------------------------------------
            Dim W As Integer
            Dim X As Integer
            Dim I As Integer
            Dim N As Integer
            Dim Rows() As DBTables.MonitorIntervalsRow
            Dim IntervalRow As DBTables.MonitorIntervalsRow
            Dim Closetbl As Boolean
            Dim Ex As Exception

            ' Returns the count N of intervals loaded for MonitorId and fills IntervalArray(1..N),
            ' leaving slot 0 as an unused default TInterval. Three matching rows give a four-slot
            ' array and a return of 3. No rows give one slot and 0.
            With cSyncDBAccess
                Try
                    ' The token returned here must go back to SPI_RoutinePop on both the normal
                    ' and the exception path, which is why each path pops it.
                    W = cSPI.SPI_RoutinePush("MSPISyncScheduling.LoadMonitorIntervals", -2)
                    ' The table is filled only when it holds no rows, so rows already in memory
                    ' are reused. Closetbl records that this call created the adapter, so only
                    ' then is it freed before returning.
                    If .Tables.MonitorIntervals.Rows.Count = 0 Then
                        If .daSQLMonitorIntervals Is Nothing AndAlso .daSQLMonitorIntervals Is Nothing Then
                            .DataAdapterInit(.Tables.MonitorIntervals, False, False, "")
                            Closetbl = True
                        End If
                        .DataAdapterFill(.Tables.MonitorIntervals, False, 0)
                    End If
                    ' Select filters the in-memory rows on ScheduleId, which is compared with the
                    ' monitor id.
                    Rows = CType(.Tables.MonitorIntervals.Select("ScheduleId=" & MonitorId.ToString), DBTables.MonitorIntervalsRow())
                    ReDim IntervalArray(Rows.Length)
                    For X = 0 To UBound(IntervalArray)
                        ' Every slot is created up front because LoadTInterval fills an existing
                        ' object rather than making one.
                        IntervalArray(X) = New TInterval
                    Next
                    N = 0
                    For Each IntervalRow In Rows
                        N += 1
                        LoadTInterval(IntervalRow, IntervalArray(N))
                    Next
                    I = N
                Catch Ex
                    If Closetbl Then .DataAdapterFree(.Tables.MonitorIntervals)
                    cSPI.SPI_RoutinePop(W)
                    Throw
                End Try
                If Closetbl Then .DataAdapterFree(.Tables.MonitorIntervals)
                cSPI.SPI_RoutinePop(W)
                Return I
            End With
        End Function

        '-----------------------------------------------------------------------
        Private Sub LoadTInterval(ByVal IntervalRow As DBTables.MonitorIntervalsRow, ByVal Interval As TInterval)
            '-----------------------------------------------------------------------
            Dim W As String
            Dim I As Integer
            Dim Ex As Exception

            ' Copies one MonitorIntervals row into the given TInterval. TInterval is a class, so
            ' the caller's array element is changed in place.
            Try
                With Interval
                    .ScheduleId = IntervalRow.ScheduleId
                    .StartTime = IntervalRow.StartTime
                    .EndTime = IntervalRow.EndTime
                    ' A stored end of 0 is treated as the end of the day, 86400 seconds.
                    If .EndTime = 0 Then .EndTime = 86400 'seconds in a day
                    .PriorityID = IntervalRow.PriorityId
                    .FilterFileSize = Convert.ToInt64(IntervalRow.FilterFileSize)
                    .IntervalId = IntervalRow.IntervalId
                    .Flags = IntervalRow.Flags
                    .Deleted = False
                    W = IntervalRow.Weekdays
                    ' A weekday string with no 1 is replaced by eight 1s. Otherwise each of the
                    ' first eight characters must be a digit, or CInt raises and the Catch passes
                    ' the error on. For example, 01000000 sets only slot 2.
                    If InStr(W, "1") = 0 Then W = "11111111"
                    For I = 1 To 8
                        .Weekdays(I) = CInt(Mid(W, I, 1))
                    Next
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("{0}" & vbCrLf & "{1}", Interval.ToString, RelSet.PriorityDefs(PriorityIdx)), True, True)
                End With
            Catch Ex
                Throw
            End Try

        End Sub
        '-----------------------------------------------------------------------
        Public Sub GetNextExecutionDateAndTime(ByRef Schedule As TSchedList)
            '-----------------------------------------------------------------------
            Dim Stack As Integer
            Dim Dif As Integer
            Dim TimeEnd As Date
            Dim RepeatTime As Date

            ' Sets SchedulesRow.NextExecution and NextSchedExec from a Schedule prepared by
            ' LoadTSchedList. Schedule is ByRef, and its BaseDate and BaseTime advance as the
            ' search moves on, so the caller sees them changed.
            Stack = cSPI.SPI_RoutinePush("MSPISyncScheduling.GetNextExecutionDateAndTime", -2)
            ' A base in the past restarts from today at the row's RunTime instead of stepping
            ' through the missed days.
            If Schedule.BaseDate < Today() Then
                Schedule.BaseDate = Today()
                Schedule.BaseTime = Schedule.SchedulesRow.RunTime
            End If
            With Schedule
                ' Seconds are truncated to whole minutes: 3725 becomes 3720.
                .BaseTime = Fix(Schedule.BaseTime / 60) * 60
                Dif = 0
                If Schedule.SchedulesRow.Repeat <> 0 Then
                    ' With RunTime 79200 (22:00) and RepeatUntil 7200 (02:00), a base of 3600
                    ' still lies in the window opened yesterday. The date steps back one day so
                    ' the allow lists are checked for the opening day, and Dif moves the result
                    ' forward again.
                    If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime Then   'has window with and from and until that crosses hour 24
                        If Schedule.BaseTime < Schedule.SchedulesRow.RepeatUntil Then           ' address the past window from yesterday
                            .BaseDate = .BaseDate.AddDays(-1)
                            Dif = 1
                        ElseIf Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                            .BaseTime = Schedule.SchedulesRow.RunTime
                        End If
                    Else
                        If Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                            .BaseTime = Schedule.SchedulesRow.RunTime
                        End If
                    End If
                Else
                    ' For a non-repeating schedule whose time has already passed today, the search
                    ' starts tomorrow.
                    If Schedule.BaseTime < Now.TimeOfDay.TotalSeconds And Schedule.BaseDate = Today() Then .BaseDate = .BaseDate.AddDays(1)
                End If
                ' Each pass finds the first allowed date from BaseDate and builds the date and
                ' time. It then either accepts that (Exit Do) or moves BaseDate to the next day
                ' and jumps to nextsched to try again.
                Do
                    .SchedulesRow.NextExecution = MSPISyncScheduling.GetNextExecutionDate(Schedule)
                    ' When the allowed date is later than the base date, the partial-day BaseTime
                    ' no longer applies and RunTime is used.
                    If .SchedulesRow.NextExecution <> Schedule.BaseDate Then .BaseTime = Schedule.SchedulesRow.RunTime
                    .BaseDate = .SchedulesRow.NextExecution.Date
                    .SchedulesRow.NextExecution = .SchedulesRow.NextExecution.AddDays(Dif)
                    Dif = 0
                    ' Formatting with the short date and time pattern and parsing back trims the
                    ' value to what that pattern shows.
                    .SchedulesRow.NextExecution = CDate(.SchedulesRow.NextExecution.AddSeconds(.BaseTime).ToString("g"))
                    '-- the following if statement determines if the schedule termination date has been reached. 
                    '-- no sense in continuing, the schedule has expired. 
                    If .SchedulesRow.Terminate > #1/1/1900#.AddDays(1) Then
                        If (.SchedulesRow.Flags And 32) = 0 Then
                            If .SchedulesRow.Terminate <= Schedule.BaseDate Then        '--If the schedule termination date has been reached
                                .SchedulesRow.Repeat = 0                                '   turn off the repeating sched
                                .SchedulesRow.SchedInterval = 0                         '   turn off the scheduling
                                .SchedulesRow.Status = "H"
                                ' Resetting Terminate to the placeholder stops this check from
                                ' firing again on later calls.
                                .SchedulesRow.Terminate = #1/1/1900#
                                cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.LogAlways, SPICommonLib.SPICommon.EventCategory.Scheduling, SPI_Msg(2318, .SchedulesRow.ScheduleName), "", False, "", False, 0, 0, -1, False, True)
                                ' Leaving here still stores the NextExecution just computed as
                                ' NextSchedExec.
                                Exit Do
                            End If
                        End If
                    End If
                    ' Repeat 1 steps from RunTime in RepeatInterval-second steps to the first slot
                    ' not in the past. Any other positive value keeps the computed time and only
                    ' checks it against the window end. A RepeatInterval of 0 falls through to the
                    ' SchedInterval test.
                    If .SchedulesRow.Repeat > 0 Then ' 2 = repeat after last run
                        If .SchedulesRow.RepeatInterval <> 0 Then
                            TimeEnd = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RepeatUntil)
                            ' TimeEnd moves to the following day when the window wraps midnight or
                            ' RepeatUntil is 0. So RunTime 79200 with RepeatUntil 7200 on day D
                            ' ends at 02:00 on D+1.
                            If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime OrElse Schedule.SchedulesRow.RepeatUntil = 0 Then TimeEnd = TimeEnd.AddDays(1)
                            If .SchedulesRow.Repeat = 1 Then
                                RepeatTime = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RunTime)
                                .SchedulesRow.NextExecution = CDate(RepeatTime.ToString("g"))
                                ' With RunTime 08:00, RepeatInterval 1800 and now 09:10, the steps
                                ' go 08:30, 09:00, 09:30. The loop stops at 09:30 unless that
                                ' reaches TimeEnd.
                                Do While .SchedulesRow.NextExecution < Now()
                                    RepeatTime = RepeatTime.AddSeconds(Schedule.SchedulesRow.RepeatInterval)
                                    .SchedulesRow.NextExecution = CDate(RepeatTime.ToString("g"))
                                    If .SchedulesRow.NextExecution >= TimeEnd Then      'past the repeat window, move on to the next day
                                        .BaseDate = .BaseDate.AddDays(1)
                                        .BaseTime = .SchedulesRow.RunTime
                                        GoTo nextsched
                                    End If
                                Loop
                                Exit Do
                            Else
                                If .SchedulesRow.NextExecution >= TimeEnd Then      'past the repeat window, move on to the next day
                                    .BaseDate = .BaseDate.AddDays(1)
                                    .BaseTime = .SchedulesRow.RunTime
                                    GoTo nextsched
                                End If
                                Exit Do
                            End If
                        End If
                    End If
                    ' For a schedule with a calendar interval, a time already past is retried from
                    ' the next day. Otherwise the first result stands.
                    If .SchedulesRow.SchedInterval <> 0 Then
                        If .SchedulesRow.NextExecution < Now() Then
                            .BaseDate = .BaseDate.AddDays(1)
                            .BaseTime = .SchedulesRow.RunTime
                            GoTo nextsched
                        End If
                        Exit Do
                    End If
                    ' With neither repeat nor interval active, the computed time is kept even if
                    ' it is in the past.
                    Exit Do
nextsched:
                Loop
                .SchedulesRow.NextSchedExec = .SchedulesRow.NextExecution
                VerifyRowChanged(cSPI, cSyncDBAccess.Tables.Schedules, .SchedulesRow)
            End With
            cSPI.SPI_RoutinePop(Stack)
        End Sub

        '-----------------------------------------------------------------------
        Public Function GetNextExecutionDate(ByRef Schedule As TSchedList) As Date
            '-----------------------------------------------------------------------
            Dim Stack As Integer
            Dim CurrDate As Date

            ' Returns the first date on or after BaseDate's date that passes every enabled filter,
            ' with the time of day dropped. Only the four flags decide which arrays are consulted.
            Stack = cSPI.SPI_RoutinePush("MSPISyncScheduling.GetNextExecutionDate", -2)
            '  Base the next schedule execution date on the schedule's base date
            With Schedule
                '  Advance day by day until a date matches the allowed
                '   weekdays, days, weeks and months
                CurrDate = .BaseDate.Date
                ' Flags that allow no date before DBDateSafeMax end the search there, so that
                ' date stands for no run.
                Do
                    '   By weekday
                    If .SchedByWeekday Then
                        ' Weekday() gives 1 for Sunday through 7 for Saturday by default, matching
                        ' slots 1 to 7.
                        If .Weekdays(Weekday(CurrDate)) = 0 Then GoTo NextDate
                    End If
                    '   By day
                    If .SchedByDay Then
                        ' Days(32) also admits the month's last day when that day's own slot is 0.
                        ' Day 30 of a 30-day month passes because the next day falls in another
                        ' month.
                        If .Days(CurrDate.Day) = 0 Then
                            If .Days(32) = 0 Then GoTo NextDate
                            If Month(CurrDate.AddDays(1)) = Month(CurrDate) Then GoTo NextDate
                        End If
                    End If
                    '   By week
                    If .SchedByWeek Then
                        Dim week As Integer
                        ' Days 1-7 are week 1, 8-14 week 2, and 29-31 week 5. Day 17 gives (16 \
                        ' 7) + 1 = 3.
                        week = ((CurrDate.Day - 1) \ 7) + 1
                        ' Weeks(5) also admits any day in the month's final seven days. Day 25 of
                        ' a 30-day month is week 4, but seven days later is the next month, so it
                        ' passes when Weeks(5) is set.
                        If .Weeks(week) = 0 Then
                            If .Weeks(5) = 0 Then GoTo NextDate
                            If Month(CurrDate.AddDays(7)) = Month(CurrDate) Then GoTo NextDate
                        End If
                    End If
                    '   By month
                    If .SchedByMonth Then
                        If .Months(Month(CurrDate)) = 0 Then GoTo NextDate
                    End If
                    ' Reached only when every enabled filter accepts CurrDate.
                    Exit Do
                    '  Process the next day
NextDate:           CurrDate = CurrDate.AddDays(1)
                Loop While CurrDate < DBDateSafeMax
                GetNextExecutionDate = CurrDate
            End With
            cSPI.SPI_RoutinePop(Stack)
        End Function

        '-----------------------------------------------------------------------
        Public Sub LoadTSchedList(ByRef ScheduleItem As DBTables.SchedulesRow, ByRef Schedule As TSchedList)
            '-----------------------------------------------------------------------
            Dim I As Integer
            Dim Ex As Exception
            Dim NextEx As Date

            ' Fills Schedule from a Schedules row for GetNextExecutionDateAndTime. Each of the
            ' four strings holds one 0/1 digit per slot, starting at slot 1.
            Try
                ' Initialize must run first because the arrays are written by index below.
                Schedule.Initialize()
                Schedule.SchedulesRow = ScheduleItem
                With ScheduleItem
                    '  Import the Schedule's fields into the structure
                    NextEx = .NextExecution
                    ' A NextExecution on or before the placeholder date starts the search from
                    ' today, with BaseTime 0.
                    If .NextExecution.Date <= #1/1/1900# Then NextEx = Today()
                    Schedule.BaseDate = NextEx.Date
                    Schedule.BaseTime = NextEx.TimeOfDay.TotalSeconds
                    Dim Days As String
                    Dim Weekdays As String
                    Dim Weeks As String
                    Dim Months As String

                    '  Initialize the WeekDay field
                    Weekdays = .Weekdays
                    ' With SchedInterval 0, or no 1 in the string, every weekday is allowed. The
                    ' flag is raised only if a 0 remains, so 1111111 turns weekday filtering off.
                    ' 0111110 keeps only Monday to Friday.
                    If .SchedInterval = 0 OrElse InStr(Weekdays, "1") = 0 Then Weekdays = "1111111"
                    Schedule.SchedByWeekday = Not (InStr(Weekdays, "0") = 0)
                    For I = 1 To 7
                        Schedule.Weekdays(I) = CByte(Mid(Weekdays, I, 1))
                    Next

                    ''  Initialize the Week Field
                    Weeks = .Weeks
                    ' The fifth digit feeds Weeks(5), which GetNextExecutionDate also reads as the
                    ' month's last seven days.
                    If .SchedInterval = 0 OrElse InStr(Weeks, "1") = 0 Then Weeks = "11111"
                    Schedule.SchedByWeek = Not (InStr(Weeks, "0") = 0)
                    For I = 1 To 5
                        Schedule.Weeks(I) = CByte(Mid(Weeks, I, 1))
                    Next

                    ''  Initialize the Day Field
                    Days = .Days
                    ' The 32nd digit feeds Days(32), which GetNextExecutionDate reads as the
                    ' month's last day.
                    If .SchedInterval = 0 OrElse InStr(Days, "1") = 0 Then Days = New String("1"c, 32)
                    Schedule.SchedByDay = Not (InStr(Days, "0") = 0)
                    For I = 1 To 32
                        Schedule.Days(I) = CByte(Mid(Days, I, 1))
                    Next


                    ''  Initialize the Month Field
                    Months = .Months
                    If .SchedInterval = 0 Or InStr(Months, "1") = 0 Then Months = New String("1"c, 12)
                    Schedule.SchedByMonth = Not (InStr(Months, "0") = 0)
                    For I = 1 To 12
                        Schedule.Months(I) = CByte(Mid(Months, I, 1))
                    Next
                End With

            Catch Ex
                ' A string shorter than its slot count makes CByte raise on an empty Mid result.
                ' The error is reported here and not rethrown, so Schedule stays partly filled.
                AssertDebugNotify(Ex, "", MsgBoxStyle.OkOnly)
            End Try
        End Sub

    End Module
End Namespace

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SyviRel
Imports RalriVia
Imports PelneVex
Imports MELRADEXFileIOShared.SharedFileMethods
Imports SyncCommonLib.ADONetUtilities


Public Class PurgeLogs

    Private Shared ModuleName As String = "PurgeLogs"

    Public Shared Function StartPurgeTask(cSyncDBAccess As SyncDBLib.SyncDBAccess) As Task

        ' The whole purge runs on a thread-pool task. Exceptions thrown in its Try are reported
        ' there rather than faulting the task.
        Return Task.Factory.StartNew(Sub()
                                         PurgeObsoleteLogs(cSyncDBAccess)
                                     End Sub)

    End Function

    Private Shared Sub PurgeObsoleteLogs(cSyncDBAccess As SyncDBLib.SyncDBAccess)
        Dim RoutineId As Integer
        Dim RecordsDeleted As Integer
        Dim i As Integer
        Dim j As Integer
        Dim NowTime As DateTime
        Dim myDataTable As DataTable
        Dim myRow As DataRow
        Dim ExecId As Integer
        Dim AdoNetDB As MELRADEXAdoNet = Nothing

        Try
            ' The value returned here is restored by RoutinePop in the Finally block, which runs
            ' on every exit.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PurgeObsoleteLogs", -2)

            AdoNetDB = New MELRADEXAdoNet(cMELRADEX)
            AdoNetDB.DBConnString = cSyncDBAccess.cADONet.DBConnString

            ' The purge uses its own connection, built from the sync database's connection string.
            AdoNetDB.OpenDatabase("", False, True)

            ' Only purge logs occasionally
            Dim nextLogCleanup As DateTime
            nextLogCleanup = cSyncDBAccess.ControlValueGet("NextLogCleanup", #1/1/1900#)

            Dim startCleanup As DateTime
            ' startCleanup is the quit time, not a start time: one hour from now, or four hours
            ' for AutoLogDBCleanup.
            startCleanup = DateTime.UtcNow.AddHours(1)
            ' AutoLogDBCleanup driver takes precidence over "NextLogCleanup".
            If cMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.AutoLogDBCleanup Then
                ' Only AutoLogDBCleanup honours NextLogCleanup. Other programs purge on every call
                ' with the one-hour limit and never update it. The #1/1/1900# default means an
                ' unset value is already due.
                If nextLogCleanup > DateTime.UtcNow Then Exit Sub
                startCleanup = DateTime.UtcNow.AddHours(4)
                Dim timeout As DateTime = DateTime.UtcNow.AddHours(5)
                ' Claims the run before any work. NextLogCleanup moves five hours ahead, one hour
                ' past the four-hour quit time, so a run stopped at its limit has ended before the
                ' next may begin. If the write does not succeed, nothing is purged. nextLogCleanup
                ' then takes the value just written, which the final ControlValueSet passes back.
                If Not cSyncDBAccess.ControlValueSet("NextLogCleanup", timeout, nextLogCleanup, "") Then Exit Sub
                ' Make sure we don't run again.
                nextLogCleanup = timeout
            End If

            'how many days to keep around
            Dim PurgeLogInterval As Integer
            'Get the Purge Interval, i.e. retention Period.
            PurgeLogInterval = cSyncDBAccess.ControlValueGet("PurgeLogInterval", 14)

            'Purge grab date, Anything before Now - PurgeLogInterval gets Purged.
            NowTime = DateTime.UtcNow.AddDays(-PurgeLogInterval)
            'If purge interval is Zero, Don't purge at all.
            If PurgeLogInterval <= 0 Then Exit Sub

            'Table of the Execs that are out of retention
            myDataTable = New DataTable
            ' NowTime is the cutoff: with the default 14 days, rows with EventTime more than 14
            ' days before UTC now are expired. A zero or negative interval exits before this, but
            ' for AutoLogDBCleanup the five-hour claim has already been written. Jet binds ?
            ' placeholders by position, so values must follow placeholder order.
            If AdoNetDB.IsJet Then
                AdoNetDB.FillDataTable("Select Distinct ExecId from JobLog WHERE JobLog.EventTime < ? ", False, Nothing, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, False, myDataTable, 0, Nothing, Nothing, False)
            Else
                AdoNetDB.FillDataTable("Select Distinct ExecId from JobLog WHERE JobLog.EventTime < @PurgeDate ", False, Nothing, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, False, myDataTable, 0, Nothing, Nothing, False)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"Selected {myDataTable.Rows.Count:n0} jobs to purge", True, True)
            End If

            ' Create a list of 20 execIds when purging joblog entries in order to force SQL Server to do a scan of the JobLog table
            ' It will however use an index on the ExecId to return the associated rows.  When this is done the per second logs we want
            ' to preserve are NOT included and don't force a lock on the table.  With the over lapping, it scanns the table 5% and
            ' locks and unlocks it in batches in between.  With this methodology it seems to work quite well
            '
            ' Starting with 2.51, a restriction is added so it won't delete per second logs with severity 20 and category 1.  These
            ' are job progress messages so too need to be preserved
            i = 0
            ' Groups up to 20 ExecIds per pass. i advances inside the For, so the last group may
            ' be shorter. With no expired execs the loop never runs, so execList is never empty at
            ' the Substring.
            While i < myDataTable.Rows.Count
                Dim execList As String = ""
                For k As Integer = 1 To 20
                    ExecId = CInt(myDataTable(i)("ExecId"))
                    execList += ExecId.ToString + ","
                    i += 1
                    ' j counts execs handled so far and is used only in the progress message.
                    j += 1
                    If i >= myDataTable.Rows.Count Then
                        Exit For
                    End If
                Next
                ' Drops the trailing comma: "5,9,12," becomes "5,9,12". Every id passed through
                ' CInt, so the list holds only integer text.
                execList = execList.Substring(0, execList.Length - 1)

                Dim deletedThisLoop As Integer = 0
                Do
                    If AdoNetDB.IsSqlServer Then
                        ' At most 1000 rows go per statement. The TOP 1000 subquery picks them and
                        ' the join on EventTime, EventNum and ExecId deletes exactly those.
                        ' Severity 20, category 1 rows are left for the final delete below.
                        deletedThisLoop = AdoNetDB.ExecuteCmd("Delete Joblog from JobLog " _
                                                              & "inner join (select top 1000 EventTime, EventNum, ExecId from JobLog " _
                                                              & $"WHERE ExecId in ({execList}) " _
                                                              & "and JobLog.EventTime < @PurgeDate and Not (JobLog.EventSeverity = 20 And JobLog.EventCategory = 1) ) as Obs " _
                                                              & "on Obs.EventTime = JobLog.EventTime " _
                                                              & "And obs.EventNum = JobLog.EventNum " _
                                                              & "And obs.ExecId = JobLog.ExecId ",
                                                              False, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, Nothing, False)
                    Else
                        Dim myDT As New DataTable()
                        AdoNetDB.FillDataTable("Select top 1000 EventTime, EventNum, ExecId FROM JobLog " _
                                               & $"WHERE ExecId in ({execList}) " _
                                               & "and JobLog.EventTime < ?" _
                                               & "and Not (JobLog.EventSeverity = 20 And JobLog.EventCategory = 1) " _
                                               & " order by EventNum, EventTime", False, Nothing, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, False, myDT, 0, Nothing, Nothing, False)
                        ' This counts rows selected; the delete's own result is not used, so the
                        ' log and the loop test rely on the selection size.
                        deletedThisLoop = myDT.Rows.Count
                        If deletedThisLoop > 0 Then
                            Dim lowEventNum As Integer = CInt(myDT(0)("EventNum"))
                            Dim highEventNum As Integer = lowEventNum
                            If deletedThisLoop > 1 Then
                                highEventNum = CInt(myDT(myDT.Rows.Count - 1)("EventNum"))
                            End If
                            ' The select is ordered by EventNum, so its first and last rows give
                            ' the range. For example, rows numbered 5001 to 6200 delete EventNum
                            ' 5001 to 6200, with the exec list, cutoff and severity filters
                            ' repeated.
                            AdoNetDB.ExecuteCmd("Delete * from JobLog WHERE EventNum >= ? And EventNum <= ? " _
                                                & $"And ExecId in ({execList}) " _
                                                & "And EventTime < ? and " _
                                                & " Not (EventSeverity = 20 And EventCategory = 1) ",
                                                False, CommandType.Text, 600, {lowEventNum, highEventNum, NowTime}, {"@LowEventNum", "@HighEventNum", "@PurgeDate"}, Nothing, False)
                        End If
                    End If

                    ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        ' Every early exit skips the later phases, the shrink and the
                        ' rescheduling. For AutoLogDBCleanup the next run then falls at the
                        ' five-hour mark set when the run was claimed. The Finally block still
                        ' disposes the connection and pops the routine.
                        Exit Sub
                    End If

                    ' If we're past our quit time, don't do anymore deletes
                    If DateTime.UtcNow >= startCleanup Then
                        Exit Sub
                    End If

                    RecordsDeleted += deletedThisLoop

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Deleted {deletedThisLoop:n0} JobLog Rows, Jobs Processed={j:n0} of {myDataTable.Rows.Count:n0}, TotalRecsDeleted={RecordsDeleted:n0}", True, True)
                    End If
                    ' Now sleep for 1 or 3 seconds before we continue
                    If deletedThisLoop >= 1000 Then
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    ElseIf deletedThisLoop >= 500 _
                            Then
                        cMELRADEX.MELRADEX_Sleep(500, False)
                    End If
                Loop While deletedThisLoop >= 1000
            End While

            ' Delete all jobs that are completed past the retention period
            For Each myRow In myDataTable.Rows
                ExecId = CInt(myRow("ExecId"))

                Dim myDataTable1 As New Data.DataTable
                If AdoNetDB.IsSqlServer Then
                    AdoNetDB.FillDataTable("Select count(*) as Num from JobLog Where ExecId=@ExecId ", False, Nothing, CommandType.Text, 600, {ExecId}, {"@ExecId"}, False, myDataTable1, 0, Nothing, Nothing, False)
                Else
                    AdoNetDB.FillDataTable("Select count(*) as Num from JobLog Where ExecId=? ", False, Nothing, CommandType.Text, 600, {ExecId}, {"@ExecId"}, False, myDataTable1, 0, Nothing, Nothing, False)
                End If

                ' Rows.Count acts as a Boolean here, where nonzero is True. Only an exec with
                ' exactly one JobLog row left has it deleted, and only if that row is older than
                ' the cutoff. Execs with none or several rows stay.
                If myDataTable1.Rows.Count AndAlso CInt(myDataTable1(0)("Num")) = 1 Then
                    If AdoNetDB.IsSqlServer Then
                        AdoNetDB.ExecuteCmd("Delete Joblog from JobLog WHERE ExecId = @ExecId and JobLog.EventTime < @PurgeDate", False, CommandType.Text, 600, {ExecId, NowTime}, {"@ExecId", "@PurgeDate"}, Nothing, False)
                    Else
                        AdoNetDB.ExecuteCmd("Delete * from JobLog WHERE ExecId = ? and JobLog.EventTime < ?", False, CommandType.Text, 600, {ExecId, NowTime}, {"@ExecId", "@PurgeDate"}, Nothing, False)
                    End If
                End If
            Next

            ' Now delete rows with execid of zero with the logic above
            '
            ' Delete any logs that are associated with Jobs with the Exec ID of Zero and that are out of retention.

            ' reset the counter
            Dim DeleteRows As Integer = 0
            Do
                DeleteRows = 0
                If AdoNetDB.IsSqlServer Then
                    ' Unlike the per-exec batches, no severity/category filter applies here, so
                    ' progress messages with ExecId 0 are deleted too.
                    DeleteRows = AdoNetDB.ExecuteCmd("Delete Joblog from JobLog " _
                                                     & "inner join (select top 1000 EventTime, EventNum, ExecId from JobLog " _
                                                     & "WHERE JobLog.EventTime < @PurgeDate And ExecId=0 ) as Obs on Obs.EventTime " _
                                                     & "= JobLog.EventTime And obs.EventNum = JobLog.EventNum And obs.ExecId = JobLog.ExecId ",
                                                     False, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, Nothing, False)
                Else
                    Dim myDT As New DataTable()
                    AdoNetDB.FillDataTable("Select top 1000 EventTime, EventNum, ExecId FROM JobLog " _
                                           & "WHERE ExecId=0 And EventTime < ? " _
                                           & "order by EventNum, EventTime ", False, Nothing, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, False, myDT, 0, Nothing, Nothing, False)
                    DeleteRows = myDT.Rows.Count
                    If DeleteRows > 0 Then
                        Dim lowEventNum As Integer = CInt(myDT(0)("EventNum"))
                        Dim highEventNum As Integer = lowEventNum
                        If DeleteRows > 1 Then
                            highEventNum = CInt(myDT(myDT.Rows.Count - 1)("EventNum"))
                        End If
                        AdoNetDB.ExecuteCmd("Delete * from JobLog WHERE EventNum >= ? And EventNum <= ? And ExecId=0 " _
                                            & " And EventTime < ?", False, CommandType.Text, 600, {lowEventNum, highEventNum, NowTime}, {"@LowEventNum", "@HighEventNum", "@PurgeDate"}, Nothing, False)
                    End If
                End If

                ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                If cMELRADEX.MELRADEX_TerminateProgram Then
                    Exit Sub
                End If

                ' If we're past our quit time, don't do anymore deletes
                If DateTime.UtcNow >= startCleanup Then
                    Exit Sub
                End If

                RecordsDeleted += DeleteRows
                ' Now sleep for 1 or 3 seconds before we continue
                If DeleteRows >= 1000 Then
                    cMELRADEX.MELRADEX_Sleep(3000, False)
                ElseIf DeleteRows >= 500 _
                        Then
                    cMELRADEX.MELRADEX_Sleep(500, False)
                End If
            Loop While DeleteRows >= 1000

            ' The whole purpose of this code is so this delete statement below is fast!  It forces Sql Server to scan the whole table,
            ' in small chunks, and delete non per second logs in the retention old (or that have no execid).

            If AdoNetDB.IsJet Then
                ' MS Access version
                RecordsDeleted = RecordsDeleted + AdoNetDB.ExecuteCmd("DELETE JobLog.* FROM JobLog " _
                                                                      & "LEFT JOIN Schedules ON JobLog.ScheduleId = Schedules.ScheduleId " _
                                                                      & "WHERE JobLog.EventTime < ? " _
                                                                      & "And JobLog.EventSeverity = 20 And JobLog.EventCategory = 1 " _
                                                                      & "And (Schedules.Status Is Null " _
                                                                      & "Or Not (Schedules.Status In('B','M') AND JobLog.ExecId = Schedules.ExecId)) ",
                                                                      False, CommandType.Text, 600, {NowTime}, {"@paramDate"}, Nothing, False)

            Else
                ' As in the Jet statement above, this deletes the severity 20, category 1 progress
                ' rows that the batches skipped. The exception is a row whose schedule has status
                ' B or M and whose ExecId is that schedule's current ExecId. Rows with no matching
                ' schedule get a null Status from the LEFT JOIN and are deleted. This is one
                ' unbatched statement with no quit-time check.
                RecordsDeleted = RecordsDeleted + AdoNetDB.ExecuteCmd("DELETE JobLog FROM JobLog " _
                                                                      & "LEFT JOIN Schedules ON JobLog.ScheduleId = Schedules.ScheduleId " _
                                                                      & "WHERE JobLog.EventTime < @paramDate " _
                                                                      & "And JobLog.EventSeverity = 20 And JobLog.EventCategory = 1 " _
                                                                      & "And (Schedules.Status Is Null " _
                                                                      & "Or Not (Schedules.Status In('B','M') AND JobLog.ExecId = Schedules.ExecId)) ",
                                                                      False, CommandType.Text, 600, {NowTime}, {"@paramDate"}, Nothing, False)
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"{RecordsDeleted:n0} Total JobLog Rows deleted", True, True)
            End If

            ' Now purge obsolete job statistics
            RecordsDeleted = 0
            ' Statistics are kept twice as long as logs: a 14-day interval keeps 28 days.
            NowTime = DateTime.UtcNow.AddDays(-(PurgeLogInterval * 2))
            If AdoNetDB.IsSqlServer Then
                Do
                    Dim deletedThisLoop As Integer = 0
                    ' Batches are matched on EventNum and ExecId, and the cutoff uses
                    ' CompletionTime rather than EventTime.
                    deletedThisLoop = AdoNetDB.ExecuteCmd("Delete JobStatistics from JobStatistics " _
                                                          & "inner join (select top 1000 EventNum, ExecId from JobStatistics as JS " _
                                                          & "WHERE JS.CompletionTime < @PurgeDate ) as Obs on obs.EventNum " _
                                                          & "= JobStatistics.EventNum And obs.ExecId = JobStatistics.ExecId ",
                                                          False, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, Nothing, False)

                    RecordsDeleted += deletedThisLoop

                    ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If

                    ' If we're past our quit time, don't do anymore deletes
                    If DateTime.UtcNow >= startCleanup Then
                        Exit Sub
                    End If

                    ' Stops on a short batch before sleeping, so only full batches reach the
                    ' pause.
                    If deletedThisLoop < 1000 Then
                        Exit Do
                    End If

                    ' Now sleep for 1 or 3 seconds before we continue
                    If deletedThisLoop >= 1000 Then
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    ElseIf deletedThisLoop >= 500 _
                            Then
                        cMELRADEX.MELRADEX_Sleep(500, False)
                    End If
                Loop
            Else
                Dim deletedThisLoop As Integer = 0
                myDataTable = New DataTable
                AdoNetDB.FillDataTable("Select Distinct ExecId from JobStatistics WHERE CompletionTime < ? ", False, Nothing, CommandType.Text, 600, {NowTime}, {"@PurgeDate"}, False, myDataTable, 0, Nothing, Nothing, False)
                For Each myRow In myDataTable.Rows
                    ExecId = CInt(myRow("ExecId"))
                    Do
                        Dim myDT As New DataTable()
                        AdoNetDB.FillDataTable("Select top 1000 EventNum FROM JobStatistics " _
                                               & "WHERE CompletionTime < ? And ExecId=?" _
                                               & "order by EventNum", False, Nothing, CommandType.Text, 600, {NowTime, ExecId}, {"@PurgeDate", "@ExecId"}, False, myDT, 0, Nothing, Nothing, False)
                        deletedThisLoop = myDT.Rows.Count
                        If deletedThisLoop > 0 Then
                            Dim lowEventNum As Integer = CInt(myDT(0)("EventNum"))
                            Dim highEventNum As Integer = lowEventNum
                            If deletedThisLoop > 1 Then
                                highEventNum = CInt(myDT(myDT.Rows.Count - 1)("EventNum"))
                            End If
                            AdoNetDB.ExecuteCmd("Delete * from JobStatistics WHERE EventNum >= ? And EventNum <= ? And ExecId=? ",
                                                False, CommandType.Text, 600, {lowEventNum, highEventNum, ExecId}, {"@LowEventNum", "@HighEventNum", "@ExecId"}, Nothing, False)
                        End If

                        RecordsDeleted += deletedThisLoop

                        ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                        If cMELRADEX.MELRADEX_TerminateProgram Then
                            Exit Sub
                        End If

                        ' If we're past our quit time, don't do anymore deletes
                        If DateTime.UtcNow >= startCleanup Then
                            Exit Sub
                        End If

                        ' This loop ends only on an empty batch, so each exec costs one last
                        ' select that finds nothing. The SQL Server loop stops on a short batch
                        ' instead.
                        If deletedThisLoop = 0 Then
                            Exit Do
                        End If

                        ' Now sleep for 1 or 3 seconds before we continue
                        If deletedThisLoop >= 1000 Then
                            cMELRADEX.MELRADEX_Sleep(3000, False)
                        ElseIf deletedThisLoop >= 500 _
                                Then
                            cMELRADEX.MELRADEX_Sleep(500, False)
                        End If
                    Loop
                Next
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"{RecordsDeleted:n0} Total Statistics Rows deleted", True, True)
            End If

            ' Now purge obsolete Alerts
            RecordsDeleted = 0
            NowTime = DateTime.UtcNow.AddDays(-PurgeLogInterval)
            ' Get the duration to keep resolved alerts
            Dim ResolvedAlertRetention As Integer = cSyncDBAccess.ControlValueGet("ResolvedAlertRetention", 3)
            ' Resolved alerts go after ResolvedAlertRetention days (default 3) and unresolved ones
            ' after PurgeLogInterval. An alert matching either test is deleted.
            Dim ResolvedExpire As DateTime = DateTime.UtcNow.AddDays(-ResolvedAlertRetention)

            If AdoNetDB.IsSqlServer Then
                Do
                    Dim deletedThisLoop As Integer = 0

                    ' Delete alerts that are out of retention, or "Resolved" and have now expired
                    deletedThisLoop = AdoNetDB.ExecuteCmd("Delete Alerts from Alerts " _
                                                          & "inner join (select top 1000 AlertId from Alerts as a " _
                                                          & "WHERE a.EventTime < @PurgeDate Or (a.IsResolved=1 And a.EventTime < @ResolvedExpireDate) ) as Obs on obs.AlertId = Alerts.AlertId ",
                                                          False, CommandType.Text, 600, {NowTime, ResolvedExpire}, {"@PurgeDate", "@ResolvedExpireDate"}, Nothing, False)

                    RecordsDeleted += deletedThisLoop

                    ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If

                    ' If we're past our quit time, don't do anymore deletes
                    If DateTime.UtcNow >= startCleanup Then
                        Exit Sub
                    End If

                    If deletedThisLoop < 1000 Then
                        Exit Do
                    End If

                    ' Now sleep for 1 or 3 seconds before we continue
                    If deletedThisLoop >= 1000 Then
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    ElseIf deletedThisLoop >= 500 _
                            Then
                        cMELRADEX.MELRADEX_Sleep(500, False)
                    End If
                Loop
            Else
                Do
                    Dim deletedThisLoop As Integer = 0

                    ' Delete alerts that are out of retention, or "Resolved" and have now expired
                    deletedThisLoop = AdoNetDB.ExecuteCmd("Delete * from Alerts where Alerts.AlertId in (select top 1000 AlertId from Alerts as a " _
                                                          & "WHERE a.EventTime < ? Or (a.IsResolved=1 And a.EventTime < ?)) ",
                                                          False, CommandType.Text, 600, {NowTime, ResolvedExpire}, {"@PurgeDate", "@ResolvedExpireDate"}, Nothing, False)

                    RecordsDeleted += deletedThisLoop

                    ' If program is shutting down, kick out.  No harm in letting sql server purge/shrink run even after main program shutsdown.
                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If

                    ' If we're past our quit time, don't do anymore deletes
                    If DateTime.UtcNow >= startCleanup Then
                        Exit Sub
                    End If

                    If deletedThisLoop < 1000 Then
                        Exit Do
                    End If

                    ' Now sleep for 1 or 3 seconds before we continue
                    If deletedThisLoop >= 1000 Then
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    ElseIf deletedThisLoop >= 500 _
                            Then
                        cMELRADEX.MELRADEX_Sleep(500, False)
                    End If
                Loop
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"{RecordsDeleted:n0} Total Alerts Rows deleted", True, True)
            End If

            ' Shrink database to it's minimum size now that we deleted a bunch of data.
            If AdoNetDB.IsSqlServer Then
                Try
                    ' TRUNCATEONLY only releases free space at the end of the files, without
                    ' moving pages. Quotes in the name are doubled because it sits inside an N''
                    ' literal. The inner Try keeps a shrink failure from skipping the rescheduling
                    ' below.
                    AdoNetDB.ExecuteCmd($"DBCC SHRINKDATABASE(N'{AdoNetDB.SQLDBName.Replace("'", "''")}', TRUNCATEONLY)", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex, "", "")
                End Try
            End If

            ' Now schedule the next time we'll purge.  Always push it off by at least one day or more.
            If cMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.AutoLogDBCleanup Then
                ' The next run is tomorrow's local midnight expressed in UTC. Passing
                ' nextLogCleanup matches the value written when the run was claimed.
                cSyncDBAccess.ControlValueSet("NextLogCleanup", Today.ToUniversalTime.AddDays(1), nextLogCleanup, "")
            End If

        Catch excp As Exception
            ' Any failure ends the purge here and skips the rescheduling, leaving the five-hour
            ' claim in place for AutoLogDBCleanup.
            MELRADEX_AssertNotify(excp, "", "")
        Finally
            If AdoNetDB IsNot Nothing Then
                AdoNetDB.Dispose()
                AdoNetDB = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.FlushBufferedLines()
        End Try
    End Sub

End Class

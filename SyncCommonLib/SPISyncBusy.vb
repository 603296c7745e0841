Option Strict Off
Option Explicit On
Imports SPISecIO.SPIFileIO4
Imports DorleTra.SPICommon
Imports DorleTra

''' <summary>
''' Marks jobs and schedules busy or available. It pairs a lock file named from the base path, "_R"
''' or "_S", and the id with a database row update that is retried on concurrency failures.
''' </summary>
Public Class SPISyncBusy
  Private Const ModuleName As String = "SPISyncBusy"
  Private cSyncCommon As SyncCommon
  Private cSyncDBAccess As SyncDBLib.SyncDBAccess

  ''' <summary>Lock files of the busy marks that a caller took by id; they stay open while the process runs.</summary>
  Private Shared ReadOnly s_HeldLocks As New List(Of IO.FileStream)

  ''' <summary>Whether a held lock is the lock file at LockFilePath: a FileStream names its file by the
  ''' full path (under Mono with its separators made slashes), so both are compared in that form.</summary>
  Private Shared Function IsLockOf(Held As IO.FileStream, LockFilePath As String) As Boolean
    Return String.Equals(Held.Name, IO.Path.GetFullPath(LockFilePath), StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(Held.Name, LockFilePath, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>The worker's form: the job by its id in the loaded RelationRoots table; the lock file is held until the process ends.</summary>
  Public Function JobMakeBusy(ByVal ScheduleId As Integer, ByVal RelationId As Integer, ByVal ServerId As Integer, ByVal JobId As Guid) As Boolean
    Dim FileStream As IO.FileStream = Nothing
    JobMakeBusy = JobMakeBusy(cSyncDBAccess.Tables.RelationRoots.FindByRelationId(RelationId), ScheduleId, ServerId, JobId, FileStream)
    If FileStream IsNot Nothing Then SyncLock s_HeldLocks : s_HeldLocks.Add(FileStream) : End SyncLock
  End Function

  ''' <summary>The worker's form: the schedule by its id in the loaded Schedules table; the lock file is held until the process ends.</summary>
  Public Function ScheduleMakeBusy(ByVal ScheduleId As Integer, ByVal ServerId As Integer, ByVal JobId As Guid) As Boolean
    Dim FileStream As IO.FileStream = Nothing
    ScheduleMakeBusy = ScheduleMakeBusy(cSyncDBAccess.Tables.Schedules.FindByScheduleId(ScheduleId), ServerId, JobId, FileStream)
    If FileStream IsNot Nothing Then SyncLock s_HeldLocks : s_HeldLocks.Add(FileStream) : End SyncLock
  End Function

  ''' <summary>The worker's form: the schedule by its id in the loaded Schedules table; the lock file held for it since ScheduleMakeBusy is closed first.</summary>
  Public Function ScheduleResetBusy(ByVal ScheduleId As Integer, ByVal SkipFileCheck As Boolean) As Boolean
    Dim LockFilePath As String = cSyncCommon.LockPathBasePath(False) & "_S" & ScheduleId.ToString & ".tmp"
    SyncLock s_HeldLocks
      For Each Held As IO.FileStream In s_HeldLocks.Where(Function(f) IsLockOf(f, LockFilePath)).ToList
        Held.Close()
        s_HeldLocks.Remove(Held)
      Next
    End SyncLock
    Return ScheduleResetBusy(cSyncDBAccess.Tables.Schedules.FindByScheduleId(ScheduleId), SkipFileCheck)
  End Function

  ''' <summary>The worker's form, when its job ends (JobItem.Destructor, which resets the job's busy
  ''' columns itself): the lock file held for the job since JobMakeBusy is closed and deleted, so the
  ''' job can be made busy again by this process (a later run or a re-initialised job).</summary>
  Public Sub JobReleaseLock(ByVal RelationId As Integer)
    Dim LockFilePath As String = cSyncCommon.LockPathBasePath(False) & "_R" & RelationId.ToString & ".tmp"
    Dim Released As Boolean = False
    SyncLock s_HeldLocks
      For Each Held As IO.FileStream In s_HeldLocks.Where(Function(f) IsLockOf(f, LockFilePath)).ToList
        Held.Close()
        s_HeldLocks.Remove(Held)
        Released = True
      Next
    End SyncLock
    If Released Then
      Try
        IO.File.Delete(LockFilePath)
      Catch ex As Exception
        ' Another process may hold it by now; it deletes the file itself.
      End Try
    End If
  End Sub

  Public Function JobMakeBusy(ByVal RelationRootsRow As SyncDBLib.DBTables.RelationRootsRow, ByVal ScheduleId As Integer, ByVal ServerId As Integer, ByVal JobId As Guid, ByRef FileStream As IO.FileStream) As Boolean
    Const RoutineName As String = "JobMakeBusy"
    Dim LockFilePath As String
    Dim L_Rel As Integer
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer

    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.JobMakeBusy", -2)

      L_Rel = RelationRootsRow.RelationId

      'Determine the path of the lock file.
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & L_Rel.ToString & ".tmp"
      ' A non-Nothing stream counts as holding the job lock. The caller keeps it and passes it
      ' back to JobMakeAvailable, which closes it.
      FileStream = cSPI.MELRADEX_FileLockSet(LockFilePath)
      If Not FileStream Is Nothing Then
        'We have exclusive access, so just do an update, not a lock.
        RowLooksGood = False
        Do Until RowLooksGood
          Try
            With RelationRootsRow
              .BusyScheduleId = ScheduleId
              .BusyExecId = cSyncCommon.ExecId
              .BusyMachine = DorleTra.MachineName.LocalMachine.ComputerName
              .BusyProcessId = Process.GetCurrentProcess.Id
              .BusyAgentId = ServerId.ToString & "|" & JobId.ToString
              .UserId = System.Environment.UserDomainName & "\" & System.Environment.UserName
              .LastExecuted = DateTime.UtcNow
              cSPI.cSPILog.InsertMsg(String.Format("Job set to Busy status: {0}", .RelationName), True, True)
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
            RowLooksGood = True
          Catch ex As System.Data.DBConcurrencyException
            ' OK, refresh this record and try again.
            With cSyncDBAccess
              ' Constraints are off while the table is refilled and then restored to their saved
              ' value. The row is looked up again by id so the next pass writes to the refreshed
              ' row.
              Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
              .Tables.EnforceConstraints = False
              .DataAdapterFill(.Tables.RelationRoots, False, 0)
              .Tables.EnforceConstraints = EnforceConstraintSave
              ' Loops until DataAdapterUpdate succeeds. Every concurrency failure reapplies all
              ' the values to the freshly loaded row.
              RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(L_Rel)
            End With
          Catch ex As Exception
            Throw ex
          End Try
        Loop
        ' We were able to lock the file.
        JobMakeBusy = True
      Else
        'Check for another busy lock.
        RowLooksGood = False
        Do Until RowLooksGood
          Try
            With RelationRootsRow
              ' If the schedule is already busy, don't overwrite that and don't set it to active.
              If .BusyScheduleId <> 0 Then
                ' Don't update the record because the Schedule is already busy.
                Exit Do
              End If
              .BusyScheduleId = ScheduleId
              .BusyProcessId = Process.GetCurrentProcess.Id
              cSPI.cSPILog.InsertMsg(String.Format("Job set to Busy status: {0}", .RelationName), True, True)
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)

            RowLooksGood = True
          Catch ex As System.Data.DBConcurrencyException
            ' OK, refresh this record and try again.
            With cSyncDBAccess
              Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
              .Tables.EnforceConstraints = False
              .DataAdapterFill(.Tables.RelationRoots, False, 0)
              .Tables.EnforceConstraints = EnforceConstraintSave
              RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(L_Rel)
            End With
          Catch ex As System.Exception
            Throw ex
          End Try
        Loop
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  Public Function JobMakeAvailable(ByVal RelationRootsRow As SyncDBLib.DBTables.RelationRootsRow, ByRef FileStream As IO.FileStream) As Boolean
    Const RoutineName As String = "JobMakeAvailable"
    Dim LockFilePath As String
    Dim L_Rel As Integer
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer


    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.JobMakeAvailable", -2)

      ' Determine what the lock file path is.
      L_Rel = RelationRootsRow.RelationId
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & L_Rel.ToString & ".tmp"
      'Get rid of the other lock that says it's running as scheduled.
      RowLooksGood = False
      Do Until RowLooksGood
        Try
          With RelationRootsRow
            .BusyScheduleId = 0
            .BusyProcessId = 0
            cSPI.cSPILog.InsertMsg(String.Format("Job set to Non-Busy status: {0}", .RelationName), True, True)
          End With
          cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
          RowLooksGood = True
        Catch ex As System.Data.DBConcurrencyException
          ' OK, refresh this record and try again.
          With cSyncDBAccess
            Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
            .Tables.EnforceConstraints = False
            .DataAdapterFill(.Tables.RelationRoots, False, 0)
            .Tables.EnforceConstraints = EnforceConstraintSave
            RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(L_Rel)
          End With
        Catch ex As Exception
          Throw ex
        End Try
      Loop

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' The stream is closed in Finally, so the lock file is released even when the row update
      ' throws. True is set only when a stream was passed in.
      If Not FileStream Is Nothing Then
        Try
          FileStream.Close()
          FileStream.Dispose()
          FileStream = Nothing
        Catch ex1 As Exception
          'Don't worry if this part didn't work.
        End Try
        JobMakeAvailable = True
      End If
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  Public Function JobResetBusy(ByVal RelationRootsRow As SyncDBLib.DBTables.RelationRootsRow, Optional ByRef RefilledTable As Boolean = False) As Boolean
    Const RoutineName As String = "JobResetBusy"
    Dim LockFilePath As String
    Dim L_Rel As Integer
    Dim TimeOutTime As DateTime
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer

    ' The timeout clock starts before the lock file is deleted, so slow deletion counts against
    ' the 10 seconds.
    TimeOutTime = DateTime.UtcNow.AddSeconds(10)

    'Return false if it returns prior to the end of the routine.
    JobResetBusy = False

    ' Checked before SPI_RoutinePush, so this early exit needs no matching pop.
    If RelationRootsRow.BusyProcessId = 0 Then Exit Function
    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.JobResetBusy", -2)

      'First, remove the lock file.
      L_Rel = RelationRootsRow.RelationId
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & L_Rel.ToString & ".tmp"
      Try
        ' A failed delete is swallowed and leaves JobResetBusy False, so the row is then left
        ' alone and only the still-busy message is logged.
        If IO.File.Exists(LockFilePath) Then
          IO.File.Delete(LockFilePath)
        End If
        cSPI.cSPILog.InsertMsg("Lock file was deleted or not present: " & LockFilePath, True, True)
        JobResetBusy = True
      Catch ex As Exception
        'Don't need to do anything here.
      End Try

      If JobResetBusy Then
        RowLooksGood = False
        Do Until RowLooksGood
          Try
            With RelationRootsRow
              .BusyScheduleId = 0
              .BusyProcessId = 0
              cSPI.cSPILog.InsertMsg(String.Format("Job set to Non-Busy status: {0}", .RelationName), True, True)
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
            RowLooksGood = True
          Catch ex As System.Data.DBConcurrencyException
            ' OK, refresh this record and try again.
            With cSyncDBAccess
              Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
              .Tables.EnforceConstraints = False
              ' Only this one row is reloaded, not the whole table. RefilledTable tells the caller
              ' the table contents changed.
              .cADONet.FillDataTable("Select * from RelationRoots Where RelationId=" & L_Rel, False, Nothing, CommandType.Text, 600, Nothing, Nothing, True, .Tables.RelationRoots, 0, Nothing, Nothing, False)
              .Tables.EnforceConstraints = EnforceConstraintSave
              RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(L_Rel)
              RefilledTable = True
              ' A refreshed row whose BusyProcessId is already 0 ends the loop without writing.
              ' Otherwise the reset is written again on the next pass.
              If RelationRootsRow.BusyProcessId = 0 Then
                RowLooksGood = True
              End If
              ' The sleep runs even when the loop is already ending. At 500 ms per pass, the
              ' 10-second limit allows about 20 passes before the abort message.
              If DateTime.Compare(DateTime.UtcNow, TimeOutTime) < 0 Then
                'We need to wait a little longer until our extender moves on to the next task.
                cSPI.MELRADEX_Sleep(500, False)
              Else
                cSPI.cSPILog.InsertMsg("Aborting reset because it took too long. ", True, True)
                RowLooksGood = True
              End If
            End With
          Catch ex As Exception
            Throw ex
          End Try
        Loop
      Else
        ' No other busy flag. See if this is just too soon, or if the flag was forced earlier.
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Job '{0}', RelationId={1:n0} is still busy.", RelationRootsRow.RelationName, RelationRootsRow.RelationId), True, True)
        End If
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  Public Function ScheduleMakeBusy(ByVal SchedulesRow As SyncDBLib.DBTables.SchedulesRow, ByVal ServerId As Integer, ByVal JobId As Guid, ByRef FileStream As IO.FileStream, Optional ByRef AlreadyBusy As Boolean = False) As Boolean
    Const RoutineName As String = "ScheduleMakeBusy"
    Dim LockFilePath As String
    Dim LocalRowExists As Boolean
    Dim L_Sched As Integer
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer

    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.ScheduleMakeBusy", -2)
      ' Only Scheduled and Monitoring schedules use a lock. For other types this returns False
      ' without touching FileStream or AlreadyBusy.
      If Not (SchedulesRow.ScheduleType = ScheduleTypes.Scheduled OrElse SchedulesRow.ScheduleType = ScheduleTypes.Monitoring) Then Exit Function
      L_Sched = SchedulesRow.ScheduleId
      'Determine the path of the lock file.
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & L_Sched.ToString & ".tmp"
      FileStream = cSPI.MELRADEX_FileLockSet(LockFilePath)
      If Not FileStream Is Nothing Then
        'We have exclusive access, so just do an update, not a lock.
        RowLooksGood = False
        Do Until RowLooksGood
          Try
            With SchedulesRow
              'If it was not already running, check for waiting jobs.
              If .Status <> "B" AndAlso .Status <> "M" Then
                ' Both waiting flags are cleared only on a fresh start (status not B or M), so
                ' stale flags from an earlier run cannot decide the status restored later. The
                ' mask uses +, which equals Or only while BusyWaiting and DisabledWaiting are
                ' distinct single bits.
                .Flags = .Flags And Not (JobFlags.BusyWaiting + JobFlags.DisabledWaiting)
              End If
              ' These flags record the status to return to: ScheduleResetBusy maps DisabledWaiting
              ' back to H, BusyWaiting back to D, and neither back to W. For example, a halted
              ' non-monitoring schedule becomes B with DisabledWaiting set and returns to H on
              ' reset, while a halted monitor returns to W.
              If .Status = "H" Then
                If .ScheduleType <> ScheduleTypes.Monitoring Then
                  .Flags = .Flags Or JobFlags.DisabledWaiting
                Else
                  'When a monitor is halted, and it hits it's week, a traditional schedule would get deleted
                  ' A Monitoring enables it instead. Both do not disable the monitor.
                  '20131018 DoNotOverrideManual was turned off when the current schedule was busy.
                  ' You do not want it to reException once it's completed.
                  .Flags = .Flags And Not JobFlags.DisabledWaiting
                End If
              ElseIf .Status = "D" Then
                .Flags = .Flags Or JobFlags.BusyWaiting
              End If
              .Status = "B"
              .LastStarted = DateTime.UtcNow
              .SchedulerUsed = DorleTra.MachineName.LocalMachine.ComputerName
              .ExecId = cSyncCommon.ExecId
              .BusyMachine = DorleTra.MachineName.LocalMachine.ComputerName
              .BusyProcessId = Process.GetCurrentProcess.Id
              .BusyAgentId = ServerId.ToString & "|" & JobId.ToString
              .UserId = System.Environment.UserDomainName & "\" & System.Environment.UserName
              cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", .Status, .ScheduleName), True, True)
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            RowLooksGood = True
          Catch ex As System.Data.DBConcurrencyException
            ' OK, refresh this record and try again.
            With cSyncDBAccess
              Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
              .Tables.EnforceConstraints = False
              .DataAdapterFill(.Tables.Schedules, False, 0)
              .Tables.EnforceConstraints = EnforceConstraintSave
              SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(L_Sched)
            End With
          Catch ex As Exception
            Throw ex
          End Try
        Loop
        ScheduleMakeBusy = True
      Else
        AlreadyBusy = True
        SchedulesRow.Status = "B"
        ' The lock is held elsewhere, so only Status is changed, directly in the database. The
        ' WHERE clause leaves rows already in B or M as they are, and the function returns False
        ' with AlreadyBusy set.
        cSyncCommon.cADONet.ExecuteCmd(String.Format("Update Schedules Set Status='{0}' where ScheduleId={1} and Status<>'{0}' and Status<>'{2}' ", "B", SchedulesRow.ScheduleId, "M"), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  Public Function ScheduleMakeAvailable(ByVal SchedulesRow As SyncDBLib.DBTables.SchedulesRow, ByRef FileStream As IO.FileStream) As Boolean
    Const RoutineName As String = "ScheduleMakeAvailable"
    Dim LockFilePath As String
    Dim L_Sched As Integer
    Dim Severity As DorleTra.MELRADEXCommon.EventSeverity
    Dim Category As DorleTra.MELRADEXCommon.EventCategory
    Dim EntryText As String = ""
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer

    'Only for schedule types 0 or 1
    If Not (SchedulesRow.ScheduleType = ScheduleTypes.Scheduled OrElse SchedulesRow.ScheduleType = ScheduleTypes.Monitoring) Then
      Exit Function
    End If

    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.ScheduleMakeAvailable", -2)

      ' Determine what the lock file path is.
      L_Sched = SchedulesRow.ScheduleId
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & L_Sched.ToString & ".tmp"
      'Get rid of the other lock that says it's running as scheduled.
      RowLooksGood = False
      Do Until RowLooksGood
        Try
          With SchedulesRow
            .Status = "D"
            .BusyProcessId = 0
            ' Reschedule runs before the update, so whatever it changes on the row is saved in the
            ' same DataAdapterUpdate.
            cSyncCommon.Reschedule(Severity, Category, EntryText, SchedulesRow, True, False)
            cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", .Status, .ScheduleName), True, True)
          End With
          cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
          RowLooksGood = True
        Catch ex As System.Data.DBConcurrencyException
          ' OK, refresh this record and try again.
          With cSyncDBAccess
            Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
            .Tables.EnforceConstraints = False
            .DataAdapterInit(.Tables.DesktopFolders, True, False, "")
            .DataAdapterFill(.Tables.DesktopFolders, False, 0)
            .DataAdapterFill(.Tables.Schedules, False, 0)
            .Tables.EnforceConstraints = EnforceConstraintSave
            SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(L_Sched)
          End With
        Catch ex As Exception
          Throw ex
        End Try
      Loop
      'Set the Logfile Status Event.
      If Severity <> EventSeverity.Event_None Then
        If cSPI.MELRADEXProgramId = MELRADEXProgramIds.GE_Agent Then
          cSPI.MELRADEX_ErrClear()
          cSyncCommon.LogEvent(Severity, Category, EntryText, #1/1/1900#, "", False, "", False, 0L, 0, -1, False, True, -1, -1, 0, "", Nothing)
        Else
          cSPI.MELRADEX_LogEvent(EntryText, EventLogEntryType.Information, 0)
        End If
      End If
      ' A Nothing stream throws here, and the error is swallowed, so the function still returns
      ' True.
      Try
        FileStream.Close()
        FileStream.Dispose()
        FileStream = Nothing
      Catch ex1 As Exception
        'Don't worry if this part didn't work.
      End Try
      ScheduleMakeAvailable = True
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  Public Function ScheduleResetBusy(ByVal SchedulesRow As SyncDBLib.DBTables.SchedulesRow, Optional ByVal SkipFileCheck As Boolean = False, Optional ByRef RefilledTable As Boolean = False) As Boolean
    Const RoutineName As String = "ScheduleResetBusy"
    Dim LockFilePath As String = ""
    Dim L_Sched As Integer
    Dim TimeOutTime As DateTime
    Dim RowLooksGood As Boolean
    Dim RoutineDepth As Integer

    TimeOutTime = DateTime.UtcNow.AddSeconds(5)

    'Return false if it returns prior to the end of the routine.
    ScheduleResetBusy = False

    If Not (SchedulesRow.ScheduleType = ScheduleTypes.Scheduled OrElse SchedulesRow.ScheduleType = ScheduleTypes.Monitoring) Then
      Exit Function
    End If

    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.ScheduleResetBusy", -2)

      ' Only a schedule in B or M is reset. Otherwise this returns False, and Finally still pops
      ' the routine depth.
      If Not (SchedulesRow.Status = "B" OrElse SchedulesRow.Status = "M") Then Exit Function
      'First, remove the lock file.
      L_Sched = SchedulesRow.ScheduleId
      LockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & L_Sched.ToString & ".tmp"
      Try
        If IO.File.Exists(LockFilePath) Then
          IO.File.Delete(LockFilePath)
        End If
        cSPI.cSPILog.InsertMsg("Lock file was deleted or not present: " & LockFilePath, True, True)
        ScheduleResetBusy = True
      Catch ex As Exception
        'Don't need to do anything here.
      End Try
      ' With SkipFileCheck the row is reset even when the lock file could not be deleted. Without
      ' it, a failed delete leaves the row untouched and returns False.
      If SkipFileCheck OrElse ScheduleResetBusy Then
        If Not ScheduleResetBusy Then
          cSPI.cSPILog.InsertMsg("The file wasn't locked. Path=" & LockFilePath, True, True)
        End If
        RowLooksGood = False
        Do Until RowLooksGood
          Try
            'Start with a schedule. What do we do to the schedule and what effect does it have on monitors?
            If (SchedulesRow.Flags And JobFlags.DisabledWaiting) <> 0 Then
              SchedulesRow.Flags = SchedulesRow.Flags And Not JobFlags.DisabledWaiting
              SchedulesRow.Status = "H"
              SchedulesRow.BusyProcessId = 0
              cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", SchedulesRow.Status, SchedulesRow.ScheduleName), True, True)
            ElseIf (SchedulesRow.Flags And JobFlags.BusyWaiting) <> 0 Then
              SchedulesRow.Flags = SchedulesRow.Flags And Not JobFlags.BusyWaiting
              SchedulesRow.Status = "D"
              SchedulesRow.BusyProcessId = 0
              cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", SchedulesRow.Status, SchedulesRow.ScheduleName), True, True)
            Else
              SchedulesRow.Status = "W"
              SchedulesRow.BusyProcessId = 0
              cSPI.cSPILog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", SchedulesRow.Status, SchedulesRow.ScheduleName), True, True)
            End If
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            RowLooksGood = True
          Catch ex As System.Data.DBConcurrencyException
            ' OK, refresh this record and try again.
            With cSyncDBAccess
              Dim EnforceConstraintSave As Boolean = .Tables.EnforceConstraints
              .Tables.EnforceConstraints = False
              .cADONet.FillDataTable("Select * from Schedules Where ScheduleId=" & L_Sched, False, Nothing, CommandType.Text, 600, Nothing, Nothing, True, .Tables.Schedules, 0, Nothing, Nothing, False)
              .Tables.EnforceConstraints = EnforceConstraintSave
              SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(L_Sched)
              RefilledTable = True
              ' After a refill, a row no longer in B or M ends the loop without writing. A row
              ' still in B or M is written again on the next pass until the timeout.
              If Not (SchedulesRow.Status = "B" OrElse SchedulesRow.Status = "M") Then
                ' If the other process wasn't busy at all, it might be waiting for an event from
                ' this thread and will never see that it's not busy.
                RowLooksGood = True
              End If
            End With
            ' This check runs even when the loop is already ending, so a finished pass can still
            ' sleep. At 500 ms per pass, the 5-second limit allows about 10 passes.
            If DateTime.Compare(DateTime.UtcNow, TimeOutTime) < 0 Then
              'We need to wait a little longer until our schedule mover moves on to the next task.
              cSPI.MELRADEX_Sleep(500, False)
            Else
              cSPI.cSPILog.InsertMsg("Aborting reset because it took too long. ", True, True)
              RowLooksGood = True
            End If
          Catch ex As Exception
            Throw ex
          End Try
        Loop
      Else
        ' No other busy flag. Check to see if this is just too soon.
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Schedule/Monitor '{0}', ScheduleId={1:n0} is still busy.", SchedulesRow.ScheduleName, SchedulesRow.ScheduleId), True, True)
        End If
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Function
  ''' <summary>
  ''' clsSyncCommon must not be Nothing, because its cSyncDBAccess is read here.
  ''' </summary>
  Public Sub New(ByVal clsSyncCommon As SyncCommon)

    Dim RoutineDepth As Integer

    Try
      RoutineDepth = cSPI.SPI_RoutinePush("SPISyncBusy.New", -2)
      cSyncCommon = clsSyncCommon
      cSyncDBAccess = clsSyncCommon.cSyncDBAccess

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineDepth)
    End Try
  End Sub

End Class

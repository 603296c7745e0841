' Holds the relations a sync run works through, one for a stand-alone relation or one per job
' definition of a schedule or monitor, and drives the run from setup to shutdown. InitializeRelSet
' reads the schedule or relation row, applies logging, tracing and alert settings, loads scripts,
' checks the license and fills the 1-based relation arrays. NextRelationToProcess and Item open
' relations one at a time, and CloseRelation releases them. Completed runs the end script,
' reschedules, writes closing statistics and calls Destructor. Most state is shared through
' SyncFilesRoot members, so InitializeRelSet must succeed before the other members are used.
Option Strict Off
Option Explicit On

Imports System.IO
Imports SPICommonLib
Imports SyncAsyncMsgsLib
Imports SyncCommonLib
Imports SyncDBLib
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace SyncFilesRoot
''' <summary>
''' Both relation arrays are 1-based: slot 0 is allocated by ReDim but never holds an item. A slot
''' may be Nothing when its relation was not loaded yet, failed to initialize or was already closed.
''' Every member that walks the arrays starts at 1 for that reason.
''' </summary>
Friend Class SPIRelationSet
   Implements IDisposable

   Private Const ModuleName As String = "SPIRelationSet"

   Private Const PROCESS_QUERY_INFORMATION As Long = 1024
   Private Const PROCESS_SET_INFORMATION As Long = 512
   Private Const STILL_ACTIVE As Long = 259

   ''' <summary>
   ''' Used only by LogJobStart, which puts the running process id into the job-start event text
   ''' together with logon and computer names.
   ''' </summary>
   Private Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
   Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
   Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Long) As Long
   Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Long, ByVal lpExitCode As Long) As Long

#Region " Enumerated types"

   ''' <summary>
   ''' The values double as indices into m_Scripts, and m_ScriptType holds the highest index loaded.
   ''' Checks such as "m_ScriptType &gt;= StartJobScript" therefore rely on StartJobScript being
   ''' numerically below EndJobScript.
   ''' </summary>
   Enum ScriptTypes
      StartJobScript = 1
      EndJobScript = 2
   End Enum

   ''' <summary>
   ''' Path is the whole command line of a script, program plus arguments, which RunScript splits.
   ''' Wait is multiplied by 1000 to give the Shell timeout in milliseconds and is only applied to
   ''' the start script.
   ''' </summary>
   Private Structure TScripts
      Dim Path As String  'path name for the file to execute.
      Dim Name As String
      Dim Wait As Double
   End Structure
#End Region

   ''' <summary>
   ''' Set from RelationName for a stand-alone relation or from ScheduleName otherwise, and used in
   ''' log lines, in the job-start event and in the closing summary messages.
   ''' </summary>
   Public Name As String '(30) varchar    Relation Name
#Region " Script data properties"
   ''' <summary>
   ''' Sized by LoadScripts to indices 0..2, with only 1 and 2 used. It stays unallocated in
   ''' screen-summary preview and for stand-alone relations, where m_ScriptType is left at 0, so the
   ''' script checks in InitializeRelSet and Completed skip it.
   ''' </summary>
   Private m_Scripts() As TScripts
   ''' <summary>
   ''' 0 means no scripts were loaded. EndJobScript means both the start and end entries are filled.
   ''' </summary>
   Private m_ScriptType As ScriptTypes
#End Region

#Region " Public data properties "
   ''' <summary>
   ''' Read back through SyncFilesRoot.RelSet by ProcessClosingLogEntries: on a canceled run it
   ''' chooses the "aborted" message over the "canceled by" message.
   ''' </summary>
   Public RelationAborted As Boolean
   ''' <summary>
   ''' Zero for stand-alone relations. Otherwise it is copied from the schedule's FilterFileSize on
   ''' every InitializeRelSet call.
   ''' </summary>
   Public DefFilterFileSize As Long 'Default size of files to consider as matches from database
   Public AlertUserId As String '(10) varchar      Individual user or pool of users to alert
#End Region

#Region " Work data properties"
   ''' <summary>
   ''' Index 0 is unused. Items are created either eagerly in InitializeRelSet or lazily through
   ''' Item with InitNewRel set. They are destroyed by CloseRelation, Completed or Destructor, which
   ''' set the slot back to Nothing.
   ''' </summary>
   Private m_RelItems() As SPIRelationItem
   ''' <summary>
   ''' Parallel to m_RelItems and filled even when LoadRelation is False, so Item can create a
   ''' relation later from its id. Slot 0 keeps the default 0.
   ''' </summary>
   Private m_RelationIds() As Integer
   ''' <summary>
   ''' Number of job definitions, or 1 for a stand-alone relation. Completed and Destructor reset it
   ''' to 0, and Dispose uses a nonzero value to decide whether preview cleanup is needed.
   ''' </summary>
   Private m_NumRelItems As Integer
   ''' <summary>
   ''' Set True only at the very end of a successful InitializeRelSet and cleared by Destructor.
   ''' While it is False, Item never creates new relation items.
   ''' </summary>
   Private m_Initialized As Boolean
   ''' <summary>
   ''' Raised only for newly dialled connections in RasConnect and lowered in RasDisconnect.
   ''' Reconnections that report AlreadyConnected do not change it.
   ''' </summary>
   Private m_NumRASConnections As Integer
   Private m_SchedFlags As SyncCommonLib.SyncCommon.SchedulesFlags
   ''' <summary>
   ''' Copied from the schedule's MaxErrorForScript. Its sign chooses the comparison Completed uses
   ''' to decide whether the end script runs.
   ''' </summary>
   Private m_MaxErrorForScript As Integer
   ''' <summary>
   ''' -1 until InitializeRelSet picks a relation, then the slot currently being processed.
   ''' NextRelationToProcess sets it to 0 once every slot has been passed.
   ''' </summary>
   Private m_ActiveRelIdx As Integer = -1
#End Region

#Region " Public work properties "
   ''' <summary>
   ''' Created and initialized in InitializeRelSet for every run mode except plain preview, and
   ''' released by Destructor.
   ''' </summary>
   Public PriorityDefs As SPIPriorityDefinitions
   Public SchedLastStarted As Date
   Public MonitorDefIndex As Integer
   Public FTPPathInJob As Boolean
#End Region

#Region " Public stats properties"
   'Statistics for current run through queue (current task).
   Public NumJrnlProcessed As Integer
   ''' <summary>
   ''' These counters accumulate over the current run and are not reset in this class.
   ''' ProcessClosingLogEntries reads the scan counts and passes the byte totals to WriteStatistics.
   ''' </summary>
   Public NumJrnlSkipped As Integer
   Public NumFullScans As Integer
   Public NumSubfolderScans As Integer
   Public NumFolderScans As Integer
   Public NumQueuedForRetry As Integer
   Public NumQueuedMustProcess As Integer
   ''' <summary>
   ''' The byte totals below feed the job-level JobStatistics row. BytesDeleted also appears in the
   ''' closing "files" summary message.
   ''' </summary>
   Public BytesDeleted As Long
   Public SourceBytes As Long
   Public SourceBytesForDelta As Long
   Public LocalDeltaBytes As Long
   Public DeltaModeBytes As Long
   Public BytesTransmitted As Long
#End Region

   ''' <summary>
   ''' AlertThreshold is shared through cSyncCommon. Setting it to the emergency severity here holds
   ''' until InitializeRelSet copies a schedule's own threshold over it. For stand-alone relations,
   ''' InitializeRelSet sets the emergency severity again.
   ''' </summary>
   Public Sub New()
      'Make sure that AlertUserId is initialized.
      AlertUserId = ""
      'Make sure not to alert unneeded users.
      SyncFilesRoot.cSyncCommon.AlertThreshold = SPICommon.EventSeverity.ssevEmergency
   End Sub

   ''' <summary>
   ''' Returns True only if every step succeeds. It returns False after a fatal logon failure, a
   ''' failed stand-alone relation, a monitor relation with no paths, a license failure outside
   ''' preview, or any exception, which the Catch block logs. JobRequestedTracing is an output, set
   ''' True only when the schedule asks for job tracing. LockStream is handed to the stand-alone
   ''' relation item.
   ''' </summary>
   Friend Function InitializeRelSet(ByVal Id As Integer, ByVal LoadRelation As Boolean, Optional ByRef JobRequestedTracing As Boolean = False, Optional ByVal LockStream As FileStream = Nothing) As Boolean
      ' A Static local in an instance method keeps its value per instance between calls. The
      ' once-only setup below therefore repeats for a new SPIRelationSet but not for a second call
      ' on the same one.
      Static InitOnceDone As Boolean
      Dim AlreadyInitialized As Boolean
      Dim iLocal As Integer
      Dim iRoutine As Integer
      Dim oJobDef As DBTables.JobDefinitionsRow
      Dim JobDefs() As DBTables.JobDefinitionsRow
      Dim monDataRow As DBTables.SchedulesRow = Nothing
      Dim oSchedRow As DBTables.SchedulesRow
      Dim oRelSetRow As DBTables.RelationRootsRow = Nothing
      Dim AdjustedSchedFlags As SPIAgentSetLib.SPIAgentItem.SPIAgentRequestFlags
      Dim RelationsIds As System.Text.StringBuilder
      Dim CompileOk As Boolean
      Dim LicenseProblem As Boolean
      Dim oNextRelId As Integer

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.InitializeRelSet", -2)

         'Pick up Initialized state.
         AlreadyInitialized = m_Initialized
         ' Cleared first so a caller never sees a stale True from an earlier call when this run
         ' takes the stand-alone path or fails early.
         JobRequestedTracing = False

         'If going from Preview to Scan/Copy Mode, reinstantiate everything.
         If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJob OrElse _
            SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobReports Then
            ' Both preview modes are folded into plain preview, so the later check for
            ' ssrmPreviewJob takes the preview branch. Forcing AlreadyInitialized to False makes
            ' the once-only and first-run steps repeat.
            SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJob
            AlreadyInitialized = False
         ElseIf m_NumRelItems > 0 Then
            ' Outside preview, a set with loaded items is torn down first. AlreadyInitialized was
            ' captured before this call, so the reload branch below still runs even though
            ' Destructor clears m_Initialized.
            Destructor()
         End If
         ' Cleared so no caller keeps using a relation item that Destructor has just released. It
         ' is set again when a relation is loaded.
         SyncFilesRoot.Rel = Nothing
         'Certain things only need to be initially done once.
         If Not AlreadyInitialized Then
            ' Reset to a fixed distant date, so there is no daily cutoff unless a daily terminate
            ' time is computed further down.
            SyncFilesRoot.DailyTermTime = New Date(2089, 8, 15)
            If Not InitOnceDone Then

               SyncFilesRoot.Progress.StartInitTask(SyncFilesRoot.SPIMsgManager.SPI_Msg(658), "", 0) 'initializing database tables
               ' For monitors, the schedule's trace flags become agent request flags for the
               ' cloned agent set. AdjustedSchedFlags starts at 0, so only the Or branches change
               ' it, and the And Not branches leave it as it is.
               If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                  monDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
                  If monDataRow Is Nothing Then
                     Throw New ApplicationException(String.Format(SyncFilesRoot.SPIMsgManager.SPI_Msg(574), SyncFilesRoot.cSyncCommon.ScheduleId))
                  End If
                  m_SchedFlags = CType(monDataRow.Flags, SyncCommon.SchedulesFlags)
                  'Set the AgentSet only once, before looking for status for the first time (see below).
                  If (m_SchedFlags And SyncCommon.SchedulesFlags.ssschedTraceAgent) Then
                     AdjustedSchedFlags = AdjustedSchedFlags Or SPIAgentSetLib.SPIAgentItem.SPIAgentRequestFlags.ssagntRequestTrace
                  Else
                     AdjustedSchedFlags = AdjustedSchedFlags And (Not SPIAgentSetLib.SPIAgentItem.SPIAgentRequestFlags.ssagntRequestTrace)
                  End If
                  If (m_SchedFlags And SyncCommon.SchedulesFlags.ssschedTraceDrivers) Then
                     AdjustedSchedFlags = AdjustedSchedFlags Or SPIAgentSetLib.SPIAgentItem.SPIAgentRequestFlags.ssagntRequestTraceDrivers
                  Else
                     AdjustedSchedFlags = AdjustedSchedFlags And (Not SPIAgentSetLib.SPIAgentItem.SPIAgentRequestFlags.ssagntRequestTraceDrivers)
                  End If
               End If

               ' The monitor agent set is cloned once per instance with the adjusted flags.
               ' Without a logged-on local agent the job is canceled and the function returns
               ' False before InitOnceDone is set, so the next call tries this block again.
               SyncFilesRoot.MonitorAgentSet = SyncFilesRoot.AgentSet.Clone(SyncFilesRoot.SPIMsgManager.cSPI, True, True, True, AdjustedSchedFlags)
               'We need to be logged on to the local agent in this relation set object.
               If Not SyncFilesRoot.MonitorAgentSet.LocalAgent.LoggedOntoAgent Then
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevFatal, SPICommon.EventCategory.ssecSystem, SyncFilesRoot.SPIMsgManager.SPI_Msg(577), "", False, "", False, 0, 0, -1, False, False)
                  SyncFilesRoot.Progress.UpdateCountersByEvent(SPICommon.EventSeverity.ssevFatal, SPICommon.EventCategory.ssecSystem, False, MSPISyncProgress.ProgressTypes.eJob)

                  SyncFilesRoot.SyncWatch.CancelJob(SyncCommon.SyncStsTypes.ssstsCancel)
                  Exit Function
               End If

               ' The Queue table adapter is set up once. Capping the sub-path column's MaxLength
               ' at 65536 makes the DataTable reject longer values, even when the database reports
               ' a larger limit.
               SyncFilesRoot.cSyncDBAccess.DataAdapterInit(SyncFilesRoot.cSyncDBAccess.Tables.Queue, False, True, "")
               If SyncFilesRoot.cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength > 65536 Then
                  SyncFilesRoot.cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength = 65536
               End If

               ' Set only after the agent clone and the queue setup both succeed.
               InitOnceDone = True
            End If
         Else
            'Reload the database tables to pick up any schedule changes that were made since the last time around.
            SyncFilesRoot.LoadDBTables()
         End If

         ' Stand-alone relation run: there is no schedule row, so the relation row supplies the
         ' name. A missing row is reported through SPI_ErrAttach and SPI_ErrRaise before
         ' RelationName is read.
         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotRelationRoot Then
            'Get the RelationRoot:
            oRelSetRow = SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
            If oRelSetRow Is Nothing Then
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrAttach(1009, SyncFilesRoot.SPIMsgManager.SPI_Msg(572, Id), True, False, -1, False, SPICommon.EventSeverity.ssevDebug, SPICommon.EventCategory.ssecGeneral, Nothing, "")
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrRaise()
            End If
            ' Stand-alone relations have no alert user, no schedule flags and no size filter. The
            ' alert threshold goes back to emergency, as in the constructor.
            AlertUserId = ""
            SyncFilesRoot.cSyncCommon.AlertThreshold = SPICommon.EventSeverity.ssevEmergency
            Name = oRelSetRow.RelationName
            m_SchedFlags = CType(0, SyncCommon.SchedulesFlags)
            DefFilterFileSize = 0

            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Initializing stand-alone Relation=" & Name, True, True)
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Starting Job: " & Name, True, True)
            ' Stand-alone relations start the job's progress on every call. For schedules this
            ' happens only on the first initialization, further down.
            SyncFilesRoot.Progress.StartJob(Name, SyncFilesRoot.SyncObjType, SyncFilesRoot.PreviewJobBytes, 0, SyncFilesRoot.PreviewJobFiles, SyncFilesRoot.PreviewJobScanFiles)

         Else
            'Get the Schedule:
            monDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
            ' Schedule, monitor or job-definition run: the schedule row drives logging, tracing,
            ' alerting, retries and scripts.
            If monDataRow Is Nothing Then
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrAttach(1009, SyncFilesRoot.SPIMsgManager.SPI_Msg(574, SyncFilesRoot.cSyncCommon.ScheduleId), True, False, -1, False, SPICommon.EventSeverity.ssevDebug, SPICommon.EventCategory.ssecGeneral, Nothing, "")
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrRaise()
            End If
            ' The log folder changes only when LogPath is non-empty, differs case-insensitively
            ' from the current folder and is not just "\". If the log is open and the folders
            ' still differ after a trailing backslash is added to both, the log is restarted;
            ' otherwise only the folder property is set. Example: "X:\Logs" against "x:\logs\"
            ' passes the first test, but both normalize to the same folder, so the log keeps
            ' running.
            If Len(monDataRow.LogPath) > 0 AndAlso _
               Not monDataRow.LogPath.ToLower = SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogFolder.ToLower AndAlso _
               Not monDataRow.LogPath = "\" Then
               'If the logging is presently on and the log folders are in fact different, restart the log in the selected folder.
               If SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogIsOpen AndAlso _
                  Not SyncFilesRoot.SPIMsgManager.cSPI.SPI_BackslashAtEnd(SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogFolder, "\").Equals(SyncFilesRoot.SPIMsgManager.cSPI.SPI_BackslashAtEnd(monDataRow.LogPath, "\"), StringComparison.InvariantCultureIgnoreCase) Then
                  'Close the existing log and start a new one in the selected folder.
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogStop()
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogFolder = monDataRow.LogPath
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogStart(True, True, 0)
               Else
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogFolder = monDataRow.LogPath
               End If
            End If
            ' A zero level in the schedule keeps the current filter and event-log level instead of
            ' overriding them.
            If monDataRow.LoggingLevel > 0 Then SyncFilesRoot.cSyncCommon.LogEventFilter = monDataRow.LoggingLevel
            If monDataRow.EventLogLevel > 0 Then SyncFilesRoot.cSyncCommon.NTLogLevel = CType(monDataRow.EventLogLevel, SPICommon.EventSeverity)

            'We are now ready to log messages to the DB log records.
            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceJob) Then
               JobRequestedTracing = True
               ' With wrap tracing, the log starts with 1000 as its third argument, which the
               ' comment below describes as keeping the most recent 1000 records. Without it, the
               ' log starts with 0.
               If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceWrap) <> 0 Then
                  'start the Monitor log trace to preserve the most recent 1000 records.
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogStart(True, True, 1000)
                  'Log information about what triggered wrap tracing.
                  SyncFilesRoot.SPIMsgManager.cSPI.SPI_LogEvent("Wrap trace requested by Job. " & Command(), EventLogEntryType.Information, 0)
               Else
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.LogStart(True, True, 0)
               End If
            End If

            'We are now ready to start Agents sessions in wrap mode.
            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceWrap) Then
               ' The wrap size for agent tracing is 128 * 1024 = 131072. It is copied to the
               ' monitor agent set when one exists, so both sets wrap alike.
               SyncFilesRoot.AgentSet.TraceAllWrapSize = 128 * 1024
               If (Not SyncFilesRoot.MonitorAgentSet Is Nothing) Then
                  SyncFilesRoot.MonitorAgentSet.TraceAllWrapSize = SyncFilesRoot.AgentSet.TraceAllWrapSize
               End If
            End If

            ' Each schedule trace flag turns on its matching agent trace. The monitor agent set is
            ' included only where a flag applies to it and the set exists.
            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceSessions) Then
               SyncFilesRoot.AgentSet.TraceAllSessionsStart()
               If Not SyncFilesRoot.MonitorAgentSet Is Nothing Then SyncFilesRoot.MonitorAgentSet.TraceAllSessionsStart()
            End If

            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceControl) Then
               SyncFilesRoot.AgentSet.TraceAllControlStart()
            End If

            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceSocks) Then
               SyncFilesRoot.AgentSet.TraceAllSocksStart()
            End If

            If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedTraceMonitorDrivers) <> 0 AndAlso SyncFilesRoot.MonitorAgentSet IsNot Nothing Then
               SyncFilesRoot.MonitorAgentSet.TraceAllDriversStart()
            End If

            ' The command line and the database kind and location go into the log to help diagnose
            ' the run.
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Command line: " & Command(), True, True)
            If SyncFilesRoot.cAdoNet.IsJet Then
               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Jet Database with JetPath=" & SyncFilesRoot.cAdoNet.JetPath, True, True)
            Else
               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("SQL Database with SQLDBName=" & SyncFilesRoot.cAdoNet.SQLDBName & ", SQLServerName=" & SyncFilesRoot.cAdoNet.SQLServerName & ", IsSqlServer2005=" & SyncFilesRoot.cAdoNet.IsSqlServer2005, True, True)
            End If

            ' From here on, the schedule's alerting, priority, flags, script error limit, size
            ' filter and retry wait are copied into this object and the shared globals.
            SchedLastStarted = monDataRow.LastStarted

            AlertUserId = monDataRow.AlertUserId
            SyncFilesRoot.cSyncCommon.AlertThreshold = CType(monDataRow.AlertThreshold, SPICommon.EventSeverity)
            SyncFilesRoot.SchedPriorityIdx = monDataRow.PriorityId
            Name = monDataRow.ScheduleName
            m_SchedFlags = CType(monDataRow.Flags, SyncCommon.SchedulesFlags)
            m_MaxErrorForScript = monDataRow.MaxErrorForScript
            DefFilterFileSize = CType(monDataRow.FilterFileSize, Long)
            SyncFilesRoot.PathRetryWait = monDataRow.RetryWait
            ' RetryWait is added as seconds in UpdateStatusAndReschedule, so a zero value here
            ' defaults to 5 * 60 = 300 seconds.
            If SyncFilesRoot.PathRetryWait = 0 Then SyncFilesRoot.PathRetryWait = 5 * 60

            If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then

               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Initializing Monitor=" & Name, True, True)

            Else

               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Initializing Schedule=" & Name, True, True)

            End If

            If AlreadyInitialized Then
               'If initialized, the following has already been executed.
               If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                  'Check to see if there is status with the monitor.
                  SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.Schedules, False, 0)
                  ' When a monitor is initialized again, its status is re-read. "H" returns the
                  ' job to the queue and cancels it. "M" is changed to "B", saved and broadcast.
                  ' Any other status leaves things unchanged.
                  Select Case monDataRow.Status
                     Case "H" 'Hold after finishing
                        SyncFilesRoot.ReturnToQueue = True
                        SyncFilesRoot.ReturnToQueueReason = "Job is being canceled. "
                        SyncFilesRoot.SyncWatch.CancelJob(SyncCommon.SyncStsTypes.ssstsCancel)
                     Case "M" 'Monitor is shutting down
                        monDataRow.Status = "B"
                        SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Schedule/Monitor Status=" & monDataRow.Status, True, True)
                        SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.Schedules)
                        SyncFilesRoot.SendRecScheduleChanged(monDataRow)
                  End Select
               End If
            Else
               'If not initialized, the following has not already been executed.
               SyncFilesRoot.CancelCopiesAtIntervalEnd = Not ((monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedHoldCancelsLastInterval) = 0)

               ' Terminate only supplies a time of day, which is applied to today. Example:
               ' Terminate at 22:00 with Now at 23:15 gives today 22:00, which has already passed,
               ' so it moves to 22:00 tomorrow.
               If (monDataRow.Flags And SyncCommon.SchedulesFlags.ssschedUseDailyTerminateTime) <> 0 Then
                  'Set the Job to expire after this time despite the "repeat until" expiration date.
                  SyncFilesRoot.DailyTermTime = Date.Today.AddSeconds(monDataRow.Terminate.TimeOfDay.TotalSeconds)
                  'If the DailyTermTime has already passed for the day, then push it back 24 hours.
                  If SyncFilesRoot.DailyTermTime <= Now Then SyncFilesRoot.DailyTermTime = SyncFilesRoot.DailyTermTime.AddDays(1)
               End If

               ' Progress for schedules starts only on the first initialization. Monitors log
               ' their job start here because they never reach the job-definition logging in the
               ' relation loop.
               SyncFilesRoot.Progress.StartJob(Name, SyncFilesRoot.SyncObjType, SyncFilesRoot.PreviewJobBytes, 0, SyncFilesRoot.PreviewJobFiles, SyncFilesRoot.PreviewJobScanFiles)
               If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                  LogJobStart(-1)
               End If
            End If
         End If

         ' ExecId 0 is treated as a schedule that started but could not be found, and is raised as
         ' the same error as a missing schedule row.
         If SyncFilesRoot.cSyncCommon.ExecId = 0 Then
            'Use the value of 0 to determine that a schedule started but could not find the schedule.
            SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrAttach(1009, SyncFilesRoot.SPIMsgManager.SPI_Msg(574, Id), True, False, -1, False, SPICommon.EventSeverity.ssevDebug, SPICommon.EventCategory.ssecGeneral, Nothing, "")
            SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrRaise()
         End If

         SyncFilesRoot.LookForAgentsWantingStatus(True)

         ' Preview reuses the item already in slot 1 and does not rebuild the arrays, so an
         ' earlier initialization must have filled them. Priorities, scripts and the license check
         ' are all skipped on this path.
         If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJob Then
            'Set up the module level object variable for the Preview as it goes only against one relation.
            SyncFilesRoot.Rel = m_RelItems(1)
            m_ActiveRelIdx = 1
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Starting Job: " & Name, True, True)
            SyncFilesRoot.Progress.StartJob(Name, SyncFilesRoot.SyncObjType, SyncFilesRoot.PreviewJobBytes, 0, SyncFilesRoot.PreviewJobFiles, SyncFilesRoot.PreviewJobScanFiles)
            LogJobStart(-1)

         Else
            'Prepare this for the schedule.

            'Fill internal priority definitions array.
            PriorityDefs = New SPIPriorityDefinitions
            ' SchedPriorityIdx arrives as the schedule's PriorityId and is turned into an index
            ' into the definitions loaded here. Code that reads it later expects an index.
            PriorityDefs.Initialize()
            SyncFilesRoot.SchedPriorityIdx = PriorityDefs.IdToIndex(SyncFilesRoot.SchedPriorityIdx)

            ' Must come before the start-script check at the end of this function, which relies on
            ' m_ScriptType being set here.
            LoadScripts()
            SyncFilesRoot.Progress.StartInitTask(SyncFilesRoot.SPIMsgManager.SPI_Msg(3762), "", 0) ' ClosingDialups
            SyncFilesRoot.cAdoNet.CloseDB(False)
            ' CompileOk is acted on only after the relation arrays are built, so a license failure
            ' still leaves the arrays in place before the job is canceled. A reported license
            ' problem resets the server set.
            CompileOk = SyncFilesRoot.cSyncLicense.VerifyLicense(LicenseProblem)
            If LicenseProblem Then
               SyncFilesRoot.ServerSet.Initialize(Nothing)
            End If
            SyncFilesRoot.Progress.SendStatus()

            If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotRelationRoot Then
               ' ScheduleId -1 keeps Destructor and MaxPaths away from schedule rows, because both
               ' test for ScheduleId > 0.
               SyncFilesRoot.cSyncCommon.ScheduleId = -1
               'Every Relation is a single job standalone Preview Job Definition.
               m_NumRelItems = 1
               ' ReDim(1) gives indices 0..1, and only slot 1 is used.
               ReDim m_RelItems(1)
               ReDim m_RelationIds(1)
               m_RelationIds(1) = Id
               LogJobStart(Id)
               If LoadRelation Then
                  'Create the first item and nothing else.
                  m_ActiveRelIdx = 1
                  m_RelItems(1) = New SPIRelationItem
                  ' If the single relation fails to initialize, its slot and Rel are cleared and
                  ' False is returned before m_Initialized is set.
                  If Not m_RelItems(1).InitializeRelation(Me, Id, 1, SyncFilesRoot.AdjTime) Then
                     m_RelItems(1) = Nothing
                     SyncFilesRoot.Rel = Nothing
                     Exit Function
                  End If
                  SyncFilesRoot.Rel = m_RelItems(1)
                  ' The lock stream passed by the caller becomes the relation's. It is not closed
                  ' here.
                  SyncFilesRoot.Rel.LockStream = LockStream
               End If
            Else
               'Arrange the work to be done according to the schedule being processed.
               SyncFilesRoot.cSyncCommon.ScheduleId = Id
               ' Processing begins at slot 1. NextRelationToProcess advances from there.
               m_ActiveRelIdx = 1
               'Get the Job Definitions for this schedule. These child rows have the relation id of the relation
               'to be processed.
               oSchedRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
               JobDefs = oSchedRow.GetJobDefinitionsRows()
               m_NumRelItems = JobDefs.Length
               ' The arrays are sized to the number of job definitions. Example: three job
               ' definitions give ReDim(3), indices 0..3, with relations in slots 1..3.
               ReDim m_RelItems(m_NumRelItems)
               ReDim m_RelationIds(m_NumRelItems)

               iLocal = 1
               'Create relation items (interval loops)
               For Each oJobDef In JobDefs
                  oRelSetRow = SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(oJobDef.RelationId)
                  ' The id is stored even when LoadRelation is False, so Item can create the
                  ' relation later.
                  m_RelationIds(iLocal) = oRelSetRow.RelationId

                  'Only log the job start once no matter how many interval loops are used in this run through.
                  If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotJobDefinition AndAlso iLocal = 1 Then
                     ' Job-definition runs log the start only on the first pass. The relation id
                     ' is included only when the schedule has exactly one job definition;
                     ' otherwise -1 ties the event to no single relation.
                     oNextRelId = -1
                     If JobDefs.Count() = 1 Then oNextRelId = oRelSetRow.RelationId
                     LogJobStart(oNextRelId)
                  End If

                  If LoadRelation Then
                     'Create the relational item.
                     m_RelItems(iLocal) = New SPIRelationItem
                     ' Initialize First
                     If Not m_RelItems(iLocal).InitializeRelation(Me, m_RelationIds(iLocal), iLocal, SyncFilesRoot.AdjTime) Then
                        m_RelItems(iLocal) = Nothing
                        iLocal = iLocal + 1
                        Continue For
                     End If

                     'Confirm that the relation has paths to monitor.
                     If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor AndAlso SyncFilesRoot.cSyncCommon.NumPathsMonitoredByRelation(m_RelationIds(iLocal)) = 0 Then
                        'Otherwise, cancel the schedule.
                        SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                        SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevCritical, SPICommon.EventCategory.ssecSystem, SyncFilesRoot.SPIMsgManager.SPI_Msg(575, m_RelItems(iLocal).Name), "", True, "", False, 0, 0, -1, False, True)

                        SyncFilesRoot.SyncWatch.CancelJob(SyncCommon.SyncStsTypes.ssstsCancel)
                        Exit Function
                     End If

                  End If

                  iLocal = iLocal + 1
               Next oJobDef

            End If
         End If


         ' One progress step per relation slot, whether or not its item was loaded.
         SyncFilesRoot.Progress.StepCount = m_NumRelItems
         SyncFilesRoot.Progress.StartInitTask(SyncFilesRoot.SPIMsgManager.SPI_Msg(658), "", 0) ' Initializing database tables

         'prefill the RelationRoots data table with only those rows that will be processed in this schedule or stand-alone
         RelationsIds = New System.Text.StringBuilder(128)

         ' iLocal is reused to walk the id values, and slot 0 is included. Example: ids 12 and 15
         ' in slots 1 and 2 give the list "0,12,15".
         For Each iLocal In m_RelationIds
            If RelationsIds.Length() > 0 Then
               RelationsIds.Append(","c)
            End If
            RelationsIds.Append(iLocal.ToString())
         Next

         ' Restricts later fills of RelationRoots to the relations in this run. WriteStatistics
         ' refills that table and finds rows by id.
         SyncFilesRoot.cSyncDBAccess.SetSelectCommandText(SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots, "Select * from RelationRoots where RelationId in (" & RelationsIds.ToString() & ")")

         ' The trial-run helper lives for the whole run and is disposed in Destructor.
         If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmTrialRun Then SyncFilesRoot.cTrialRun = New TrialRun

         ' After a license failure, any run except preview is canceled here and returns False, so
         ' the start script never runs.
         If Not CompileOk AndAlso Not SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJob Then
            SyncFilesRoot.SyncWatch.CancelJob(SyncCommon.SyncStsTypes.ssstsCancel)
            Exit Function
         End If

         ' The start script runs once, on the first initialization, and only when scripts were
         ' loaded. Monitors are excluded here; their end script runs from Destructor instead.
         If m_ScriptType >= ScriptTypes.StartJobScript And Not AlreadyInitialized And Not SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
            RunScript(ScriptTypes.StartJobScript)
         End If

         'Pick up Initialized state.
         m_Initialized = True
         ' This is the only place that returns True.
         InitializeRelSet = m_Initialized

      Catch ex As Exception
         ' Any exception ends up here. The function then returns its default, False, and
         ' m_Initialized keeps its earlier value.
         SyncFilesRoot.SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
         SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevFatal, SPICommon.EventCategory.ssecApplication, SyncFilesRoot.SPIMsgManager.SPI_Msg(577), "", False, "", False, 0, 0, -1, False, False)
         SyncFilesRoot.Progress.UpdateCountersByEvent(SPICommon.EventSeverity.ssevFatal, SPICommon.EventCategory.ssecApplication, False, MSPISyncProgress.ProgressTypes.eJob)

      Finally
         ' Pops the routine pushed at the start, on every exit, including the early Exit Function
         ' paths.
         SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
      End Try


   End Function

   ''' <summary>
   ''' Only monitors have a status to change here. The Schedules table is refilled first so the row
   ''' reflects the database, and the new status is saved and broadcast. Failures, including a
   ''' missing row, are reported through DebugNotify instead of being thrown.
   ''' </summary>
   Public Sub ChangeMonitorStatus(ByVal NewStatus As String)
      If SyncFilesRoot.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then Exit Sub

      Dim iRoutine As Integer
      Dim monDataRow As DBTables.SchedulesRow

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.ChangeMonitorStatus", -2)

         SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.Schedules, False, 0)

         monDataRow = Nothing

         monDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
         monDataRow.Status = NewStatus
         SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Schedule/Monitor Status=" & monDataRow.Status, True, True)

         SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.Schedules)
         SyncFilesRoot.SendRecScheduleChanged(monDataRow)

      Catch ex As Exception
         SyncFilesRoot.cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
      Finally
         SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
      End Try
   End Sub

   ''' <summary>
   ''' Both branches log the same fields: name, logon id, computer name, process id, and product
   ''' version followed by the build part of the executing assembly's file version. Screen-summary
   ''' preview uses message 333, and other modes use 343. RelId -1 ties the event to no single
   ''' relation.
   ''' </summary>
   Private Sub LogJobStart(ByVal RelId As Integer)
      If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary Then
         SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecSchedule, SyncFilesRoot.SPIMsgManager.SPI_Msg(333, New String() {Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetLogonId, SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName, GetCurrentProcessId.ToString, SyncFilesRoot.SPIMsgManager.SPI_ProductVersion() & "." & Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart}), "", True, "", False, 0, 0, RelId, False, True)
      Else
         'This notes the regular starting of a job, including logon and computer information.
         SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecSchedule, SyncFilesRoot.SPIMsgManager.SPI_Msg(343, New String() {Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetLogonId, SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName, GetCurrentProcessId.ToString, SyncFilesRoot.SPIMsgManager.SPI_ProductVersion() & "." & Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart}), "", True, "", False, 0, 0, RelId, False, True)
      End If
   End Sub

#Region " Completed "
   ''' <summary>
   ''' Order matters: wait for agent requests, destroy the relation items, maybe run the end script,
   ''' reschedule, mark progress complete, stop tracing, write the closing log entries, then call
   ''' Destructor. The second Try block lets the cleanup steps run even when the first part throws.
   ''' </summary>
   Public Sub Completed()
      Dim iIdx As Integer
      Dim iRoutine As Integer

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.Completed", -2)
         'Don't let the DB updates proceed before all Agent requests are finished.
         SyncFilesRoot.AgentSet.WaitOnAllAgentRequests()
         SyncFilesRoot.cSyncAsyncMsgs.FindActiveAgentsInDB()

         ' Also purge any unused nodes
         SPINodeItem.PurgeObsoleteNodes(True)

         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor AndAlso Not m_RelItems(1) Is Nothing Then
            'LogBetweenIntervals writes job summary information.
            'This is performed here because the job never ends.  It only ends when the monitor itself stops.
            m_RelItems(1).LogBetweenIntervals(False)
         End If

         'Close all of the relation items.
         If Not m_RelItems Is Nothing Then
            ' Every loaded item is released before the end script and rescheduling, so neither
            ' sees open relations.
            For iIdx = 1 To UBound(m_RelItems)
               If Not m_RelItems(iIdx) Is Nothing Then
                  m_RelItems(iIdx).Destructor()
                  m_RelItems(iIdx) = Nothing
               End If
            Next iIdx
         End If
         m_NumRelItems = 0

         ' The end script needs scripts loaded and a non-empty end-script name, and is never run
         ' for monitors here. MaxScriptErrorLevel is reset afterwards whether or not the script
         ' ran.
         If SyncFilesRoot.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.ssotMonitor AndAlso m_ScriptType >= ScriptTypes.EndJobScript AndAlso Len(m_Scripts(ScriptTypes.EndJobScript).Name) > 0 Then
            'Determine if the end script is to be run based on the max error level.
            If m_MaxErrorForScript < 0 Then
               ' A negative limit runs the script when the worst level reached is at or above its
               ' absolute value; a non-negative limit runs it when the level is at or below the
               ' limit. Example: limit -3 with level 4 runs; limit 3 with level 4 does not.
               If SyncFilesRoot.cSyncCommon.MaxScriptErrorLevel >= -m_MaxErrorForScript Then RunScript(ScriptTypes.EndJobScript)
            ElseIf SyncFilesRoot.cSyncCommon.MaxScriptErrorLevel <= m_MaxErrorForScript Then
               RunScript(ScriptTypes.EndJobScript)
            End If
            SyncFilesRoot.cSyncCommon.MaxScriptErrorLevel = SPICommon.EventSeverity.ssevDebug
         End If

         ' Only schedules and monitors have a row to reschedule. Stand-alone relations skip this.
         If SyncFilesRoot.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.ssotRelationRoot Then
            'The Schedule or Monitor needs to be rescheduled
            UpdateStatusAndReschedule()
         End If

         ' The job is marked complete only if it is neither completed nor canceled already, so a
         ' cancel status is not overwritten.
         If SyncFilesRoot.Progress.Status(MSPISyncProgress.ProgressTypes.eJob) <> SyncAsyncMsgs.AgentMsg_ProgressTypes.ssAgntMsgProgressCompleted AndAlso SyncFilesRoot.Progress.Status(MSPISyncProgress.ProgressTypes.eJob) <> SyncAsyncMsgs.AgentMsg_ProgressTypes.ssAgntMsgProgressCanceled Then
            SyncFilesRoot.Progress.JobCompleted("")
         End If

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
      End Try

      Try
         ' Tracing is stopped before the closing log entries and Destructor, so trace output does
         ' not continue into teardown.
         If Not SyncFilesRoot.MonitorAgentSet Is Nothing Then
            SyncFilesRoot.MonitorAgentSet.TraceAllDriversStop()
            SyncFilesRoot.MonitorAgentSet.TraceAllSessionsStop()
         End If

         SyncFilesRoot.AgentSet.TraceAllSessionsStop()

         'Write out final logging records before destroying the object.
         Me.ProcessClosingLogEntries()

         ' Destructor also resets the schedule's busy state, releases the lock file and clears
         ' m_Initialized.
         Destructor()

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
      End Try
      ' Runs after both Try blocks, so the routine pushed at the start is popped even when either
      ' block caught an exception.
      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub
#End Region

   Public ReadOnly Property Count() As Integer
      Get
         Count = m_NumRelItems
      End Get
   End Property

   Public ReadOnly Property Initialized() As Boolean
      Get
         Initialized = m_Initialized
      End Get
   End Property

   Public ReadOnly Property NumRASConnections() As Integer
      Get
         NumRASConnections = m_NumRASConnections
      End Get
   End Property

#Region " MaxPathsPerRelation (read-only property)"
   '*************************************************************
   '**
   '** Purpose: Get the largest count of paths for any relation.
   '**
   '** Inputs:  None
   '**
   '** Output:  Maximum number of paths in relation
   '**
   '*************************************************************
   '
   Public ReadOnly Property MaxPathsPerRelation() As Integer
      Get
         ' Only loaded items are counted; unloaded or closed slots are skipped, and the result is
         ' 0 when none are loaded. MaxPaths, by contrast, can count from the database.
         Dim l_MaxPaths As Integer = 0

         Dim iLocal As Integer
         For iLocal = 1 To UBound(m_RelItems)
            If Not m_RelItems(iLocal) Is Nothing AndAlso m_RelItems(iLocal).Roots.Count > l_MaxPaths Then
               l_MaxPaths = m_RelItems(iLocal).Roots.Count
            End If
         Next iLocal

         MaxPathsPerRelation = l_MaxPaths
      End Get
   End Property
#End Region

#Region " WriteFileStatistics"
   '*************************************************************
   '**
   '** Purpose: Let SPIRelationItem know if it should write
   '** statistics records for file actions.
   '**
   '** Inputs:  None
   '**
   '** Outputs: Boolean
   '**
   '*************************************************************
   Public ReadOnly Property WriteFileStatistics() As Boolean
      Get
         ' True only when the schedule flags include file-level job statistics. Stand-alone
         ' relations clear the flags in InitializeRelSet, so it is False for them.
         Return Not ((m_SchedFlags And SyncCommon.SchedulesFlags.ssschedJobStatsFileLevel) = 0)
      End Get
   End Property
#End Region

#Region " NextJobStatisticsEventId"

   'Obtain monotonically increasing EventNum values in JobStatistics records for the current ExecId.
   Public ReadOnly Property NextJobStatisticsEventId() As Integer
      Get
         ' A Static local here is per instance and never reset, not even by Destructor. Every read
         ' of the property consumes a number: the first read returns 1, the next 2.
         ' WriteStatistics reads it once per row it adds.
         Static m_JobStatisticsEventId As Integer
         m_JobStatisticsEventId = m_JobStatisticsEventId + 1
         Return m_JobStatisticsEventId
      End Get
   End Property

#End Region

   ''' <summary>
   ''' The caller processes the active relation, which is slot 1 after InitializeRelSet, then calls
   ''' this to move on. Each call closes the current slot and opens the next. Example with three
   ''' slots: the first call closes 1 and returns item 2, the second returns item 3, and the third
   ''' closes 3, sets the index to 0 and returns Nothing. Later calls keep returning Nothing.
   ''' </summary>
   Public Function NextRelationToProcess() As SPIRelationItem 'Initializes relations
      Dim iRoutine As Integer

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.NextRelationToProcess", -2)

         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
            Throw New ApplicationException("Routine invalid for a Monitor.")
         ElseIf m_ActiveRelIdx = -1 Then
            Throw New ApplicationException("Relation was not initialized.")
         ElseIf m_ActiveRelIdx > UBound(m_RelItems) Then
            ' An index past the array end, for instance after the arrays shrank on a new
            ' initialization, is treated as finished.
            m_ActiveRelIdx = 0
         End If

         If m_ActiveRelIdx > 0 Then
            CloseRelation(m_ActiveRelIdx)

            ' Reaching the last slot means every relation has been processed. 0 marks that state
            ' for later calls.
            If m_ActiveRelIdx >= UBound(m_RelItems) Then
               ' completed all relations, prepare for next completion event
               m_ActiveRelIdx = 0
            Else
               ' Init the next Relation
               m_ActiveRelIdx = m_ActiveRelIdx + 1
               ' The next relation is created on demand, and Rel is switched to it before its
               ' rules become the shared RuleSet.
               SyncFilesRoot.Rel = Me.Item(m_ActiveRelIdx, True)
               SyncFilesRoot.SaveDBTables()
               If Not SyncFilesRoot.Rel Is Nothing Then
                  SyncFilesRoot.RuleSet = SyncFilesRoot.Rel.Rules()
               Else
                  ' If the new relation fails to initialize, Nothing is returned while the index
                  ' stays on that slot. The next call closes the empty slot and moves on.
                  Return Nothing
               End If
            End If
         End If


         If m_ActiveRelIdx > 0 Then
            Return m_RelItems(m_ActiveRelIdx)
         Else
            Return Nothing
         End If
      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
         Return Nothing
      Finally
         SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
      End Try


   End Function

   ''' <summary>
   ''' Releases one relation item, then disposes every server's volume set, outside preview, so each
   ''' relation starts with fresh volume collections. The parameter is reused as the server loop
   ''' counter once the item is closed.
   ''' </summary>
   Public Sub CloseRelation(ByVal Ordinal As Integer)
      Dim iRoutine As Integer = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.CloseRelation", -2)

      If m_RelItems(Ordinal) IsNot Nothing Then
         If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary Then
            ' In screen-summary preview, obsolete nodes for this relation are deleted before the
            ' item is destroyed.
            SyncFilesRoot.DeleteObsoleteNodes(Ordinal)
         End If
         m_RelItems(Ordinal).Destructor()
         m_RelItems(Ordinal) = Nothing
      End If
      'Otherwise, if it is already nothing then no need to close it

      'The volume collections are closed at the end of each relation.
      If Not SyncFilesRoot.ServerSet Is Nothing AndAlso Not SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJob Then
         For Ordinal = 1 To SyncFilesRoot.ServerSet.Count()
            If Not SyncFilesRoot.ServerSet(Ordinal) Is Nothing AndAlso Not SyncFilesRoot.ServerSet(Ordinal).Volumes Is Nothing Then
               CType(SyncFilesRoot.ServerSet(Ordinal).Volumes, SPIVolumeSet).Dispose()
               SyncFilesRoot.ServerSet(Ordinal).Volumes = Nothing

            End If
         Next Ordinal
      End If
      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub

   ''' <summary>
   ''' Used by InitializeRelSet on re-initialization, by Completed and by Dispose. It is written so
   ''' that it can run twice: each step checks for Nothing or a positive ScheduleId first.
   ''' Afterwards m_Initialized is False, and methods that index the relation arrays need
   ''' InitializeRelSet to run again.
   ''' </summary>
   Friend Sub Destructor()
      Dim iIndex As Integer
      Dim iRoutine As Integer
      Dim monDataRow As DBTables.SchedulesRow
      Dim dbBusy As SyncCommonLib.SPISyncBusy

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.Destructor", -2)

         If Not m_RelItems Is Nothing Then
            'Relation items (interval loops)
            For iIndex = 1 To UBound(m_RelItems)
               If Not m_RelItems(iIndex) Is Nothing Then
                  m_RelItems(iIndex).Destructor()
                  m_RelItems(iIndex) = Nothing
               End If
            Next iIndex
         End If
         m_NumRelItems = 0

         PriorityDefs = Nothing

         ' Monitors skip the end script in Completed; theirs runs here, but only while an interval
         ' is active.
         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor AndAlso SyncFilesRoot.SyncWatch.ActiveInterval <> 0 Then
            RunScript(ScriptTypes.EndJobScript)
         End If

         ' The busy state is reset only for a real schedule. Stand-alone relations have ScheduleId
         ' -1. The change is broadcast only when ScheduleResetBusy reports it did something.
         If SyncFilesRoot.cSyncCommon.ScheduleId > 0 Then
            SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.Schedules, False, 0)
            monDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)

            dbBusy = New SyncCommonLib.SPISyncBusy(SyncFilesRoot.cSyncCommon)
            If Not monDataRow Is Nothing Then
               If dbBusy.ScheduleResetBusy(monDataRow, True, False) Then SyncFilesRoot.SendRecScheduleChanged(monDataRow)
            End If
         End If

         If Not SyncFilesRoot.SchedLockStream Is Nothing Then
            SyncFilesRoot.SchedLockStream.Close()
            SyncFilesRoot.SchedLockStream.Dispose()
            SyncFilesRoot.SchedLockStream = Nothing

            ' The logged name is rebuilt from the lock base path, "_S", the schedule id and
            ' ".tmp". Example: schedule 42 gives "<base>_S42.tmp".
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Lock file released=" & SyncFilesRoot.cSyncCommon.LockPathBasePath(False) & "_S" & SyncFilesRoot.cSyncCommon.ScheduleId & ".tmp", True, True)

         End If
         m_RelationIds = Nothing

         If Not SyncFilesRoot.cTrialRun Is Nothing Then
            SyncFilesRoot.cTrialRun.Dispose()
            SyncFilesRoot.cTrialRun = Nothing
         End If
         ' Suppresses finalization, so Dispose(True) is not reached by the garbage collector once
         ' teardown has run here.
         GC.SuppressFinalize(Me)

         m_Initialized = False

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
      End Try

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub

#Region " Properties"
   '*************************************************************
   '**
   '** Purpose: Access the relation item array via the Item index.
   '**
   '** Inputs:  Index - Relation index
   '**          InitNewRel - Whether to initialize this relation in an empty array position.
   '**
   '** Outputs: Relation item
   '**
   '*************************************************************
   '
   Default Public ReadOnly Property Item(ByVal Index As Integer, Optional ByVal InitNewRel As Boolean = False) As SPIRelationItem
      Get
         ' A slot is created only when it is empty, the set is initialized and InitNewRel is True.
         ' A failed initialization leaves the slot Nothing. RasConnectionsClose passes False, so
         ' it sees only relations that are already loaded. An index outside 0..count throws.
         If m_RelItems(Index) Is Nothing AndAlso m_Initialized Then
            If InitNewRel Then
               m_RelItems(Index) = New SPIRelationItem
               ' Initialize First
               If Not m_RelItems(Index).InitializeRelation(Me, m_RelationIds(Index), Index, SyncFilesRoot.AdjTime) Then
                  m_RelItems(Index) = Nothing
               End If
            End If
         End If

         Item = m_RelItems(Index)
      End Get
   End Property
#End Region

#Region " Public Methods "
#Region " MaxPaths "

   ''' <summary>
   ''' The Static cache is per instance and is never cleared, so the first result holds for the life
   ''' of this object. Schedules count root paths per job-definition relation with a SQL query;
   ''' other runs use the loaded items. Example: relations with 3 and 5 roots give 5.
   ''' </summary>
   Public Function MaxPaths() As Integer
      'Compare the numbers of roots in every relation for the largest number.
      '(I.e., every relation will have at least one path)
      Static m_MaxRel As Integer = 0
      Dim SrvrIdx As Integer

      MaxPaths = 0
      Dim iRoutine As Integer = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.MaxPaths", -2)
      If m_MaxRel > 0 Then
         MaxPaths = m_MaxRel
      Else
         If SyncFilesRoot.cSyncCommon.ScheduleId > 0 Then
            ' Schedule case...
            Dim rEx As DataTable = Nothing
            ' One row per relation in this schedule's job definitions, with RootCount holding the
            ' number of root paths for that relation. Only the largest count is kept.
            SyncFilesRoot.cAdoNet.FillDataTable("Select RootPaths.RelationId, Count(*) as RootCount " & _
                                                 "From RootPaths Inner Join JobDefinitions on JobDefinitions.RelationId = RootPaths.RelationId " & _
                                                 "Where JobDefinitions.ScheduleId = " & cSyncCommon.ScheduleId & " " & _
                                                 "Group By RootPaths.RelationId", rEx, CommandType.Text, 600, Nothing, Nothing, False, Nothing, 0, Nothing, Nothing, False)
            For Each oRow As DataRow In rEx.Rows
               If CType(oRow("RootCount"), Integer) > MaxPaths Then MaxPaths = CType(oRow("RootCount"), Integer)
            Next
            rEx.Dispose()
            rEx = Nothing
         Else
            For SrvrIdx = 1 To m_NumRelItems
               If Not m_RelItems(SrvrIdx).Roots Is Nothing AndAlso m_RelItems(SrvrIdx).Roots.Count > MaxPaths Then
                  MaxPaths = m_RelItems(SrvrIdx).Roots.Count
               End If
            Next SrvrIdx
         End If

         ' Forcing at least 1 gives callers a usable minimum and makes sure the cache is set,
         ' since a cached 0 would look empty and trigger the query again.
         If MaxPaths = 0 Then MaxPaths = 1
         m_MaxRel = MaxPaths
      End If

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)

   End Function
#End Region

   ''' <summary>
   ''' Walks slots 1 to m_NumRelItems and reads Rules from each, so every one of those slots must
   ''' hold a loaded item. Returns 0 when there are none.
   ''' </summary>
   Public Function MaxRules() As Integer
      Dim iSubSvr As Integer

      'Compare the numbers of rules in every relation for the largest number.
      MaxRules = 0

      For iSubSvr = 1 To m_NumRelItems
         If m_RelItems(iSubSvr).Rules.Count > MaxRules Then
            MaxRules = m_RelItems(iSubSvr).Rules.Count()
         End If
      Next iSubSvr

   End Function
#End Region

#Region " Private Methods"

#Region " RasConnectionsClose"
   '*************************************************************
   '**
   '** Purpose: Closes dial-up connections that are no longer needed.
   '**
   '** Inputs:  Current Relation Ordinal - May be 1 to no. of RelationItems
   '**
   '** Outputs: None
   '**
   '*************************************************************

   Public Sub RasConnectionsClose(ByVal CurRelationIdx As Integer)
      ' Works on the current relation in SyncFilesRoot.Rel. Its auto-closing connections are hung
      ' up unless a later relation in this run uses the same entry name. Example: roots on entries
      ' "Office" and "Branch", with a later relation using "office", keep Office open and close
      ' Branch if it auto-closes. On the last relation, or when the job is canceled, nothing is
      ' kept.
      Dim sngIndex As Integer
      Dim iNextRelIdx As Integer
      Dim iRoutine As Integer
      Dim StillNeeded As String
      Dim RootRecord As DBTables.RootPathsRow
      Dim ClosingPaths() As DBTables.RootPathsRow

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.RasConnectionsClose", -2)

         ' Keep-flags from an earlier call are cleared first, so each call decides from scratch.
         For sngIndex = 1 To SyncFilesRoot.Rel.Roots.Count
            SyncFilesRoot.Rel.Roots.Item(sngIndex).RasNoDisconnect = False
         Next sngIndex

         ' Don't close connections that will be needed later by the remaining relations of this run.
         If CurRelationIdx < SyncFilesRoot.RelSet.Count AndAlso SyncFilesRoot.cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.ssstsCancel Then
            StillNeeded = ""
            ' Only later relations that are already loaded contribute their ids. Passing False
            ' keeps this loop from creating relations just to read an id.
            For iNextRelIdx = CurRelationIdx + 1 To SyncFilesRoot.RelSet.Count
               If Not SyncFilesRoot.RelSet.Item(iNextRelIdx, False) Is Nothing Then
                  If Len(StillNeeded) > 0 Then StillNeeded = StillNeeded & ","

                  StillNeeded = StillNeeded & SyncFilesRoot.RelSet.Item(iNextRelIdx, False).Id

               End If
            Next iNextRelIdx

            If Len(StillNeeded) > 0 Then

               ' Looks up every root path of the remaining relations. Each one's ConnectionName is
               ' compared with the current relation's open RAS entries.
               ClosingPaths = CType(SyncFilesRoot.cSyncDBAccess.Tables.RootPaths.Select("RelationId In(" & StillNeeded & ")"), DBTables.RootPathsRow())

               'Search for the appropriate RAS connections to make sure we don't disconnect them.
               For Each RootRecord In ClosingPaths
                  For sngIndex = 1 To SyncFilesRoot.Rel.Roots.Count
                     ' Only roots with a live handle can be kept, and the entry names are compared
                     ' case-insensitively. The first match per path is enough.
                     If Not SyncFilesRoot.Rel.Roots.Item(sngIndex).hRAS = IntPtr.Zero AndAlso LCase$(SyncFilesRoot.Rel.Roots.Item(sngIndex).RasEntryName) = LCase$(RootRecord.ConnectionName) Then
                        SyncFilesRoot.Rel.Roots.Item(sngIndex).RasNoDisconnect = True
                        Exit For
                     End If
                  Next sngIndex
               Next
            End If
         End If

         ' Disconnect the remaining connections that are set to close automatically.
         For sngIndex = 1 To SyncFilesRoot.Rel.Roots.Count
            ' A connection is hung up only if no later relation needs it, it is marked to close
            ' automatically and its handle is still valid.
            If Not SyncFilesRoot.Rel.Roots.Item(sngIndex).RasNoDisconnect AndAlso _
               SyncFilesRoot.Rel.Roots.Item(sngIndex).RasAutoClose AndAlso _
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ValidHandle(SyncFilesRoot.Rel.Roots.Item(sngIndex).hRAS, False, "") Then
               RasDisconnect(SyncFilesRoot.Rel.Roots.Item(sngIndex).hRAS)
            End If
         Next sngIndex

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)

      End Try

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub
#End Region


#Region " RasDisconnect"
   '*************************************************************
   '**
   '** Purpose: Disconnect the RAS connection and removes the
   '** connection from the array.
   '**
   '** Inputs:  hRAS - RAS handle for open connection
   '**
   '** Outputs: None
   '**
   '*************************************************************
   '
   Private Sub RasDisconnect(ByVal hRAS As IntPtr)
      ' Does nothing unless the handle is valid and is found in the shared connection list. A
      ' hang-up failure is logged as a warning, but the connection is still removed from the list
      ' and the count still drops.
      Dim iRasIdx As Integer

      Dim iRoutine As Integer = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.RasDisconnect", -2)

      iRasIdx = SyncFilesRoot.RasConnectionFind(hRAS)

      If SyncFilesRoot.SPIMsgManager.cSPI.SPI_ValidHandle(hRAS, False, "") And iRasIdx > 0 Then

         Try
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Disconnecting RAS server: " & SyncFilesRoot.Ras(iRasIdx).Name, True, True)
            'Close Connection
            MSPIRas.SPI_RasHangUp(hRAS)
            SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
            SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevDetail, SPICommon.EventCategory.ssecNetworkIO, SyncFilesRoot.SPIMsgManager.SPI_Msg(384, SyncFilesRoot.Ras(iRasIdx).Name), "", False, "", False, 0, 0, -1, False, True)
         Catch ex As Exception
            SyncFilesRoot.SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevWarning, SPICommon.EventCategory.ssecNetworkIO, SyncFilesRoot.SPIMsgManager.SPI_Msg(580, SyncFilesRoot.Ras(iRasIdx).Name), "", False, "", False, 0, 0, -1, False, True)
         End Try

         'Always remove the connection from the array.
         SyncFilesRoot.RasConnectionRemove(hRAS)
         m_NumRASConnections = m_NumRASConnections - 1

      End If
      hRAS = IntPtr.Zero

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub

   ''' <summary>
   ''' An open handle is disconnected before reconnecting. An empty RasEntryName disconnects only.
   ''' The count rises only for new connections, not when AlreadyConnected comes back True. hRAS
   ''' comes back holding the connection's handle, by which it is closed later.
   ''' </summary>
   Public Function RasConnect(ByVal RasEntryName As String, ByRef hRAS As IntPtr, Optional ByRef AlreadyConnected As Boolean = False) As Boolean
      Dim OpenConnection As Boolean

      Dim iRoutine As Integer = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.RasConnect", -2)

      ' Validity is checked before anything else. A valid handle is disconnected first, and the
      ' same flag switches the progress text to "Reconnecting".
      OpenConnection = SyncFilesRoot.SPIMsgManager.cSPI.SPI_ValidHandle(hRAS, False, "")

      'Disconnect any handle if it exists before a new one is acquired.
      If OpenConnection = True Then
         RasDisconnect(hRAS)
      End If

      ' An empty entry name stops after the disconnect above and returns False.
      If Len(RasEntryName) > 0 Then
         If OpenConnection = True Then
            SyncFilesRoot.Progress.StartInitTask(String.Format("Reconnecting to RAS server: {0}", RasEntryName), "", 0)
         Else
            SyncFilesRoot.Progress.StartInitTask(String.Format("Connecting to RAS server: {0}", RasEntryName), "", 0)
         End If
         SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevInformation, SPICommon.EventCategory.ssecNetworkIO, SyncFilesRoot.SPIMsgManager.SPI_Msg(583, RasEntryName), "", False, "", False, 0, 0, -1, False, True)

         ' On success the new handle is recorded in the shared connection list under the entry
         ' name. Only a fresh dial raises the count; AlreadyConnected logs message 584 instead. On
         ' failure the function returns its default, False.
         If MSPIRas.SPI_RasConnect(RasEntryName, hRAS, MSPIRas.RasNotifiers.RasDialFunction1, AddressOf SyncFilesRoot.RasDialFunc1, Nothing, AlreadyConnected) Then
            SyncFilesRoot.RasConnectionAdd(hRAS, RasEntryName)
            RasConnect = True

            If AlreadyConnected Then
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevInformation, SPICommon.EventCategory.ssecNetworkIO, SyncFilesRoot.SPIMsgManager.SPI_Msg(584, RasEntryName), "", False, "", False, 0, 0, -1, False, True)
            Else
               m_NumRASConnections = m_NumRASConnections + 1
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevDetail, SPICommon.EventCategory.ssecNetworkIO, SyncFilesRoot.SPIMsgManager.SPI_Msg(585, RasEntryName), "", False, "", False, 0, 0, -1, False, True)
            End If
         End If
         ' The progress task ends whether or not the connection succeeded.
         SyncFilesRoot.Progress.CompletedTask()
      End If

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Function
#End Region

#Region " RunScript "
   ''' <summary>
   ''' Does nothing but log when the script's path is blank. It silently skips screen-summary
   ''' preview and stand-alone relations. A failure to start the script is logged as a script error,
   ''' and the job continues.
   ''' </summary>
   Public Sub RunScript(ByVal iScript As ScriptTypes)
      Dim lShellWait As Integer
      Dim ProcessId As Integer
      Dim iRoutine As Integer
      Dim ScriptParam As String
      Dim ScriptPath As String
      Dim bFocused As Boolean

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.RunScript", -2)

         If Len(Trim(Me.m_Scripts(iScript).Path)) = 0 Then
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("No script defined: " & Me.m_Scripts(iScript).Name, True, True)
         ElseIf SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary OrElse SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotRelationRoot Then

         Else
            ' ScriptPath receives the token parsed from ScriptParam at the first space. The
            ' command run is ScriptPath followed by whatever ScriptParam then holds.
            ScriptParam = Me.m_Scripts(iScript).Path
            ScriptPath = SyncFilesRoot.SPIMsgManager.cSPI.SPI_ParseDelimitedString(ScriptParam, " ")

            SyncFilesRoot.Progress.StartInitTask(String.Format("Running script '{0}' from {1}. ", Me.m_Scripts(iScript).Name, ScriptPath), "", 0)

            ' If the path has a drive, make the script location the current folder.
            If Mid(ScriptPath, 2, 1) = ":" Then
               ChDrive(Left(ScriptPath, 1))
               ChDir(SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetDirFromPath(ScriptPath, False))
            End If


            ' VBScript files are run through WScript.exe, with the path quoted so that spaces
            ' survive.
            If UCase(Right(ScriptPath, 4)) = ".VBS" Then ScriptPath = "WScript.exe """ & ScriptPath & """"

            bFocused = True
            ' Shell is called with Wait True. A timeout of -1 waits until the script exits; a
            ' start script with Wait 2.5 gives 2500 ms, after which Shell returns the
            ' still-running process's id. End scripts always wait for completion.
            lShellWait = -1
            If iScript = ScriptTypes.StartJobScript AndAlso Me.m_Scripts(iScript).Wait > 0 Then
               lShellWait = CInt(Me.m_Scripts(iScript).Wait * 1000)
            End If
            Try

               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Executing script: " & Trim(ScriptPath & " " & ScriptParam), True, True)
               ProcessId = Shell(Trim(ScriptPath & " " & ScriptParam), AppWinStyle.NormalFocus, bFocused, lShellWait)

            Catch ex As Exception

               SyncFilesRoot.SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevError, SPICommon.EventCategory.ssecScript, SyncFilesRoot.SPIMsgManager.SPI_Msg(587, m_Scripts(iScript).Name), Me.m_Scripts(iScript).Path, False, "", False, 0, 0, -1, False, True)
            End Try

            SyncFilesRoot.Progress.CompletedTask()

         End If

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, SyncFilesRoot.SPIMsgManager.SPI_Msg(3506), MsgBoxStyle.OkOnly)
      End Try

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub
#End Region

#Region " LoadScripts"

   ''' <summary>
   ''' m_ScriptType starts at 0, meaning no scripts, so screen-summary preview and stand-alone
   ''' relations end with no scripts. Otherwise both entries come from the schedule row, with
   ''' display names chosen by whether this is a monitor. Only the start script gets a Wait value.
   ''' </summary>
   Private Sub LoadScripts()
      Dim MonDataRow As DBTables.SchedulesRow

      Dim iRoutine As Integer = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.LoadScripts", -2)

      m_ScriptType = ScriptTypes.StartJobScript - 1
      If SyncFilesRoot.SyncRunMode <> SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary AndAlso SyncFilesRoot.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.ssotRelationRoot Then
         MonDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
         If MonDataRow Is Nothing Then
            SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrAttach(1009, SyncFilesRoot.SPIMsgManager.SPI_Msg(574, SyncFilesRoot.cSyncCommon.ScheduleId.ToString()), True, False, -1, False, SPICommon.EventSeverity.ssevDebug, SPICommon.EventCategory.ssecGeneral, Nothing, "")
            SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrRaise()
         End If

         ' Two scripts:  start job end job
         m_ScriptType = ScriptTypes.EndJobScript
         ReDim m_Scripts(CType(m_ScriptType, Integer))
         m_Scripts(ScriptTypes.StartJobScript).Path = Trim(MonDataRow.ScriptOnStart)
         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
            m_Scripts(ScriptTypes.StartJobScript).Name = SyncFilesRoot.SPIMsgManager.SPI_Msg(588)
         Else
            m_Scripts(ScriptTypes.StartJobScript).Name = SyncFilesRoot.SPIMsgManager.SPI_Msg(589)
         End If
         m_Scripts(ScriptTypes.StartJobScript).Wait = MonDataRow.ScriptWait
         m_Scripts(ScriptTypes.EndJobScript).Path = Trim(MonDataRow.ScriptOnFinish)
         If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
            m_Scripts(ScriptTypes.EndJobScript).Name = SyncFilesRoot.SPIMsgManager.SPI_Msg(590)
         Else
            m_Scripts(ScriptTypes.EndJobScript).Name = SyncFilesRoot.SPIMsgManager.SPI_Msg(591)
         End If


      End If

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub
#End Region

   Private Sub ProcessClosingLogEntries()
      Dim lDuration As Double
      Dim sMsg As String
      Dim iRoutine As Integer

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.ProcessClosingLogEntries", -2)

         ' The job's elapsed time is used for the duration text in every summary message and as
         ' the duration passed to LogEvent.
         lDuration = SyncFilesRoot.Progress.Elapsed(MSPISyncProgress.ProgressTypes.eJob) ' it's an amount of time

         ' Trial runs log English summaries built here and write no JobStatistics row. The cancel
         ' and completion messages after them match the regular path.
         If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmTrialRun Then

            sMsg = "Trial Run actions needed for folders: {0} Adds, {1} Alters, {2} Deletes. {3} Folders Scanned. "
            sMsg = String.Format(sMsg, SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd).ToString("#,##0"), SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt).ToString("#,##0"), SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel).ToString("#,##0"), SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan).ToString("#,##0"))
            SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
            sMsg = "Trial Run actions needed for files: {0} to copy, {1} to delete, {2} Adds, {3} Replaces, {4} Alters, {5} Deletes, {6} Scanned. "
            sMsg = String.Format(sMsg, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatByteCount(SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), False, False, False), SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatByteCount(BytesDeleted, False, False, False), SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd).ToString("#,##0"), SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterRep).ToString("#,##0"), SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt).ToString("#,##0"), SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel).ToString("#,##0"), SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan).ToString("#,##0"))
            SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
            sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(595, VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError), "#,##0"), VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterExcept), "#,##0"))
            SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
            If SyncFilesRoot.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.ssstsCancel Then
               If SyncFilesRoot.RelSet.RelationAborted Then
                  sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(596, SyncFilesRoot.RelSet.Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
                  SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevCritical, SPICommon.EventCategory.ssecMandates, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
               Else
                  ' A cancel that was not an abort clears the failure markers, and missing cancel
                  ' details default to "System" and this computer. Completed calls this after
                  ' UpdateStatusAndReschedule, so clearing the markers does not change that
                  ' reschedule.
                  SyncFilesRoot.AnyRelationAborted = False
                  SyncFilesRoot.JobPathsInvalidated = 0
                  If Len(SyncFilesRoot.CanceledBy) = 0 Then SyncFilesRoot.CanceledBy = "System"
                  If Len(SyncFilesRoot.CanceledFrom) = 0 Then SyncFilesRoot.CanceledFrom = SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName()
                  sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(597, SyncFilesRoot.RelSet.Name, SyncFilesRoot.CanceledBy, SyncFilesRoot.CanceledFrom, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
                  SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevWarning, SPICommon.EventCategory.ssecOSRestart, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
               End If
            Else

               sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(598, SyncFilesRoot.RelSet.Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecMandateDone, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
            End If

         Else

            If SyncFilesRoot.SyncRunMode <> SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary Then
               ' RelItem Nothing makes this the job-total row, with RelationId 0, using the byte
               ' totals collected in this object.
               WriteStatistics(MSPISyncProgress.ProgressTypes.eJob, BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Nothing)
               sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(593, VB6.Format(SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd), "#,##0"), VB6.Format(SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt), "#,##0"), VB6.Format(SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel), "#,##0"), VB6.Format(SyncFilesRoot.Progress.DirCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan), "#,##0"))
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
               sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(594, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatByteCount(SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), False, False, False), SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatByteCount(BytesDeleted, False, False, False), VB6.Format(SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd), "#,##0"), VB6.Format(SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterRep), "#,##0"), VB6.Format(SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt), "#,##0"), VB6.Format(SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel), "#,##0"), VB6.Format(SyncFilesRoot.Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan), "#,##0"))
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
               If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                  ' A monitor's scan count is the sum of full scans and subfolder scans.
                  sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(2405, VB6.Format(NumFullScans + NumSubfolderScans, "#,##0"))
                  ' Log the last scan count...
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)
               End If
               sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(595, VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError), "#,##0"), VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterExcept), "#,##0"))
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, sMsg, "", False, "", False, 0, 0, -1, False, True)


               If SyncFilesRoot.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.ssstsCancel Then
                  If SyncFilesRoot.RelSet.RelationAborted Then
                     sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(596, SyncFilesRoot.RelSet.Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
                     SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                     SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevCritical, SPICommon.EventCategory.ssecMandates, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
                  Else
                     SyncFilesRoot.AnyRelationAborted = False
                     SyncFilesRoot.JobPathsInvalidated = 0
                     If Len(SyncFilesRoot.CanceledBy) = 0 Then SyncFilesRoot.CanceledBy = "System"
                     If Len(SyncFilesRoot.CanceledFrom) = 0 Then SyncFilesRoot.CanceledFrom = SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName()
                     sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(597, SyncFilesRoot.RelSet.Name, SyncFilesRoot.CanceledBy, SyncFilesRoot.CanceledFrom, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
                     SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                     SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevWarning, SPICommon.EventCategory.ssecOSRestart, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
                  End If
               Else

                  sMsg = SyncFilesRoot.SPIMsgManager.SPI_Msg(598, SyncFilesRoot.RelSet.Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False))
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecMandateDone, sMsg, "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)

               End If

            ElseIf SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError) > 0 Then
               ' Screen-summary preview writes no statistics. With errors, it logs the error count
               ' and a cancel or completion message.
               SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecTotReset, SyncFilesRoot.SPIMsgManager.SPI_Msg(595, VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError), "#,##0"), VB6.Format(SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterExcept), "#,##0")), "", False, "", False, 0, 0, -1, False, True)

               If SyncFilesRoot.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.ssstsCancel Then
                  If Len(SyncFilesRoot.CanceledBy) = 0 Then SyncFilesRoot.CanceledBy = "System"
                  If Len(SyncFilesRoot.CanceledFrom) = 0 Then SyncFilesRoot.CanceledFrom = SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName()
                  SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevCritical, SPICommon.EventCategory.ssecOSRestart, SyncFilesRoot.SPIMsgManager.SPI_Msg(599, SyncFilesRoot.RelSet.Name, SyncFilesRoot.CanceledBy, SyncFilesRoot.CanceledFrom, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False)), "", False, "", False, SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob), lDuration, -1, False, True)
               Else
                  SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecMandateDone, SyncFilesRoot.SPIMsgManager.SPI_Msg(600, SyncFilesRoot.RelSet.Name, SyncFilesRoot.SPIMsgManager.cSPI.SPI_FormatDuration(lDuration, False, True, False)), "", False, "", False, 0, 0, -1, False, True)
               End If
            Else
               'This will delete all log records of this ExecId.
               SyncFilesRoot.cAdoNet.ExecuteCmd("DelJobLogByExecId", CommandType.StoredProcedure, 600, New Object() {SyncFilesRoot.cSyncCommon.ExecId}, New String() {"@paramExecId"}, Nothing, False)

            End If
         End If

      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      Finally
         SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
      End Try

   End Sub

   ''' <summary>
   ''' Writes nothing unless there is an ExecId, a database object and progress. With a RelItem, it
   ''' first updates that relation's RelationRoots row from the step counters. It then adds one
   ''' JobStatistics row to the in-memory table and counts it as a pending update; it does not save
   ''' to the database here.
   ''' </summary>
   Public Sub WriteStatistics(ByVal StatsType As MSPISyncProgress.ProgressTypes, ByVal NumBytesDeleted As Long, ByVal BytesTransmitted As Long, ByVal SourceBytes As Long, ByVal DeltaBytes As Long, ByVal LocalDeltaBytes As Long, ByVal DeltaModeBytes As Long, ByVal RelItem As SPIRelationItem)
      Dim rDelta As Single
      Dim iRoutine As Integer
      Dim DataRow As DBTables.JobStatisticsRow
      Dim RootRow As DBTables.RelationRootsRow

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.WriteStatistics", -2)

         If SyncFilesRoot.cSyncCommon.ExecId <> 0 AndAlso Not SyncFilesRoot.cAdoNet Is Nothing AndAlso Not SyncFilesRoot.Progress Is Nothing Then

            If Not RelItem Is Nothing Then
               'Update the RelationRoots table with the latest statistics for this relation.

               SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots, False, 0)
               RootRow = SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(RelItem.Id)
               If Not RootRow Is Nothing Then
                  With RootRow
                     ' The scan count is always updated. The other Last* values are updated only
                     ' under the conditions below.
                     .LastNumScanned = SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.estep, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan)
                     ' Only update these values if no error occurred processing relation
                     If SyncFilesRoot.cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.ssstsError OrElse RelItem.OldHistPurged OrElse SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                        .LastNumFiles = SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.estep, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.estep, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.estep, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterRep) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.estep, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt)
                        ' The duration is measured in seconds from the step's start time in UTC.
                        ' Bytes per second divides by duration + 1, so a zero duration cannot
                        ' divide by zero. Example: 10,000,000 bytes in 9 s gives 1,000,000.
                        .LastDuration = Date.UtcNow.Subtract(SyncFilesRoot.Progress(MSPISyncProgress.ProgressTypes.estep)).TotalSeconds
                        If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
                           .LastBytesPerSecond = 0
                        Else
                           .LastBytesPerSecond = SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.estep) / (.LastDuration + 1)
                        End If
                        .LastBlocksize = 102400
                        If SyncFilesRoot.cSyncCommon.ScheduleId > 0 Then .LastScheduleId = SyncFilesRoot.cSyncCommon.ScheduleId
                     End If

                  End With
                  SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.RelationRoots)
               End If
            End If
            'Now write the JobStatisticsTable itself.

            If DeltaModeBytes > 0& Then rDelta = CSng((LocalDeltaBytes - DeltaBytes) / DeltaModeBytes)

            ' Delta efficiency is (LocalDeltaBytes - DeltaBytes) / DeltaModeBytes, and it stays 0
            ' when DeltaModeBytes is 0. Example: 800, 200 and 1000 give 0.6.
            DataRow = SyncFilesRoot.cSyncDBAccess.Tables.JobStatistics.NewJobStatisticsRow()
            With DataRow
               .BytesCopied = SyncFilesRoot.Progress.BytesCopied(StatsType)
               .BytesDeleted = NumBytesDeleted
               .BytesTransmitted = BytesTransmitted
               .CompletionTime = SyncFilesRoot.Progress.CompletedUTC(StatsType)
               .DeltaEfficiency = rDelta
               .Duration = SyncFilesRoot.Progress.Elapsed(StatsType)
               ' Each row takes the next number from NextJobStatisticsEventId, keeping EventNum
               ' increasing within this ExecId.
               .EventNum = NextJobStatisticsEventId
               .ExecId = SyncFilesRoot.cSyncCommon.ExecId

               .FilesAdded = SyncFilesRoot.Progress.FileCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd)
               .FilesAltered = SyncFilesRoot.Progress.FileCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt)
               .FilesRemoved = SyncFilesRoot.Progress.FileCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel)
               .FilesReplaced = SyncFilesRoot.Progress.FileCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterRep)
               .FilesScanned = SyncFilesRoot.Progress.FileCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan)
               .Flags = 0
               .FoldersAdded = SyncFilesRoot.Progress.DirCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd)
               .FoldersAltered = SyncFilesRoot.Progress.DirCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt)
               .FoldersRemoved = SyncFilesRoot.Progress.DirCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel)
               .FoldersScanned = SyncFilesRoot.Progress.DirCounts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan)
               .LocalDeltaBytes = LocalDeltaBytes
               .NumErrors = SyncFilesRoot.Progress.Counts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError)
               .NumExceptions = SyncFilesRoot.Progress.Counts(StatsType, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterExcept)
               If RelItem Is Nothing Then
                  .RelationId = 0
               Else
                  .RelationId = RelItem.Id
               End If
               .ScheduleId = SyncFilesRoot.cSyncCommon.ScheduleId
               .Server = SyncFilesRoot.SPIMsgManager.cSPI.SPI_GetComputerName()
               .SourceBytes = SourceBytes
               .SourceBytesForDelta = DeltaBytes
               .StartTime = SyncFilesRoot.Progress(StatsType)
               .UserId = SyncFilesRoot.UserId

               ' File level fields are not used for job totals.
               .RootNum = 0
               .Subfolder = ""
               .FileName = ""
               .IsSource = False
               .UsedDeltas = False
               .FileAction = 0
            End With

            SyncFilesRoot.cSyncDBAccess.Tables.JobStatistics.AddJobStatisticsRow(DataRow)
            SyncFilesRoot.NumPendingUpdates = SyncFilesRoot.NumPendingUpdates + 1
         End If
      Catch ex As Exception
         SyncFilesRoot.AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      End Try

      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub

   ''' <summary>
   ''' Recomputes the daily cutoff, then either schedules a retry after a failure or marks the row
   ''' done or held. It copies last-run figures, calls Reschedule for repeating non-monitor
   ''' schedules, clears the fail count and flags, saves and broadcasts. A retry jumps past all
   ''' later steps to the label at the end.
   ''' </summary>
   Private Sub UpdateStatusAndReschedule()
      Dim eLevel As SPICommon.EventSeverity
      Dim eCat As SPICommon.EventCategory
      Dim iRoutine As Integer
      Dim EventDescription As String = ""
      Dim dNextExec As Date
      Dim NumFails As Short
      Dim oEvd As Boolean
      Dim monDataRow As DBTables.SchedulesRow
      Dim dNextRepSched As Date

      Try
         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.UpdateStatusAndReschedule", -2)

         'Load the object-specific information before performing a reschedule.
         oEvd = SyncFilesRoot.cSyncDBAccess.Tables.EnforceConstraints
         SyncFilesRoot.cSyncDBAccess.Tables.EnforceConstraints = False
         SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.DesktopFolders, False, 0)
         SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.Schedules, False, 0)
         SyncFilesRoot.cSyncDBAccess.Tables.EnforceConstraints = oEvd

         monDataRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
         If monDataRow Is Nothing Then
            Throw New Exception(String.Format(SyncFilesRoot.SPIMsgManager.SPI_Msg(574), SyncFilesRoot.cSyncCommon.ScheduleId))
         End If

         With monDataRow
            ' Determine when the daily terminate time occurs
            SyncFilesRoot.DailyTermTime = New Date(2089, 8, 15)
            SyncFilesRoot.CancelCopiesAtIntervalEnd = Not ((.Flags And SyncCommon.SchedulesFlags.ssschedHoldCancelsLastInterval) = 0)

            ' The same daily terminate logic as in InitializeRelSet, recomputed here so a changed
            ' schedule takes effect.
            If (.Flags And SyncCommon.SchedulesFlags.ssschedUseDailyTerminateTime) <> 0 Then
               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Using daily termination time.", True, True)

               'Set the Job to expire after this time despite the "repeat until" expiration date.
               SyncFilesRoot.DailyTermTime = Date.Today.AddSeconds(.Terminate.TimeOfDay.TotalSeconds())
               'If the DailyTermTime has already passed for the day, then push it back 24 hours.
               If SyncFilesRoot.DailyTermTime <= Now Then SyncFilesRoot.DailyTermTime = SyncFilesRoot.DailyTermTime.AddDays(1)
            End If

            'Check to see when the repetitions of this schedule end.
            If .Repeat <> 0 Then
               'The schedule is a repeated poll.
               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Repeating schedule.", True, True)
               ' RepeatUntil is added as seconds and compared with RunTime on the same scale.
               ' Example: RunTime 79200 with RepeatUntil 21600 means the repeats run past
               ' midnight, ending 21600 seconds into the day after NextExecution's date. A
               ' RepeatUntil of 0 ends at midnight; other values end today.
               If .RepeatUntil < .RunTime Then
                  'The schedule repeats past midnight and past the original run time.
                  dNextRepSched = .NextExecution.Date.AddDays(1).AddSeconds(.RepeatUntil)
               ElseIf .RepeatUntil = 0 Then
                  'The schedule repeats until midnight.
                  dNextRepSched = Date.Today.AddDays(1)
               Else
                  'The schedule repeats up to a point during some time in the day.
                  dNextRepSched = Date.Today.AddSeconds(.RepeatUntil)
               End If
               ' The earlier of the repeat end and the daily terminate time becomes the cutoff.
               If dNextRepSched < SyncFilesRoot.DailyTermTime Then SyncFilesRoot.DailyTermTime = dNextRepSched
            End If

            ' Retries happen only after an aborted relation or invalidated paths, outside
            ' screen-summary preview and when the job was not canceled.
            If SyncFilesRoot.AnyRelationAborted OrElse SyncFilesRoot.JobPathsInvalidated > 0 Then
               If SyncFilesRoot.SyncRunMode <> SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary AndAlso SyncFilesRoot.cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.ssstsCancel Then

                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Job failure detected. AnyRelationAborted=" & _
                                            SyncFilesRoot.AnyRelationAborted & ", JobPathsInvalidated=" & _
                                            SyncFilesRoot.JobPathsInvalidated, True, True)
                  ' Do not reschedule if set to forever and a failure occurs
                  If .FailCount < .RetryCount AndAlso .RetryCount <> 0 Then
                     'We still have retries remaining.
                     SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("We have retries remaining.", True, True)
                     ' The retry waits RetryWait seconds, or 10 minutes when that is 0. Monitors
                     ' that have already failed more than 5 times always wait 10 minutes.
                     If .RetryWait <> 0 Then
                        dNextExec = Now.AddSeconds(.RetryWait)
                     Else
                        dNextExec = Now.AddMinutes(10)
                     End If

                     ' Do a longer minimum wait time for Monitors if they keep
                     ' getting into the repeat reschedule loop.
                     If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor AndAlso .FailCount > 5 Then
                        dNextExec = Now.AddMinutes(10)
                     End If

                     ' Only schedule a retry event if it is within the terminate time
                     If (.Flags And SyncCommon.SchedulesFlags.ssschedUseDailyTerminateTime) = 0 AndAlso .Repeat = 0 OrElse dNextExec < SyncFilesRoot.DailyTermTime Then
                        ' Increment the number of failures encountered
                        NumFails = .FailCount + 1
                        .Status = "W"
                        .NextExecution = dNextExec
                        .FailCount = NumFails
                        SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Schedule/Monitor Status=" & .Status, True, True)
                        SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.Schedules)

                        SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevHiInfo, SPICommon.EventCategory.ssecMinorReset, SyncFilesRoot.SPIMsgManager.SPI_Msg(601, .ScheduleName, .NextExecution.ToString, NumFails.ToString), "", False, "", False, 0, 0, -1, False, True)

                        SyncFilesRoot.SendRecScheduleChanged(monDataRow)
                        ' Skips the rest of this method, including the fail-count reset, so the
                        ' incremented FailCount is kept for the next retry decision.
                        GoTo DoneWithAllRescheduling
                     End If
                  End If
               End If
            End If

            ' Default status after a run. Monitors and held schedules override it below.
            .Status = "D"

            If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then
               SyncFilesRoot.AnyRelationAborted = False

               SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Monitor SystemShutdown = " & SyncFilesRoot.SystemShutdown, True, True)

               ' Monitors are made due again at once, or after 2 * 60 = 120 seconds during system
               ' shutdown. Only a shutdown cancel leaves them waiting ("W"); any other ending
               ' holds them ("H").
               If SyncFilesRoot.SystemShutdown Then
                  .NextExecution = Now.AddSeconds(2 * 60)
               Else
                  .NextExecution = Now
               End If

               If SyncFilesRoot.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.ssstsCancel Then

                  If SyncFilesRoot.SystemShutdown Then
                     SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Job canceling due to SystemShutdown", True, True)
                     .Status = "W"
                  Else
                     SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Job canceling due to normal cancel behavior", True, True)
                     .Status = "H"
                  End If
               Else
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Job canceling for unknown reason. SyncStatus=" & SyncFilesRoot.cSyncCommon.SyncStatus.ToString(), True, True)
                  .Status = "H"
               End If
            Else
               ' Send the schedule back to hold status if set to hold during execution
               If (.Flags And SyncCommon.SchedulesFlags.ssschedOnHold) Then
                  SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Job was originally on hold", True, True)
                  .Status = "H"
                  .Flags = .Flags And Not SyncCommon.SchedulesFlags.ssschedOnHold
               End If
            End If

            If SyncFilesRoot.SyncRunMode <> SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary Then
               ' Last-run figures are recorded only for runs with no aborted relation or
               ' invalidated paths. Bytes per second divides by duration + 1, as in
               ' WriteStatistics.
               If Not SyncFilesRoot.AnyRelationAborted AndAlso SyncFilesRoot.JobPathsInvalidated = 0 Then
                  .LastNumFilesScanned = SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterScan)
                  .LastNumFiles = SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAdd) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterDel) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterRep) + SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssAgntCounterAlt)
                  .LastCompleted = Date.UtcNow
                  .LastDuration = .LastCompleted.Subtract(SyncFilesRoot.Progress(MSPISyncProgress.ProgressTypes.eJob)).TotalSeconds
                  .LastBytesPerSecond = SyncFilesRoot.Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob) / (.LastDuration + 1)
               End If

               If .Repeat <> 0 OrElse .SchedInterval <> 0 Then
                  ' eLevel starts at 0, so the event further down is logged only if Reschedule
                  ' leaves a nonzero level. Monitors are never rescheduled here.
                  If SyncFilesRoot.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.ssotMonitor Then MSPISyncScheduling.Reschedule(eLevel, eCat, EventDescription, monDataRow, False)
               End If
            End If

            ' Reset the failcount since we are no longer in a pending failure state
            .FailCount = CType(0, Short)
            ' The deleted and DR-agent-status flags are cleared with the fail count before the row
            ' is saved and broadcast.
            .Flags = .Flags And Not (SyncCommon.SchedulesFlags.ssschedDeleted Or SyncCommon.SchedulesFlags.ssschedInDRAgentStatus)
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Schedule/Monitor Status=" & .Status, True, True)
            SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.Schedules)
            If eLevel Then
               SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrClear()
               SyncFilesRoot.cSyncCommon.LogEvent(eLevel, eCat, EventDescription, "", False, "", False, 0, 0, -1, False, True)
            End If
            SyncFilesRoot.SendRecScheduleChanged(monDataRow)

         End With
      Catch ex As Exception
         ' Failures are logged as fatal. The routine pop below still runs, because the label
         ' follows the Try block.
         SyncFilesRoot.SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
         SyncFilesRoot.cSyncCommon.LogEvent(SPICommon.EventSeverity.ssevFatal, SPICommon.EventCategory.ssecGeneral, SyncFilesRoot.SPIMsgManager.SPI_Msg(603), "", False, "", False, 0, 0, -1, False, True)
      End Try

DoneWithAllRescheduling:
      SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)
   End Sub

   ''' <summary>
   ''' Linear search from slot 1, returning the first match. When the id is not present, the
   ''' function returns its default, 0.
   ''' </summary>
   Public Function FindRelIndexFromId(ByVal RelationId As Integer) As Integer
      Dim iIdx As Integer
      For iIdx = 1 To UBound(m_RelationIds)
         If m_RelationIds(iIdx) = RelationId Then
            FindRelIndexFromId = iIdx
            Exit For
         End If
      Next iIdx
   End Function

#Region " IDisposable "

   ''' <summary>
   ''' Calls the cleanup overload with FromFinalize False, which does the full teardown, then
   ''' suppresses finalization.
   ''' </summary>
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(ByVal FromFinalize As Boolean) below.
      Dispose(False)
      GC.SuppressFinalize(Me)
   End Sub

   Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
      Dim iRoutine As Integer
      Dim DefRow As DBTables.SchedulesRow

      Try
         ' With FromFinalize True, only a log line is written, without pushing a routine.
         If FromFinalize Then
            'Do not call SPI_RoutinePush.  This is outside of the stack.
            SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("SPIRelationSet.Finalize called", True, True)
            Return
         End If

         iRoutine = SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePush("SPIRelationSet.Dispose", -2)

         ' Cleanup is needed only when relations were loaded. In the preview modes an error-free
         ' run deletes its job log records, and a job-definition preview puts its schedule row
         ' back to waiting, or to held or deleted according to its flags.
         If m_NumRelItems > 0 Then
            If SyncFilesRoot.Progress IsNot Nothing Then
               If SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobReports OrElse SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary Then
                  If SyncFilesRoot.Progress.Counts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ssagntCounterError) = 0 Then
                     SyncFilesRoot.cAdoNet.ExecuteCmd("DelJobLogByExecId", CommandType.StoredProcedure, 600, New Object() {SyncFilesRoot.cSyncCommon.ExecId}, New String() {"@paramExecId"}, Nothing, False)

                  End If
               End If
            End If
            If (SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobReports OrElse SyncFilesRoot.SyncRunMode = SyncCommon.SyncRunModes.ssrmPreviewJobScreenSummary) Then
               If SyncFilesRoot.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.ssotJobDefinition Then

                  SyncFilesRoot.cSyncDBAccess.DataAdapterFill(SyncFilesRoot.cSyncDBAccess.Tables.Schedules, False, 0)
                  DefRow = SyncFilesRoot.cSyncDBAccess.Tables.Schedules.FindByScheduleId(SyncFilesRoot.cSyncCommon.ScheduleId)
                  If DefRow Is Nothing Then
                     SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrAttach(1009, SyncFilesRoot.SPIMsgManager.SPI_Msg(574, SyncFilesRoot.cSyncCommon.ScheduleId), True, False, -1, False, SPICommon.EventSeverity.ssevDebug, SPICommon.EventCategory.ssecGeneral, Nothing, "")
                     SyncFilesRoot.SPIMsgManager.cSPI.SPI_ErrRaise()
                  End If
                  With DefRow
                     ' The busy process id is cleared with the status, so the schedule no longer
                     ' appears to be running. The hold flag is checked before the deleted flag,
                     ' and each is cleared once it has been applied.
                     .Status = "W"
                     .BusyProcessId = 0
                     ' Set to Hold when inactive
                     If (.Flags And SyncCommon.SchedulesFlags.ssschedOnHold) Then
                        .Status = "H"
                        .Flags = .Flags And Not SyncCommon.SchedulesFlags.ssschedOnHold
                     ElseIf .Flags And SyncCommon.SchedulesFlags.ssschedDeleted Then
                        .Status = "D"
                        .Flags = .Flags And Not SyncCommon.SchedulesFlags.ssschedDeleted
                     End If

                     SyncFilesRoot.SPIMsgManager.cSPI.cSPILog.InsertMsg("Schedule/Monitor Status=" & .Status, True, True)
                  End With

                  SyncFilesRoot.cSyncDBAccess.DataAdapterUpdate(SyncFilesRoot.cSyncDBAccess.Tables.Schedules)
                  SyncFilesRoot.SendRecScheduleChanged(DefRow)

               End If
            End If
         End If
         ' Destructor runs on every non-finalizer path that reaches this point. An exception
         ' earlier in the block skips it and is reported through SPI_DebugNotify.
         Destructor()
         SyncFilesRoot.SPIMsgManager.cSPI.SPI_RoutinePop(iRoutine)

      Catch ex As Exception
         SyncFilesRoot.SPIMsgManager.SPI_AssertErrAttach(ex, "", "")

         SyncFilesRoot.SPIMsgManager.cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
      End Try

   End Sub

#End Region

#End Region

End Class
End Namespace

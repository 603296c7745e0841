' Brings the local database held by cSyncDBAccess into line with the imported tables passed in as
' ImportDB, and holds the DB update lock for the whole run. Each local table involved is first
' refilled and then handled in a fixed order. Licenses are replaced outright. Most other tables
' get a prune step, which deletes local rows whose key is absent from the import, and then an
' upsert step, which finds each imported row by key, creates it if missing, copies its columns and
' writes the table. Some endpoint-local values survive the copy: selected MELRADEX_Control items,
' relation runtime columns and two relation flag bits, the RootPathChanged bit, and this machine's
' SID. Relations whose root paths, rules, rule paths or job steps changed are gathered in a set
' and flagged for a root path scan after the Security rows are rebuilt, and prune steps that can
' affect child tables save and refill those children before the children's own turn.
Imports System.Threading
Imports System.Windows
Imports Microsoft.VisualBasic.ApplicationServices
Imports DorleTra
Imports SPICommonSource
Imports SyviRel
Imports SyncCLClient
Imports SyncCommonLib
Imports SyncDBLib
Imports SyncObjSecurityLib
Imports SPIFileIOShared

Partial Module SyncEndpointGlobals

   ''' <summary>
   ''' The whole body runs between LockDBUpdates and the ReleaseMutex on g_LockDBUpdates in the
   ''' Finally block. Tables are written one at a time as each step finishes, so an exception
   ''' partway through leaves the earlier tables already written.
   ''' </summary>
   Private Sub PerformLocalUpdates(ByVal ImportDB As DBTables)
      Const cProcName As String = "PerformLocalUpdates"
      ' Declared outside the Try so that the Finally block can pass it to SPI_RoutinePop.
      Dim RoutineId As Integer
      Try
         ' The RoutineId returned here must be passed to SPI_RoutinePop in the Finally block, so push and
         ' pop stay paired on every path.
         RoutineId = cSPI.SPI_RoutinePush("SyncEndpointGlobals." & cProcName, -2)
         ' Taken before any table is touched. The Finally block releases g_LockDBUpdates, so a
         ' rethrown exception still reaches the release.
         LockDBUpdates()
         With cSyncDBAccess
            ' Constraint checking is off while the tables are refilled one by one, so relations or
            ' unique keys between these typed tables are not checked against partly loaded data
            ' until every table is in.
            .Tables.EnforceConstraints = False
            ' Every table that a later step reads or prunes is reloaded from the local database
            ' here. Each Find and each prune query below therefore works on the currently stored
            ' rows rather than on whatever the shared DataSet held before.
            .DataAdapterFill(.Tables.AgentConfigs, False, 0)
            .DataAdapterFill(.Tables.AgentConnections, False, 0)
            .DataAdapterFill(.Tables.AlertDefns, False, 0)
            .DataAdapterFill(.Tables.AlertFilters, False, 0)
            .DataAdapterFill(.Tables.Alerts, False, 0)
            .DataAdapterFill(.Tables.ArchiveRuleIntervals, False, 0)
            .DataAdapterFill(.Tables.ArchiveRules, False, 0)
            .DataAdapterFill(.Tables.DesktopFolders, False, 0)
            .DataAdapterFill(.Tables.JobDefinitions, False, 0)
            .DataAdapterFill(.Tables.Licenses, False, 0)
            .DataAdapterFill(.Tables.MonitorIntervals, False, 0)
            .DataAdapterFill(.Tables.PriorityDefinitions, False, 0)
            .DataAdapterFill(.Tables.RelationRoots, False, 0)
            .DataAdapterFill(.Tables.RelationRulePaths, False, 0)
            .DataAdapterFill(.Tables.RelationRules, False, 0)
            .DataAdapterFill(.Tables.RootPaths, False, 0)
            .DataAdapterFill(.Tables.Schedules, False, 0)
            .DataAdapterFill(.Tables.Security, False, 0)
            .DataAdapterFill(.Tables.Servers, False, 0)
            .DataAdapterFill(.Tables.SmtpProfiles, False, 0)
            .DataAdapterFill(.Tables.MELRADEX_Control, False, 0)
            ' Turning the checks back on validates all loaded rows at once. If they break a
            ' constraint of the typed DataSet, ADO.NET throws here, before any local row has been
            ' changed.
            .Tables.EnforceConstraints = True
         End With

         'Use the same GUID as the Master DB
         Dim MasterDBGuid As Guid = New Guid(cSyncCommon.GetDatabaseGUID(False))

         'Copy the Master DB tables into our local DB
         For Each LicenseRow As DBTables.LicensesRow In cSyncDBAccess.Tables.Licenses
            ' Delete on a freshly filled, Unchanged row only marks it Deleted and leaves it in the
            ' collection, so this For Each can keep enumerating while every local license is
            ' marked for removal.
            LicenseRow.Delete()
         Next

         ' The deletions are written first, so the local license rows are gone from the database
         ' before the imported ones go in. With no local licenses, this update has nothing to
         ' send.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)
         ' Licenses are the only table replaced wholesale: every imported row is copied in, with
         ' no key matching and no preserved local values.
         SPIAdoNet.CopyDataTable(ImportDB.Licenses, cSyncDBAccess.Tables.Licenses)
         ' The second update writes the rows just copied in.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)

         With cSyncDBAccess.Tables.DesktopFolders
            For Each DBRow1 As DBTables.DesktopFoldersRow In ImportDB.DesktopFolders
               ' This is the upsert pattern used for most tables from here on. The key is looked
               ' up in the local table; if it is absent, a detached row carrying only the key is
               ' built, the remaining columns are copied, and the row is attached afterwards.
               Dim DBRow2 As DBTables.DesktopFoldersRow = .FindByDesktopFolderId(DBRow1.DesktopFolderId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .NewDesktopFoldersRow
                  DBRow2.DesktopFolderId = DBRow1.DesktopFolderId
               End If
               DBRow2.Flags = DBRow1.Flags
               DBRow2.FolderDescription = DBRow1.FolderDescription
               DBRow2.FolderName = DBRow1.FolderName
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.NextSecurityId = DBRow1.NextSecurityId
               ' A row from NewDesktopFoldersRow stays Detached until it is added, which is how
               ' the loop tells a new folder from one it found.
               If DBRow2.RowState = DataRowState.Detached Then
                  cSyncDBAccess.Tables.DesktopFolders.AddDesktopFoldersRow(DBRow2)
               Else
                  ' AcceptChanges marks the found folder Unchanged, with the copied values as its
                  ' current and original version. The update below therefore sends only newly
                  ' added folders, and existing folders keep the copied values in memory only.
                  DBRow2.AcceptChanges()
               End If
            Next
         End With
         ' Written before Schedules and RelationRoots, whose rows copy a DesktopFolderId value.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.DesktopFolders)

         'Copy any Master DB settings
         With cSyncDBAccess
            For Each DBRow1 As DBTables.MELRADEX_ControlRow In ImportDB.MELRADEX_Control
               ' Control rows are matched by ItemName. An item missing locally is always created
               ' from the import, even when its name falls under the exclusions below, because the
               ' exclusions apply only when a local row already exists.
               Dim DBRow2 As DBTables.MELRADEX_ControlRow = .Tables.MELRADEX_Control.FindByItemName(DBRow1.ItemName)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.MELRADEX_Control.NewMELRADEX_ControlRow
                  DBRow2.ItemName = DBRow1.ItemName
               Else
                  ' For an existing item, ExecId, Token and any name starting with Last, NodeId,
                  ' Jrnl. or USN. keep their local values, because Continue For skips both the
                  ' copy and the add. Example: a local LastRunTime stays as it is, while a local
                  ' item named Retention takes every imported column.
                  Select Case DBRow2.ItemName
                     Case "ExecId", "Token" 'Do not copy these items down from the master, leave them alone
                        Continue For
                     Case Else 'also need to check for other EP specific configurations
                        If DBRow2.ItemName.StartsWith("Last") OrElse DBRow2.ItemName.StartsWith("NodeId") OrElse DBRow2.ItemName.StartsWith("Jrnl.") OrElse DBRow2.ItemName.StartsWith("USN.") Then Continue For
                  End Select
               End If
               ' All value columns are copied whichever one the item actually uses, so every slot
               ' of a matched item mirrors the import.
               DBRow2.CurrencyValue = DBRow1.CurrencyValue
               DBRow2.DateValue = DBRow1.DateValue
               DBRow2.FloatValue = DBRow1.FloatValue
               DBRow2.IntegerValue = DBRow1.IntegerValue
               DBRow2.Integer2Value = DBRow1.Integer2Value
               DBRow2.ItemDescription = DBRow1.ItemDescription
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.StringValue = DBRow1.StringValue
               If DBRow2.RowState = DataRowState.Detached Then .Tables.MELRADEX_Control.AddMELRADEX_ControlRow(DBRow2)
            Next
         End With
         ' New and changed control items are written in this one update.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MELRADEX_Control)

         'Now set the local and remote Database GUID's to the same
         g_LocalDBGuid = New Guid(cSyncCommon.GetDatabaseGUID(True))
         ' After this line the local and remote GUID globals hold the same value, read after the
         ' control items were written.
         g_RemoteDBGuid = g_LocalDBGuid
         ' Taken now but used only by the Schedules prune further down. It lists every imported
         ' ScheduleId.
         Dim ScheduleIds As List(Of Integer) = (From s As DBTables.SchedulesRow In ImportDB.Schedules Select s.ScheduleId).ToList
         Dim SmtpProfileIds As List(Of String) = (From s As DBTables.SmtpProfilesRow In ImportDB.SmtpProfiles Select s.SMTPProfileId).ToList
         ' This is the prune pattern: a local row whose key is not in the import's key list is
         ' dropped. The query is lazy, so the next line turns it into a list before any row is
         ' deleted, because re-running it over a table with Deleted rows would read their columns
         ' and throw.
         Dim DeleteSmtpProfiles As System.Collections.Generic.IEnumerable(Of DBTables.SmtpProfilesRow) = From s As DBTables.SmtpProfilesRow In cSyncDBAccess.Tables.SmtpProfiles Where SmtpProfileIds.Contains(s.SMTPProfileId) = False
         Dim DeleteSmtpProfilesList As List(Of DBTables.SmtpProfilesRow) = (From s As DBTables.SmtpProfilesRow In DeleteSmtpProfiles Select s).ToList
         ' When nothing is dropped, this step neither logs nor writes the table.
         If DeleteSmtpProfilesList.Count > 0 Then
            For Each DB4Row1 As DBTables.SmtpProfilesRow In DeleteSmtpProfilesList
               ' The interpolated message is built only when logging is active, because the
               ' single-line If skips the whole call otherwise.
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped SmtpProfile for ProfileId={DB4Row1.SMTPProfileId}", True, True)
               DB4Row1.Delete()
            Next
            ' Writes only the removals. The upsert below writes the table a second time.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SmtpProfiles)
         End If
         With cSyncDBAccess.Tables
            For Each DBRow1 As DBTables.SmtpProfilesRow In ImportDB.SmtpProfiles
               ' Matched by SMTPProfileId. Every listed column comes from the import, so local
               ' edits to an existing profile are overwritten.
               Dim DBRow2 As DBTables.SmtpProfilesRow = .SmtpProfiles.FindBySMTPProfileId(DBRow1.SMTPProfileId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .SmtpProfiles.NewSmtpProfilesRow
                  DBRow2.SMTPProfileId = DBRow1.SMTPProfileId
               End If
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.Flags = DBRow1.Flags
               DBRow2.ProfileName = DBRow1.ProfileName
               DBRow2.ReplyAddress = DBRow1.ReplyAddress
               DBRow2.SenderAddress = DBRow1.SenderAddress
               DBRow2.SenderName = DBRow1.SenderName
               DBRow2.SmtpAddress = DBRow1.SmtpAddress
               DBRow2.SmtpPort = DBRow1.SmtpPort
               DBRow2.SmtpRegister1 = DBRow1.SmtpRegister1
               DBRow2.SmtpRegister2 = DBRow1.SmtpRegister2
               If DBRow2.RowState = DataRowState.Detached Then .SmtpProfiles.AddSmtpProfilesRow(DBRow2)
            Next
         End With
         ' Profiles are written before AlertDefns, whose rows each copy an SMTPProfileId.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SmtpProfiles)

         ' Alert definitions follow the same prune-then-upsert pattern, keyed by AlertDefnId.
         Dim AlertDefnIds As List(Of String) = (From s As DBTables.AlertDefnsRow In ImportDB.AlertDefns Select s.AlertDefnId).ToList
         Dim DeleteAlertDefns As System.Collections.Generic.IEnumerable(Of DBTables.AlertDefnsRow) = From s As DBTables.AlertDefnsRow In cSyncDBAccess.Tables.AlertDefns Where AlertDefnIds.Contains(s.AlertDefnId) = False
         Dim DeleteAlertDefnsList As List(Of DBTables.AlertDefnsRow) = (From s As DBTables.AlertDefnsRow In DeleteAlertDefns Select s).ToList
         If DeleteAlertDefnsList.Count > 0 Then
            For Each DB4Row1 As DBTables.AlertDefnsRow In DeleteAlertDefnsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped AlertDefns for AlertDefnId={DB4Row1.AlertDefnId}", True, True)
               DB4Row1.Delete()
            Next
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertDefns)
         End If
         With cSyncDBAccess.Tables
            For Each DBRow1 As DBTables.AlertDefnsRow In ImportDB.AlertDefns
               Dim DBRow2 As DBTables.AlertDefnsRow = .AlertDefns.FindByAlertDefnId(DBRow1.AlertDefnId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .AlertDefns.NewAlertDefnsRow
                  DBRow2.AlertDefnId = DBRow1.AlertDefnId
               End If
               DBRow2.AlertAddress = DBRow1.AlertAddress
               DBRow2.AlertName = DBRow1.AlertName
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.Flags = DBRow1.Flags
               DBRow2.SMTPProfileId = DBRow1.SMTPProfileId
               If DBRow2.RowState = DataRowState.Detached Then .AlertDefns.AddAlertDefnsRow(DBRow2)
            Next
         End With
         ' Alert definitions are written before AlertFilters, whose rows copy an AlertDefnId.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertDefns)

         ' AlertFilters copy AlertDefnId, RelationId and ScheduleId values as they are. This step
         ' does not check that those ids exist locally.
         Dim AlertFilterIds As List(Of String) = (From s As DBTables.AlertFiltersRow In ImportDB.AlertFilters Select s.AlertFilterId).ToList
         Dim DeleteAlertFilters As System.Collections.Generic.IEnumerable(Of DBTables.AlertFiltersRow) = From s As DBTables.AlertFiltersRow In cSyncDBAccess.Tables.AlertFilters Where AlertFilterIds.Contains(s.AlertFilterId) = False
         Dim DeleteAlertFiltersList As List(Of DBTables.AlertFiltersRow) = (From s As DBTables.AlertFiltersRow In DeleteAlertFilters Select s).ToList
         If DeleteAlertFiltersList.Count > 0 Then
            For Each DB4Row1 As DBTables.AlertFiltersRow In DeleteAlertFiltersList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped AlertFilters for AlertFilterId={DB4Row1.AlertFilterId}", True, True)
               DB4Row1.Delete()
            Next
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertFilters)
         End If
         With cSyncDBAccess.Tables
            For Each DBRow1 As DBTables.AlertFiltersRow In ImportDB.AlertFilters
               Dim DBRow2 As DBTables.AlertFiltersRow = .AlertFilters.FindByAlertFilterId(DBRow1.AlertFilterId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .AlertFilters.NewAlertFiltersRow
                  DBRow2.AlertFilterId = DBRow1.AlertFilterId
               End If
               DBRow2.AlertDefnId = DBRow1.AlertDefnId
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.FilterType = DBRow1.FilterType
               DBRow2.FilterValue = DBRow1.FilterValue
               DBRow2.Flags = DBRow1.Flags
               DBRow2.RelationId = DBRow1.RelationId
               DBRow2.ScheduleId = DBRow1.ScheduleId
               If DBRow2.RowState = DataRowState.Detached Then .AlertFilters.AddAlertFiltersRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertFilters)

         ' Alerts are pruned and upserted by AlertId like the tables above. Every column,
         ' including IsResolved and ResolvedByUser, comes from the import.
         Dim AlertIds As List(Of Integer) = (From s As DBTables.AlertsRow In ImportDB.Alerts Select s.AlertId).ToList
         Dim DeleteAlerts As System.Collections.Generic.IEnumerable(Of DBTables.AlertsRow) = From s As DBTables.AlertsRow In cSyncDBAccess.Tables.Alerts Where AlertIds.Contains(s.AlertId) = False
         Dim DeleteAlertsList As List(Of DBTables.AlertsRow) = (From s As DBTables.AlertsRow In DeleteAlerts Select s).ToList
         If DeleteAlertsList.Count > 0 Then
            For Each DB4Row1 As DBTables.AlertsRow In DeleteAlertsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped Alerts for AlertId={DB4Row1.AlertId}", True, True)
               DB4Row1.Delete()
            Next
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Alerts)
         End If
         With cSyncDBAccess.Tables
            ' Every imported alert is upserted, while alerts known only locally were removed by
            ' the prune just above.
            For Each DBRow1 As DBTables.AlertsRow In ImportDB.Alerts
               Dim DBRow2 As DBTables.AlertsRow = .Alerts.FindByAlertId(DBRow1.AlertId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Alerts.NewAlertsRow
                  DBRow2.AlertId = DBRow1.AlertId
               End If
               DBRow2.AlertId = DBRow1.AlertId
               DBRow2.AlertType = DBRow1.AlertType
               DBRow2.DestRootId = DBRow1.DestRootId
               DBRow2.DisplayPath = DBRow1.DisplayPath
               DBRow2.EventCategory = DBRow1.EventCategory
               DBRow2.EventSeverity = DBRow1.EventSeverity
               DBRow2.EventTime = DBRow1.EventTime
               DBRow2.FileName = DBRow1.FileName
               DBRow2.Flags = DBRow1.Flags
               DBRow2.IsResolved = DBRow1.IsResolved
               DBRow2.LastError = DBRow1.LastError
               DBRow2.Message = DBRow1.Message
               DBRow2.NodeId = DBRow1.NodeId
               DBRow2.RelationId = DBRow1.RelationId
               DBRow2.ReportTime = DBRow1.ReportTime
               DBRow2.ResolvedByUser = DBRow1.ResolvedByUser
               DBRow2.ScheduleId = DBRow1.ScheduleId
               DBRow2.SourceRootId = DBRow1.SourceRootId
               If DBRow2.RowState = DataRowState.Detached Then .Alerts.AddAlertsRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Alerts)

         ' Uses the ScheduleIds list gathered earlier from ImportDB.Schedules.
         Dim DeleteSchedules As System.Collections.Generic.IEnumerable(Of DBTables.SchedulesRow) = From s As DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules Where ScheduleIds.Contains(s.ScheduleId) = False
         Dim DeleteSchedulesList As List(Of DBTables.SchedulesRow) = (From s As DBTables.SchedulesRow In DeleteSchedules Select s).ToList
         If DeleteSchedulesList.Count > 0 Then
            For Each DB4Row1 As DBTables.SchedulesRow In DeleteSchedulesList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped Schedule for ScheduleId={DB4Row1.ScheduleId}", True, True)
               DB4Row1.Delete()
            Next
            ' The schedule removals are saved first, and JobDefinitions is then refilled so its
            ' in-memory rows match what the database holds once those schedules are gone.
            SaveDB()
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions, False, 0) 'fill again
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.SchedulesRow In ImportDB.Schedules.Rows
               Dim DBRow2 As DBTables.SchedulesRow = .Tables.Schedules.FindByScheduleId(DBRow1.ScheduleId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.Schedules.NewSchedulesRow
                  DBRow2.ScheduleId = DBRow1.ScheduleId
               End If
               ' Every schedule column is overwritten from the import, including the Busy and Last
               ' runtime columns and NextExecution. Unlike RelationRoots below, a schedule keeps
               ' no local runtime state.
               DBRow2.BusyAgentId = DBRow1.BusyAgentId
               DBRow2.BusyMachine = DBRow1.BusyMachine
               DBRow2.BusyProcessId = DBRow1.BusyProcessId
               DBRow2.Days = DBRow1.Days
               DBRow2.Description = DBRow1.Description
               DBRow2.DesktopFolderId = DBRow1.DesktopFolderId
               DBRow2.EventLogLevel = DBRow1.EventLogLevel
               DBRow2.ExecId = DBRow1.ExecId
               DBRow2.FailCount = DBRow1.FailCount
               DBRow2.FilterFileSize = DBRow1.FilterFileSize
               DBRow2.Flags = DBRow1.Flags
               With DBRow2
                  DBRow2.JobKey = DBRow1.JobKey
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .LastBytesPerSecond = DBRow1.LastBytesPerSecond
                  .LastCompleted = DBRow1.LastCompleted
                  .LastDuration = DBRow1.LastDuration
                  .LastNumFiles = DBRow1.LastNumFiles
                  .LastNumFilesScanned = DBRow1.LastNumFilesScanned
                  .LastStarted = DBRow1.LastStarted
                  .LoggingLevel = DBRow1.LoggingLevel
                  .LogPath = DBRow1.LogPath
                  .MaxErrorForScript = DBRow1.MaxErrorForScript
                  .Months = DBRow1.Months
                  .NextExecution = DBRow1.NextExecution
                  .NextSchedExec = DBRow1.NextSchedExec
                  .NextSecurityId = DBRow1.NextSecurityId
                  .PriorityId = DBRow1.PriorityId
                  .Repeat = DBRow1.Repeat
                  .RepeatInterval = DBRow1.RepeatInterval
                  .RepeatUntil = DBRow1.RepeatUntil
                  .RetryCount = DBRow1.RetryCount
                  .RetryWait = DBRow1.RetryWait
                  .RunTime = DBRow1.RunTime
                  .SchedInterval = DBRow1.SchedInterval
                  .SchedServer = DBRow1.SchedServer
                  .ScheduleName = DBRow1.ScheduleName
                  .SchedulerUsed = DBRow1.SchedulerUsed
                  .ScheduleType = DBRow1.ScheduleType
                  .ScriptOnFinish = DBRow1.ScriptOnFinish
                  .ScriptOnStart = DBRow1.ScriptOnStart
                  .ScriptWait = DBRow1.ScriptWait
                  .StatsResetInterval = DBRow1.StatsResetInterval
                  .Status = DBRow1.Status
                  .Terminate = DBRow1.Terminate
                  .UserId = DBRow1.UserId
                  .Weekdays = DBRow1.Weekdays
                  .Weeks = DBRow1.Weeks
               End With
               If DBRow2.RowState = DataRowState.Detached Then .Tables.Schedules.AddSchedulesRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)

         'Now update the RelationRoots, RelationRules, RelationRulesPaths, and RootPaths
         Dim RelationIds As List(Of Integer) = (From r As DBTables.RelationRootsRow In ImportDB.RelationRoots Select r.RelationId).ToList
         Dim DeleteRelationRoots As System.Collections.Generic.IEnumerable(Of DBTables.RelationRootsRow) = From s As DBTables.RelationRootsRow In cSyncDBAccess.Tables.RelationRoots Where RelationIds.Contains(s.RelationId) = False
         Dim DeleteRelationRootsList As List(Of DBTables.RelationRootsRow) = (From s As DBTables.RelationRootsRow In DeleteRelationRoots Select s).ToList
         If DeleteRelationRootsList.Count > 0 Then
            For Each DB4Row1 As DBTables.RelationRootsRow In DeleteRelationRootsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped RelationRoot for RelationId={DB4Row1.RelationId}", True, True)
               DB4Row1.Delete()
            Next
            ' Dropped relations are saved first. RelationRulePaths, RelationRules and RootPaths
            ' are then refilled, so their later prune passes see the database as it stands after
            ' those relations are gone.
            SaveDB()
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRulePaths, False, 0)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRules, False, 0)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths, False, 0)
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.RelationRootsRow In ImportDB.RelationRoots.Rows
               ' For a relation that is new locally, the runtime columns (busy owner, last-run
               ' statistics, next ids, scan dates) are seeded from the import once. For an
               ' existing relation they stay untouched, and only the definition columns in the
               ' With block below are copied.
               Dim DBRow2 As DBTables.RelationRootsRow = .Tables.RelationRoots.FindByRelationId(DBRow1.RelationId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.RelationRoots.NewRelationRootsRow
                  DBRow2.RelationId = DBRow1.RelationId
                  DBRow2.BusyAgentId = DBRow1.BusyAgentId
                  DBRow2.BusyExecId = DBRow1.BusyExecId
                  DBRow2.BusyMachine = DBRow1.BusyMachine
                  DBRow2.BusyProcessId = DBRow1.BusyProcessId
                  DBRow2.BusyScheduleId = DBRow1.BusyScheduleId
                  ' A newly added relation always gets JobOrRelationNeedsFullScan on top of the
                  ' imported flags.
                  DBRow2.Flags = DBRow1.Flags Or DBTables.DesktopFolderFlags.JobOrRelationNeedsFullScan 'need full scan
                  DBRow2.LastBlocksize = DBRow1.LastBlocksize
                  DBRow2.LastBytesPerSecond = DBRow1.LastBytesPerSecond
                  DBRow2.LastCompleted = DBRow1.LastCompleted
                  DBRow2.LastDuration = DBRow1.LastDuration
                  DBRow2.LastExecuted = DBRow1.LastExecuted
                  DBRow2.LastFullScanDate = DBRow1.LastFullScanDate
                  DBRow2.LastFullScanDuration = DBRow1.LastFullScanDuration
                  DBRow2.LastFullScanFiles = DBRow1.LastFullScanFiles
                  DBRow2.LastNumFiles = DBRow1.LastNumFiles
                  DBRow2.LastNumScanned = DBRow1.LastNumScanned
                  DBRow2.LastScheduleId = DBRow1.LastScheduleId
                  DBRow2.NextFileId = DBRow1.NextFileId
                  DBRow2.NextNodeId = DBRow1.NextNodeId
                  DBRow2.NextSecurityId = DBRow1.NextSecurityId
                  DBRow2.ScanSecurDate = DBRow1.ScanSecurDate
                  DBRow2.SchedulerUsed = DBRow1.SchedulerUsed
               End If
               With DBRow2
                  .Compression = DBRow1.Compression
                  .DesktopFolderId = DBRow1.DesktopFolderId
                  .Encryption = DBRow1.Encryption
                  .IsLPJob = DBRow1.IsLPJob
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .MaxDeletesCancel = DBRow1.MaxDeletesCancel
                  .MaxDeletesWarning = DBRow1.MaxDeletesWarning
                  .PriorityId = DBRow1.PriorityId
                  .RelationDesc = DBRow1.RelationDesc
                  .RelationName = DBRow1.RelationName
                  .RetryFileCount = DBRow1.RetryFileCount
                  .RetryFileWait = DBRow1.RetryFileWait
                  .UserId = DBRow1.UserId
                  ' The add happens only after the definition columns are set, so a new relation
                  ' goes in complete.
                  If .RowState = DataRowState.Detached Then
                     cSyncDBAccess.Tables.RelationRoots.AddRelationRootsRow(DBRow2)
                  Else 'preserve EP specific flags that are not in the Master in this Relation
                     ' An existing relation keeps its own JobNeedsReorg and JobNeedsRootPathScan
                     ' bits and takes every other bit from the import. Example: local flags
                     ' holding only Reorg and imported flags holding RootPathScan plus X give
                     ' Reorg plus X, because the imported RootPathScan bit is masked out and the
                     ' local one was clear.
                     .Flags = (.Flags And (DBTables.DesktopFolderFlags.JobNeedsReorg Or DBTables.DesktopFolderFlags.JobNeedsRootPathScan)) Or (DBRow1.Flags And Not (DBTables.DesktopFolderFlags.JobNeedsReorg Or DBTables.DesktopFolderFlags.JobNeedsRootPathScan))
                  End If
               End With
            Next
         End With
         ' Written before Servers and RootPaths are processed, so relations added here are in the
         ' database when root paths carrying their RelationId are inserted.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)

         ' Server names are compared upper-cased with the invariant culture, so a local HOSTA
         ' survives when the import has hosta. Pruning goes by name, but the upsert below matches
         ' by ServerId.
         Dim ServerNames As List(Of String) = (From s As DBTables.ServersRow In ImportDB.Servers Select s.ServerName.ToUpperInvariant).ToList
         Dim DeleteServers As System.Collections.Generic.IEnumerable(Of DBTables.ServersRow) = From s As DBTables.ServersRow In cSyncDBAccess.Tables.Servers Where ServerNames.Contains(s.ServerName.ToUpperInvariant) = False
         Dim DeleteServersList As List(Of DBTables.ServersRow) = (From s As DBTables.ServersRow In DeleteServers Select s).ToList
         If DeleteServersList.Count > 0 Then
            For Each DB4Row1 As DBTables.ServersRow In DeleteServersList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped ServerName={DB4Row1.ServerName}", True, True)
               DB4Row1.Delete()
            Next
            ' After the server removals are saved, AgentConfigs, AgentConnections,
            ' RelationRulePaths and RootPaths are refilled, so the later steps for those tables
            ' start from the database's current rows.
            SaveDB()
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AgentConfigs, False, 0) 'fill again
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AgentConnections, False, 0) 'fill again
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRulePaths, False, 0) 'fill again
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths, False, 0) 'fill again
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.ServersRow In ImportDB.Servers
               ' A server kept by the name check is updated through its ServerId, and every
               ' column, ServerName included, is replaced from the import.
               Dim DBRow2 As DBTables.ServersRow = .Tables.Servers.FindByServerId(DBRow1.ServerId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.Servers.NewServersRow
                  DBRow2.ServerId = DBRow1.ServerId
               End If
               With DBRow2
                  .AgentOptions = DBRow1.AgentOptions
                  .AgentReg1 = DBRow1.AgentReg1
                  .AgentReg2 = DBRow1.AgentReg2
                  ' AgentTracePath is blanked on every copied server row and is never taken from
                  ' the import.
                  .AgentTracePath = "" 'This is only for windows services to point to a diff trace path
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .CertFindType = DBRow1.CertFindType
                  .CertMatchValue = DBRow1.CertMatchValue
                  .ClientId = DBRow1.ClientId
                  .DateChecked = DBRow1.DateChecked
                  .DBReg1 = DBRow1.DBReg1
                  .DBReg2 = DBRow1.DBReg2
                  .DomainName = DBRow1.DomainName
                  .Flags = DBRow1.Flags
                  .HasScheduler = DBRow1.HasScheduler
                  .IsEnabled = DBRow1.IsEnabled
                  .LicensedUse = DBRow1.LicensedUse
                  .MaxDiskBusy = DBRow1.MaxDiskBusy
                  .MaxFileCopies = DBRow1.MaxFileCopies
                  .MonitorId = DBRow1.MonitorId
                  .NetSubType = DBRow1.NetSubType
                  .NetType = DBRow1.NetType
                  .PriorityAdjust = DBRow1.PriorityAdjust
                  .ProductUse = DBRow1.ProductUse
                  .Provider = DBRow1.Provider
                  .SchedBusyProcessId = DBRow1.SchedBusyProcessId
                  .Security = DBRow1.Security
                  .Security2 = DBRow1.Security2
                  .SendIPAddress = DBRow1.SendIPAddress
                  .ServerName = DBRow1.ServerName
                  .ServiceConfigFlags = DBRow1.ServiceConfigFlags
                  .ServiceVersion = DBRow1.ServiceVersion
                  .TimeoutSeconds = DBRow1.TimeoutSeconds
                  ' For the server row naming this machine, compared case-insensitively, the
                  ' locally read SID is used when it is non-empty. Len returns 0 for an empty or
                  ' Nothing string, and the imported SID is kept in that case; every other server
                  ' takes the imported SID.
                  If DBRow1.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                     Dim sSID As String = GetLocalMachineSID()
                     If Len(sSID) > 0 Then
                        .SID = sSID
                     Else
                        .SID = DBRow1.SID
                     End If
                  Else
                     .SID = DBRow1.SID
                  End If
                  .StorageAccessName = DBRow1.StorageAccessName
                  .StorageType = DBRow1.StorageType
                  .SV_Flags = DBRow1.SV_Flags
                  .SV_Type = DBRow1.SV_Type
                  .SystemLimitBytesPerMS = DBRow1.SystemLimitBytesPerMS
                  .SystemLimitPercentOfNet = DBRow1.SystemLimitPercentOfNet
                  .VersionMajor = DBRow1.VersionMajor
                  .VersionMinor = DBRow1.VersionMinor
                  If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.Servers.AddServersRow(DBRow2)
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)

         '===============
         'NOTE: We need to update the Endpoint's RootPaths from the Master's RootPaths BEFORE updating
         '      the Relation rules and paths, because the FileSpy code will remove duplicate files (or those
         '      on the same relation/root) but different if the RootPaths record does not exist, and needs
         '      to look in the Master's RootPaths table.
         '===============
         'NOTE also that if the Servers have been removed, then there will not be a RootPaths record and we
         '     will need to remove any dangling rules. Otherwise, replication or archiving will abend.
         '==============
         Dim RescanRelationIdSet As New HashSet(Of Integer)

         ' Set when any local root path is deleted, so that a save and a RelationRulePaths refill
         ' happen before the upsert.
         Dim RemoveDanglingRulePath As Boolean = False
         ' Walks backwards by index so that deleting a row cannot shift the indexes still to be
         ' visited.
         For i As Integer = cSyncDBAccess.Tables.RootPaths.Count - 1 To 0 Step -1
            With cSyncDBAccess.Tables.RootPaths(i)
               ' A local root path is dropped when its RelationId and RootNumber pair is missing
               ' from the import, or when no imported server has a ServerId equal to the path's
               ' AgentId. Example: with the key present but AgentId 7 and no ServerId 7 imported,
               ' the path is removed.
               If ImportDB.RootPaths.FindByRelationIdRootNumber(.RelationId, .RootNumber) Is Nothing Then
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped RootPath for RelationId={ .RelationId}, RootNumber={ .RootNumber}, RootPath={ .RootPath}", True, True)
                  .Delete()
                  RemoveDanglingRulePath = True
               ElseIf ImportDB.Servers.FindByServerId(.AgentId) Is Nothing Then
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped RootPath for RelationId={ .RelationId}, RootNumber={ .RootNumber}, RootPath={ .RootPath}", True, True)
                  .Delete()
                  RemoveDanglingRulePath = True
               End If
            End With
         Next
         If RemoveDanglingRulePath Then
            SaveDB()
            ' Only RelationRulePaths is refilled here, because the rule-path prune further down
            ' reads it.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRulePaths, False, 0) 'fill again
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.RootPathsRow In ImportDB.RootPaths
               ' Root paths are keyed by the pair RelationId and RootNumber.
               Dim DBRow2 As DBTables.RootPathsRow = .Tables.RootPaths.FindByRelationIdRootNumber(DBRow1.RelationId, DBRow1.RootNumber)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.RootPaths.NewRootPathsRow
                  DBRow2.RelationId = DBRow1.RelationId
                  DBRow2.RootNumber = DBRow1.RootNumber

                  ' DateChecked, LastVolumeName and LastVolumeSerial come from the import only for
                  ' a new root path. An existing one keeps its local values.
                  DBRow2.DateChecked = DBRow1.DateChecked
                  DBRow2.Flags = DBRow1.Flags Or DBTables.RootPathFlags.RootPathChanged 'we need to set RootPathChanged since this is a new record
                  DBRow2.LastVolumeName = DBRow1.LastVolumeName
                  DBRow2.LastVolumeSerial = DBRow1.LastVolumeSerial
               Else
                  With DBRow2
                     ' This comparison runs before the copy below overwrites the local values. A
                     ' change to the agent, the monitoring switch, the FTP profile, the source
                     ' role, the path text, the server or any flag bit other than RootPathChanged
                     ' queues the relation for rescan. Example: if only AlterDate differs, nothing
                     ' is queued; if RootPath differs, the relation is queued.
                     If .AgentId <> DBRow1.AgentId OrElse .EnableMonitoring <> DBRow1.EnableMonitoring OrElse .FtpProfileID <> DBRow1.FtpProfileID _
                        OrElse .IsSource <> DBRow1.IsSource OrElse .RootPath <> DBRow1.RootPath OrElse .ServerId <> DBRow1.ServerId OrElse (.Flags And Not DBTables.RootPathFlags.RootPathChanged) <> (DBRow1.Flags And Not DBTables.RootPathFlags.RootPathChanged) Then RescanRelationIdSet.Add(.RelationId)
                  End With
               End If

               ' These columns are copied for both new and existing root paths.
               With DBRow2
                  .AgentId = DBRow1.AgentId
                  .AlertDefnId = DBRow1.AlertDefnId
                  .AlertFilter = DBRow1.AlertFilter
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .AltRootPath = DBRow1.AltRootPath
                  .BackupRetention = DBRow1.BackupRetention
                  .BackupRootPathId = DBRow1.BackupRootPathId
                  .ConnectionName = DBRow1.ConnectionName
                  .ConnectionName2 = DBRow1.ConnectionName2
                  .EnableMonitoring = DBRow1.EnableMonitoring
                  .FtpProfileID = DBRow1.FtpProfileID
                  .FtpRegister1 = DBRow1.FtpRegister1
                  .FtpRegister2 = DBRow1.FtpRegister2
                  .IsBackupRoot = DBRow1.IsBackupRoot
                  .IsSource = DBRow1.IsSource
                  .LastBackupPurgeDate = DBRow1.LastBackupPurgeDate
                  .PriorityAdjust = DBRow1.PriorityAdjust
                  .RootPath = DBRow1.RootPath
                  .Security = DBRow1.Security
                  .ServerId = DBRow1.ServerId
                  .StorageType = DBRow1.StorageType
                  .ZoneAdj = DBRow1.ZoneAdj
               End With
               ' A new root path always queues its relation for rescan.
               If DBRow2.RowState = DataRowState.Detached Then
                  'We need changes going back to the Master (if any), so mark this record as changed here
                  DBRow2.Flags = DBRow2.Flags Or DBTables.DesktopFolderFlags.SetAsChanged
                  RescanRelationIdSet.Add(DBRow2.RelationId) 'need to rescan this relation to catch all files
                  .Tables.RootPaths.AddRootPathsRow(DBRow2)
               Else
                  ' An existing root path keeps its own RootPathChanged bit and takes all other
                  ' bits from the import, using the same mask as the comparison above.
                  DBRow2.Flags = (DBRow2.Flags And DBTables.RootPathFlags.RootPathChanged) Or (DBRow1.Flags And Not DBTables.RootPathFlags.RootPathChanged)
               End If
            Next
         End With
         ' Root paths are written before JobDefinitions, rules and rule paths are processed.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)
         '===============

         'Process the JobDefinitions
         cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions, False, 0)

         Dim RemoveDanglingJobDefinitions As Boolean = False
         ' Job steps are keyed by ScheduleId and JobStep and read from the JobDefinitions refilled
         ' just above. Removing a step does not queue its relation for rescan, unlike dropped
         ' rules and rule paths.
         For n As Integer = cSyncDBAccess.Tables.JobDefinitions.Count - 1 To 0 Step -1
            With cSyncDBAccess.Tables.JobDefinitions(n)
               If ImportDB.JobDefinitions.FindByScheduleIdJobStep(.ScheduleId, .JobStep) Is Nothing Then
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped JobDefinition for ScheduleId={ .ScheduleId}, JobStep={ .JobStep}, RelationId={ .RelationId}", True, True)
                  .Delete()
                  RemoveDanglingJobDefinitions = True
               End If
            End With
         Next
         ' The removals are saved before the upsert, and no table is refilled afterwards.
         If RemoveDanglingJobDefinitions Then
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.JobDefinitionsRow In ImportDB.JobDefinitions.Rows
               Dim DBRow2 As DBTables.JobDefinitionsRow = .Tables.JobDefinitions.FindByScheduleIdJobStep(DBRow1.ScheduleId, DBRow1.JobStep)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.JobDefinitions.NewJobDefinitionsRow
                  DBRow2.ScheduleId = DBRow1.ScheduleId
                  DBRow2.JobStep = DBRow1.JobStep
               Else
                  With DBRow2
                     ' When an existing step moves to another relation, the relation it pointed at
                     ' before is queued. RelationId is read here before the block below overwrites
                     ' it, and the relation it now points at is not queued by this branch.
                     If .RelationId <> DBRow1.RelationId Then RescanRelationIdSet.Add(.RelationId)
                  End With
               End If
               With DBRow2
                  .Flags = DBRow1.Flags
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .RelationId = DBRow1.RelationId
                  ' A new step queues the relation it points to.
                  If .RowState = DataRowState.Detached Then
                     RescanRelationIdSet.Add(.RelationId) 'need to rescan this relation to catch all files
                     cSyncDBAccess.Tables.JobDefinitions.AddJobDefinitionsRow(DBRow2)
                  End If
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobDefinitions)

         'Process the MonitorIntervals
         Dim RemoveDanglingMonitorIntervals As Boolean = False
         ' Monitor intervals are matched on ScheduleId, Weekdays and StartTime, and IntervalId is
         ' not part of the match. Like job steps, dropped intervals queue no rescan.
         For n As Integer = cSyncDBAccess.Tables.MonitorIntervals.Count - 1 To 0 Step -1
            With cSyncDBAccess.Tables.MonitorIntervals(n)
               If ImportDB.MonitorIntervals.FindByScheduleIdWeekdaysStartTime(.ScheduleId, .Weekdays, .StartTime) Is Nothing Then
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped MonitorInterval for ScheduleId={ .ScheduleId}, IntervalId={ .IntervalId}, Weekdays={ .Weekdays}, StartTime={ .StartTime}", True, True)
                  .Delete()
                  RemoveDanglingMonitorIntervals = True
               End If
            End With
         Next
         If RemoveDanglingMonitorIntervals Then
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.MonitorIntervalsRow In ImportDB.MonitorIntervals.Rows
               ' The local side is searched with a LINQ query on the same three columns.
               ' FirstOrDefault yields Nothing when no interval matches, and that leads to a new
               ' row.
               Dim DBRow2 As DBTables.MonitorIntervalsRow = (From i As DBTables.MonitorIntervalsRow In .Tables.MonitorIntervals Where i.ScheduleId = DBRow1.ScheduleId AndAlso i.Weekdays = DBRow1.Weekdays AndAlso i.StartTime = DBRow1.StartTime Select i).FirstOrDefault

               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.MonitorIntervals.NewMonitorIntervalsRow
                  ' Only ScheduleId is set here. Weekdays and StartTime, the other match columns,
                  ' are assigned in the block below before the row is added.
                  DBRow2.ScheduleId = DBRow1.ScheduleId
               End If
               With DBRow2
                  .EndTime = DBRow1.EndTime
                  .FilterFileSize = DBRow1.FilterFileSize
                  .Flags = DBRow1.Flags
                  ' IntervalId is overwritten from the import even on a matched row.
                  .IntervalId = DBRow1.IntervalId
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .PriorityId = DBRow1.PriorityId
                  .StartTime = DBRow1.StartTime
                  .Weekdays = DBRow1.Weekdays
                  If .RowState = DataRowState.Detached Then
                     cSyncDBAccess.Tables.MonitorIntervals.AddMonitorIntervalsRow(DBRow2)
                  End If
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MonitorIntervals)

         'Process the RelationRules
         Dim RemoveDanglingRelationRules As Boolean = False
         ' A dropped rule queues its relation before it is deleted, while the row's RelationId can
         ' still be read.
         For n As Integer = cSyncDBAccess.Tables.RelationRules.Count - 1 To 0 Step -1
            With cSyncDBAccess.Tables.RelationRules(n)
               If ImportDB.RelationRules.FindByRelationIdRuleNumber(.RelationId, .RuleNumber) Is Nothing Then
                  RescanRelationIdSet.Add(.RelationId)
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped RelationRule for RelationId={ .RelationId}, RuleNumber={ .RuleNumber}", True, True)
                  .Delete()
                  RemoveDanglingRelationRules = True
               End If
            End With
         Next
         If RemoveDanglingRelationRules Then
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.RelationRulesRow In ImportDB.RelationRules.Rows
               Dim DBRow2 As DBTables.RelationRulesRow = .Tables.RelationRules.FindByRelationIdRuleNumber(DBRow1.RelationId, DBRow1.RuleNumber)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.RelationRules.NewRelationRulesRow
                  DBRow2.RelationId = DBRow1.RelationId
                  DBRow2.RuleNumber = DBRow1.RuleNumber
               Else
                  With DBRow2
                     ' Only the columns listed here queue a rescan when they differ. Changes
                     ' limited to other columns, such as PriorityAdjust, RetryBusyCount or
                     ' NewUserName, are copied below without queueing one.
                     If .ArchiveRuleId <> DBRow1.ArchiveRuleId OrElse .DateHigh <> DBRow1.DateHigh OrElse _
                              .DateLow <> DBRow1.DateLow OrElse .DateRelative <> DBRow1.DateRelative OrElse _
                              .DeleteFileSize <> DBRow1.DeleteFileSize OrElse .DoSubs <> DBRow1.DoSubs OrElse _
                              .ExcludeAttr <> DBRow1.ExcludeAttr OrElse .FileMask <> DBRow1.FileMask OrElse _
                              .FilterFileSize <> DBRow1.FilterFileSize OrElse .Flags <> DBRow1.Flags OrElse _
                              .Flags2 <> DBRow1.Flags2 OrElse .FolderExcludeAttr <> DBRow1.FolderExcludeAttr OrElse _
                              .FolderForceAttrOff <> DBRow1.FolderForceAttrOff OrElse .FolderForceAttrOn <> DBRow1.FolderForceAttrOn OrElse _
                              .FolderIncludeAttr <> DBRow1.FolderIncludeAttr OrElse .ForceAttrOff <> DBRow1.ForceAttrOff OrElse _
                              .ForceAttrOn <> DBRow1.ForceAttrOn OrElse .IncludeAttr <> DBRow1.IncludeAttr OrElse _
                              .Method <> DBRow1.Method OrElse .SaveHistory <> DBRow1.SaveHistory OrElse _
                              .SubDir <> DBRow1.SubDir Then
                        RescanRelationIdSet.Add(.RelationId)
                     End If
                  End With
               End If
               With DBRow2
                  .ArchiveRuleId = DBRow1.ArchiveRuleId
                  .DateHigh = DBRow1.DateHigh
                  .DateLow = DBRow1.DateLow
                  .DateRelative = DBRow1.DateRelative
                  .DeleteFileSize = DBRow1.DeleteFileSize
                  .DoSubs = DBRow1.DoSubs
                  .ExcludeAttr = DBRow1.ExcludeAttr
                  .FileMask = DBRow1.FileMask
                  .FilterFileSize = DBRow1.FilterFileSize
                  .Flags = DBRow1.Flags
                  .Flags2 = DBRow1.Flags2
                  .FolderExcludeAttr = DBRow1.FolderExcludeAttr
                  .FolderForceAttrOff = DBRow1.FolderForceAttrOff
                  .FolderForceAttrOn = DBRow1.FolderForceAttrOn
                  .FolderIncludeAttr = DBRow1.FolderIncludeAttr
                  .ForceAttrOff = DBRow1.ForceAttrOff
                  .ForceAttrOn = DBRow1.ForceAttrOn
                  .IncludeAttr = DBRow1.IncludeAttr
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .Method = DBRow1.Method
                  .MigratedUserPassword = DBRow1.MigratedUserPassword
                  .NewGroupName = DBRow1.NewGroupName
                  .NewShareName = DBRow1.NewShareName
                  .NewUserName = DBRow1.NewUserName
                  .PriorityAdjust = DBRow1.PriorityAdjust
                  .RestoreDate = DBRow1.RestoreDate
                  .RetryBusyCount = DBRow1.RetryBusyCount
                  .RetryBusyWait = DBRow1.RetryBusyWait
                  .SaveHistory = DBRow1.SaveHistory
                  .SubDir = DBRow1.SubDir
               End With
               ' A rule that is new to this endpoint always queues its relation.
               If DBRow2.RowState = DataRowState.Detached Then
                  RescanRelationIdSet.Add(DBRow2.RelationId) 'need to rescan this relation to catch all files
                  cSyncDBAccess.Tables.RelationRules.AddRelationRulesRow(DBRow2)
               End If
            Next
         End With
         ' Rules are written before rule paths, which are keyed in part by RuleNumber.
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRules)

         'Process the RelationRulePaths
         Dim RemoveDanglingRelationRulePaths As Boolean = False
         ' Rule paths are keyed by RelationId, RuleNumber and RootNumber. A dropped one queues its
         ' relation before it is deleted.
         For n As Integer = cSyncDBAccess.Tables.RelationRulePaths.Count - 1 To 0 Step -1
            With cSyncDBAccess.Tables.RelationRulePaths(n)
               If ImportDB.RelationRulePaths.FindByRelationIdRuleNumberRootNumber(.RelationId, .RuleNumber, .RootNumber) Is Nothing Then
                  RescanRelationIdSet.Add(.RelationId)
                  If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped RelationRulePath for RelationId={ .RelationId}, RootNumber={ .RootNumber}, RuleNumber={ .RuleNumber}", True, True)
                  .Delete()
                  RemoveDanglingRelationRulePaths = True
               End If
            End With
         Next
         If RemoveDanglingRelationRulePaths Then
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.RelationRulePathsRow In ImportDB.RelationRulePaths.Rows
               Dim DBRow2 As DBTables.RelationRulePathsRow = .Tables.RelationRulePaths.FindByRelationIdRuleNumberRootNumber(DBRow1.RelationId, DBRow1.RuleNumber, DBRow1.RootNumber)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.RelationRulePaths.NewRelationRulePathsRow
                  DBRow2.RelationId = DBRow1.RelationId
                  DBRow2.RootNumber = DBRow1.RootNumber
                  DBRow2.RuleNumber = DBRow1.RuleNumber
               Else
                  With DBRow2
                     ' For an existing rule path, only a different Action queues a rescan; a
                     ' change to Flags alone does not.
                     If .Action <> DBRow1.Action Then RescanRelationIdSet.Add(.RelationId)
                  End With
               End If
               With DBRow2
                  .Action = DBRow1.Action
                  .Flags = DBRow1.Flags
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .RelationId = DBRow1.RelationId
                  If .RowState = DataRowState.Detached Then
                     RescanRelationIdSet.Add(.RelationId) 'need to rescan this relation to catch all files
                     cSyncDBAccess.Tables.RelationRulePaths.AddRelationRulePathsRow(DBRow2)
                  End If
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRulePaths)

         'AgentConfigs table
         Dim AgentConfigIds As List(Of String) = (From a As DBTables.AgentConfigsRow In ImportDB.AgentConfigs Select a.AgentConfigId).ToList
         ' AgentConfigs and AgentConnections follow the plain prune, save and upsert pattern, with
         ' no rescan bookkeeping. When servers were pruned, both tables were refilled above, so
         ' these queries see the rows left after those removals.
         Dim DeleteAgentConfigs As System.Collections.Generic.IEnumerable(Of DBTables.AgentConfigsRow) = From s As DBTables.AgentConfigsRow In cSyncDBAccess.Tables.AgentConfigs Where AgentConfigIds.Contains(s.AgentConfigId) = False
         Dim DeleteAgentConfigsList As List(Of DBTables.AgentConfigsRow) = (From s As DBTables.AgentConfigsRow In DeleteAgentConfigs Select s).ToList
         If DeleteAgentConfigsList.Count > 0 Then
            For Each DB4Row1 As DBTables.AgentConfigsRow In DeleteAgentConfigsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped AgentConfig for AgentConfigId={DB4Row1.AgentConfigId}", True, True)
               DB4Row1.Delete()
            Next
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.AgentConfigsRow In ImportDB.AgentConfigs.Rows
               ' Matched by AgentConfigId. Every listed column, AgentId included, comes from the
               ' import.
               Dim DBRow2 As DBTables.AgentConfigsRow = .Tables.AgentConfigs.FindByAgentConfigId(DBRow1.AgentConfigId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.AgentConfigs.NewAgentConfigsRow
                  DBRow2.AgentConfigId = DBRow1.AgentConfigId
               End If
               With DBRow2
                  .AgentId = DBRow1.AgentId
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .BindingType = DBRow1.BindingType
                  .EncryptionType = DBRow1.EncryptionType
                  .Flags = DBRow1.Flags
                  .ListenAccessName = DBRow1.ListenAccessName
                  .PortNumber = DBRow1.PortNumber
                  If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(DBRow2)
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)

         'AgentConnections table
         Dim ConnectionIds As List(Of String) = (From a As DBTables.AgentConnectionsRow In ImportDB.AgentConnections Select a.ConnectionId).ToList
         Dim DeleteAgentConnections As System.Collections.Generic.IEnumerable(Of DBTables.AgentConnectionsRow) = From s As DBTables.AgentConnectionsRow In cSyncDBAccess.Tables.AgentConnections Where ConnectionIds.Contains(s.ConnectionId) = False
         Dim DeleteAgentConnectionsList As List(Of DBTables.AgentConnectionsRow) = (From s As DBTables.AgentConnectionsRow In DeleteAgentConnections Select s).ToList
         If DeleteAgentConnectionsList.Count > 0 Then
            For Each DB4Row1 As DBTables.AgentConnectionsRow In DeleteAgentConnectionsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped AgentConnections for ConnectionId={DB4Row1.ConnectionId}", True, True)
               DB4Row1.Delete()
            Next
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.AgentConnectionsRow In ImportDB.AgentConnections.Rows
               ' Connections are matched by ConnectionId alone. The source, destination and
               ' routing agent ids are overwritten rather than used for matching.
               Dim DBRow2 As DBTables.AgentConnectionsRow = .Tables.AgentConnections.FindByConnectionId(DBRow1.ConnectionId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.AgentConnections.NewAgentConnectionsRow
                  DBRow2.ConnectionId = DBRow1.ConnectionId
               End If
               With DBRow2
                  .AccessName = DBRow1.AccessName
                  .AgentConfigId = DBRow1.AgentConfigId
                  .AlterDate = DBRow1.AlterDate
                  .AlterUser = DBRow1.AlterUser
                  .BestBytesPerMS = DBRow1.BestBytesPerMS
                  .Compression = DBRow1.Compression
                  .DestAgentId = DBRow1.DestAgentId
                  .Flags = DBRow1.Flags
                  .Latency = DBRow1.Latency
                  .LimitBytesPerMS = DBRow1.LimitBytesPerMS
                  .LimitPercentOfNet = DBRow1.LimitPercentOfNet
                  .PerformanceTestDate = DBRow1.PerformanceTestDate
                  .Priority = DBRow1.Priority
                  .RoutingAgentId = DBRow1.RoutingAgentId
                  .SendIPAddress = DBRow1.SendIPAddress
                  .SourceAgentId = DBRow1.SourceAgentId
                  .TimeoutSeconds = DBRow1.TimeoutSeconds
                  If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.AgentConnections.AddAgentConnectionsRow(DBRow2)
               End With
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConnections)

         'ArchiveRules
         Dim ArchiveRuleIds As List(Of Guid) = (From a As DBTables.ArchiveRulesRow In ImportDB.ArchiveRules Select a.ArchiveRuleId).ToList
         ' ArchiveRuleId is a Guid, so List.Contains compares the ids by value.
         Dim DeleteArchiveRules As System.Collections.Generic.IEnumerable(Of DBTables.ArchiveRulesRow) = From s As DBTables.ArchiveRulesRow In cSyncDBAccess.Tables.ArchiveRules Where ArchiveRuleIds.Contains(s.ArchiveRuleId) = False
         Dim DeleteArchiveRulesList As List(Of DBTables.ArchiveRulesRow) = (From s As DBTables.ArchiveRulesRow In DeleteArchiveRules Select s).ToList
         If DeleteArchiveRulesList.Count > 0 Then
            For Each DB4Row1 As DBTables.ArchiveRulesRow In DeleteArchiveRulesList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped ArchiveRule for ArchiveRuleId={DB4Row1.ArchiveRuleId}", True, True)
               DB4Row1.Delete()
            Next
            SaveDB()
            ' After the archive rule removals are saved, ArchiveRuleIntervals is refilled, so its
            ' prune below works on the rows that remain in the database.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRuleIntervals, False, 0) 'fill again
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.ArchiveRulesRow In ImportDB.ArchiveRules.Rows
               Dim DBRow2 As DBTables.ArchiveRulesRow = .Tables.ArchiveRules.FindByArchiveRuleId(DBRow1.ArchiveRuleId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.ArchiveRules.NewArchiveRulesRow
                  DBRow2.ArchiveRuleId = DBRow1.ArchiveRuleId
               End If
               DBRow2.ArchiveRetention = DBRow1.ArchiveRetention
               DBRow2.ArchiveRuleName = DBRow1.ArchiveRuleName
               DBRow2.Flags = DBRow1.Flags
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.RecentVersions = DBRow1.RecentVersions
               If DBRow2.RowState = DataRowState.Detached Then .Tables.ArchiveRules.AddArchiveRulesRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)

         'ArchiveRuleIntervals
         Dim ArchiveRuleIntervalIds As List(Of String) = (From a As DBTables.ArchiveRuleIntervalsRow In ImportDB.ArchiveRuleIntervals Select a.ArchiveRuleIntervalId).ToList
         Dim DeleteArchiveRuleIntervals As System.Collections.Generic.IEnumerable(Of DBTables.ArchiveRuleIntervalsRow) = From s As DBTables.ArchiveRuleIntervalsRow In cSyncDBAccess.Tables.ArchiveRuleIntervals Where ArchiveRuleIntervalIds.Contains(s.ArchiveRuleIntervalId) = False
         Dim DeleteArchiveRuleIntervalsList As List(Of DBTables.ArchiveRuleIntervalsRow) = (From s As DBTables.ArchiveRuleIntervalsRow In DeleteArchiveRuleIntervals Select s).ToList
         If DeleteArchiveRuleIntervalsList.Count > 0 Then
            For Each DB4Row1 As DBTables.ArchiveRuleIntervalsRow In DeleteArchiveRuleIntervalsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped ArchiveRuleInterval for ArchiveRuleIntervalId={DB4Row1.ArchiveRuleIntervalId}", True, True)
               DB4Row1.Delete()
            Next
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.ArchiveRuleIntervalsRow In ImportDB.ArchiveRuleIntervals.Rows
               ' Intervals are matched by ArchiveRuleIntervalId. Their ArchiveRuleId is copied, so
               ' an interval whose rule changed in the import moves to that rule here.
               Dim DBRow2 As DBTables.ArchiveRuleIntervalsRow = .Tables.ArchiveRuleIntervals.FindByArchiveRuleIntervalId(DBRow1.ArchiveRuleIntervalId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow
                  DBRow2.ArchiveRuleIntervalId = DBRow1.ArchiveRuleIntervalId
               End If
               DBRow2.ArchiveRuleId = DBRow1.ArchiveRuleId
               DBRow2.Flags = DBRow1.Flags
               DBRow2.IntervalEnd = DBRow1.IntervalEnd
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.MaxVersions = DBRow1.MaxVersions
               If DBRow2.RowState = DataRowState.Detached Then .Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)

         'PriorityDefinitions
         Dim PriorityIds As List(Of Integer) = (From p As DBTables.PriorityDefinitionsRow In ImportDB.PriorityDefinitions Select p.PriorityId).ToList
         ' PriorityDefinitions follow the same pattern, keyed by the integer PriorityId.
         Dim DeletePriorityDefinitions As System.Collections.Generic.IEnumerable(Of DBTables.PriorityDefinitionsRow) = From s As DBTables.PriorityDefinitionsRow In cSyncDBAccess.Tables.PriorityDefinitions Where PriorityIds.Contains(s.PriorityId) = False
         Dim DeletePriorityDefinitionsList As List(Of DBTables.PriorityDefinitionsRow) = (From s As DBTables.PriorityDefinitionsRow In DeletePriorityDefinitions Select s).ToList
         If DeletePriorityDefinitionsList.Count > 0 Then
            For Each DB4Row1 As DBTables.PriorityDefinitionsRow In DeletePriorityDefinitionsList
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Removing dropped PriorityDefinition for PriorityId={DB4Row1.PriorityId}", True, True)
               DB4Row1.Delete()
            Next
            SaveDB()
         End If
         With cSyncDBAccess
            For Each DBRow1 As DBTables.PriorityDefinitionsRow In ImportDB.PriorityDefinitions.Rows
               Dim DBRow2 As DBTables.PriorityDefinitionsRow = .Tables.PriorityDefinitions.FindByPriorityId(DBRow1.PriorityId)
               If DBRow2 Is Nothing Then
                  DBRow2 = .Tables.PriorityDefinitions.NewPriorityDefinitionsRow
                  DBRow2.PriorityId = DBRow1.PriorityId
               End If
               DBRow2.DelayVariation = DBRow1.DelayVariation
               DBRow2.EventDelay = DBRow1.EventDelay
               DBRow2.Flags = DBRow1.Flags
               DBRow2.AlterDate = DBRow1.AlterDate
               DBRow2.AlterUser = DBRow1.AlterUser
               DBRow2.Latency = DBRow1.Latency
               DBRow2.MaxNetLoad = DBRow1.MaxNetLoad
               DBRow2.MaxSduSize = DBRow1.MaxSduSize
               DBRow2.MinPolicedSize = DBRow1.MinPolicedSize
               DBRow2.NumThreads = DBRow1.NumThreads
               DBRow2.PeakBandwidth = DBRow1.PeakBandwidth
               DBRow2.PriorityName = DBRow1.PriorityName
               DBRow2.ServiceType = DBRow1.ServiceType
               DBRow2.TaskPriority = DBRow1.TaskPriority
               DBRow2.TokenBucketSize = DBRow1.TokenBucketSize
               DBRow2.TokenRate = DBRow1.TokenRate
               DBRow2.UseQOS = DBRow1.UseQOS
               If DBRow2.RowState = DataRowState.Detached Then .Tables.PriorityDefinitions.AddPriorityDefinitionsRow(DBRow2)
            Next
         End With
         cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)

         ' The Security table was filled at the start only so that its rows could be deleted here.
         ' No imported Security row is used.
         For Each SecurityRow As DBTables.SecurityRow In cSyncDBAccess.Tables.Security 'do not copy these, we make up our own
            SecurityRow.Delete()
         Next

         ' Runs before the security rebuild, so the removed rows are gone before SyncObjSecurity
         ' adds its records.
         SaveDB()

         'Now recreate our security records so that v4.0 9F clients work
         Using cSyncObjSecurity As New SyncObjSecurity(cSPI, cSyncCommon)
            ' Default records are added first and then verified. The Using block disposes the
            ' SyncObjSecurity instance whether both calls finish or one throws.
            cSyncObjSecurity.AddDefaultSecurity()
            cSyncObjSecurity.VerifySecurityRecords()
         End Using

         ' The HashSet holds each relation id once, however many steps queued it. Example: a
         ' relation with a changed root path and two changed rules is flagged once.
         For Each iRelationId As Integer In RescanRelationIdSet
            Dim RelationRow As DBTables.RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(iRelationId)
            ' Ids whose relation is not found locally, such as relations pruned above, are
            ' skipped.
            If RelationRow IsNot Nothing Then
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Forcing re-scan for RelationId={iRelationId}", True, True)
               ' JobNeedsRootPathScan is ORed in, so the other flag bits stay as they are.
               RelationRow.Flags = RelationRow.Flags Or DBTables.DesktopFolderFlags.JobNeedsRootPathScan
            End If
         Next
         ' RelationRoots is written again only when at least one relation id was queued.
         If RescanRelationIdSet.Count > 0 Then
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
         End If

         ' Compares the GUID read at the start with g_LocalDBGuid as read after the copy. When the
         ' two are equal, no connection call is made.
         If g_LocalDBGuid <> MasterDBGuid Then 'We have to be changing to us with this first call
            ConnectToLocalStatusService(True) 'Connect to our localhost so that we can monitor when the service goes away
         End If

         ' Runs last, after every table, the security records and the rescan flags have been
         ' written.
         MergeInLocalConnections()
      Catch ex As Exception
         ' The exception is attached to the error trace and then rethrown with a bare Throw, which
         ' keeps its stack trace for the caller.
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         ' Pops the RoutineId pushed at the top of the Try.
         cSPI.SPI_RoutinePop(RoutineId)
         ' Releases the update lock taken by LockDBUpdates on every exit path, after the routine
         ' trace entry is popped.
         g_LockDBUpdates.ReleaseMutex()
      End Try
   End Sub

End Module

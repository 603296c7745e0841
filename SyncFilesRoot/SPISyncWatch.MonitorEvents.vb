' Keeps a sync monitor's work supply filled by combining change-journal events with rows from the
' database Queue table. PrepareMonitor runs first: it resets retry counters, builds the
' comma-separated list of active relation Ids, and records the earliest Queue run time in
' DBQueueLowDate. GetNextEvent then tops up the in-memory journal work queue from the journals and
' the Queue table and adds archive-thinning requests every two hours. It hands back the next
' request, dropping ones that repeat a table row. ISPIAlarm_Alarm wakes the worker through
' WorkIsReadyEvent, or re-arms alarms whose stored time has moved later.
Imports System.IO
Imports SyncAsyncMsgsLib
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SPIDBLib.SPIAdoNet
Imports SPIAgentSetLib.SPIAgentItem
Imports SPICommonLib.SPICommon
Imports SyncFileTaskLib
Imports SyncDBLib
Imports SyncDBLib.DBTables

Namespace SyncFilesRoot

Partial Friend Class SPISyncWatch
    Implements IDisposable

    ''' <summary>
    ''' Earliest QRunTime seen among Queue rows of active relations. GetNextEvent reads the table
    ''' only when this is no later than the journal queue's next run time, and caps
    ''' m_TimeForNextJrnlWork with it. Each full read starts it at a far-future value so that any
    ''' real row time lowers it.
    ''' </summary>
    Friend Property DBQueueLowDate As DateTime

    ''' <summary>
    ''' Must run before GetNextEvent, because it fills m_RelationIdList, which every Queue SELECT
    ''' there inserts into its IN clause. It also sets the first DBQueueLowDate and m_DBQueueCount.
    ''' Errors are attached and rethrown, so a failed preparation stops the caller.
    ''' </summary>
    Private Sub PrepareMonitor()

        Const cMethName As String = "SPISyncWatch.PrepareMonitor"
        Dim RoutineLevel As Integer

        Try
            ' The level returned here is handed back to SPI_RoutinePop in Finally, so the routine
            ' stack unwinds even when an exception is rethrown.
            RoutineLevel = cSPI.SPI_RoutinePush(cMethName, -2)
            cSyncCommon.SyncStatus = SyncStsTypes.NotStarted 'sync not started
            cSyncDBAccess.Tables.Queue.Clear()
            ' Far-future start, so the minimum taken from each relation's rows in the second loop
            ' can only lower it.
            Me.DBQueueLowDate = New DateTime(2078, 12, 31)
            '-----
            'Initialize the queue by setting retries to zero so that all entries are treated as new
            m_RelationIdList = "" 'we will build a csv list of Ids for active relations in next loop
            ' RelSet is indexed from 1, and empty slots are skipped. For example, active relations
            ' with Ids 3 and 7 give m_RelationIdList = "3,7". A comma is added only once the list
            ' already has text, so there is no leading comma.
            For IdxRel As Integer = 1 To RelSet.Count
                If RelSet.Item(IdxRel, False) Is Nothing Then Continue For
                If Len(m_RelationIdList) > 0 Then m_RelationIdList &= ","
                Me.m_RelationIdList &= RelSet.Item(IdxRel, False).Id.ToString
                ' Only rows that have non-zero counters are touched, and the timeout is 600
                ' seconds.
                cAdoNet.ExecuteCmd("Update Queue Set FileRetries=0, OpenRetries=0 " & _
                      " Where RelationId=" & RelSet.Item(IdxRel, False).Id.ToString & _
                      " and (FileRetries<>0 or OpenRetries<>0)", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            Next

            For IdxRel As Integer = 1 To RelSet.Count 'Determine the next time the queue will need work
                If RelSet.Item(IdxRel, False) Is Nothing Then Continue For
                ' Only when every root of the relation has a valid path are rows parked at the
                ' high fixed run time moved to an earlier fixed time, which makes them eligible
                ' for reading. DBQueueLowDate is then set to that earlier time whether or not any
                ' row was changed.
                If RelSet.Item(IdxRel, False).Roots.NumValidPaths = RelSet.Item(IdxRel, False).Roots.Count Then
                    cSyncDBAccess.Tables.Queue.Clear()
                    Dim LowDate As DateTime = New DateTime(2010, 1, 2)
                    Dim HighDate As DateTime = New DateTime(2100, 1, 1)
                    Dim Cmd As String = String.Format("UPDATE Queue SET QRunTime={0} WHERE QRunTime={1} AND RelationId={2}", _
                        cAdoNet.SQLDateTime(LowDate, False), cAdoNet.SQLDateTime(HighDate, False), RelSet.Item(IdxRel, False).Id)
                    cAdoNet.ExecuteCmd(Cmd, CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    Me.DBQueueLowDate = New DateTime(2010, 1, 2)
                End If
                Dim dt As New DataTable
                Dim RelationId As String = CType(RelSet.Item(IdxRel, False).Id, String)
                Dim QRunTimeLowDate As DateTime
                ' One aggregate row per relation gives the row count and the earliest QRunTime.
                ' Both may come back as DBNull when the relation has no rows, and those cases are
                ' skipped below.
                cAdoNet.FillDataTable("Select Count(Qid) as CountId, Min(QRunTime) as LowDate from Queue WHERE RelationId=" & RelationId, Nothing, CommandType.Text, 600, Nothing, Nothing, False, dt, 0, Nothing, Nothing, False)
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0).Item("CountId")) Then
                        ' The count accumulates across relations and is added to whatever
                        ' m_DBQueueCount already held.
                        m_DBQueueCount += CType(dt.Rows(0).Item("CountId"), Integer)
                        If Not IsDBNull(dt.Rows(0).Item("LowDate")) Then
                            QRunTimeLowDate = CType(dt.Rows(0).Item("LowDate"), DateTime)
                            If QRunTimeLowDate < Me.DBQueueLowDate Then Me.DBQueueLowDate = QRunTimeLowDate
                        End If
                    End If
                End If
                dt = Nothing
            Next
            ' Intervals are set up only after DBQueueLowDate is known. WriteQueueCollection then
            ' runs with the in-memory Queue table already cleared.
            InitializeMonitorIntervals()
            Me.WriteQueueCollection()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. Exceptions are only attached here, not rethrown, so a failing alarm never
    ''' propagates into the timer.
    ''' </summary>
    Public Sub ISPIAlarm_Alarm(ByVal Timer As SPITimer, ByVal AlarmId As EnumTimerAlarms)
        Const cMethName As String = "SPISyncWatch.ISPIAlarm_Alarm"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cMethName & " AlarmId=" & AlarmId.ToString, -2)
            ' If the stored time for this alarm has moved into the future, the firing is stale.
            ' The alarm is re-armed for the stored time and nothing else happens. The one fixed
            ' value excluded here is never re-armed, so it falls through to the normal handling.
            If Me.m_AlarmTimes(AlarmId) > DateTime.UtcNow AndAlso Me.m_AlarmTimes(AlarmId) <> New DateTime(2099, 1, 1) Then
                'The alarm has been rescheduled
                cSPI.cSPILog.InsertMsg("Timer " & AlarmId.ToString & " re-scheduled for " & Me.m_AlarmTimes(AlarmId), True, True)
                Me.AddAlarm(Me.m_AlarmTimes(AlarmId), AlarmId)
                Exit Sub
            End If
            Select Case AlarmId
                Case EnumTimerAlarms.AlarmIntervalEnds
                    ' An interval end also asks the worker to check intervals. The other alarm
                    ' kinds only wake it.
                    NeedIntervalCheck = True
                    WorkIsReadyEvent.Set()
                Case EnumTimerAlarms.AlarmIntervalStarts, EnumTimerAlarms.AlarmMonitorRetry
                    WorkIsReadyEvent.Set()
                Case EnumTimerAlarms.AlarmPingAgents
                    WorkIsReadyEvent.Set()
            End Select
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next journal work item to process, or Nothing. The work has four stages: refill
    ''' from the journals, pull up to 50 Queue rows into the journal queue, add archive-thinning
    ''' scans when they are due, and then take an item while discarding future items that a table
    ''' row already covers. Exceptions are reported and not rethrown, so the caller receives
    ''' JrnlItem as it stood when the error happened.
    ''' </summary>
    Private Function GetNextEvent() As FileTaskRequest

        Const cMethName As String = "SPISyncWatch.GetNextEvent"
        Dim RoutineLevel As Integer
        Dim JrnlItem As FileTaskRequest = Nothing
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cMethName, -2)
            Dim CommandString As String
            Dim JrnlWorkQueueCount As Integer 'The count of items in our priority work queue where events from change journals are waiting to run
            Dim NextJrnlQueueRunTime As DateTime 'Next time that a request in the JrnlWorkQueue needs to be processed
            JrnlWorkQueueCount = cQueueMgr.JrnlWorkQueueCount(NextJrnlQueueRunTime)

            ' The journals are read when ten or fewer items are waiting, or when the earliest
            ' waiting item is not yet due. For example, with 4 waiting items the journals are read
            ' even if one is due now.
            If JrnlWorkQueueCount <= 10 OrElse NextJrnlQueueRunTime > DateTime.UtcNow Then
                'Get new entries from the journals until we have enough that we always have something to do
                Me.ReadChangeJournals(False)
            End If
            WriteQueueTableItems()

            'Now read the db Queue table for items that might be ready to queue
            Dim CountPriorToDBRead As Integer = JrnlWorkQueueCount
            ' The table is read only when a Queue row may be due no later than the journal queue's
            ' next item, and only while a monitoring interval is active.
            If Me.DBQueueLowDate <= NextJrnlQueueRunTime AndAlso Me.ActiveInterval <> IntervalTypes.NotDefined Then

                If cSyncCommon.SyncStatus <> SyncStsTypes.RescanDB Then
                    ' Normally the 50 earliest rows are taken in QRunTime order, due or not.
                    ' During a rescan, only rows due within the next six seconds are taken.
                    CommandString = "Select Top 50 * FROM Queue WHERE RelationId in (" & Me.m_RelationIdList & ") ORDER BY QRunTime"
                Else
                    CommandString = "Select Top 50 * FROM Queue WHERE RelationId in (" & Me.m_RelationIdList & ") and QRunTime <= " & _
                         cAdoNet.SQLDateTime(DateTime.UtcNow.AddSeconds(6), False) & " ORDER BY QRunTime"
                End If
                cAdoNet.FillDataTable(CommandString, Nothing, CommandType.Text, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.Queue, 0, Nothing, Nothing, False)
                ' An empty result means no rows remain for the active relations. The count is
                ' zeroed and the retry counts are flagged for recomputation.
                If cSyncDBAccess.Tables.Queue.Rows.Count = 0 Then
                    Me.m_DBQueueCount = 0
                    Progress.NeedRetryCounts = True
                End If
                Me.DBQueueLowDate = New DateTime(2078, 12, 31)
                ' Exactly 50 returned rows means more rows may still be waiting in the database.
                Me.m_UncachedDBQueueEntries = cSyncDBAccess.Tables.Queue.Rows.Count >= 50
                For Each QueueRow As DBTables.QueueRow In cSyncDBAccess.Tables.Queue.Rows
                    Dim IdxRel As Integer = RelSet.FindRelIndexFromId(QueueRow.RelationId)
                    With QueueRow
                        ' A row for a relation without enough valid paths is not queued. If the
                        ' row is already due, it is pushed PathRetryWait seconds ahead, so the
                        ' next read does not pick it up again at once.
                        If RelSet.Item(IdxRel, False).Roots.NumValidPaths <= 1 AndAlso RelSet.Item(IdxRel, False).NotEnoughPaths(True) Then
                            cSPI.cSPILog.InsertMsg("Ignoring queue record because there are not enough paths for a productive scan. ", True, True)
                            If QueueRow.QRunTime <= DateTime.UtcNow Then QueueRow.QRunTime = DateTime.UtcNow.AddSeconds(PathRetryWait) 'prevent constant looping
                        Else
                            Dim ChangeEvent As MonitorChangeEvents = CType(QueueRow.EventType, MonitorChangeEvents)
                            ' The full sub-path is split across four columns and joined here
                            ' before use.
                            Dim Subfolder As String = QueueRow.QItemSubPath & _
                                                      QueueRow.QItemSubPath2 & _
                                                      QueueRow.QItemSubPath3 & _
                                                      QueueRow.QItemSubPath4
                            ' A trailing backslash marks a path-level event and is stripped. For
                            ' "\A\B\", Subfolder becomes "\A\B". If SPI_GetFileFromPath returns
                            ' "B", NodeSubFolder becomes "\A\", the length difference 4 − 1 = 3
                            ' characters.
                            Dim IsPathLevelEvent As Boolean = (Right(Subfolder, 1) = "\")
                            If IsPathLevelEvent Then Subfolder = Mid(Subfolder, 1, Len(Subfolder) - 1)
                            Dim PrimaryFileName As String = cSPI.SPI_GetFileFromPath(Subfolder)
                            Dim NodeSubFolder As String = Left(Subfolder, Len(Subfolder) - Len(PrimaryFileName))
                            ' Rows still holding the high fixed run time that PrepareMonitor
                            ' rewrites are left in the table untouched.
                            If QueueRow.QRunTime = New DateTime(2100, 1, 1) Then
                                cSPI.cSPILog.InsertMsg(String.Format("Skipping journal item scheduled for next run. IdxRel={0}, Path={1}", IdxRel, Subfolder), True, True)
                            ElseIf cQueueMgr.JrnlItemAlreadyExists(IdxRel, Subfolder) Then
                                ' The row repeats an item already queued in memory. If the row is
                                ' due, it is moved 15 seconds ahead and counted toward
                                ' DBQueueLowDate, so it is seen again later instead of at every
                                ' read.
                                If QueueRow.QRunTime <= DateTime.UtcNow Then
                                    'rarely happens, but the User can use Sync Status to requeue a folder whose initial scan may change an event to an exact
                                    '  existing event time that is then ignored because it duplicates an existing event.
                                    QueueRow.QRunTime = DateTime.UtcNow.AddSeconds(15)
                                    If QueueRow.QRunTime < Me.DBQueueLowDate Then Me.DBQueueLowDate = QueueRow.QRunTime
                                    If cSPI.cSPILog.LogIsActive Then _
                                    cSPI.cSPILog.InsertMsg( _
                                        String.Format("Skipping journal item that is already queued. IdxRel={0}, Path={1}", IdxRel, Subfolder) & vbCrLf & _
                                        String.Format("Rescheduled to QRunTime.ToLocalTime={0}", QueueRow.QRunTime.ToLocalTime), True, True)
                                Else
                                    If cSPI.cSPILog.LogIsActive Then _
                                    cSPI.cSPILog.InsertMsg( _
                                        String.Format("Skipping journal item that is already queued. IdxRel={0}, Path={1}", IdxRel, Subfolder) & vbCrLf & _
                                        String.Format("Scheduled QRunTime.ToLocalTime={0}", QueueRow.QRunTime.ToLocalTime), True, True)
                                End If
                            Else
                                Dim EventTime As DateTime = QueueRow.QRunTime
                                ' With no pending lock closes, a wildcard "*" entry has its event
                                ' time replaced by one of two fixed past times. The root folder
                                ' "\" gets the earlier time and any other folder gets the later
                                ' one. QRunTime on the row itself is not changed.
                                If cQueueMgr.PendingLockCloses = 0 AndAlso PrimaryFileName = "*" Then
                                    If NodeSubFolder = "\" Then
                                         EventTime = New DateTime(2002, 1, 2)
                                    Else : EventTime = New DateTime(2002, 1, 3)
                                    End If
                                End If
                                ' The row's Guid becomes the request's QID. Only the flag bits
                                ' selected by the mask are carried over into RequestFlags.
                                Dim QueuedItem As FileTaskRequest = Me.CreateJrnlWorkItem(RelSet.Item(IdxRel, False), _
                                                                  QueueRow.RootIdx, _
                                                                  NodeSubFolder, _
                                                                  PrimaryFileName, _
                                                                  IsPathLevelEvent, _
                                                                  EventTime, _
                                                                  EventTime, _
                                                                  ChangeEvent, _
                                                                  USN_ReasonCodes.DBQueueEvent, _
                                                                  0, 0, _
                                                                  New DateTime(1900, 1, 1), _
                                                                  New System.Guid(QueueRow.QID), _
                                                                  False, 0, 0, _
                                                                  CType(QueueRow.Flags And &H1FF0000, FileTaskRequest.RequestFlags) _
                                                                  )
                                ' Marks the item as backed by a table row. The take loop below
                                ' returns such items without the duplicate check against Queue
                                ' rows.
                                QueuedItem.InQueueTable = True
                                ' Retry counters from the row apply to file requests only. Folder
                                ' scans start from zero.
                                If Not QueuedItem.IsFolderScan Then
                                    QueuedItem.FileRetriesAttempted = QueueRow.FileRetries
                                    QueuedItem.OpenRetriesAttempted = QueueRow.OpenRetries
                                End If
                                ' A False return means the journal queue refused the item as a
                                ' duplicate, and the item is disposed here.
                                If cQueueMgr.QueueJrnlWork(QueuedItem, False, False) Then
                                    If cSPI.cSPILog.LogIsActive Then
                                        JrnlWorkQueueCount = cQueueMgr.JrnlWorkQueueCount(NextJrnlQueueRunTime)
                                        cSPI.cSPILog.InsertMsg("--> Queuing from DB. " & _
                                              "RelationId=" & QueueRow.RelationId & ", " & _
                                              "SubPath=" & Subfolder & ", " & _
                                              "ChangeEvent=" & ChangeEvent.ToString & ", " & _
                                              "DBQueueCount=" & Me.m_DBQueueCount & ", " & _
                                              "JrnlWorkQueueCount=" & JrnlWorkQueueCount & ", " & _
                                              "QID=" & QueuedItem.QID.ToString, True, True)
                                    End If
                                    If QueueRow.QRunTime < Me.DBQueueLowDate Then Me.DBQueueLowDate = QueueRow.QRunTime
                                    ' Rows come in QRunTime order, so once a queued non-delete
                                    ' item lies in the future, later rows are no earlier and
                                    ' reading stops. DBQueueLowDate then reflects only the rows
                                    ' examined.
                                    If EventTime > DateTime.UtcNow AndAlso ChangeEvent <> MonitorChangeEvents.FileDelete Then Exit For
                                Else
                                    If cSPI.cSPILog.LogIsActive Then _
                                        cSPI.cSPILog.InsertMsg(String.Format("Ignoring duplicate entry for RelationId={0},Subfolder={1}", QueueRow.RelationId, Subfolder), True, True)
                                    QueuedItem.Dispose() : QueuedItem = Nothing
                                End If
                            End If
                        End If
                    End With
                Next
                ' Writes back the QRunTime changes made above, including the PathRetryWait and
                ' 15-second reschedules.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("m_DBQueueLowDate.ToLocalTime=" & Me.DBQueueLowDate.ToLocalTime, True, True)
            End If

            ' Static keeps the value between calls. It starts in the past, so the first call
            ' checks for thinning, and later checks come two hours after the previous one.
            Static NextArchThin As DateTime = New DateTime(1900, 1, 1) 'each 2 hours we will check for archive pruning
            If DateTime.UtcNow >= NextArchThin Then
                Dim ParentUtcNow As DateTime = DateTime.UtcNow
                Dim ArchivedNodes As SyncDBLib.DBTables.NodesDataTable = Nothing
                For IdxRel As Integer = 1 To RelSet.Count
                    If RelSet.Item(IdxRel, False) Is Nothing OrElse Not RelSet.Item(IdxRel, False).HasArchiveRoots Then Continue For
                    If ArchivedNodes Is Nothing Then ArchivedNodes = New SyncDBLib.DBTables.NodesDataTable
                    ' Jet takes positional "?" markers, while other providers take named
                    ' parameters. Both forms pass the same value and name arrays.
                    If cAdoNet.IsJet Then
                        cAdoNet.FillDataTable("Select * From Nodes Where RelationId=? and NextArchiveThin <= ?", Nothing, CommandType.Text, 600, _
                            New Object() {RelSet.Item(IdxRel, False).Id, ParentUtcNow}, _
                            New String() {"@RelationId", "@NextArchiveThin"}, False, ArchivedNodes, 0, Nothing, Nothing, False)
                    Else
                        cAdoNet.FillDataTable("Select * From Nodes Where RelationId=@RelationId and NextArchiveThin <= @NextArchiveThin", Nothing, CommandType.Text, 600, _
                            New Object() {RelSet.Item(IdxRel, False).Id, ParentUtcNow}, _
                            New String() {"@RelationId", "@NextArchiveThin"}, False, ArchivedNodes, 0, Nothing, Nothing, False)
                    End If
                    ' Select() gives a snapshot array of the table rows to iterate. If a node's
                    ' sub-folder cannot be built, the error is attached and only that node is
                    ' skipped.
                    For Each NodeRow As DBTables.NodesRow In CType(ArchivedNodes.Select(), DBTables.NodesRow())
                        With NodeRow
                            Dim ThinSubFolder As String
                            Try
                                ThinSubFolder = Me.BuildSubFolderFromNode(.RelationId, .NodeId, ArchivedNodes)
                            Catch ex As Exception
                                SPI_AssertErrAttach(ex, "", "")
                                Continue For
                            End Try
                            ' A thinning request is a folder scan of root 1 with "." as the file
                            ' name. Its time is the node's NextArchiveThin and it gets a fresh
                            ' Guid.
                            Dim ThinItem As FileTaskRequest = Me.CreateJrnlWorkItem(RelSet.Item(RelSet.FindRelIndexFromId(.RelationId), False), _
                                                             1, _
                                                             ThinSubFolder, _
                                                             ".", _
                                                             False, _
                                                             .NextArchiveThin, _
                                                             .NextArchiveThin, _
                                                             MonitorChangeEvents.FolderScanChanged, _
                                                             USN_ReasonCodes.ArchiveThinning, _
                                                             0, 0, _
                                                             New DateTime(1900, 1, 1), _
                                                             System.Guid.NewGuid, _
                                                             False, 0, 0, _
                                                             FileTaskRequest.RequestFlags.ArchiveThinningRequest)
                            If cQueueMgr.QueueJrnlWork(ThinItem, False, False) Then
                                If cSPI.cSPILog.LogIsActive Then
                                    JrnlWorkQueueCount = cQueueMgr.JrnlWorkQueueCount(NextJrnlQueueRunTime)
                                    cSPI.cSPILog.InsertMsg("--> Queuing Archive Thinning. " & _
                                         "RelationId=" & .RelationId & ", " & _
                                          "SubPath=" & ThinSubFolder & ", " & _
                                          "ChangeEvent=" & MonitorChangeEvents.FolderScanChanged.ToString & ", " & _
                                          "DBQueueCount=" & Me.m_DBQueueCount & ", " & _
                                          "JrnlWorkQueueCount=" & JrnlWorkQueueCount & ", " & _
                                          "LocalProcessTime=" & .NextArchiveThin.ToLocalTime, True, True)
                                End If
                            Else
                                If cSPI.cSPILog.LogIsActive Then _
                                    cSPI.cSPILog.InsertMsg(String.Format("Ignoring duplicate entry for RelationId={0},Subfolder={1}", .RelationId, ThinSubFolder), True, True)
                                ThinItem.Dispose() : ThinItem = Nothing
                            End If
                        End With
                    Next
                Next
                If ArchivedNodes IsNot Nothing Then
                    ArchivedNodes.Dispose()
                    ArchivedNodes = Nothing
                End If
                ' The next check is based on the time captured before the queries, not the time
                ' the loop finished.
                NextArchThin = ParentUtcNow.AddHours(2)
            End If 'End archive thinning

            ' Takes items until one is returned or discarded. The loop restarts only after a
            ' discard, so that the next item is examined.
            Do
                JrnlItem = cQueueMgr.GetJrnlWork(Me.m_TimeForNextJrnlWork, False)
                ' m_TimeForNextJrnlWork is lowered to DBQueueLowDate, so the worker wakes for due
                ' table rows. The fixed past value compared here is left unchanged.
                If Me.m_TimeForNextJrnlWork <> New DateTime(1900, 1, 1) AndAlso Me.DBQueueLowDate < Me.m_TimeForNextJrnlWork Then Me.m_TimeForNextJrnlWork = Me.DBQueueLowDate
                ' Only an item that is not yet due and not backed by the table goes on to the
                ' duplicate check. Such an item is still returned if no row matches.
                If JrnlItem Is Nothing OrElse JrnlItem.InQueueTable OrElse JrnlItem.WhenToProcess <= DateTime.UtcNow Then Exit Do
                Dim FullSubFolder As String = JrnlItem.Subfolder & JrnlItem.PrimaryFileName 'Sanity check for redundant requests
                ' The comparison uses the Queue rows from the latest fill, which may come from an
                ' earlier call when the read above was skipped.
                For Each QueueRow As QueueRow In cSyncDBAccess.Tables.Queue.Rows
                    With QueueRow
                        If .RelationId = RelSet.Item(JrnlItem.IdxRel, False).Id AndAlso _
                           (.QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4).Equals(FullSubFolder, StringComparison.InvariantCultureIgnoreCase) AndAlso _
                           .QRunTime >= JrnlItem.WhenToProcess Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Discarding request that duplicates an item in our retry queue. " & _
                                String.Format("RelationId={0}, Subpath={1}", .RelationId, FullSubFolder), True, True)
                            Me.CheckpointRequest(JrnlItem, False)
                            Dim NodeAndFileName As String = JrnlItem.NodeItemId & JrnlItem.PrimaryFileName.ToUpper
                            Dim RelationId As Integer = RelSet.Item(JrnlItem.IdxRel, False).Id
                            Me.PreserveLockRequest(JrnlItem)
                            cQueueMgr.ReleaseJrnlWorkItem(JrnlItem)
                            Me.RetryQueuedEvents(RelationId, NodeAndFileName)
                            JrnlItem = Nothing
                            Continue Do
                        End If
                    End With
                Next
                Exit Do
            Loop
            If JrnlItem IsNot Nothing Then
                With JrnlItem
                    ' Folder deletes and renames that come from the journals, not the table, are
                    ' logged as move-folder notes.
                    If .IsFolder AndAlso Not .InQueueTable AndAlso _
                        (.MonReason And (USN_ReasonCodes.FileDelete Or USN_ReasonCodes.NewName)) <> 0 Then
                        Dim NewLocationDescription As String = ""
                        If (.MonReason And USN_ReasonCodes.FileDelete) <> 0 Then
                            NewLocationDescription = "Folder delete event received. "
                        ElseIf Len(.ActionPaths(.TriggerPathIdx).NewFileName) > 0 Then
                            Dim DestinationFolder As String = cSPI.SPI_GetDirFromPath(.ActionPaths(.TriggerPathIdx).NewFileName, True)
                            If Not DestinationFolder.Equals(.Subfolder, StringComparison.InvariantCultureIgnoreCase) Then
                                NewLocationDescription = String.Format("Folder event received to move folder to '{0}'. ", _
                                    RelSet.Item(.IdxRel, False).Roots.Item(.ActionPaths(.TriggerPathIdx).RootIndex).Path & .ActionPaths(.TriggerPathIdx).NewFileName)
                            End If
                        Else
                            ' An empty new name is described as a rename that places the folder
                            ' outside the monitored area.
                            NewLocationDescription = "Folder rename event received to place folder outside of the monitored area. "
                        End If
                        If Len(NewLocationDescription) > 0 Then
                            NewLocationDescription &= String.Format("Journal Event Time={0:G} ", .EventTime.ToLocalTime)
                            cSyncCommon.LogEvent(EventSeverity.Note, EventCategory.MoveFolder, _
                                                 .EventTime, NewLocationDescription, RelSet.Item(.IdxRel, False).Roots.Item(.ActionPaths(.TriggerPathIdx).RootIndex).Path & .Subfolder & .PrimaryFileName, False, _
                                                  RelSet.Item(.IdxRel, False).Roots.Item(.ActionPaths(.TriggerPathIdx).RootIndex).AgentName, False, 0, 0, RelSet.Item(.IdxRel, False).Id, False, True)
                        End If
                    End If
                End With
            Else
                ' Nothing is ready, so more journal events are read and the number queued for
                ' retry is recomputed for progress display.
                ReadChangeJournals(False) 'If nothing is immediately available to work on then try to set up more
                Progress.ComputeNumQueuedForRetry()
            End If
        Catch ex As Exception
            ' Errors are shown through AssertDebugNotify and swallowed, so the worker loop
            ' continues running.
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
        Return JrnlItem
    End Function

End Class

End Namespace

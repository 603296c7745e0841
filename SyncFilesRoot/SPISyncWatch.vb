' Part of a class that keeps the list of folders watched for change-journal events, arms alarm
' timers and signals a worker when journal work falls due. AddFolderItem builds candidate records
' in m_NewDirRecs: it cuts wildcard paths back to their base folder, merges duplicates and clears
' records already covered by an ancestor that watches subfolders. RemoveFolderItem and
' StopMonitoringRelation tear down entries of the live m_DirRecs array. DBQueueLowDate and
' NewJournalItemAdded keep m_TimeForNextJrnlWork at the earliest pending time and set
' WorkIsReadyEvent, which the constructor puts first in m_EventWaits. AddAlarm and CancelTimers
' arm and stop the timer for one EnumTimerAlarms slot.
Imports SPICommonLib
Imports SPICommonLib.SPISupport
Imports SPICommonLib.SPICommon
Imports SPIAgentSetLib
Imports QuaroTo
Imports SyncCommonLib
Imports SyncFileTaskLib
Imports SyncDBLib

Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
   Implements IDisposable
   Private Const ModuleName As String = "SPISyncWatch"

   Public PropChangeToken As Integer

   ''' <summary>
   ''' The constructor sets this to -1 before any interval is known.
   ''' </summary>
   Public ActiveInterval As Integer

   Public BetweenIntervals As Boolean

   Public RunFromPreviewEvent As New System.Threading.ManualResetEvent(False)
   ''' <summary>
   ''' Created signalled, so a first wait over m_EventWaits returns at once; being manual-reset, it
   ''' stays signalled until something resets it.
   ''' </summary>
   Public WorkIsReadyEvent As New Threading.ManualResetEvent(True)
   Public WriteQueueCollectionLock As New Threading.Mutex(False)
   Friend RetryJournalLockRequest As Boolean

   Private Const ONE_SECOND As Integer = 1000
   Private Const ONE_MINUTE As Long = ONE_SECOND * 60
   Private Const ONE_HOUR As Long = ONE_MINUTE * 60
   Private Const ONE_DAY As Long = ONE_HOUR * 24
   ''' <summary>
   ''' A far-future time marking an alarm slot as unarmed; the constructor and CancelTimers store it
   ''' in m_AlarmTimes.
   ''' </summary>
   Private Const DisabledAlarmValue As Date = #1/1/2099#
   Private m_SyncDBFolder As String
   Private m_SyncDBDirAndFile As String

   '----------------------------------------------------------------------------

   Private m_DirRecs() As TDirRecs          ' Array of dirs being monitored
   Private m_NewDirRecs() As TDirRecs
   ''' <summary>
   ''' Never assigned, so its default value is the blank record copied over a slot to clear it,
   ''' which leaves IdxRel and RootIndex at 0.
   ''' </summary>
   Private m_DirRecsX As TDirRecs
   ' Timers to watch for changes of the Active interval by hours of the day,
   ' the DayOfWeek the month, or to run after random # of hours.
   Private m_Timers(0 To 4) As SPITimer
   ''' <summary>
   ''' Due time per alarm slot, used by AddAlarm so that a later request cannot replace an earlier
   ''' armed one.
   ''' </summary>
   Private m_AlarmTimes(0 To 4) As DateTime
   Private m_RelationIdList As String
   Private m_Intervals() As MSPISyncScheduling.TInterval
   Private m_NumDirsMonitored As Integer
   Private m_NeedReadJournal As Boolean = True
   Private m_DBQueueCount As Integer
   Private m_UncachedDBQueueEntries As Boolean = True
   Private m_PreventLockPings As Boolean
   Private m_PingRetryWait As Double
   ''' <summary>
   ''' #1/1/1900# is the sentinel for "nothing scheduled", tested in NewJournalItemAdded and the
   ''' DBQueueLowDate setter.
   ''' </summary>
   Private m_TimeForNextJrnlWork As DateTime = #1/1/1900# 'Added as a work item to SPIMsgManager so won't have to loop every sec.
   Private m_FMDestCnt As Integer
   Private m_FMDestList() As SPIAgentItem.SyncFMDestList
   Private m_MinTimeForProcessQueue As DateTime = #1/1/1900# 'Minimum time when next FileTaskComplete will come back to process the Queue

   ''' <summary>
   ''' The name includes the process id, so each process opens its own auto-reset event under a name
   ''' any code in the same process can open.
   ''' </summary>
   Private m_AgentMsgSignal As System.Threading.EventWaitHandle
   ''' <summary>
   ''' Order is fixed by the constructor: 0 work ready, 1 completed request ready, 2 journal work
   ''' queued.
   ''' </summary>
   Private m_EventWaits() As Threading.WaitHandle
   Private m_NeedToWriteQueue As New Queue(Of FileTaskRequest)
   Private m_NeedToWriteLock As New Object
   Private m_FlushingChangeJournal As Boolean = False
   Private m_FlushMinTime As DateTime = #1/1/1900# 'Minimum times when to flush again once flushing (to let FileTaskList build before passing to Agent)
   Public ReadOnly Property FlushingChangeJournal() As Boolean
      Get
         Return m_FlushingChangeJournal
      End Get
   End Property
   Private m_MonitorLocks As Boolean
   Private m_TestLocksThread As System.Threading.Thread
   Private m_TestLocksEvent As New System.Threading.ManualResetEvent(False)

   Private Declare Function GetCurrentProcessId Lib "kernel32" () As Integer

   ''' <summary>
   ''' The default lies past the #12/31/2078# cutoff used by the setter, so the initial value never
   ''' schedules work.
   ''' </summary>
   Private _DBQueueLowDate As Date = #8/15/2089#

   Friend Property DBQueueLowDate() As Date
      Get
         Return _DBQueueLowDate
      End Get
      Set(ByVal value As Date)
         _DBQueueLowDate = value
         ' Schedules only when the new low date is earlier than the pending time, or when nothing
         ' is pending (1900 sentinel) and the date is before the 2078 cutoff. Example: pending
         ' 10:00 and a low date of 09:30 calls NewJournalItemAdded(09:30).
         If _DBQueueLowDate < m_TimeForNextJrnlWork OrElse (m_TimeForNextJrnlWork = #1/1/1900# AndAlso _DBQueueLowDate < #12/31/2078#) Then
            NewJournalItemAdded(_DBQueueLowDate)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Keeps m_TimeForNextJrnlWork at the earliest time seen and wakes the waiter. Example: with
   ''' 10:00 pending, 11:00 is ignored, while 09:00 replaces it and sets WorkIsReadyEvent. Dates
   ''' from 2078 on never start a schedule.
   ''' </summary>
   Friend Sub NewJournalItemAdded(ByVal WhenToProcess As Date)
      If WhenToProcess < m_TimeForNextJrnlWork OrElse (m_TimeForNextJrnlWork = #1/1/1900# AndAlso WhenToProcess < #12/31/2078#) Then
         m_TimeForNextJrnlWork = WhenToProcess
         WorkIsReadyEvent.Set()
      End If
   End Sub

   Public ReadOnly Property RelationIdList() As String
      Get
         Return m_RelationIdList
      End Get
   End Property

   ''' <summary>
   ''' DateTime is compared against Date.UtcNow, so callers must pass UTC. The list lock and routine
   ''' push are held for the whole call and released in Finally.
   ''' </summary>
   Friend Sub AddAlarm(ByVal DateTime As DateTime, ByVal ItemData As EnumTimerAlarms)
      Dim hr As Integer
      Try
         cSyncAsyncMsgs.LockLists(-1)
         hr = cSPI.SPI_RoutinePush("SPISyncWatch.AddAlarm", -2)
         ' An armed slot already due at or before the requested time is kept; Exit Sub inside Try
         ' still runs Finally, so the pop and unlock happen.
         If m_Timers(ItemData).Enabled Then
            If DateTime >= m_AlarmTimes(ItemData) Then
               Exit Sub
            End If
         End If
         Dim Interval As Double
         ' Milliseconds until due plus a 15 ms margin. Example: due in 1000 ms gives 1015; 20 ms
         ' overdue gives -5, raised to 10; anything over Integer.MaxValue (about 24.8 days) is
         ' clamped.
         Interval = DateTime.Subtract(Date.UtcNow).TotalMilliseconds
         Interval += 15
         If Interval <= 2 Then
            Interval = 10
         ElseIf Interval > Integer.MaxValue Then
            Interval = Integer.MaxValue
         End If

         m_AlarmTimes(ItemData) = DateTime
         m_Timers(ItemData).Interval = Interval
         m_Timers(ItemData).StartTimer(0)
      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.SPI_RoutinePop(hr)
         cSyncAsyncMsgs.UnlockLists()
      End Try
   End Sub

   ''' <summary>
   ''' Passing 0 stops timers 1 to 4 but leaves their m_AlarmTimes as they were. Because AddAlarm
   ''' checks Enabled first, stopped slots accept any new time anyway. Slot 0 never gets a timer.
   ''' </summary>
   Public Sub CancelTimers(ByVal ItemData As EnumTimerAlarms)
      If ItemData = 0 Then
         For i As Integer = 1 To UBound(m_Timers)
            m_Timers(i).StopTimer()
         Next
      Else
         m_AlarmTimes(ItemData) = DisabledAlarmValue
         m_Timers(ItemData).StopTimer()
      End If
   End Sub

   ''' <summary>
   ''' The path is parsed by the root's agent when it is logged on, otherwise by the local agent.
   ''' </summary>
   Private Sub AddFolderItem(ByRef IdxRel As Integer, ByRef Path As String, ByRef RootIndex As Integer, ByRef NotifyFlags As SPIAgentItem.USN_ReasonCodes, ByRef ServerItem As SPIServerItem)
      ' Static, so it lives as long as the class: a relation id plus path-below-root keeps the
      ' same MonGUID across rebuilds of the list.
      Static MapComputerToMGUID As Dictionary(Of String, Guid)
      Dim DoSubs As Boolean
      Dim hr As Integer
      Dim i, i1, len1 As Integer
      Dim PP As New SPIPathParts

      If MapComputerToMGUID Is Nothing Then
         MapComputerToMGUID = New Dictionary(Of String, Guid)
      End If
      Try
         hr = cSPI.SPI_RoutinePush("SPISyncWatch.AddFolderItem", -2)

         Dim Rel As SPIRelationItem = RelSet(IdxRel)
         If Rel.Roots.Item(RootIndex).Agent IsNot Nothing Then
            If Rel.Roots.Item(RootIndex).Agent.LoggedOntoAgent Then
               Rel.Roots.Item(RootIndex).Agent.SPIAgent_ParsePath(Path, PP)
            Else
               AgentSet.LocalAgent.SPIAgent_ParsePath(Path, PP)
            End If
         Else
            AgentSet.LocalAgent.SPIAgent_ParsePath(Path, PP)
         End If
         Dim sFile As String = PP.Path
         ' Root length shifted by whatever length change parsing made. Example: root "C:\Data"
         ' with an unchanged path gives 7.
         len1 = Len(Rel.Roots.Item(RootIndex).Path) + (Len(sFile) - Len(Path))
         ' A trailing "*" means "this folder and its subfolders".
         If Right$(sFile, 1) = "*" Then
            sFile = cSPI.SPI_NoBackslashAtEnd(Left(sFile, Len(sFile) - 1))
            DoSubs = True
         Else
            sFile = cSPI.SPI_NoBackslashAtEnd(sFile)
         End If
         Dim i2, i3 As Integer
         ' A wildcard elsewhere cuts the path back to the folder before the first wildcard.
         ' Example: "C:\Data\Sub\a*.txt" gives i3=14, backslash at 12, sFile "C:\Data\Sub". A
         ' wildcard inside the root part falls back to the root itself.
         i2 = InStr(sFile, "*") : i3 = InStr(sFile, "?")
         If i2 + i3 > 0 Then
            DoSubs = True
            ' Picks the earlier of the two positions, ignoring whichever is 0.
            If (i3 = 0) Or ((i2 > 0) And (i2 < i3)) Then
               i3 = i2
            End If
            i = InStrRev(sFile, "\", i3)
            If i < len1 Then i = len1 + 1
            sFile = Left(sFile, i - 1)
         End If
         ' Check list for duplicates.
         i = FindNewDirRec(IdxRel, RootIndex, sFile, DoSubs, NotifyFlags)
         If i = 0 Then
            ' With StepIdx 0 and RootIdx 0 this returns the first cleared slot, so blank entries
            ' are reused before the array grows.
            i = FindNewDirRec(0, 0, sFile, BuildingNew:=True)

            If i = 0 Then
               ' Adding new items.
               i = UBound(m_NewDirRecs) + 1
               ' The new index is UBound+1 but the array grows by two, leaving a spare blank slot
               ' for the next call to reuse.
               ReDim Preserve m_NewDirRecs(0 To UBound(m_NewDirRecs) + 2)
            End If
            With m_NewDirRecs(i)
               .DoSubs = DoSubs
               .NotifyFlags = NotifyFlags
               .Path = sFile
               .RootPathLen = len1
               .IdxRel = IdxRel
               .RootIndex = RootIndex
               .ServerItem = ServerItem
               Dim rId As Integer = RelSet(.IdxRel).Id
               ' Relation Id, "|" and the upper-cased path below the root make the key, so case
               ' differences map to the same MonGUID.
               Dim MonGUIDKey As String = rId.ToString & "|" + Mid(.Path, .RootPathLen + 1).ToUpper
               If MapComputerToMGUID.ContainsKey(MonGUIDKey) Then
                  .MonGUID = MapComputerToMGUID(MonGUIDKey)
               Else
                  .MonGUID = Guid.NewGuid
                  MapComputerToMGUID.Add(MonGUIDKey, .MonGUID)
               End If
               If Not Rel.Roots.Item(RootIndex).IsValid Then
                  .DirWatchIdx = 0
               End If
            End With
         End If
         With m_NewDirRecs(i)
            ' OR-merging only widens a record: subfolders and reason flags are added, never
            ' removed.
            .DoSubs = .DoSubs Or DoSubs
            .NotifyFlags = CType(.NotifyFlags Or NotifyFlags, SPIAgentItem.USN_ReasonCodes)
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Monitoring folder. DirWatchIdx={0}, IdxRel={1}, DoSubs={2}" + vbCrLf +
                                                           "MonGUID={3}, NotifyFlags={4}, RootIndex={5}" + vbCrLf +
                                                           "Path={6}", .DirWatchIdx, .IdxRel, .DoSubs,
                                                           .MonGUID.ToString, .NotifyFlags.ToString, .RootIndex,
                                                           .Path), True, True)
            ' A record that watches subfolders absorbs every other record of the same relation and
            ' root at or below its path. The appended "\" stops "C:\Data2" from matching
            ' "C:\Data".
            If .DoSubs Then
               For i1 = 1 To UBound(m_NewDirRecs)
                  If i1 <> i AndAlso m_NewDirRecs(i1).IdxRel = m_NewDirRecs(i).IdxRel AndAlso
                     m_NewDirRecs(i1).RootIndex = m_NewDirRecs(i).RootIndex AndAlso
                     (m_NewDirRecs(i1).Path & "\").StartsWith(
                     .Path & "\", StringComparison.OrdinalIgnoreCase) Then
                     ' Include subfolder in ancestor dir to monitor.
                     With m_NewDirRecs(i1)
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Removing folder since included as a subfolder. DirWatchIdx={0}, IdxRel={1}, DoSubs={2}" + vbCrLf +
                                                                       "MonGUID={3}, NotifyFlags={4}, RootIndex={5}" + vbCrLf +
                                                                       "Path={6}", .DirWatchIdx, .IdxRel, .DoSubs,
                                                                       .MonGUID.ToString, .NotifyFlags.ToString, .RootIndex,
                                                                       .Path), True, True)
                        .ServerItem = Nothing
                        .MonitorAgent = Nothing
                        .Volume = Nothing
                        ' The slot becomes blank and can be reused by the lookup at the top.
                        m_NewDirRecs(i1) = m_DirRecsX
                     End With
                  End If
               Next
            End If
         End With
      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.SPI_RoutinePop(hr)
      End Try
   End Sub

   ''' <summary>
   ''' Errors are reported but not rethrown, so a failure partway leaves later records still
   ''' monitored.
   ''' </summary>
   Public Sub StopMonitoringRelation(ByVal RelationIndex As Integer)
      Dim hr As Integer
      Try
         hr = cSPI.SPI_RoutinePush("SPISyncWatch.StopMonitoringRelation", -2)
         Dim Index As Integer
         For Index = 0 To UBound(m_DirRecs)
            If m_DirRecs(Index).DirWatchIdx > 0 AndAlso m_DirRecs(Index).IdxRel = RelationIndex Then
               RemoveFolderItem(Index)
            End If
         Next
      Catch ex As Exception
         AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      Finally
         cSPI.SPI_RoutinePop(hr)
      End Try
   End Sub

   ' Removes the directory from the "directories being monitored list".
   Private Sub RemoveFolderItem(ByRef Index As Integer)
      ' Only records with DirWatchIdx > 0 stop monitoring and drop the volume's relations; every
      ' record is blanked. Indexes past the array end are ignored.
      Dim hr As Integer = cSPI.SPI_RoutinePush("SPISyncWatch.RemoveFolderItem", -2)
      If Index <= UBound(m_DirRecs) Then
         With m_DirRecs(Index)
            If .DirWatchIdx > 0 Then
               ' The guard chain checks each link before the volume is touched.
               If RelSet.Count > 0 AndAlso .IdxRel > 0 AndAlso
                  RelSet(.IdxRel) IsNot Nothing AndAlso
                  RelSet(.IdxRel).Roots IsNot Nothing AndAlso
                  RelSet(.IdxRel).Roots.Item(.RootIndex).IsValid AndAlso
                  RelSet(.IdxRel).Roots.Item(.RootIndex).Volume IsNot Nothing Then
                  With RelSet(.IdxRel).Roots.Item(.RootIndex).Volume
                     .DropRelationsFromVolume()
                  End With
               End If
               ' The queue is written right after each path stops, once per removed record.
               StopMonitorPath(.DirWatchIdx, .MonitorAgent, False)
               WriteQueueCollection()
            End If
            If .Volume IsNot Nothing Then
               ' Clears the volume's journal-stop flag and last event time before the record lets
               ' go of the volume.
               .Volume.StopJrnlUSNReached = False
               .Volume.LastJournalEventTime = 0
            End If
            .ServerItem = Nothing
            .MonitorAgent = Nothing
            .Volume = Nothing
            m_DirRecs(Index) = m_DirRecsX
         End With
      End If
      cSPI.SPI_RoutinePop(hr)
   End Sub

   ''' <summary>
   ''' Three modes. StepIdx 0 returns the first slot whose IdxRel and RootIndex are 0. BuildingNew
   ''' matches an equal path, or a path under a record that watches subfolders. Otherwise path,
   ''' DoSubs and flags must all match exactly. Searching starts at index 1, and 0 means "not
   ''' found".
   ''' </summary>
   Private Function FindNewDirRec(ByRef StepIdx As Integer, ByRef RootIdx As Integer, ByRef Path As String,
                     Optional ByRef DoSubs As Boolean = False,
                     Optional ByRef NotifyFlags As SPIAgentItem.USN_ReasonCodes = Nothing,
                     Optional ByRef BuildingNew As Boolean = False) As Integer
      For idxItem As Integer = 1 To UBound(m_NewDirRecs)
         If StepIdx = m_NewDirRecs(idxItem).IdxRel Then
            If RootIdx = m_NewDirRecs(idxItem).RootIndex Then
               If StepIdx = 0 Then
                  Return idxItem
               Else
                  If BuildingNew Then
                     If m_NewDirRecs(idxItem).DoSubs Then
                        If (Path & "\").StartsWith(
                                   m_NewDirRecs(idxItem).Path & "\", StringComparison.OrdinalIgnoreCase) Then
                           Return idxItem
                        End If
                     Else
                        If StrComp(m_NewDirRecs(idxItem).Path, Path, CompareMethod.Text) = 0 Then
                           Return idxItem
                        End If
                     End If
                  Else
                     If (StrComp(m_NewDirRecs(idxItem).Path, Path, CompareMethod.Text) = 0) And
                        m_NewDirRecs(idxItem).DoSubs = DoSubs And
                        m_NewDirRecs(idxItem).NotifyFlags = NotifyFlags Then
                        Return idxItem
                     End If
                  End If
               End If
            End If
         End If
      Next idxItem
      Return 0
   End Function
   ''' <summary>
   ''' And binds tighter than Or, so with StepIdx 0 any record with IdxRel 0 and the given root
   ''' matches whatever its path, DoSubs or flags.
   ''' </summary>
   Private Function FindDirRec(ByVal StepIdx As Integer, ByRef RootIdx As Integer, ByRef Path As String,
                               ByRef DoSubs As Boolean, ByRef NotifyFlags As SPIAgentItem.USN_ReasonCodes) As Integer
      For idxItem As Integer = 1 To UBound(m_DirRecs)
         With m_DirRecs(idxItem)
            If StepIdx = .IdxRel Then
               If RootIdx = .RootIndex Then
                  If (StrComp(.Path, Path, CompareMethod.Text) = 0) And
                     (.DoSubs = DoSubs) And
                     (.NotifyFlags = NotifyFlags) Or
                     StepIdx = 0 Then
                     Return idxItem
                  End If
               End If
            End If
         End With
      Next idxItem
      Return 0
   End Function

   Public Sub New()
      Dim PP As New SPIPathParts
      Dim hr As Integer
      Try
         hr = cSPI.SPI_RoutinePush("SPISyncWatch.New", -2)
         m_AgentMsgSignal = New System.Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset, "SPIAgent_MsgEvent" & GetCurrentProcessId().ToString)
         ' Three handles, in the order the m_EventWaits comment gives.
         ReDim m_EventWaits(2)
         m_EventWaits(0) = WorkIsReadyEvent
         m_EventWaits(1) = cQueueMgr.CompletedRequestReady
         m_EventWaits(2) = cQueueMgr.JrnlWorkQueued
         ActiveInterval = -1
         ' Starts with three records; search loops begin at index 1.
         ReDim m_DirRecs(2)
         m_PingRetryWait = 30
         ' Every slot from AlarmIntervalStarts through 4 starts unarmed.
         For Alarm As EnumTimerAlarms = EnumTimerAlarms.AlarmIntervalStarts To CType(4, EnumTimerAlarms)
            m_AlarmTimes(Alarm) = DisabledAlarmValue
         Next
         ' Timers exist only for slots 1 to 4; slot 0 stays Nothing, and CancelTimers treats 0 as
         ' "all".
         For i As Integer = 1 To UBound(m_Timers)
            m_Timers(i) = New SPITimer(0, SPITimer.TimerTypes.SyncWatchAlarm)
            m_Timers(i).EventType = SPISyncProgress.EnumTimers.SyncWatch
            m_Timers(i).AlarmType = CType(i, EnumTimerAlarms)
         Next
         ' The database location is recorded only for a Jet database whose file exists,
         ' lower-cased as directory with file and as directory alone.
         If cAdoNet.IsJet AndAlso System.IO.File.Exists(cAdoNet.DatabasePath) Then
            AgentSet.LocalAgent.SPIAgent_ParsePath(cAdoNet.DatabasePath, PP, False, True, False)
            m_SyncDBDirAndFile = LCase(PP.Directory & PP.File)
            m_SyncDBFolder = LCase(PP.Directory)
         End If
      Catch ex As Exception
         ' The constructor does not rethrow: it reports the error and sets SyncStatus to 4, so the
         ' object can exist partly initialised.
         AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
         cSyncCommon.SyncStatus = CType(4, SyncCommon.SyncStsTypes)
      Finally
         cSPI.SPI_RoutinePop(hr)
      End Try
   End Sub

End Class
End Namespace

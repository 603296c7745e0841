' Queues journal work for file synchronization and tracks it until it can be released. New journal
' items sit in m_JrnlWorkQueue, sorted by JrnlItemKey, with m_JrnlWorkQueueIndexes as a secondary
' lookup. GetJrnlWork hands out the first item once it is due. ReleaseJrnlWorkItem then either
' drops the item or, while its QID is still in use, parks it in m_CompletedJrnlWork, from which
' ReQueueCompeletedJrnl can move it back with a new due time. The purge routines discard queued
' items under a folder, and the query routines read both collections. The public routines hold
' LockJrnlQueues around the queues and m_JrnlWorkQueued, and the constructor starts the background
' request pump.
Imports DorleTra
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib

Partial Public Class TaskQueueManager
    Implements IDisposable

    Private m_AllowDiskBusyThrottle As Boolean = True


    Public SureSyncTempFolder As String = "~~SureSync.tmp"

    Dim m_NextMaxThreadCalc As Date = #1/1/1900#

#Region " JrnlWork routines "

    'This queue holds new files that have been added to the JrnlTable and also any files falling out of global 'Completed' collection.
    Dim m_JrnlWorkQueue As New SortedList(Of String, MELRADEXFileIOShared.FileTaskRequest)(60, StringComparer.OrdinalIgnoreCase) 'Work yet to be sent to the request queue
    ''' <summary>
    ''' Holds items that ReleaseJrnlWorkItem could not release because QIDInUse reported their QID
    ''' busy. They stay here until ReQueueCompeletedJrnl finds them by QID. JrnlWorkHasOlderUSN and
    ''' JournalActiveQIDs also scan this list, so parked items still count as pending journal work.
    ''' </summary>
    Dim m_CompletedJrnlWork As New LinkedList(Of MELRADEXFileIOShared.FileTaskRequest) 'completed Journaling work
    ''' <summary>
    ''' Keys are either NodeItemId plus the uppercased PrimaryFileName, or IdxRel~VolumeKey~FRN for
    ''' each ActionPath. ReleaseIndexesForJournalItem removes both kinds when an item leaves the
    ''' queue; GetJrnlWork logs any keys left over once the queue is empty.
    ''' </summary>
    Dim m_JrnlWorkQueueIndexes As New Dictionary(Of String, MELRADEXFileIOShared.FileTaskRequest)(StringComparer.OrdinalIgnoreCase) 'Work yet to be sent to the request queue

    ''' <summary>
    ''' Set whenever an item is added to the journal work queue. GetJrnlWork resets it when the
    ''' queue is empty or its first item is not yet due, so waiters only wake for work that may be
    ''' deliverable.
    ''' </summary>
    Dim m_JrnlWorkQueued As New Threading.ManualResetEvent(False) 'Set only when there is something in the request queue
    'Attention... When using m_JrnlWorkQueued... put all logic inside the the "LockJrnlQueues" handle.

#End Region

#Region "FileTaskRequest work "
    'NOTE: m_RequestQueue and m_RequestQueued must be used together to synchronize proper access to the request queue

    Dim m_RequestQueue As New SortedDictionary(Of String, MELRADEXFileIOShared.FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
    Dim m_RequestQueued As New Threading.ManualResetEvent(False)
    Dim m_FileTaskRequestSuffix As Integer = 0 'Used in making unique filetaskrequest keys
    Dim m_DelayedRequestQueue As New LinkedList(Of MELRADEXFileIOShared.FileTaskRequest)

    'added to Q on completed, removed on release
    Dim m_BusyRequests As New Dictionary(Of Guid, MELRADEXFileIOShared.FileTaskRequest)
    Dim m_CompletedRequestQueue As New Queue(Of MELRADEXFileIOShared.FileTaskRequest)(128)
    Dim m_CompletedRequestQueued As New Threading.ManualResetEvent(False)
    Dim m_QueueIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) 'Indexes for the Request queue
    ''' <summary>
    ''' Keyed by NodeItemId with the RequestId of the folder delete or rename in progress;
    ''' JrnlWorkQueueCount lists these entries when logging is active.
    ''' </summary>
    Dim m_BusyFolderDeletesAndRenames As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    Dim m_QueuedFolderDeletes As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)

#End Region

    ''' <summary>
    ''' Guards the journal collections and m_JrnlWorkQueued; every public journal routine here waits
    ''' on it and releases it before returning.
    ''' </summary>
    Private _LockJrnlQueues As New DorleTra.MELRADEXMutexTraced("LockJrnlQueues")

    ''' <summary>
    ''' While either terminating flag is set, the private ReleaseJrnlWorkItem skips the QIDInUse
    ''' check, so items are released instead of parked in m_CompletedJrnlWork.
    ''' </summary>
    Dim m_Terminating As Boolean = False
    Dim m_TerminatingRelation As Boolean = False

    Dim m_SelfGenEventRoots As New Dictionary(Of Int64, SelfGenEventRoot)
    Dim m_SelfGenChangeEventsLock As New Object


#Region " New() - Dispose() "

    ''' <summary>
    ''' Registers this instance in _cTaskQueueManager and stores the tracing flag and ComServiceSet
    ''' before starting the pump thread. PumpRequests therefore starts with those fields already
    ''' set, and as a background thread it does not keep the process alive.
    ''' </summary>
    Public Sub New(clsMELRADEX As MELRADEXCommon, ComServiceSet As ComServiceSet, Optional PrivateTracing As Boolean = True)
        cMELRADEX = clsMELRADEX
        Dim lngRoutineIdx As Integer
        Try
            ' The index returned here is handed back to MELRADEX_RoutinePop in Finally, pairing
            ' every push with a pop even when an exception is rethrown.
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.New", -2)
            cMELRADEX.TraceDLLVersion()

            _cTaskQueueManager = Me

            MaxThreadPoolSize = 0

            m_PrivateTracing = PrivateTracing
            m_ComServiceSet = ComServiceSet

            m_PumpReqThread = New Threading.Thread(AddressOf PumpRequests)
            m_PumpReqThread.IsBackground = True
            m_PumpReqThread.Start()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
        End Try

    End Sub

#End Region


#Region " ReQ to Jrnl Work Queue "

    ''' <summary>
    ''' Moves the first parked item with the given QID back into the work queue with a new
    ''' WhenToProcess and signals m_JrnlWorkQueued. Returns True if such an item was found and False
    ''' if no parked item has that QID.
    ''' </summary>
    Public Function ReQueueCompeletedJrnl(QID As Guid, WhenToProcess As Date) As Boolean
        Dim Rtn As Boolean = False
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReQueueCompeletedJrnl", -2)

            LockJrnlQueues.WaitOne()

            For Each Item In m_CompletedJrnlWork
                With Item
                    If .QID = QID Then
                        'Found one item
                        m_CompletedJrnlWork.Remove(Item)
                        Rtn = True
                        .WhenToProcess = WhenToProcess

                        'Put the item back into the Jrnl Work queues
                        m_JrnlWorkQueue.Add(JrnlItemKey(Item), Item)
                        Dim strIdxKey As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                        ' If another queued item already owns this path key, the index keeps
                        ' pointing at that item rather than being overwritten.
                        If Not m_JrnlWorkQueueIndexes.ContainsKey(strIdxKey) Then m_JrnlWorkQueueIndexes.Add(strIdxKey, Item)
                        m_JrnlWorkQueued.Set()
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" & vbNewLine & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName), True, True)
                        Exit For

                    End If
                End With
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return Rtn
    End Function

#End Region

#Region " GetJrnlWork - ReleaseJrnlWork() "

    ''' <summary>
    ''' Examines only the first item in key order. If AllEntries is True or that item is due, it is
    ''' removed, stamped with JrnlStartTime and FileAction JrnlWork, and returned. Otherwise the
    ''' method returns Nothing and NextAvailTime carries the item's due time. For example, if the
    ''' first item is due at 10:05 UTC and it is 10:00, the result is Nothing with
    ''' NextAvailTime=10:05, even if later keys are already due.
    ''' </summary>
    Public Function GetJrnlWork(ByRef NextAvailTime As DateTime, Optional AllEntries As Boolean = False) As MELRADEXFileIOShared.FileTaskRequest
        Dim JrnlRequest As MELRADEXFileIOShared.FileTaskRequest = Nothing
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.GetJrnlWork", -2)

            LockJrnlQueues.WaitOne()
            ' The sentinel #1/1/1900# means there is no queued work to wait for; callers get it
            ' back whenever the queue is empty.
            NextAvailTime = #1/1/1900#

            If m_JrnlWorkQueue.Count > 0 Then
                JrnlRequest = m_JrnlWorkQueue.Values(0)
                If AllEntries OrElse JrnlRequest.WhenToProcess <= Date.UtcNow Then
                    If Not m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(0)) Then
                        Throw New ApplicationException(MELRADEX_Msg(5485) & MELRADEX_Msg(5486) & m_JrnlWorkQueue.Keys(0) & vbNewLine & JrnlRequest.ToString)
                    End If
                    JrnlRequest.JrnlStartTime = Date.UtcNow
                    JrnlRequest.FileAction = FileTaskRequest.ActionRequests.JrnlWork
                    ' The item's index keys are dropped once it leaves the queue, so the same path
                    ' or FRN can be queued again while this item is being worked.
                    ReleaseIndexesForJournalItem(JrnlRequest)
                    If m_JrnlWorkQueue.Count > 0 Then
                        ' The event stays set while items remain, so the next caller checks the
                        ' new first item right away.
                        m_JrnlWorkQueued.Set()
                    Else
                        m_JrnlWorkQueued.Reset()
                    End If
                Else
                    ' NextAvailTime was just reset to the sentinel, so this always takes the first
                    ' item's WhenToProcess as the next time to look again.
                    If (JrnlRequest.WhenToProcess < NextAvailTime) OrElse (NextAvailTime = #1/1/1900#) Then
                        NextAvailTime = JrnlRequest.WhenToProcess
                    End If
                    m_JrnlWorkQueued.Reset()
                    JrnlRequest = Nothing
                End If
            Else
                ' The indexes should empty along with the queue; this only logs each leftover key
                ' and its JrnlItemNumber as a diagnostic, without removing anything.
                If m_JrnlWorkQueueIndexes.Count <> 0 AndAlso m_JrnlWorkQueue.Count = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkQueueIndexes exist when no Journal entries exist. ", True, True)
                    For Each kvp In m_JrnlWorkQueueIndexes
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Key={0}, JrnlItemNumber={1}", kvp.Key, kvp.Value.JrnlItemNumber), True, True)
                    Next
                End If
                m_JrnlWorkQueued.Reset()
                JrnlRequest = Nothing
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If JrnlRequest IsNot Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Returning JrnlItemNumber=" & JrnlRequest.JrnlItemNumber, True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NextAvailTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", NextAvailTime.ToLocalTime), True, True)
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()

        End Try

        Return JrnlRequest

    End Function


    ''' <summary>
    ''' Caller must hold LockJrnlQueues. Removes the item's path key and one IdxRel~VolumeKey~FRN
    ''' key per ActionPath, skipping paths whose FRN1 and FRN2 are both zero because no key was
    ''' built for them.
    ''' </summary>
    Private Sub ReleaseIndexesForJournalItem(ftRequest As MELRADEXFileIOShared.FileTaskRequest)

        With ftRequest
            Dim strIdxKey As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
            m_JrnlWorkQueueIndexes.Remove(strIdxKey)
            For Each ActPath In .ActionPaths
                If ActPath.FRN.FRN1 = 0 AndAlso ActPath.FRN.FRN2 = 0 Then Continue For
                Dim sb As New System.Text.StringBuilder(256)
                sb.Append(ftRequest.IdxRel.ToString)
                sb.Append("~"c)
                sb.Append(ActPath.VolumeKey)
                sb.Append("~"c)
                sb.Append(ActPath.FRN.ToString)
                m_JrnlWorkQueueIndexes.Remove(sb.ToString)
                ' After its key is removed, each path gets a fresh FRN, so it no longer carries
                ' the identifier that keyed the index.
                ActPath.FRN = New MELRADEXFileIOShared.FRN
            Next
        End With

    End Sub

    ''' <summary>
    ''' Returns True once the item is released or was already disposed, and False when it was parked
    ''' because its QID is in use. After a release, a FileLockHeld flag on the item is passed to a
    ''' related queued request if one is found; otherwise the lock is released here and
    ''' m_PendingLockCloses drops by one.
    ''' </summary>
    Public Function ReleaseJrnlWorkItem(JrnlWorkItem As MELRADEXFileIOShared.FileTaskRequest) As Boolean
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReleaseJrnlWorkItem", -2)

            LockJrnlQueues.WaitOne()
            If JrnlWorkItem.ActionPaths Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                Return True
            End If

            ' The private overload does the actual queue removal or parking. When it parks the
            ' item, the lock handling below is skipped, so a held file lock stays with the parked
            ' item.
            If Not ReleaseJrnlWorkItem(JrnlWorkItem, True) Then
                Return False
            End If

            '// try to find a suitable FileLockHeld record
            If (JrnlWorkItem.Flags And FileTaskRequest.RequestFlags.FileLockHeld) = FileTaskRequest.RequestFlags.FileLockHeld Then
                Dim ftNewRequest As FileTaskRequest = Nothing
                ' Only the first ActionPath with a NewFileName is tried. Its file name is matched
                ' case-insensitively against PrimaryFileName of queued items, and Exit For stops
                ' the search even if nothing matched.
                If JrnlWorkItem.TriggerPathIdx >= 0 Then
                    '// try to find another FileTaskRequest based on the JrnlWorkItem.NodeItemId and JrnlWorkItem.TriggerPath
                    For Each ap As MELRADEXFileIOShared.ActionPath In JrnlWorkItem.ActionPaths
                        If ap IsNot Nothing AndAlso Len(ap.NewFileName) > 0 Then
                            Dim strNewFileName As String = cMELRADEX.MELRADEX_GetFileFromPath(ap.NewFileName).ToUpperInvariant
                            ftNewRequest = (From j As FileTaskRequest In m_JrnlWorkQueue.Values
                                            Where j.PrimaryFileName.ToUpperInvariant = strNewFileName
                                            Select j).FirstOrDefault
                            Exit For
                        End If
                    Next
                End If

                ' For a folder, any queued request whose NodeItemId starts with the folder's own
                ' path can take over the lock. For example, NodeItemId 1|DATA\ with
                ' PrimaryFileName Sub gives the prefix 1|DATA\SUB\, which matches 1|DATA\SUB\X\.
                If ftNewRequest Is Nothing AndAlso JrnlWorkItem.IsFolder Then
                    '// JrnlWorkItem.IsFolder then was it a delete or rename
                    Dim strFolderPrefix As String = JrnlWorkItem.NodeItemId & JrnlWorkItem.PrimaryFileName.ToUpperInvariant & "\"
                    '// find a request that has a NodeItemId that starts with strFolderPrefix
                    ftNewRequest = (From j As FileTaskRequest In m_JrnlWorkQueue.Values
                                    Where j.NodeItemId.StartsWith(strFolderPrefix, StringComparison.OrdinalIgnoreCase)
                                    Select j).FirstOrDefault
                End If

                If ftNewRequest IsNot Nothing Then
                    ftNewRequest.Flags = ftNewRequest.Flags Or FileTaskRequest.RequestFlags.FileLockHeld
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"FileLockHeld flag moved from RequestId={JrnlWorkItem.RequestId} to RequestId={ftNewRequest.RequestId}", True, True)
                Else
                    Me.ptrReleaseFileLock(JrnlWorkItem)
                    m_PendingLockCloses -= 1
                End If
            End If

            Return True

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()

        End Try

    End Function


    ''' <summary>
    ''' Callers must already hold LockJrnlQueues; this overload never takes it. A busy QID outside
    ''' termination parks the item and returns False. Otherwise the item is removed from the queue
    ''' only when RemoveFromJrnlQueue is True and its key is still present, and the method returns
    ''' True.
    ''' </summary>
    Private Function ReleaseJrnlWorkItem(JrnlWorkItem As MELRADEXFileIOShared.FileTaskRequest, RemoveFromJrnlQueue As Boolean) As Boolean
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReleaseJrnlWorkItem", -2)

            If JrnlWorkItem.ActionPaths Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                Return True
            End If

            If Not m_TerminatingRelation AndAlso Not m_Terminating AndAlso QIDInUse(JrnlWorkItem) Then
                'Work is not complete due to paths needing to be fixed.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlItemNumber={0}, QID={1}, RequestId={2}, not released. ", JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString, JrnlWorkItem.RequestId) & Environment.NewLine & "Placed in CompletedJrnlWork. ", True, True)
                'shift the completed work to an 'active' JrnlWork collection for completion on a later scan.
                m_CompletedJrnlWork.AddLast(JrnlWorkItem)
                Return False
            End If

            If RemoveFromJrnlQueue Then
                Dim strNewKey As String = JrnlItemKey(JrnlWorkItem)
                ' Items that GetJrnlWork already dequeued are not found under this key, so only
                ' their parking or release decision matters here.
                If m_JrnlWorkQueue.ContainsKey(strNewKey) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Releasing JrnlItemNumber={0}, QID={1}, RequestId={2}. ", JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString, JrnlWorkItem.RequestId), True, True)
                    ReleaseIndexesForJournalItem(JrnlWorkItem)
                    m_JrnlWorkQueue.Remove(strNewKey)
                End If
            End If

            Return True

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)

        End Try

    End Function


    ''' <summary>
    ''' Returns True when any queued or parked item of relation RelationIdx has an ActionPath on
    ''' VolumeKey with a non-zero USN at or below USN. For example, a path with USN 480 matches a
    ''' passed USN of 500, while a path with USN 0 never matches.
    ''' </summary>
    Public Function JrnlWorkHasOlderUSN(RelationIdx As Integer, VolumeKey As String, USN As Long) As Boolean
        Dim rtnValue As Boolean
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.JrnlWorkHasOlderUSN", -2)

            LockJrnlQueues.WaitOne()
            rtnValue = False
            ' Only the argument is uppercased; the ActionPath VolumeKey is compared to it with =
            ' as stored.
            VolumeKey = VolumeKey.ToUpperInvariant
            Using eKVP As IEnumerator(Of KeyValuePair(Of String, MELRADEXFileIOShared.FileTaskRequest)) = m_JrnlWorkQueue.GetEnumerator
                Do While eKVP.MoveNext
                    Dim kvp As KeyValuePair(Of String, MELRADEXFileIOShared.FileTaskRequest) = eKVP.Current
                    With kvp.Value
                        If .IdxRel = RelationIdx Then
                            If .ActionPaths Is Nothing Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & .ToString, True, True)
                                ' A request whose ActionPaths is Nothing has been disposed; the
                                ' check logs the request and throws rather than skipping it.
                                Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
                            End If
                            For Each ap In .ActionPaths
                                If ap.VolumeKey = VolumeKey AndAlso ap.USN <> 0 AndAlso ap.USN <= USN Then
                                    'Return True if we have an ActionPath in the JrnlQueue that has a lesser USN than what was passed
                                    rtnValue = True
                                    ' Exit Try leaves both loops at the first match; the Using
                                    ' block still disposes the enumerator and Finally still pops
                                    ' the routine and releases the lock.
                                    Exit Try
                                End If
                            Next
                        End If
                    End With
                Loop
            End Using
            Using eftRequest As IEnumerator(Of MELRADEXFileIOShared.FileTaskRequest) = m_CompletedJrnlWork.GetEnumerator
                Do While eftRequest.MoveNext
                    Dim ftRequest As MELRADEXFileIOShared.FileTaskRequest = eftRequest.Current
                    With ftRequest
                        If .IdxRel = RelationIdx Then
                            If .ActionPaths Is Nothing Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & .ToString, True, True)
                                Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
                            End If
                            For Each ap In .ActionPaths
                                If ap.VolumeKey = VolumeKey AndAlso ap.USN <> 0 AndAlso ap.USN <= USN Then
                                    'Return True if we have an Action in the JrnlQueue that has a lesser USN than what was passed
                                    rtnValue = True
                                    Exit Try
                                End If
                            Next
                        End If
                    End With
                Loop
            End Using

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return rtnValue
    End Function

    ''' <summary>The QIDs of the journal items waiting in the journal work queue or completing (the worker's scan queue skips their scans).</summary>
    Public Function JournalActiveQIDs() As List(Of Guid)
        LockJrnlQueues.WaitOne()
        Try
            ' Capacity is sized to both collections. Each item adds its QID, so a QID shared by
            ' several items appears more than once.
            Dim QIDs As New List(Of Guid)(m_JrnlWorkQueue.Count + m_CompletedJrnlWork.Count)
            For Each Item In m_JrnlWorkQueue.Values
                QIDs.Add(Item.QID)
            Next
            For Each Item In m_CompletedJrnlWork
                QIDs.Add(Item.QID)
            Next
            Return QIDs
        Finally
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of queued items, not counting parked ones. LowJrnlDate receives
    ''' #1/1/2100# when the queue is empty, otherwise the WhenToProcess of the first item in key
    ''' order. When logging is active, it also writes counts for every queue and lists the busy
    ''' folder deletes and renames.
    ''' </summary>
    Public Function JrnlWorkQueueCount(Optional ByRef LowJrnlDate As Date = Nothing) As Integer
        LockJrnlQueues.WaitOne()
        Dim intCount As Integer = m_JrnlWorkQueue.Count
        LowJrnlDate = #1/1/2100#
        If intCount > 0 Then
            LowJrnlDate = m_JrnlWorkQueue.Values(0).WhenToProcess
        End If

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0}, BusyFolderDeletesAndRenames.Count={2:n0}, BusyRequests={3:n0} ",
                      m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyFolderDeletesAndRenames.Count, m_BusyRequests.Count) & vbNewLine &
                      String.Format("PendingLockCloses={0:n0}, RequestQueue.Count={1:n0}, DelayedRequestQueue.Count={2:n0}, CompletedRequestQueue.Count={3:n0}",
                      m_PendingLockCloses, m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_CompletedRequestQueue.Count) & vbNewLine &
                      String.Format("LowJrnlDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, m_QueuedFolderDeletes={1:n0}", LowJrnlDate.ToLocalTime, m_QueuedFolderDeletes.Count), True, True)

            For Each kvp In m_BusyFolderDeletesAndRenames
                cMELRADEX.cMELRADEXLog.InsertMsg($"Busy folder delete/rename active for RequestId={kvp.Value}, NodeItemId={kvp.Key}", True, True)
            Next
        End If
        LockJrnlQueues.ReleaseMutex()
        Return intCount
    End Function


    ''' <summary>
    ''' Discards queued items made redundant by a folder request and returns how many were removed.
    ''' The request itself and items holding FileLockHeld are never removed, so their locks are not
    ''' lost.
    ''' </summary>
    Public Function JrnlPurgeForFolder(ftRequest As FileTaskRequest) As Integer
        Dim Cnt As Integer = 0
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.JrnlPurgeForFolder", -2)

            LockJrnlQueues.WaitOne()
            With ftRequest
                ' A PrimaryFileName ending in * means the request covers a whole subfolder. Items
                ' of the same relation whose uppercased Subfolder matches the cleaned Subfolder
                ' plus * are removed. For example, DATA\ gives DATA\*, which matches both DATA\
                ' and DATA\A\.
                If .PrimaryFileName.EndsWith("*") Then
                    Dim SearchNodeName As String = cMELRADEX.SPI_RemoveLikeCharacters(.Subfolder).ToUpperInvariant & "*"
                    ' Walking indexes from the end keeps RemoveAt from shifting items not yet
                    ' visited.
                    For idx As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                        With m_JrnlWorkQueue.Values(idx)
                            If .IdxRel = ftRequest.IdxRel Then
                                If m_JrnlWorkQueue.Values(idx) IsNot ftRequest AndAlso
                                    .Subfolder.ToUpperInvariant Like SearchNodeName Then
                                    If (.Flags And FileTaskRequest.RequestFlags.FileLockHeld) <> FileTaskRequest.RequestFlags.FileLockHeld Then
                                        Dim ftRemoved As FileTaskRequest = m_JrnlWorkQueue.Values(idx)
                                        ReleaseIndexesForJournalItem(ftRemoved)
                                        m_JrnlWorkQueue.RemoveAt(idx)
                                        ' The item is already out of the queue, so this call only
                                        ' decides between releasing the item and parking it in
                                        ' m_CompletedJrnlWork when its QID is busy.
                                        ReleaseJrnlWorkItem(ftRemoved)
                                        Cnt += 1
                                    End If
                                End If
                            End If
                        End With
                    Next
                Else
                    ' Without a wildcard, only items with the same NodeItemId are removed, and
                    ' other wildcard requests for that folder are kept.
                    For idx As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                        With m_JrnlWorkQueue.Values(idx)
                            If .NodeItemId = ftRequest.NodeItemId Then
                                If m_JrnlWorkQueue.Values(idx) IsNot ftRequest AndAlso Not .PrimaryFileName.EndsWith("*") Then
                                    If (.Flags And FileTaskRequest.RequestFlags.FileLockHeld) <> FileTaskRequest.RequestFlags.FileLockHeld Then
                                        Dim ftRemoved As FileTaskRequest = m_JrnlWorkQueue.Values(idx)
                                        ReleaseIndexesForJournalItem(ftRemoved)
                                        m_JrnlWorkQueue.RemoveAt(idx)
                                        ReleaseJrnlWorkItem(ftRemoved)
                                        Cnt += 1
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If

            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return Cnt
    End Function


    ''' <summary>
    ''' Removes every queued item of relation IdxRel whose NodeItemId matches IdxRel|SUBFOLDER\* and
    ''' returns the count. For example, IdxRel 2 with Subfolder DATA\ gives 2|DATA\*, which matches
    ''' 2|DATA\X\ but not 2|DATABASE\. Unlike JrnlPurgeForFolder, items holding FileLockHeld are
    ''' removed as well.
    ''' </summary>
    Public Function JrnlPurgeSubfolders(IdxRel As Integer, Subfolder As String) As Integer
        Dim Cnt As Integer = 0
        Dim lngRoutineIdx As Integer
        Try
            lngRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.JrnlPurgeSubfolders", -2)

            LockJrnlQueues.WaitOne()
            Dim SearchNodeItemId = IdxRel.ToString & "|" & cMELRADEX.SPI_RemoveLikeCharacters(cMELRADEX.MELRADEX_BackslashAtEnd(Subfolder, "\")).ToUpperInvariant & "*"
            For idx As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                With m_JrnlWorkQueue.Values(idx)
                    If .IdxRel = IdxRel Then
                        If .NodeItemId Like SearchNodeItemId Then
                            Dim ftRemoved As FileTaskRequest = m_JrnlWorkQueue.Values(idx)
                            ReleaseIndexesForJournalItem(ftRemoved)
                            m_JrnlWorkQueue.RemoveAt(idx)
                            ' Removed items still pass through the public release, so a busy QID
                            ' parks them in m_CompletedJrnlWork instead of dropping them.
                            ReleaseJrnlWorkItem(ftRemoved)
                            Cnt += 1
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngRoutineIdx)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return Cnt
    End Function

#End Region

    Dim _LatestJrnlEventQueueTime As Date = Date.UtcNow
    Dim _BusyFileIds As New HashSet(Of Integer)

    Dim m_BusyFileIds As New Dictionary(Of Integer, Integer)

End Class

Imports System.ServiceModel
Imports System.Threading
Imports MELRADEXCommonSource
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports AltaNix
Imports PelneVex
Imports MELRADEXFileIOShared
Imports RalveTec

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase


    ' Track the publishers

    ' Guards replacement of the remote to local id maps and the local DBGuid
    Private ReadOnly m_RemoteToLocalMapLock As New Object()



    Private Sub AddSubscriptionToList(NewSubscription As Subscription, _
                Reason As String, _
                NewPublisher As Boolean)

        Dim AddPublisherToJob As Boolean
        Dim AddJobToPublisher As Boolean


        ' Wait for write access to the Subscription dictionary
        Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockSubscriptionDictionary)

            ' The entry is added before the loops, so the new subscription is itself among the
            ' Values they scan.
            m_Subscriptions.Add(NewSubscription.Key, NewSubscription)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' Log the add to the list for debugging
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AddSubscriptionToList added Key={0}, {1}, NewPublisher={2}", _
                                                     NewSubscription.Key, Reason, NewPublisher), True, True)
            End If

            With NewSubscription
                ' The dictionary lock is taken first and the subscription lock second. Keep
                ' this order wherever both are needed.
                Using MELRADEXReaderWriterWait.CreateWriteLock(NewSubscription.SubscriptionLock)

                    ' For a new publisher, subscribers that want all jobs or this job are
                    ' copied into its SubscriberKeys. Subscribers flagged JobChangeOnlyOnStart
                    ' are skipped here.
                    If NewPublisher Then
                        ' Add any existing Subscribers for this new Publisher to the Publishers Subscriber list
                        For Each Subscriber In m_Subscriptions.Values
                            ' This is reset for each subscriber so one match does not carry
                            ' over to the next.
                            AddPublisherToJob = False
                            ' ignore Subscribers that only want job change notifications
                            If (Subscriber.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.JobChangeOnlyOnStart) = 0 Then
                                ' If the Job Guid matches or is passed as empty Guid, set the status 
                                If Subscriber.Request.JobId = Guid.Empty Then
                                    AddPublisherToJob = True
                                ElseIf Subscriber.Request.JobId = NewSubscription.Key Then
                                    AddPublisherToJob = True
                                End If
                            End If

                            If AddPublisherToJob Then
                                ' We do not need to lock the subscriber collection when adding since the dictionary is already
                                '	locked, so the only accessor has to be another thread trying to access the collection which
                                '	also attempts to get a lock on the dictionary.
                                NewSubscription.SubscriberKeys.Add(Subscriber.Key)
                            End If
                        Next

                    Else
                        ' Add this new subscription to any Pub that needs job change notifications

                        ' We need to add this publisher to the subscriber work tables
                        For Each Subscriber In m_Subscriptions.Values
                            AddJobToPublisher = False

                            ' Only entries flagged JobChangeOnlyOnStart that want all jobs or
                            ' this key gain the new key. They are marked so the publisher
                            ' resends its full status.
                            If (Subscriber.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.JobChangeOnlyOnStart) <> 0 Then
                                ' If the Job Guid matches or is passed as empty Guid, set the status 
                                If Subscriber.Request.JobId = Guid.Empty Then
                                    AddJobToPublisher = True
                                ElseIf Subscriber.Request.JobId = NewSubscription.Key Then
                                    AddJobToPublisher = True
                                End If
                            End If

                            If AddJobToPublisher Then
                                Subscriber.SubscriberKeys.Add(NewSubscription.Key)
                                ' Change in settings, so the Publisher needs to resend its current status
                                Subscriber.PublisherNeedsRefresh = True
                            End If
                        Next

                    End If

                End Using
            End With         ' NewSubscription
        End Using              ' Lock dictionary

    End Sub

    ''' <summary>
    ''' A missing key is only logged. Dispose runs after the write lock is released, so disposal
    ''' never holds up other dictionary users.
    ''' </summary>
    Private Sub DeleteSubscription(SubscriptionKey As Guid, Reason As String)

        Dim Subscription As Subscription = Nothing

        ' Wait for write access to the process dictionary
        Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockSubscriptionDictionary)
            If m_Subscriptions.TryGetValue(SubscriptionKey, Subscription) Then
                ' Log the delete from the list for debugging
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DeleteSubscription JobId={0}. {1}", SubscriptionKey, Reason), True, True)
                End If

                m_Subscriptions.Remove(SubscriptionKey)
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DeleteSubscription failed to find JobId={0}. {1}", SubscriptionKey, Reason), True, True)
                End If
            End If

        End Using              ' Lock while reading dictionary

        If Subscription IsNot Nothing Then
            Subscription.Dispose()
            Subscription = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the dictionary so callers can enumerate it without holding the lock.
    ''' The Subscription objects themselves are shared with the live dictionary.
    ''' </summary>
    Private Function SubscriptionDictionary() As Dictionary(Of Guid, Subscription)

        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
            Return New Dictionary(Of Guid, Subscription)(m_Subscriptions)
        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when the key is not present.
    ''' </summary>
    Private Function FindSubscription(SubscriptionKey As Guid) As Subscription

        Dim Subscription As Subscription = Nothing

        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
            m_Subscriptions.TryGetValue(SubscriptionKey, Subscription)

        End Using              ' Lock while reading dictionary

        Return Subscription
    End Function

    ''' <summary>
    ''' Routes one publisher report. Job publishers and SysObjMgr_Bus publishers sending
    ''' detailed job data get a Subscription entry keyed by JobId and are merged in the publish
    ''' queue. All other publishers are queued once per report.
    ''' </summary>
    Private Sub UpdatePublisher(PubInfoWrapper As PubInfoWrapper)
        ' The wrapper's per-report state is cleared before it is routed again.
        PubInfoWrapper.RefreshLockList = False
        PubInfoWrapper.JobPubSub = Nothing

        Dim PublisherInfo = PubInfoWrapper.PublisherInfo
        ' Track the latest DBGuid values for the service
        ' Track the latest RemoteToLocalScheduleId values for the service
        If PublisherInfo.RemoteToLocalScheduleId IsNot Nothing AndAlso _
                PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXSysObjMgr_Bus Then
            ' Only SysObjMgr_Bus reports update these. The whole map is replaced by the latest
            ' one published, not merged, and the local DBGuid is taken from the same report.
            SyncLock m_RemoteToLocalMapLock
                ' Retain the latest value published
                m_RemoteToLocalScheduleId = PublisherInfo.RemoteToLocalScheduleId

                m_LocalDBGuid = PublisherInfo.DBGuid

            End SyncLock

        End If

        ' Track the latest RemoteToLocalExecId values for the service
        If PublisherInfo.RemoteToLocalExecId IsNot Nothing AndAlso _
                        PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXSysObjMgr_Bus Then

            ' The latest map published replaces the old one whole.
            SyncLock m_RemoteToLocalMapLock
                m_RemoteToLocalExecId = PublisherInfo.RemoteToLocalExecId
            End SyncLock

        End If

        ' If this is one of the subscribers then log it in the Subscriptions table
        ' Note that even though there is no JobId in the Persistence Info record, 
        '   the Publishers that need to send info to the subscribers will always have
        '   a guid generated to search for subscriber data, which will be ignored if
        '   the Publisher info is not present in the Subscriptions table
        '   (I.E., if there are no subscribers for such a job, then its work tables 
        '   will never be created, etc)
        If PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXJobMgr_Bus _
               OrElse PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXCallback_Bus _
               OrElse PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXVerify_Bus _
               OrElse (PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXSysObjMgr_Bus AndAlso (PublisherInfo.Flags And PublisherInfo.PublisherFlags.SendDetailedJobData) <> 0) _
             Then

            ' If this is the first time we have gotten a Job Publisher then create the publisher entry
            Using MELRADEXReaderWriterWait.CreateUpgradableReadLock(m_LockSubscriptionDictionary)
                ' See if we already have the jobPubSub record for this job
                PubInfoWrapper.JobPubSub = FindSubscription(PublisherInfo.JobId)

                ' The first report from a job creates its entry, which asks for the job list
                ' and all job changes so lock and job status can be tracked.
                If PubInfoWrapper.JobPubSub Is Nothing Then
                    PubInfoWrapper.JobPubSub = New Subscription(PublisherInfo.JobId)

                    With PubInfoWrapper.JobPubSub
                        .Request = New SubscribeRequest

                        .Request.RequestId = Guid.NewGuid()

                        .OpContext = PubInfoWrapper.OpContext

                        ' With no operation context there is no client channel, so the
                        ' service's own callback is used.
                        If .OpContext Is Nothing Then
                            .CallbackContext = MELRADEXStatusBus.CallbackStatus
                        Else

                            .CallbackContext = .OpContext.GetCallbackChannel(Of ISPIStatusCallback)()
                        End If


                        ' Track the time since the last update so we can
                        '   tell when the Subscriber is no longer loading
                        .LastUpdateTime = DateTime.UtcNow

                        'We need to keep track of the current status of the publisher so the Subscribe call can 
                        '   send the  status back to itself as soon as the subscription is completed.
                        .PublisherCurrentStatus = PublisherInfo.Clone(PublisherInfo.StatusChangeFlags.AllStatus)
                        .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                        .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)


                        With .Request

                            .ClientVersion = PublisherInfo.ClientVersion
                            .ComServiceId = PublisherInfo.ComServiceId
                            .DBGuid = PublisherInfo.DBGuid
                            .SubscriberType = PublisherInfo.PublisherType
                            '   Request a job list so we can track lock statuses
                            .DetailsNeeded = SubscribeRequest.StatusDetailFlags.JobList
                            ' Request all job changes so we can track job status
                            .DetailsNeeded = (.DetailsNeeded Or SubscribeRequest.StatusDetailFlags.AnyJobChange)
                            ' This is the public interface for the Publisher set
                            .JobId = Guid.Empty
                            ' This is the Job publisher that this subscription is for
                            .RequestorJobId = PublisherInfo.JobId
                            ' These fields will be filled in by the responder to indicate the
                            '   security groups they are authorized to read and their username
                            .RequestorGroups = ""
                            ' These are left blank for the responder to fill in.
                            .RequestorUserId = ""

                            .RequestorMachine = MachineName.LocalMachine.ComputerName

                        End With          ' .Request

                        ' Add the subscription for this job and publisher type
                        AddSubscriptionToList(PubInfoWrapper.JobPubSub, "Publisher Subscription", True)
                    End With
                End If
            End Using       ' Upgradeable read on subscription dictionary
            ' Track some of the subscription data for the DBGuid that matches
            PubInfoWrapper.JobPubSub.LastUpdateTime = DateTime.UtcNow

            ' If we already have an entry in the publish queue by the publisher's job key, then
            '   simply update the queued status with any new changes and quit
            ' Same lock also protects the PublishQueueByKey dictionary
            SyncLock m_PublishQueue
                ' Look for another PubInfo record with the same publisher's job key already queued
                Dim FoundPubInfo As PubInfoWrapper = Nothing
                ' There is at most one queued entry per job publisher. A later report for the
                ' same JobId is merged into the queued one and is not enqueued itself. The key
                ' stays in m_PublishQueueByKey until the consumer removes it, and while it is
                ' there every report for that JobId is merged.
                If m_PublishQueueByKey.TryGetValue(PublisherInfo.JobId, FoundPubInfo) Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Merging status into existing queued status, RequestId={0}.", FoundPubInfo.PublisherInfo.RequestId), True, True)
                    End If

                    With FoundPubInfo.PublisherInfo

                        ' A field is taken from the newer report only when its change flag is
                        ' set, and usually only when the value is not Nothing. Flags,
                        ' Messages, NumSystemUnresolvedAlerts, PublisherDetailLevel, RequestId
                        ' and ScanSubFolder are overwritten every time.
                        If PublisherInfo.DBConnectInfo IsNot Nothing _
                                AndAlso (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.DBConnectionStatusChange) <> 0 Then
                            .DBConnectInfo = PublisherInfo.DBConnectInfo
                        End If

                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatusChange) <> 0 Then
                            ' Copied whenever the flag is set, even when the new value is
                            ' Nothing.
                            .FileActionStatuses = PublisherInfo.FileActionStatuses
                        End If

                        ' Flags are always copied
                        .Flags = PublisherInfo.Flags

                        If PublisherInfo.JobStatistics IsNot Nothing _
                            AndAlso (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) <> 0 Then
                            .JobStatistics = PublisherInfo.JobStatistics
                        End If

                        If PublisherInfo.JobStatisticsL IsNot Nothing _
                            AndAlso (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsLChange) <> 0 Then
                            .JobStatisticsL = PublisherInfo.JobStatisticsL
                        End If

                        If PublisherInfo.JobStatus IsNot Nothing _
                                AndAlso (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatusChange) <> 0 Then

                            .JobStatus = PublisherInfo.JobStatus
                        End If

                        ' Lock statuses are appended to the queued ones, not replaced. If the
                        ' new report's first entry has an empty LockId, the queued entries are
                        ' dropped first and the new list is kept, marker included. For
                        ' example, queued {A,B} plus new {C} gives {A,B,C}, while queued {A,B}
                        ' plus new {Empty,C} gives {Empty,C}.
                        If PublisherInfo.LockStatuses IsNot Nothing _
                            AndAlso (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.LockStatusChange) <> 0 Then

                            ' Change, add the new statuses to the old ones
                            Dim LockStatusList = New List(Of LockStatus)
                            If .LockStatuses IsNot Nothing Then
                                LockStatusList.AddRange(.LockStatuses)
                                ' If there are lock statuses in the pending status and the first one has
                                '	an empty Guid, then that indicates a clear of the list of locks
                                '	of the consuming service.
                                If PublisherInfo.LockStatuses.Count >= 1 AndAlso _
                                        PublisherInfo.LockStatuses(0).LockId = Guid.Empty Then
                                    LockStatusList.Clear()
                                End If
                            End If

                            ' Add the new lock statuses to the old ones
                            LockStatusList.AddRange(PublisherInfo.LockStatuses)
                            ReDim .LockStatuses(LockStatusList.Count - 1)
                            .LockStatuses = LockStatusList.ToArray
                        End If

                        .Messages = PublisherInfo.Messages

                        .NumSystemUnresolvedAlerts = PublisherInfo.NumSystemUnresolvedAlerts

                        ' The incoming single change is folded into the incoming list first,
                        ' so both forms are merged the same way.
                        If PublisherInfo.ObjectChange IsNot Nothing Then
                            If PublisherInfo.ObjectChangeList Is Nothing Then
                                PublisherInfo.ObjectChangeList = New List(Of ObjectChange)()
                            End If
                            PublisherInfo.ObjectChangeList.Add(PublisherInfo.ObjectChange)
                            PublisherInfo.ObjectChange = Nothing
                        End If

                        If PublisherInfo.ObjectChangeList IsNot Nothing Then
                            If .ObjectChangeList Is Nothing Then
                                .ObjectChangeList = New List(Of ObjectChange)()
                            End If
                            ' Changes are appended in arrival order and no duplicates are
                            ' removed.
                            .ObjectChangeList.AddRange(PublisherInfo.ObjectChangeList)
                        End If

                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActionsChange) <> 0 Then
                            .PendingActions = PublisherInfo.PendingActions
                        End If

                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PermissionsChange) <> 0 Then
                            .PermissionsDictionary = PublisherInfo.PermissionsDictionary
                        End If

                        .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel

                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingRetriesChange) <> 0 Then
                            .QueuedForRetry = PublisherInfo.QueuedForRetry
                        End If

                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationChange) <> 0 Then
                            .RelationStatistics = PublisherInfo.RelationStatistics
                        End If

                        .RequestId = PublisherInfo.RequestId
                        .ScanSubFolder = PublisherInfo.ScanSubFolder
                        '   If either object has the SendImmediately flag set then we 
                        '       share the burden for pushing updated info
                        .SendImmediately = .SendImmediately Or PublisherInfo.SendImmediately
                        '   Update the change flags to indicate what we changed
                        .StatusChange = (.StatusChange Or PublisherInfo.StatusChange)

                    End With


                Else
                    ' Not already in the queue, which means we need to track it
                    ' so its statuses are pushed to any subscribers, etc.
                    ' We also need to add its lock statuses to the subscriber's lock status list
                    ' keep track of the number of items currently in the queue

                    ' We need to add this publisher Guid to the queue
                    ' This Publisher will then be added to the Subscriptions dictionary

                    ' Signal that new work is available
                    m_PublishQueue.Enqueue(PubInfoWrapper)
                    ' The queue and the key map change together under the same SyncLock, which
                    ' keeps them in step.
                    m_PublishQueueByKey.Add(PublisherInfo.JobId, PubInfoWrapper)
                    m_WorkPending.Set()
                End If
            End SyncLock

        Else
            ' This information printing will never be cleared, so it will just fill up
            '   redundantly over and over unless retained by simply returning

            ' Add this to the publish queue
            SyncLock m_PublishQueue
                ' Reports from other publishers are never merged, so each one becomes its own
                ' queue entry.
                m_PublishQueue.Enqueue(PubInfoWrapper)
                ' Signal that new work is available
                m_WorkPending.Set()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    '''   Pass Publisher status to job subscribers when requested
    ''' </summary>
    ''' <param name="SubItem">The Sibscription with requested details</param>
    ''' <param name="PublisherInfo">The current status of the publisher</param>
    ''' <remarks></remarks>
    Private Sub PassJobStatus(SubItem As LormeVio.Subscription, _
                                                 PublisherInfo As MELRADEXFileIOShared.PublisherInfo, _
                                                 StatusPkg As MELRADEXFileIOShared.StatusPackage, _
                                                    ByRef OrigChangesPending As Boolean)
        ' Only subscribers that want job statistics are served, and only when the publisher
        ' sent RelationStatistics.
        With SubItem
            If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.AllJobStatistics) <> 0 _
                    AndAlso PublisherInfo.RelationStatistics IsNot Nothing Then


                If PublisherInfo.JobId = .Request.JobId _
                       OrElse .Request.JobId = Guid.Empty Then

                    ' If DBGuid is not empty then this call is looking for a specific DBGuid
                    ' So we can only provide the status if the DBGuids match
                    ' Empty is passed by the UI to indicate that status should be provided for any DBGuid
                    If .Request.DBGuid = Guid.Empty _
                        OrElse .Request.DBGuid = PublisherInfo.DBGuid Then

                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)

                        With StatusPkg
                            ' If the package did not have any changes then initialize to the pub data
                            If .RelationStatistics Is Nothing _
                                OrElse (.RelationStatistics.BytesCopied <> PublisherInfo.RelationStatistics.BytesCopied OrElse _
                                        .RelationStatistics.FilesScanned <> PublisherInfo.RelationStatistics.FilesScanned) Then
                                .RelationStatistics = PublisherInfo.RelationStatistics
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.RelationChange
                                .ChangesPending = True
                            End If
                            If .ChangesPending Then
                                SubItem.ChangesPending = True
                                SubItem.LastUpdateTime = DateTime.UtcNow
                            End If
                        End With      ' StatusPkg

                        ' Logs only when ChangesPending differs from the value the caller
                        ' passed in.
                        If .ChangesPending <> OrigChangesPending Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PassJobStatus PublisherJobId={0}, RequestorJobId={1}, ChangesPending={2}", _
                                               PublisherInfo.JobId.ToString, .Request.RequestorJobId.ToString, .ChangesPending), True, True)
                            End If
                        End If
                    End If
                End If
            End If
        End With      ' SubItem
    End Sub        '   PassJobStatus

    Private Sub PassLockStatus(SubItem As LormeVio.Subscription, _
                               PublisherInfo As MELRADEXFileIOShared.PublisherInfo, _
                                 StatusPkg As MELRADEXFileIOShared.StatusPackage, _
                               RefreshLockList As Boolean, _
                               PublishersJobKey As Guid, _
                               Pub_PublisherLockStatus As Dictionary(Of Guid, LockStatus))


        With SubItem
            ' Pass Lock change statuses or entire list if full refresh requested
            If ((PublisherInfo.LockStatuses IsNot Nothing AndAlso PublisherInfo.LockStatuses.Count > 0) OrElse RefreshLockList) AndAlso _
                    (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.AllJobList) <> 0 Then


                If PublisherInfo.JobId = .Request.JobId _
                              OrElse .Request.JobId = Guid.Empty _
                        Then
                    GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
                    ' The original status was saved in the receieve function, so we can
                    '   find the delta of changes and pass merged data to the Subscirber
                    '       StatusPackage.LockStatuses
                    If SubItem.PublisherLockStatus Is Nothing Then
                        SubItem.PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                    End If

                    ' This collects the delta sent to the subscriber. It is seeded from the
                    ' package's existing lock statuses, and only the first entry for each
                    ' LockId is kept.
                    Dim NewLockStatus As New Dictionary(Of Guid, LockStatus)

                    If StatusPkg.LockStatuses IsNot Nothing Then
                        For Each Lock As LockStatus In StatusPkg.LockStatuses
                            If Not NewLockStatus.ContainsKey(Lock.LockId) Then
                                NewLockStatus.Add(Lock.LockId, Lock)
                            End If
                        Next
                    End If

                    ' Loop through the existing lock status table and delete anything from our job
                    '  that isn't in the publishing lock job's current status
                    For Index = SubItem.PublisherLockStatus.Count - 1 To 0 Step -1
                        With SubItem.PublisherLockStatus.Values(Index)
                            If .JobKey = PublishersJobKey AndAlso _
                                Not Pub_PublisherLockStatus.ContainsKey(.LockId) Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting LockId={0}, JobKey={1}, for Subscriber JobId={2}",
                                    .LockId, .JobKey, SubItem.Request.JobId.ToString()), True, True)
                                End If
                                If NewLockStatus.ContainsKey(.LockId) Then
                                    NewLockStatus.Remove(.LockId)
                                End If
                                ' A record carrying only the LockId tells the subscriber the
                                ' lock is gone.
                                Dim NewLock As New LockStatus With {.LockId = SubItem.PublisherLockStatus.Values(Index).LockId}
                                NewLockStatus.Add(.LockId, NewLock)
                                ' Only test for lock changes in the case of jobs the caller is allowed access to
                                '   and which have requested all lock changes
                                '   If we delete it from the table then later if the same lock is 
                                '       requested by the same caller, a new lock status object will
                                '       be added and the file will be checked for lock ownership and
                                '       a full object change created if we don't already own th elock.
                                SubItem.PublisherLockStatus.Remove(.LockId)
                            End If
                        End With
                    Next

                    Dim PubLockRecord As LockStatus

                    ' Get the array of users who own the job associated with this subscription
                    Dim RequestorUserIdList = SubItem.Request.RequestorUserId.ToUpperInvariant().Split(","c)


                    ' Locks are filtered per subscriber. With an empty JobId, non-folder locks
                    ' pass only if the subscriber already tracks them, and folder locks pass
                    ' only if the owner or a blocked user is in RequestorUserId. With a
                    ' specific JobId, a lock passes only for AllJobMonitoring, a
                    ' CanStartCheckBlocker flag or a non-empty BlockedUsers list.
                    For Each PubLockRecord In Pub_PublisherLockStatus.Values
                        ' If the Publisher sent a lock status, see if that matches our current status
                        ' but first, see if we're filtering this out based on our calling user id
                        '   Only send notifications that came from the jobs we have access to,
                        '       job monitoring, or notifications about locks our process is 
                        '       probably waiting on for us to change the code to not use locks
                        '       (since locked files in this platform are usually related to the
                        '       job being processed by each running process)
                        If .Request.JobId = Guid.Empty Then

                            ' This is a request about our entire running set based on the caller's user id
                            '   see if the lock came from one of our allowed jobs'
                            With PubLockRecord
                                ' Len of Nothing is 0, so a lock with no Folder is treated as
                                ' a workflow lock. An owner match falls through the empty
                                ' ElseIf and goes on to be reported.
                                If Len(.Folder) = 0 Then
                                    ' IS NOT a folder lock, this is a general workflow lock
                                    '   only pass it on if we already have a subscriber copy of the lock
                                    If Not SubItem.PublisherLockStatus.ContainsKey(.LockId) Then
                                        Continue For
                                    End If

                                    ' If the user owns the lock or is a blocked user reported by a busy
                                    '       operation then go on and see if we need to report this
                                ElseIf RequestorUserIdList.Contains(.LockOwner.ToUpperInvariant()) Then


                                ElseIf .BlockedUsers IsNot Nothing AndAlso .BlockedUsers.Length <> 0 Then
                                    ' See if we match any blocked user
                                    Dim FoundBlockedUser As Boolean = False

                                    For Each user In .BlockedUsers
                                        If RequestorUserIdList.Contains(user.ToUpperInvariant()) Then
                                            FoundBlockedUser = True
                                            Exit For
                                        End If
                                    Next
                                    ' If we found the user then go on and send the info
                                    If Not FoundBlockedUser Then
                                        Continue For
                                    End If
                                Else    ' Not the owning user or a blocked user, skip it
                                    Continue For

                                End If      ' Folder lock / found user

                            End With

                        Else
                            ' This is a request to show all locks (job monitoring)
                            ' Show all lock statuses
                            If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.AllJobMonitoring) = 0 _
                                   AndAlso (PubLockRecord.Flags And LockStatus.LockStatusFlags.CanStartCheckBlocker) = 0 _
                                   AndAlso (PubLockRecord.BlockedUsers Is Nothing OrElse PubLockRecord.BlockedUsers.Count = 0) Then
                                ' If not, see if this is a lock relating to a job we started (for restartability)
                                Continue For
                            End If
                        End If

                        ' A lock the subscriber already tracks is reported again only when
                        ' NextLockTestTime is strictly later than the stored one. An equal or
                        ' older time is ignored, so every status change must move that time
                        ' forward.
                        Dim ExistingLockRecord As LockStatus = Nothing

                        ' Once tested see if we need to report this lock based on change in flag status
                        If SubItem.PublisherLockStatus.TryGetValue(PubLockRecord.LockId, ExistingLockRecord) Then
                            ' We already know about this one, see if there has been a change
                            ' NOTE: This all relies on an increasing time value when any
                            ' status change is made
                            If PubLockRecord.NextLockTestTime > ExistingLockRecord.NextLockTestTime Then
                                Dim NewLockRecord = PubLockRecord.Clone()
                                If NewLockStatus.ContainsKey(NewLockRecord.LockId) Then
                                    NewLockStatus(NewLockRecord.LockId) = NewLockRecord
                                Else
                                    NewLockStatus.Add(NewLockRecord.LockId, NewLockRecord)
                                End If
                                SubItem.PublisherLockStatus(NewLockRecord.LockId) = NewLockRecord
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated LockId={0}, JobKey={1}, for Subscriber JobId={2}",
                                    NewLockRecord.LockId, NewLockRecord.JobKey, SubItem.Request.JobId.ToString()), True, True)
                                End If
                            End If

                        Else            ' We need to report this new lock
                            Dim NewLockRecord = PubLockRecord.Clone()
                            If NewLockStatus.ContainsKey(NewLockRecord.LockId) Then
                                NewLockStatus(NewLockRecord.LockId) = NewLockRecord
                            Else
                                NewLockStatus.Add(NewLockRecord.LockId, NewLockRecord)
                            End If
                            ' TryGetValue just failed, so Add cannot hit a duplicate key.
                            SubItem.PublisherLockStatus.Add(NewLockRecord.LockId, NewLockRecord)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding LockId={0}, JobKey={1}, for Subscriber JobId={2}",
                                NewLockRecord.LockId, NewLockRecord.JobKey, SubItem.Request.JobId.ToString()), True, True)
                            End If
                        End If
                    Next

                    ' The package's lock list is replaced by the delta. Change flags are set
                    ' only when the delta is not empty.
                    StatusPkg.LockStatuses = NewLockStatus.Values.ToArray

                    If NewLockStatus.Count > 0 Then
                        StatusPkg.StatusChange = StatusPkg.StatusChange Or PublisherInfo.StatusChangeFlags.LockStatusChange
                        StatusPkg.ChangesPending = True
                        If StatusPkg.ChangesPending Then
                            SubItem.ChangesPending = True
                            SubItem.LastUpdateTime = DateTime.UtcNow
                        End If
                    End If
                End If      ' Is the desired job
            End If      ' Is one lock status
        End With        ' SubItem
    End Sub

    ''' <summary>
    ''' NewChangeList is filled by PassObjectChanges for clients that support change lists. If
    ''' it is empty when this runs, the JobListAllActionsStarted path does nothing.
    ''' </summary>
    Private Sub PassDetailedStatus(SubItem As LormeVio.Subscription, _
                                    PublisherInfo As MELRADEXFileIOShared.PublisherInfo, _
                                    StatusPkg As MELRADEXFileIOShared.StatusPackage, _
                                    NewChangeList As List(Of ObjectChange))
        With SubItem
            ' Pass status or object change detail to clients that need it

            ' If file action or pending status list is requested (FileActionStatuses,
            '   PendingActions, QueuedForRetry)
            If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.AllActionStatus) <> 0 _
                    OrElse (((.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.JobListAllActionsStarted) <> 0) _
                            AndAlso NewChangeList.Count > 0) Then

                If PublisherInfo.JobId = .Request.JobId OrElse _
                        .Request.JobId = Guid.Empty Then

                    If .Request.DBGuid = Guid.Empty OrElse _
                        .Request.DBGuid = PublisherInfo.DBGuid Then

                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)

                        If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.JobListAllActionsStarted) <> 0 _
                            AndAlso NewChangeList.Count > 0 Then
                            With StatusPkg
                                If .ObjectChangeList Is Nothing Then
                                    .ObjectChangeList = New List(Of ObjectChange)
                                End If
                                ' Any earlier change with an ActionId that is also in
                                ' NewChangeList is removed, then the new list is appended, so
                                ' the newest change per ActionId wins. For example, {A1,B1}
                                ' merged with {B2,C1} gives {A1,B2,C1}. The loop runs
                                ' backwards so RemoveAt does not skip entries.
                                For Index = .ObjectChangeList.Count - 1 To 0 Step -1
                                    ' Remove any existing objects with that actionid first
                                    ' The new status package will overwrite the old with any clients passed this list
                                    ' (this will only be our UI client)
                                    Dim ExistingChange = .ObjectChangeList(Index)
                                    ' FirstOrDefault on the Boolean query gives False when no
                                    ' change matches.
                                    If (From o In NewChangeList
                                       Where o.ActionId = ExistingChange.ActionId
                                    Select True).FirstOrDefault() Then
                                        StatusPkg.ObjectChangeList.RemoveAt(Index)
                                    End If
                                Next
                                .ObjectChangeList.AddRange(NewChangeList)

                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.ObjectChangeListChange

                                .ChangesPending = True
                            End With
                        End If

                        If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.AllActionStatus) <> 0 Then

                            With StatusPkg

                                If PublisherInfo.FileActionStatuses IsNot Nothing Then
                                    ' Each array is rebuilt whole from the publisher. A
                                    ' Nothing array leaves the package unchanged, while an
                                    ' empty array still sets the change flag.
                                    ReDim .FileActionStatuses(PublisherInfo.FileActionStatuses.Length - 1)
                                    For Index = 0 To PublisherInfo.FileActionStatuses.Length - 1
                                        .FileActionStatuses(Index) = PublisherInfo.FileActionStatuses(Index).Clone()
                                    Next

                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.FileActionStatusChange

                                    .ChangesPending = True
                                End If

                                If PublisherInfo.PendingActions IsNot Nothing Then
                                    ReDim .PendingActions(PublisherInfo.PendingActions.Length - 1)
                                    For Index = 0 To PublisherInfo.PendingActions.Length - 1
                                        .PendingActions(Index) = PublisherInfo.PendingActions(Index).Clone()
                                    Next

                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.PendingActionsChange
                                    .ChangesPending = True
                                End If

                                If PublisherInfo.QueuedForRetry IsNot Nothing Then
                                    ReDim .QueuedForRetry(PublisherInfo.QueuedForRetry.Length - 1)
                                    For Index = 0 To PublisherInfo.QueuedForRetry.Length - 1
                                        .QueuedForRetry(Index) = PublisherInfo.QueuedForRetry(Index)
                                    Next

                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.PendingRetriesChange
                                    .ChangesPending = True
                                End If

                            End With      ' StatusPkg

                        End If

                        If StatusPkg.ChangesPending Then
                            SubItem.ChangesPending = True
                            SubItem.LastUpdateTime = DateTime.UtcNow
                        End If
                    End If      ' Same DBGuid
                End If      ' Is the desired job

            End If      ' DetailsNeeded and Publisher data present
        End With        ' SubItem
    End Sub


    Private Sub PassObjectChanges(ByVal SubItem As LormeVio.Subscription, _
                                    ByVal PublisherInfo As MELRADEXFileIOShared.PublisherInfo, _
                                    ByVal StatusPkg As MELRADEXFileIOShared.StatusPackage, _
                                    ByVal NewChangeList As List(Of ObjectChange))
        With SubItem
            ' only check for object changes if an object change notification is present
            If PublisherInfo.ObjectChange IsNot Nothing OrElse PublisherInfo.ObjectChangeList IsNot Nothing Then
                If PublisherInfo.DBGuid = .Request.DBGuid OrElse _
                        .Request.DBGuid = Guid.Empty Then
                    ' If DBGuid is not empty then this call is looking for a specific DBGuid
                    ' So we can only provide the status if the DBGuids match
                    ' Empty is passed by the UI to indicate that status should be provided for any DBGuid
                    If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.JobListAllActionsStarted) <> 0 Then

                        ' If not a consistent db and this wants only consistent db or consistent db from an hourly refresh
                        '   then skip sending these changes
                        If ((PublisherInfo.Flags And PublisherInfo.PublisherFlags.InconsistentDB) = 0) OrElse _
                                Not .Request.SubscriberType = MELRADEXProgramIds.SPIUIAdmin_Bus OrElse _
                                        PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXSysObjMgr_Bus Then

                            ' This changes the shared PublisherInfo. The single ObjectChange
                            ' is moved into ObjectChangeList and cleared, so every later
                            ' subscriber handled with the same PublisherInfo sees it only in
                            ' the list. The check on entry still passes for them because the
                            ' list is no longer Nothing.
                            If PublisherInfo.ObjectChangeList Is Nothing Then
                                PublisherInfo.ObjectChangeList = New List(Of ObjectChange)()
                            End If
                            If PublisherInfo.ObjectChange IsNot Nothing Then
                                PublisherInfo.ObjectChangeList.Add(PublisherInfo.ObjectChange)
                                PublisherInfo.ObjectChange = Nothing
                            End If
                            ' EndpointClients filters only scheduler subscribers. An empty or
                            ' missing list means every scheduler gets the change. Entries are
                            ' compared against the upper-cased RequestorMachine.
                            For Each OChange In PublisherInfo.ObjectChangeList
                                ' The publisher should never change the list so there is no need to
                                '   clone the original object data going to all subscribers
                                If OChange.EndpointClients Is Nothing OrElse OChange.EndpointClients.Count = 0 OrElse _
                                    .Request.SubscriberType <> MELRADEXProgramIds.MELRADEXScheduler_Bus OrElse _
                                    OChange.EndpointClients.Contains(.Request.RequestorMachine.ToUpperInvariant()) Then
                                    ' Is not a listener or is a listener that wants this change
                                    ' Send only schedule notifications to the scheduler service
                                    If .Request.SubscriberType <> MELRADEXProgramIds.MELRADEXScheduler_Bus OrElse _
                                            (OChange.Flags And ObjectChange.ObjectChangeFlags.Scheduler) <> 0 Then

                                        ' we need to set this here in case it is a create change message so the scheduler
                                        '       can process it correctly.  IF the publisher is us then skip this
                                        OChange.PublisherType = PublisherInfo.PublisherType
                                        ' OBJECT CHANGES
                                        ' If capable of sending a list of object changes ignore
                                        '   existing change list and send just this one change
                                        If .ClientSupportsObjectChangeList Then
                                            ' Clients that support change lists get every change
                                            ' here. Per ActionId replacement happens later in
                                            ' PassDetailedStatus.
                                            NewChangeList.Add(OChange)
                                        Else
                                            ' For backward compatibility with other services, we need to
                                            '   handle a list of pending object changes.  UNLESS
                                            '   All objects are being passed, in which case the UI can sort it out
                                            ' create a list of object changes based on the schedule changes truth table (callback)
                                            If .ObjectChanges Is Nothing Then
                                                .ObjectChanges = New List(Of MELRADEXFileIOShared.ObjectChange)
                                            End If
                                            ' Based on the change type, remove any pending changes
                                            ' that would be implemented by this pending change
                                            '       In the case of job status frames, 
                                            '   this could be as simple as locating an earlier frame and removing
                                            '   it since the later frame will overwrite the delete frame
                                            '
                                            ' Attempt to remove the same key with the same value
                                            ' If found then we remove it and simply post the last change
                                            ' since that will overwrite it in this record

                                            For ChangeIndex = .ObjectChanges.Count - 1 To 0 Step -1


                                                ' The search starts at the newest pending change and
                                                ' removes at most one earlier change with the same
                                                ' ids and group. The new change is then appended, so
                                                ' the latest one is kept last.
                                                With .ObjectChanges(ChangeIndex)
                                                    If .PropertyType = OChange.PropertyType AndAlso _
                                                        .JobId = OChange.JobId AndAlso _
                                                        .RelationId = OChange.RelationId AndAlso _
                                                        .RuleSetId = OChange.RuleSetId AndAlso _
                                                        .ScheduleId = OChange.ScheduleId AndAlso _
                                                        .ServerId = OChange.ServerId AndAlso _
                                                        .FolderId = OChange.FolderId AndAlso _
                                                        .RuleNumber = OChange.RuleNumber Then

                                                        ' Same schedule, but what about the group?
                                                        If (.JobGroup Is Nothing AndAlso OChange.JobGroup Is Nothing) OrElse _
                                                                (.JobGroup IsNot Nothing AndAlso OChange.JobGroup IsNot Nothing AndAlso _
                                                                    .JobGroup.GroupIdGuid = OChange.JobGroup.GroupIdGuid) Then
                                                            ' We have the same schedule
                                                            ' IUf the previous frame was the same facility then we only need the first
                                                            '       frame since it only compares IDs that are in both frames
                                                            ' We also make sure to delete any current frames, so we only
                                                            '   need to post 1 delete
                                                            SubItem.ObjectChanges.RemoveAt(ChangeIndex)
                                                            Exit For
                                                        End If
                                                    End If
                                                End With      ' ObjectChanges

                                            Next ChangeIndex

                                            ' Older clients receive the accumulated
                                            ' ObjectChanges list, not NewChangeList.
                                            .ObjectChanges.Add(OChange)
                                        End If        ' If Not SupportsChangeList...Else backward compatible work
                                        ' Set for both client kinds so the subscriber is
                                        ' flushed.
                                        .ChangesPending = True
                                        .LastUpdateTime = DateTime.UtcNow
                                    End If        ' Scheduler changes only for the scheduler service
                                End If        ' Endpoint client filter
                            Next
                        End If      ' If Not (Publisher.Flags And PublisherFlags.InconsistentDB)
                    End If      ' If (Subscriber.DetailsNeeded And StatusDetailFlags.JobListAllActionsStarted)
                End If      ' If publisher.DBGuid = Subscriber.DBGuid
            End If      ' If publisher.*ObjectChange.Count > 0
        End With     ' SubItem
    End Sub
End Class

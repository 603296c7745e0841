' Runs the status service's background publish/subscribe loop. StatusWorker sleeps on
' m_WorkPending until work is signalled or m_NextSendToSubscribers comes due. It takes one queued
' PubInfoWrapper at a time from m_PublishQueue and hands it to ProcessPublish on a task, with
' m_PublishWorkersSemaphore limiting how many run at once. ProcessPublish fans the publication out
' to the matching subscriptions, then pulls m_NextSendToSubscribers forward and sets
' m_WorkPending. When the send time arrives, ProcessSendToSubscribers expires stale subscriptions,
' starts one send task per subscription with pending work, and then asks publishers to change
' their detail level where their subscribers' needs have changed.
Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports AltaNix
Imports MELRADEXFileIOShared
Imports RalveTec
Imports System.Runtime.CompilerServices

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.ISPIStatus, IDisposable


    ''' <summary>
    ''' Runs until MELRADEX_TerminateProgram is set, handling at most one queued publication per
    ''' pass. The wait each pass is never shorter than 15 ms and never longer than 5 minutes, so the
    ''' termination flag and the send schedule are rechecked at least that often.
    ''' </summary>
    Private Sub StatusWorker()
        Dim LogRoutineIndex As Integer
        Try
            ' Tags this thread with the service log task id before pushing the routine name; the
            ' index returned is handed back to MELRADEX_RoutinePop in Finally.
            MELRADEXCommonSource.cMELRADEX.LogTaskId = m_ServiceLogTaskId
            LogRoutineIndex = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod.Name, -2)
            Dim WaitInterval As TimeSpan
            While Not MELRADEXCommonSource.cMELRADEX.MELRADEX_TerminateProgram
                ' The 15 ms default applies when m_NextSendToSubscribers holds the #1/1/1900#
                ' sentinel, which ProcessPublish stores to ask for an immediate send.
                WaitInterval = TimeSpan.FromMilliseconds(15)
                ' The wait runs up to the next scheduled send. Example: a send due in 2 s gives a
                ' 2 s wait unless m_WorkPending is set first.
                If m_NextSendToSubscribers <> #1/1/1900# Then
                    'We are saving this for the next time we process subscriptions, so we can wait until then.
                    WaitInterval = m_NextSendToSubscribers - Date.UtcNow
                    ' Clamps the wait. A send 10 minutes away gives 5 minutes, and a send time
                    ' already passed gives a negative interval, which becomes 15 ms.
                    If WaitInterval.TotalMinutes > 5 Then
                        WaitInterval = TimeSpan.FromMinutes(5)
                    ElseIf WaitInterval.TotalMilliseconds < 15 Then
                        WaitInterval = TimeSpan.FromMilliseconds(15)
                    End If
                End If
                ' Returns early when m_WorkPending is set. The event is reset below only when the
                ' queue is found empty, so items still queued do not wait out the interval.
                m_WorkPending.WaitOne(WaitInterval)
                ' Termination is checked again after waking, so no new publication is dequeued or
                ' dispatched once shutdown has been requested.
                If MELRADEXCommonSource.cMELRADEX.MELRADEX_TerminateProgram Then Exit While
                Dim PubInfoWrapper As PubInfoWrapper = Nothing
                ' m_PublishQueue and m_PublishQueueByKey change together under this lock, so the
                ' queue and the key index stay consistent with each other.
                SyncLock m_PublishQueue
                    If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_PublishQueue.Count={0:n0}, m_NextSendToSubscribers.ToLocalTime={1:yyyy-MM-dd HH:mm:ss.fff}", m_PublishQueue.Count, m_NextSendToSubscribers.ToLocalTime), True, True)
                    End If
                    ' Resetting only on an empty queue makes the next WaitOne block until a
                    ' publisher signals or the interval expires.
                    If m_PublishQueue.Count = 0 Then
                        m_WorkPending.Reset()
                    Else
                        ' Only one wrapper is taken per pass. Any remaining items are picked up on
                        ' the following passes, because the event has not been reset.
                        PubInfoWrapper = m_PublishQueue.Dequeue()
                        If PubInfoWrapper.JobPubSub IsNot Nothing Then
                            ' Only wrappers that carry a JobPubSub are removed from the key index,
                            ' keyed by their PublisherInfo.JobId.
                            m_PublishQueueByKey.Remove(PubInfoWrapper.PublisherInfo.JobId)
                        End If
                    End If
                End SyncLock
                If PubInfoWrapper IsNot Nothing Then
                    ' Blocks this thread while all publish worker slots are in use. ProcessPublish
                    ' releases the slot and decrements m_NumActiveWorkers in its Finally, so every
                    ' acquire here is paired with one release.
                    m_PublishWorkersSemaphore.WaitOne()
                    Interlocked.Increment(m_NumActiveWorkers)
                    Task.Factory.StartNew(Sub() ProcessPublish(PubInfoWrapper))
                End If
                ' The sentinel #1/1/1900# is always earlier than now, so a requested immediate
                ' send happens on this pass. The next send is scheduled 5 minutes ahead before the
                ' call, so ProcessPublish can still pull it earlier while sending is under way.
                If Date.UtcNow >= m_NextSendToSubscribers Then
                    m_NextSendToSubscribers = Date.UtcNow.AddMinutes(5)
                    ProcessSendToSubscribers()
                End If
            End While
        Catch ex As Exception
            ' The Try wraps the whole While loop, so an exception is reported here and the worker
            ' loop ends.
            MELRADEXCommonSource.MELRADEX_AssertNotify(ex, "", "")
        Finally
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(LogRoutineIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one dequeued publication on a task. It saves the publisher status when a job
    ''' subscription is attached, drops stored status for deleted objects, saves permissions, and
    ''' passes snapshots of the job subscription to UpdateStatusForSubscriber for each matching
    ''' subscriber. It then reschedules the subscriber send and wakes StatusWorker.
    ''' </summary>
    Private Sub ProcessPublish(PubInfoWrapper As PubInfoWrapper)
        Dim LogRoutineIndex As Integer
        Try
            ' Task threads carry no log task id of their own, so the service's id is set here just
            ' as it is in StatusWorker.
            MELRADEXCommonSource.cMELRADEX.LogTaskId = m_ServiceLogTaskId
            LogRoutineIndex = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod.Name, -2)

            Dim PubInfo = PubInfoWrapper.PublisherInfo
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PublisherInfo RequestId={0}, m_PublishQueue.Count={1:n0}, m_NumActiveWorkers={2:n0}", PubInfo.RequestId, m_PublishQueue.Count, m_NumActiveWorkers) & Environment.NewLine &
                                           String.Format("PublisherType={0}, Flags={1}", PubInfo.PublisherType, PubInfo.Flags), True, True)
            End If

            ' If we have a JobPubSub value we need to save it to disk
            Dim PubStatusSaved As Boolean = False
            ' The saved result is only computed for job publications; it is passed to every
            ' UpdateStatusForSubscriber call below.
            If PubInfoWrapper.JobPubSub IsNot Nothing Then
                PubStatusSaved = SavePublisherStatus(PubInfoWrapper)
            End If

            ' A single ObjectChange is acted on only when it names a schedule or a ruleset, and
            ' only when it is flagged Deleted.
            If PubInfo.ObjectChange IsNot Nothing Then
                If PubInfo.ObjectChange.ScheduleId <> 0 OrElse PubInfo.ObjectChange.RuleSetId <> Guid.Empty Then
                    If (PubInfo.ObjectChange.Flags And ObjectChangeFlags.Deleted) <> ObjectChangeFlags.None Then
                        ' We don't need to have a list of all the "deleted" schedules or rulesets anymore. 
                        ' This was how we worked with the version prior to 1.3.5. 
                        ' We now store the deleted status directly in the folder list MDB.dbf
                        RemoveDeletedObjStatus(PubInfo.ObjectChange)
                    End If
                End If
            End If

            ' Items in the list form are checked only for the Deleted flag, without the
            ' ScheduleId/RuleSetId test used for the single ObjectChange above.
            If PubInfo.ObjectChangeList IsNot Nothing Then
                For Each ObjChange In PubInfo.ObjectChangeList
                    If (ObjChange.Flags And ObjectChangeFlags.Deleted) <> ObjectChangeFlags.None Then
                        RemoveDeletedObjStatus(ObjChange)
                    End If
                Next
            End If

            ' Here we need to check the JobPermissions
            JobPermissions.SavePublishedPermissions(PubInfo)

            ' Taken once and used to resolve every subscriber key of the job subscription below.
            Dim GetSubscriptionDictionary = SubscriptionDictionary()
            Dim SubscribersToRemove As New List(Of Guid)
            Dim SubscriptionList As New List(Of Subscription)
            ' In the code below we are going to check for lock status
            Dim EndpointClientStatus As Dictionary(Of String, MELRADEXFileIOShared.PublisherInfo) = Nothing
            Dim PublisherCurrentStatus As MELRADEXFileIOShared.PublisherInfo = Nothing
            Dim PublisherJobLockStatusGuid As Guid = Guid.Empty
            Dim PublisherLockStatusClone As Dictionary(Of Guid, MELRADEXFileIOShared.LockStatus) = Nothing
            ' When JobPubSub is Nothing, the publication goes to every subscription that asked for
            ' ChangeNotifyOnly (see the Else branch).
            Dim JobPubSub As Subscription = PubInfoWrapper.JobPubSub

            ' Under the read lock, the subscriber list, endpoint status, current status and lock
            ' statuses are copied or cloned. UpdateStatusForSubscriber can then work on these
            ' snapshots after the lock is released.
            If JobPubSub IsNot Nothing AndAlso JobPubSub.SubscriptionLock IsNot Nothing Then
                Using CreateReadLock(JobPubSub.SubscriptionLock)
                    ' At this point we need to update the last publish times for all subscribers.
                    For Each SubscriptionKey In JobPubSub.SubscriberKeys
                        Dim Subscriber As Subscription = Nothing
                        ' Keys with no live subscription cannot be removed while SubscriberKeys is
                        ' being enumerated under a read lock. They are collected here and removed
                        ' later under a write lock.
                        If GetSubscriptionDictionary.TryGetValue(SubscriptionKey, Subscriber) Then
                            SubscriptionList.Add(Subscriber)
                        Else
                            SubscribersToRemove.Add(SubscriptionKey)
                        End If
                    Next

                    If JobPubSub.EndpointClientStatus IsNot Nothing Then
                        EndpointClientStatus = New Dictionary(Of String, MELRADEXFileIOShared.PublisherInfo)(JobPubSub.EndpointClientStatus)
                    End If

                    If JobPubSub.PublisherCurrentStatus IsNot Nothing Then
                        PublisherCurrentStatus = JobPubSub.PublisherCurrentStatus.Clone
                    End If

                    ' When no job key is stored yet, the first lock status in the publication is
                    ' used, otherwise the first in PublisherLockStatus. If neither exists,
                    ' Guid.Empty is written back.
                    PublisherJobLockStatusGuid = JobPubSub.PublishersJobKey
                    If PublisherJobLockStatusGuid = Guid.Empty Then
                        ' this situation should never really occur because there must already be a lock in place for
                        ' an object to be subscribed to.
                        If PubInfo.LockStatuses IsNot Nothing AndAlso PubInfo.LockStatuses.Count > 0 Then
                            PublisherJobLockStatusGuid = PubInfo.LockStatuses(0).JobKey
                        ElseIf JobPubSub.PublisherLockStatus IsNot Nothing AndAlso JobPubSub.PublisherLockStatus.Count > 0 Then
                            PublisherJobLockStatusGuid = JobPubSub.PublisherLockStatus.Values(0).JobKey
                        End If
                        JobPubSub.PublishersJobKey = PublisherJobLockStatusGuid
                    End If

                    'combine the lock saved strings and lock information in the latest info
                    If JobPubSub.PublisherLockStatus IsNot Nothing Then
                        PublisherLockStatusClone = New Dictionary(Of Guid, MELRADEXFileIOShared.LockStatus)(JobPubSub.PublisherLockStatus)
                    End If

                End Using
                ' Check if anything has expired in our subscription list.
                Using CreateReadLock(m_LockSubscriptionDictionary)
                    ' A Nothing SubscriptionLock marks a disposed subscription. It is only logged,
                    ' and the stale keys are left as they are.
                    If JobPubSub.SubscriptionLock Is Nothing Then
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, SubscriberType={1}", JobPubSub.LastUpdateTime, JobPubSub.Request.SubscriberType) & Environment.NewLine &
                                                                   If(JobPubSub.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing",
                                                                      String.Format("PublisherType={0}, Flags={1}", JobPubSub.PublisherCurrentStatus.PublisherType, JobPubSub.PublisherCurrentStatus.Flags)), True, True)
                        End If
                    Else
                        ' The write lock is needed because SubscriberKeys is modified here.
                        Using CreateWriteLock(JobPubSub.SubscriptionLock)
                            For Each SubscriberKey In SubscribersToRemove
                                If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Removing SubscriptionKey=" & SubscriberKey.ToString, True, True)
                                End If
                                JobPubSub.SubscriberKeys.Remove(SubscriberKey)
                            Next
                        End Using
                    End If
                End Using
            Else
                ' Broadcast case: every subscription whose DetailsNeeded includes ChangeNotifyOnly
                ' receives the publication.
                Using CreateReadLock(m_LockSubscriptionDictionary)
                    For Each Subscription In Me.m_Subscriptions.Values
                        If (Subscription.Request.DetailsNeeded And MELRADEXFileIOShared.SubscribeRequest.StatusDetailFlags.ChangeNotifyOnly) <> MELRADEXFileIOShared.SubscribeRequest.StatusDetailFlags.None Then
                            SubscriptionList.Add(Subscription)
                        End If
                    Next
                End Using
            End If

            ' Runs outside every subscription lock and uses only the snapshots taken above,
            ' together with the saved-status result.
            For Each SubscriptionItem In SubscriptionList
                UpdateStatusForSubscriber(SubscriptionItem,
                                          JobPubSub, PubInfo, PubStatusSaved, EndpointClientStatus, PublisherCurrentStatus, PublisherJobLockStatusGuid, PublisherLockStatusClone)
            Next

            ' This comes after the fan-out loop. SubscriptionLock is checked again because a
            ' Nothing lock marks a disposed subscription elsewhere in this file.
            If JobPubSub IsNot Nothing AndAlso JobPubSub.PublisherCurrentStatus IsNot Nothing AndAlso JobPubSub.SubscriptionLock IsNot Nothing Then
                Using CreateWriteLock(JobPubSub.SubscriptionLock)
                    ' Unset the request bit to reset 
                    JobPubSub.PublisherCurrentStatus.StatusChange = JobPubSub.PublisherCurrentStatus.StatusChange And CType(6153, MELRADEXFileIOShared.PublisherInfo.StatusChangeFlags)
                End Using
            End If

            ' A startup publication keeps SendImmediately only when it comes from the local
            ' machine and not from the launch agent. Example: a startup from another computer's
            ' program waits for the regular schedule.
            If (PubInfo.Flags And PublisherInfo.PublisherFlags.Startup) <> PublisherInfo.PublisherFlags.None Then
                '  Startup message and we never need to send it to the sender or anyone else on the local machine.
                If PubInfo.PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEXLaunchAgent OrElse Not PubInfo.PublisherMachine.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Then
                    PubInfo.SendImmediately = False
                End If
            End If

            ' Storing the sentinel makes StatusWorker's next pass treat the send as due, after a
            ' wait of only 15 ms.
            If PubInfo.SendImmediately Then
                ' We need to set a variable here that will expire and force the SendToSubscribers to run almost immediately instead of waiting for the standard interval.
                m_NextSendToSubscribers = #1/1/1900#
            Else
                ' Reset the SendToSubscribers condition to 1 second after now, if the 1 second is less than the next there is a rest of a second 
                ' remaining in the current wait period for SendToSubscribers, this should alleviate the possibility of sending a status package out that does not have 
                ' the most recent status in it
                Dim NewSendToSubscribers As Date = Date.UtcNow.AddSeconds(1)
                ' The schedule only moves earlier, never later. Example: a send due in 4 minutes
                ' becomes due in 1 second, while a send due in 0.5 s is left unchanged.
                If NewSendToSubscribers < m_NextSendToSubscribers Then
                    m_NextSendToSubscribers = NewSendToSubscribers
                End If
            End If

            ' Wakes StatusWorker so it recomputes its wait from the new m_NextSendToSubscribers
            ' and drains any further queued publications.
            m_WorkPending.Set()

        Catch ex As Exception
            MELRADEXCommonSource.MELRADEX_AssertNotify(ex, "", "")
        Finally
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(LogRoutineIndex)
            ' Returned in Finally, so the slot taken in StatusWorker is freed even when processing
            ' throws.
            m_PublishWorkersSemaphore.Release()
            Interlocked.Decrement(m_NumActiveWorkers)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on StatusWorker's thread in two phases. The first phase repeatedly rescans all
    ''' subscriptions. It expires stale ones and picks one subscription with pending commands,
    ''' object changes or status, then starts one send task for it, until a full scan finds nothing
    ''' pending. The second phase tells each publisher its new detail level, built from the flags
    ''' gathered in the first phase.
    ''' </summary>
    Private Sub ProcessSendToSubscribers()
        Dim LogRoutineIndex As Integer
        Try
            LogRoutineIndex = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod.Name, -2)

            ' The license exchange runs on its own task, so it does not hold up the subscriber
            ' sends.
            If m_NeedClientLicenseExchange Then
                Task.Factory.StartNew(Sub() SendLicenseUpdates())
            End If

            ' Subscriptions not updated for 6 minutes may expire. Example: at 12:00 the cutoff is
            ' 11:54.
            Dim LastCommunicationTimeCutoff As Date = Date.UtcNow.AddMinutes(-6)

            ' Maps a publisher's RequestorJobId to the OR of the DetailsNeeded of every
            ' subscription following it. It is kept across every restart of the first loop and
            ' read by the second loop.
            Dim MaxPublisherJobDetailFlags As New Dictionary(Of Guid, SubscribeRequest.StatusDetailFlags)
' Every GoTo to this label restarts the scan from the first subscription. Each pass handles at
' most one subscription.
Check1More:
            While True ' This is an unusual construct in this case.
                Dim StatusPkgToSend As New List(Of StatusPackage)
                Dim CommandsToSend As Queue(Of CommandRequest) = Nothing
                Dim ObjectChangesToSend As List(Of ObjectChange) = Nothing
                Dim SubscriberOpContext As System.ServiceModel.OperationContext
                Dim SubscriberCallbackContext As MELRADEXFileIOShared.ISPIStatusCallback
                Dim SubscriberJobId As Guid = Guid.Empty
                Dim SubscriberUserId As String = ""
                Dim SubscriberMachine As String = ""
                Dim DetailsNeeded As SubscribeRequest.StatusDetailFlags = 0
                Dim RequestingComServiceId As Guid = Guid.Empty
                Dim SubscriberType As DorleTra.MELRADEXCommon.MELRADEXProgramIds
                Dim SubscriberVersion As Integer
                Dim SubscriberSupportsTwoWayCallbacks As Boolean = False
                Dim SubscriberSupportsMELRADEXSerialize As Boolean = False
                Dim SubscriberSupportsObjectChangeList As Boolean = False
                ' Leaves room for message overhead. Example: a MaxMessageSize of 65,536 gives
                ' (65,536 - 2,048) / 3.5 = 18,139 bytes, or 15,872 bytes for clients without
                ' MELRADEXSerialize.
                Dim MaxBytesToSend As Integer = CInt((MaxMessageSize - 2048) / 3.5)
                Dim SubscriberSet As Subscription = Nothing
                ' Here we go through the subscribers and look for those that have not been serviced in at least 30 seconds.
                ' For each subscriber we then need to see if they have pending status messages.
                ' If a subscriber has a pending status message then we create a task to send that status message to the sender.
                ' We will then record the information that is being passed into the task
                For Each Subscription In SubscriptionDictionary().Values
                    ' Only subscriptions without ComStatusOnly are treated as receivers here.
                    ' ComStatusOnly subscriptions act as publishers whose detail needs are being
                    ' gathered.
                    If (Subscription.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ComStatusOnly) = 0 Then
                        ' An empty JobId is matched against every ComStatusOnly subscription. Its
                        ' DetailsNeeded is merged into each one's entry, and ActivateSubscription
                        ' is called for each pair.
                        If Subscription.Request.JobId = Guid.Empty Then
                            ' Here we want to see if we need to refresh details.
                            For Each ActiveSubscriber In SubscriptionDictionary().Values
                                If (ActiveSubscriber.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ComStatusOnly) <> 0 Then
                                    If MaxPublisherJobDetailFlags.ContainsKey(ActiveSubscriber.Request.RequestorJobId) Then
                                        MaxPublisherJobDetailFlags(ActiveSubscriber.Request.RequestorJobId) = MaxPublisherJobDetailFlags(ActiveSubscriber.Request.RequestorJobId) Or Subscription.Request.DetailsNeeded
                                    Else
                                        MaxPublisherJobDetailFlags.Add(ActiveSubscriber.Request.RequestorJobId, Subscription.Request.DetailsNeeded)
                                    End If
                                    ActivateSubscription(Subscription, ActiveSubscriber)
                                End If
                            Next
                            ' Skips the per-publisher match and the 30-second refresh and goes
                            ' straight to the expiry check.
                            GoTo Check4More
                        End If
                        ' We need to find the publisher so we can see if there is a request that needs to be completed.
                        Dim PublisherId As Guid = Subscription.Request.JobId
                        ' Detail flags are merged and the subscription activated only when the
                        ' publisher's subscription exists, is ComStatusOnly and still has a lock.
                        ' The merge happens under that publisher's write lock.
                        Dim ActiveSub = FindSubscription(PublisherId)
                        If ActiveSub IsNot Nothing Then
                            If (ActiveSub.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ComStatusOnly) <> 0 Then
                                If ActiveSub.SubscriptionLock IsNot Nothing Then
                                    Using CreateWriteLock(ActiveSub.SubscriptionLock)
                                        ' Update the MaxPublisherJobDetailFlags
                                        If MaxPublisherJobDetailFlags.ContainsKey(PublisherId) Then
                                            MaxPublisherJobDetailFlags(PublisherId) = MaxPublisherJobDetailFlags(PublisherId) Or Subscription.Request.DetailsNeeded
                                        Else
                                            MaxPublisherJobDetailFlags.Add(PublisherId, Subscription.Request.DetailsNeeded)
                                        End If
                                    End Using
                                    ActivateSubscription(Subscription, ActiveSub)
                                End If
                            End If
                        End If
                        ' Every 30 seconds per subscription, packages changed within the last 90 s
                        ' are marked pending again so they are resent. Example: LastMsgSent
                        ' 12:00:00 and now 12:00:31 triggers the refresh, but a package changed at
                        ' 11:59:00 is not re-marked.
                        If Subscription.LastMsgSent.AddSeconds(30) < Date.UtcNow Then
                            Subscription.LastMsgSent = Date.UtcNow
                            ' Here we have a task that has not been on for the last SendToSubscription Event. 
                            ' That might be because we added the task after activating the send to subscriber events or
                            ' or it could be because we are waiting for the cleanup is done for the expired subscription.
                            ' In any event it will be checked below.

                            ' Here we need to look through the routine code and see if there are any messages that
                            ' need to be sent to the task.

                            Using CreateReadLock(m_LockSubscriptionDictionary)
                                ' Checked under the dictionary read lock. A disposed subscription
                                ' is logged and skipped, including its expiry and pending checks.
                                If Subscription.SubscriptionLock Is Nothing Then
                                    If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, SubscriberType={1}", Subscription.LastUpdateTime, Subscription.Request.SubscriberType) & Environment.NewLine &
                                                               If(Subscription.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing",
                                                                  String.Format("PublisherType={0}, Flags={1}", Subscription.PublisherCurrentStatus.PublisherType, Subscription.PublisherCurrentStatus.Flags)), True, True)
                                    End If
                                    Continue For
                                End If
                            End Using
                            Using CreateReadLock(Subscription.SubscriptionLock)
                                If Subscription.PublisherStatus IsNot Nothing Then
                                    For Each StatusPackage In Subscription.PublisherStatus.Values
                                        If StatusPackage.LastChangeDate.AddSeconds(90) > Date.UtcNow Then
                                            StatusPackage.ChangesPending = True
                                            Subscription.ChangesPending = True
                                        End If
                                    Next
                                End If
                            End Using
                        End If
                    End If
' Target of the empty-JobId branch. Every receiver that is not skipped above reaches this expiry
' check.
Check4More:
                    ' Now we can check for any subscribers that have expired.
                    If ServiceBus.cServiceBus.LastWakeTime > Subscription.LastUpdateTime Then Subscription.LastUpdateTime = ServiceBus.cServiceBus.LastWakeTime
                    ' A subscription expires when it is older than the cutoff, is not marked with
                    ' the #1/1/1900# value, and is not a launch agent. Its publisher status must
                    ' also be absent, or not cancelled and not from program detail review,
                    ' calendar or launch agent. Example: a calendar publisher last updated 10
                    ' minutes ago is kept.
                    If Subscription.LastUpdateTime < LastCommunicationTimeCutoff AndAlso Subscription.LastUpdateTime <> #1/1/1900# AndAlso Subscription.Request.SubscriberType <> DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEXLaunchAgent Then
                        ' We need to make sure that the Calendar/ProgramDetail Review will keep this subscriber alive because it can take a long time to load up those entries.
                        If Subscription.PublisherCurrentStatus Is Nothing OrElse ((Subscription.PublisherCurrentStatus.Flags And PublisherInfo.PublisherFlags.Cancelled) = 0 AndAlso
                                Subscription.PublisherCurrentStatus.PublisherType <> DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEXProgramDetailReview AndAlso
                                Subscription.PublisherCurrentStatus.PublisherType <> DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEXCalendar AndAlso
                                Subscription.PublisherCurrentStatus.PublisherType <> DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEXLaunchAgent) Then
                            ' We need to remove this subscription because it expired.
                            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscription expired. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, ExpireTime={1:yyyy-MM-dd HH:mm:ss}, SubscriberType={2}", Subscription.LastUpdateTime, LastCommunicationTimeCutoff, Subscription.Request.SubscriberType) & Environment.NewLine &
                                   If(Subscription.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing",
                                      String.Format("PublisherType={0}, Flags={1}", Subscription.PublisherCurrentStatus.PublisherType, Subscription.PublisherCurrentStatus.Flags)), True, True)
                            End If
                            ' Deletion changes the subscription dictionary, so the scan starts
                            ' again from the beginning rather than continuing the old enumeration.
                            DeleteSubscription(Subscription.Key, "Subscription expired. ")
                            GoTo Check1More
                        End If
                    End If
                    ' This second disposed check is reached by subscriptions that skipped the
                    ' 30-second block. Such a subscription also sends the scan back to the start.
                    If Subscription.SubscriptionLock Is Nothing Then
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, ExpireTime={1:yyyy-MM-dd HH:mm:ss}, SubscriberType={2}", Subscription.LastUpdateTime, LastCommunicationTimeCutoff, Subscription.Request.SubscriberType) & Environment.NewLine &
                                   If(Subscription.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing",
                                      String.Format("PublisherType={0}, Flags={1}", Subscription.PublisherCurrentStatus.PublisherType, Subscription.PublisherCurrentStatus.Flags)), True, True)
                        End If
                        GoTo Check1More
                    End If
                    ' The first subscription found with pending status, commands or object changes
                    ' is chosen. The rest of the scan waits for the next pass of the While loop.
                    Using CreateReadLock(Subscription.SubscriptionLock)
                        If Subscription.ChangesPending OrElse (Subscription.Commands IsNot Nothing AndAlso Subscription.Commands.Count > 0) OrElse (Subscription.ObjectChanges IsNot Nothing AndAlso Subscription.ObjectChanges.Count > 0) Then
                            SubscriberSet = Subscription
                            Exit For
                        End If
                    End Using
                Next

                ' Phase one ends only after a full scan finds no subscription with pending work.
                If SubscriberSet Is Nothing Then
                    Exit While
                End If

                ' There is no need to call close() on the Opcontext channel. When OpContext exists and the use of OpContext is over, 
                ' the reference count for the related InstanceContext is decremented. If user code has not incremented the reference count, 
                ' the InstanceContext is closed. The ServiceThrottlingBehavior can enforce maximum number of service instances that can 
                ' be created and served at any given moment. Per Microsoft articles, there is no need to Close OpContext 
                ' https://support.microsoft.com/en-us/kb/2638437 and http://msdn.microsoft.com/en-us/library/ms733247.aspx
                If SubscriberSet.OpContext IsNot Nothing AndAlso SubscriberSet.OpContext.Channel.State <> System.ServiceModel.CommunicationState.Opened AndAlso
                        SubscriberSet.OpContext.Channel.State <> System.ServiceModel.CommunicationState.Opening Then
                    ' A callback channel that is neither Opened nor Opening cannot be sent to. The
                    ' subscription is deleted, and the While loop scans again.
                    DeleteSubscription(SubscriberSet.Key, "Callback not open. ")
                ElseIf SubscriberSet.SubscriptionLock IsNot Nothing Then
                    ' Snapshot passed to PreparePkgsForSub for resolving other subscriptions.
                    Dim GetSubscriptionDictionary = SubscriptionDictionary()
                    ' Under the write lock, all subscriber details are copied to locals and the
                    ' chosen work is detached. Only one kind is sent per pass: commands first,
                    ' then object changes, then status packages.
                    Using CreateWriteLock(SubscriberSet.SubscriptionLock)
                        With SubscriberSet
                            SubscriberType = .Request.SubscriberType
                            SubscriberJobId = .Request.RequestorJobId
                            SubscriberUserId = .Request.RequestorUserId
                            SubscriberMachine = .Request.RequestorMachine
                            DetailsNeeded = .Request.DetailsNeeded
                            RequestingComServiceId = .Request.ComServiceId
                            SubscriberVersion = .Request.ClientVersion
                            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Preparing msg for SubscriberJobId={0}, SubscriberMachine={1}, SubscriberType={2}", SubscriberJobId, SubscriberMachine, SubscriberType), True, True)
                            End If
                            SubscriberOpContext = .OpContext
                            SubscriberCallbackContext = .CallbackContext
                            SubscriberSupportsTwoWayCallbacks = .ClientSupportsTwoWayCallbacks
                            SubscriberSupportsMELRADEXSerialize = .ClientSupportsMELRADEXSerialize
                            SubscriberSupportsObjectChangeList = .ClientSupportsObjectChangeList
                            If Not SubscriberSupportsMELRADEXSerialize Then
                                ' If the client doesn't support MELRADEXSerialize then only 1/4 as many bytes will be sent in each message.
                                MaxBytesToSend = CInt((Me.MaxMessageSize - 2048) / 4)
                            End If

                            ' We are going to send commands first              
                            If .Commands IsNot Nothing AndAlso .Commands.Count > 0 Then
                                ' We have a command that we need to send. It is better to send them as a group because we can keep
                                ' the messaging open while the tasks interact.
                                CommandsToSend = .Commands
                                ' Detaching the list means these commands are not picked up again
                                ' on the next scan. Any queued later are sent on a later pass.
                                .Commands = Nothing
                            ElseIf .ObjectChanges IsNot Nothing AndAlso .ObjectChanges.Count > 0 Then
                                ObjectChangesToSend = .ObjectChanges
                                ' Detached for the same reason as the commands above.
                                .ObjectChanges = Nothing
                            ' In MFT mode, finished-trigger subscribers first try the special
                            ' preparation, and the general one runs if it returns False. The
                            ' Boolean returned feeds ChangesPending, so True keeps the
                            ' subscription pending for another pass.
                            ElseIf .PublisherStatus IsNot Nothing AndAlso .PublisherStatus.Count > 0 Then
                                Dim DidSendMFTSpecial As Boolean = False
                                ' We have one or more status packages to send to our subscriber
                                If MELRADEXCommonSource.cMELRADEX.IsMFT Then
                                    If SubscriberSet.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.MELRADEXComFinishedTrigger OrElse SubscriberSet.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.CalendarFinishedTrigger Then
                                        DidSendMFTSpecial = PreparePkgsForSub(True, .PublisherStatus, SubscriberSet, LastCommunicationTimeCutoff, MaxBytesToSend, StatusPkgToSend, GetSubscriptionDictionary)
                                    End If
                                End If
                                If Not DidSendMFTSpecial Then
                                    DidSendMFTSpecial = PreparePkgsForSub(False, .PublisherStatus, SubscriberSet, LastCommunicationTimeCutoff, MaxBytesToSend, StatusPkgToSend, GetSubscriptionDictionary)
                                End If
                                .ChangesPending = DidSendMFTSpecial OrElse (.Commands IsNot Nothing AndAlso .Commands.Count > 0) OrElse (.ObjectChanges IsNot Nothing AndAlso .ObjectChanges.Count > 0)
                                ' Nothing was collected, so the pending flag is cleared and the
                                ' scan restarts rather than starting an empty send.
                                If CommandsToSend Is Nothing AndAlso StatusPkgToSend.Count = 0 AndAlso ObjectChangesToSend Is Nothing Then
                                    .ChangesPending = False ' We should never get here but we will handle it anyway.
                                    GoTo Check1More
                                Else
                                    ' Refreshing LastUpdateTime on a real send also restarts this
                                    ' subscription's 6-minute expiry clock.
                                    .LastUpdateTime = Date.UtcNow
                                End If
                            Else
                                ' Pending was set but no kind of work was found. The flag is
                                ' cleared so this subscription is not chosen again at once.
                                .ChangesPending = False ' We should never get here but we will handle it anyway.
                                GoTo Check1More
                            End If
                        End With
                    End Using

                    ' The lambda captures these copies, not the loop's working variables, so
                    ' values reassigned on later passes of the While loop do not reach the task.
                    ' The queue is copied too.
                    If CommandsToSend IsNot Nothing Then
                        Dim SubscriberCallbackContext1 = SubscriberCallbackContext
                        Dim SubscriberOpContext1 = SubscriberOpContext
                        Dim SubscriberJobId1 = SubscriberJobId
                        Dim SubscriberUserId1 = SubscriberUserId
                        Dim SubscriberMachine1 = SubscriberMachine
                        Dim DetailsNeeded1 = DetailsNeeded
                        Dim RequestingComServiceId1 = RequestingComServiceId
                        Dim SubscriberType1 = SubscriberType
                        Dim SubscriberVersion1 = SubscriberVersion
                        Dim SendCommands As New Queue(Of CommandRequest)(CommandsToSend)
                        Dim SubscriberSupportsTwoWayCallbacks1 = SubscriberSupportsTwoWayCallbacks
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting SendCommandToDest task to send {0:n0} command to {1}", SendCommands.Count, SubscriberMachine1), True, True)
                        End If

                        ' Command sends are started without waiting on m_LimitSendWorkers; only
                        ' status package sends are limited.
                        Task.Factory.StartNew(Sub() SendCommandToDest(SendCommands, SubscriberType1, SubscriberJobId1, SubscriberUserId1, SubscriberMachine1, DetailsNeeded1, RequestingComServiceId1, SubscriberVersion1, SubscriberSupportsTwoWayCallbacks1, SubscriberCallbackContext1, SubscriberOpContext1))
                    ElseIf ObjectChangesToSend IsNot Nothing AndAlso ObjectChangesToSend.Count > 0 Then

                        ' Same capture-by-copy pattern as the command branch, with the object
                        ' change list copied.
                        Dim SubscriberCallbackContext2 = SubscriberCallbackContext
                        Dim SubscriberOpContext2 = SubscriberOpContext
                        Dim SubscriberJobId2 = SubscriberJobId
                        Dim SubscriberUserId2 = SubscriberUserId
                        Dim SubscriberMachine2 = SubscriberMachine
                        Dim DetailsNeeded2 = DetailsNeeded
                        Dim RequestingComServiceId2 = RequestingComServiceId
                        Dim SubscriberType2 = SubscriberType
                        Dim SendObjectChanges As New List(Of ObjectChange)(ObjectChangesToSend)
                        Dim SubscriberSupportsTwoWayCallbacks2 = SubscriberSupportsTwoWayCallbacks
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting SendObjChangeToDest task to send {0:n0} Object Changes to {1}", SendObjectChanges.Count, SubscriberMachine2), True, True)
                        End If
                        ' Object change sends are also started without waiting on the send-worker
                        ' limit.
                        Task.Factory.StartNew(Sub() SendObjChangeToDest(SendObjectChanges, SubscriberType2, SubscriberJobId2, SubscriberUserId2, SubscriberMachine2, DetailsNeeded2, RequestingComServiceId2, SubscriberSupportsTwoWayCallbacks2, SubscriberOpContext2, SubscriberCallbackContext2))
                    ElseIf StatusPkgToSend.Count > 0 Then
                        ' When we send objects back we will use a Task (instead of a thread directly).
                        ' We only want to start the sending process for a limited number of them at a time,
                        ' which means we will do the send to client with the m_LimitSendWorkers semaphore.
                        Dim SubscriberCallbackContext3 = SubscriberCallbackContext
                        ' Same capture-by-copy pattern, with the package list copied before the
                        ' task starts.
                        Dim SubscriberOpContext3 = SubscriberOpContext
                        Dim SubscriberJobId3 = SubscriberJobId
                        Dim SubscriberUserId3 = SubscriberUserId
                        Dim SubscriberMachine3 = SubscriberMachine
                        Dim DetailsNeeded3 = DetailsNeeded
                        Dim RequestingComServiceId3 = RequestingComServiceId
                        Dim SubscriberType3 = SubscriberType
                        Dim SendStatusPkgs As New List(Of StatusPackage)(StatusPkgToSend)
                        Dim SubscriberSupportsTwoWayCallbacks3 = SubscriberSupportsTwoWayCallbacks
                        Dim SubscriberSupportsMELRADEXSerialize3 = SubscriberSupportsMELRADEXSerialize
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting SendPkgsToDest task to send {0:n0} StatusPackages to {1}, MaxBytesToSend={2:n0}, MaxMessageSize={3:n0}", SendStatusPkgs.Count, SubscriberMachine3, MaxBytesToSend, MaxMessageSize), True, True)
                        End If

                        ' Blocks this loop until a send slot is free, so at most the semaphore's
                        ' count of package sends are started at once.
                        m_LimitSendWorkers.WaitOne()
                        Task.Factory.StartNew(Sub() SendPkgsToDest(SendStatusPkgs, SubscriberType3, SubscriberJobId3, SubscriberUserId3, SubscriberMachine3, DetailsNeeded3, RequestingComServiceId3, SubscriberSupportsTwoWayCallbacks3, SubscriberSupportsMELRADEXSerialize3, SubscriberCallbackContext3, SubscriberOpContext3))
                    End If

                End If
            End While

            ' Check if we have any publishers that need to provide details
Check2More:
            ' Phase two: each ComStatusOnly publisher whose wanted detail level changed, or which
            ' needs a refresh, gets one CallbackToPublisher task. Its fields are updated before
            ' the task starts, so the next scan skips it. The loop ends when a scan finds none.
            While True
                Dim SubscriberCallbackContext As MELRADEXFileIOShared.ISPIStatusCallback = Nothing
                Dim SubscriberOpContext As System.ServiceModel.OperationContext = Nothing
                Dim SubscriberComServiceId As Guid
                Dim SubscriberJobId As Guid = Guid.Empty
                Dim SubscriberMachine As String = ""
                Dim NewPublisherDetailLevel As SubscribeRequest.StatusDetailFlags
                Dim SubscriberSupportsTwoWayCallbacks As Boolean = False
                For Each PubSub In SubscriptionDictionary().Values
                    ' Closed channels for automate state service, program detail review and
                    ' calendar are not deleted. They also skip the detail check, through
                    ' SkipExpiredCheck.
                    If PubSub.OpContext IsNot Nothing AndAlso PubSub.OpContext.Channel.State <> CommunicationState.Opened AndAlso PubSub.OpContext.Channel.State <> CommunicationState.Opening Then
                        If PubSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.AutomateStateService OrElse PubSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.MELRADEXProgramDetailReview OrElse PubSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.MELRADEXCalendar Then
                            GoTo SkipExpiredCheck
                        End If
                        DeleteSubscription(PubSub.Key, "Callback is not open. ")
                        ' Deleting changes the dictionary, so the scan restarts.
                        GoTo Check2More
                    End If
                    If (PubSub.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ComStatusOnly) <> 0 Then
                        ' Example: subscribers needing A|MinutesToDetail and B give A|B. With no
                        ' entry the level is 0, which still triggers a callback when the
                        ' publisher's stored level was non-zero.
                        NewPublisherDetailLevel = 0
                        If MaxPublisherJobDetailFlags.ContainsKey(PubSub.Request.RequestorJobId) Then
                            NewPublisherDetailLevel = MaxPublisherJobDetailFlags(PubSub.Request.RequestorJobId) And Not SubscribeRequest.StatusDetailFlags.MinutesToDetail
                        End If
                        ' Recording the new level and clearing PublisherNeedsRefresh before the
                        ' task starts makes the next scan skip this publisher.
                        If NewPublisherDetailLevel <> PubSub.PublisherDetailLevel OrElse PubSub.PublisherNeedsRefresh Then
                            SubscriberOpContext = PubSub.OpContext
                            SubscriberCallbackContext = PubSub.CallbackContext
                            SubscriberSupportsTwoWayCallbacks = PubSub.ClientSupportsTwoWayCallbacks
                            SubscriberComServiceId = PubSub.Request.ComServiceId
                            SubscriberJobId = PubSub.Request.RequestorJobId
                            SubscriberMachine = PubSub.Request.RequesterMachine
                            PubSub.PublisherDetailLevel = NewPublisherDetailLevel
                            PubSub.PublisherNeedsRefresh = False
                            Exit For
                        End If
                    End If
SkipExpiredCheck:
                Next
                ' No publisher was selected in a full scan, so phase two is finished.
                If SubscriberCallbackContext Is Nothing Then
                    Exit While
                End If
                ' Built from values captured during the scan, so the callback task needs no
                ' subscription lock.
                Dim PubSubRequest As New PublisherRequest
                PubSubRequest.ComServiceId = SubscriberComServiceId
                PubSubRequest.DetailsNeeded = NewPublisherDetailLevel
                ' Copies captured by the lambda, as in phase one, so later passes do not change
                ' what this task receives.
                Dim SubscriberCallbackContext1 = SubscriberCallbackContext
                Dim SubscriberOpContext1 = SubscriberOpContext
                Dim SubscriberJobId4 = SubscriberJobId
                Dim SubscriberMachine4 = SubscriberMachine
                Dim SubscriberSupportsTwoWayCallbacks4 = SubscriberSupportsTwoWayCallbacks
                Task.Factory.StartNew(Sub() CallbackToPublisher(PubSubRequest, SubscriberCallbackContext1, SubscriberOpContext1, SubscriberJobId4, SubscriberMachine4, SubscriberSupportsTwoWayCallbacks4))
            End While
        Catch ex As Exception
            ' Any exception ends both phases for this run. StatusWorker calls again on its next
            ' schedule.
            MELRADEXCommonSource.MELRADEX_AssertNotify(ex, "", "")
        Finally
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(LogRoutineIndex)
        End Try

    End Sub

End Class

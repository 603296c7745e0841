Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports PelneVex.MELRADEXEnums

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.ISPIStatus
    Implements IDisposable

    Private Sub UpdateStatusForSubscriber(SubItem As Subscription, PubSub As Subscription, PublisherInfo As PublisherInfo,
                                RefreshLockList As Boolean, Pub_EndpointClientStatus As Dictionary(Of String, PublisherInfo),
                                Pub_PublisherCurrentStatus As PublisherInfo, PublishersJobKey As Guid, Pub_PublisherLockStatus As Dictionary(Of Guid, LockStatus))
        Const RoutineName As String = "UpdateStatusForSubscriber"
        Dim RoutineId As Integer
        Dim SubReadLock As MELRADEXReaderWriterWait = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, -2)

            ' Do a quick check to see if disposal started that no lock was created for
            Using SubscriptionsReadLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
                ' Recheck for basic subscription level values... almost all are protected by the SubscriptionLock in one way or another
                If SubItem.SubscriptionLock Is Nothing Then
                    ' A SubscriptionLock of Nothing is taken to mean the subscription has been
                    ' disposed, so nothing is sent to it.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, SubscriberType={1}",
                                        SubItem.LastUpdateTime, SubItem.Request.SubscriberType) & System.Environment.NewLine &
                                        If(SubItem.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing",
                                                String.Format("PublisherType={0}, Flags={1}", SubItem.PublisherCurrentStatus.PublisherType,
                                                        SubItem.PublisherCurrentStatus.Flags)),
                                        True, True)
                    End If
                    Exit Sub
                End If
            End Using

            ' Taken before the subscriber write lock and released only in Finally.
            If PubSub IsNot Nothing AndAlso PubSub.SubscriptionLock IsNot Nothing Then
                ' Publisher is now given protection against Subscription being disposed by a separate read lock
                SubReadLock = MELRADEXReaderWriterWait.CreateReadLock(PubSub.SubscriptionLock)
            End If

            ' SubLock protects everything in Subscription object
            Using cSubObjectWriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(SubItem.SubscriptionLock)
                With SubItem
                    ' NewPkg is built here only when the endpoint client list changed.
                    ' Otherwise the Pass routines below receive Nothing.
                    Dim NewPkg As StatusPackage = Nothing
                    ' Captured before the endpoint branch can set ChangesPending to True, so
                    ' PassJobStatus gets the value the subscription had when this update
                    ' began.
                    Dim bPendingChanges As Boolean = .ChangesPending

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UpdateStatusForSubscriber SubscriberType={0}, SubscriptionKey={1}, PublishersJobKey={2}",
                                .Request.SubscriberType, .Key, PublishersJobKey), True, True)

                    ' Uppercased so that comparisons with ComputerNameUpper and the uppercased
                    ' client filter ignore case.
                    Dim PublisherMachine As String = PublisherInfo.PublisherMachine.ToUpperInvariant

                    ' First check to see if the subscriber has permission to see the status of this job
                    Dim SubscriptionsEffectiveSubscriberPermissions As PermissionGrantedFlags
                    Dim bFoundEffectivePermissions As Boolean = False
                    ' The cache is chosen by which id is set: RuleSetId when it is non-empty,
                    ' otherwise ScheduleId. The Add below must use the same choice, or later
                    ' lookups miss and recompute.
                    If PublisherInfo.RuleSetId <> Guid.Empty Then
                        If SubItem.EffectivePermissionsForMFT.TryGetValue(PublisherInfo.RuleSetId, SubscriptionsEffectiveSubscriberPermissions) Then bFoundEffectivePermissions = True
                    Else
                        If SubItem.EffectivePermissionsForSureSync.TryGetValue(PublisherInfo.ScheduleId, SubscriptionsEffectiveSubscriberPermissions) Then bFoundEffectivePermissions = True
                    End If
                    ' Computed once per subscription and id, then cached on the subscription
                    ' for later updates of the same job.
                    If bFoundEffectivePermissions = False Then
                        SubscriptionsEffectiveSubscriberPermissions = JobPermissions.EffectivePermissions(.Request.RequestorGroups, .Request.SubscriberType,
                                                PublisherInfo.RuleSetId, PublisherInfo.ScheduleId, .Request.RequestorMachine)
                        ' Wizard types replace the computed permissions outright rather than
                        ' Or-ing into them. The administrator only gains CanStatusObject, and
                        ' other types keep the computed value.
                        Select Case .Request.SubscriberType
                            Case MELRADEXProgramIds.SureSyncAdministrator
                                SubscriptionsEffectiveSubscriberPermissions = SubscriptionsEffectiveSubscriberPermissions Or PermissionGrantedFlags.CanStatusObject
                            Case MELRADEXProgramIds.SureSyncWizard, MELRADEXProgramIds.SyncDriverWizard, MELRADEXProgramIds.AutoIngestWizard
                                SubscriptionsEffectiveSubscriberPermissions = PermissionGrantedFlags.CanViewObject Or PermissionGrantedFlags.CanCreateObject Or
                                    PermissionGrantedFlags.CanAdminObject Or PermissionGrantedFlags.CanRunObject Or PermissionGrantedFlags.CanStatusObject

                            Case MELRADEXProgramIds.ScheduleWizard
                                SubscriptionsEffectiveSubscriberPermissions = PermissionGrantedFlags.CanViewObject Or PermissionGrantedFlags.CanCreateObject Or
                                    PermissionGrantedFlags.CanStatusObject
                            Case MELRADEXProgramIds.SureSyncLive
                                ' No modification needed
                        End Select
                        If PublisherInfo.RuleSetId <> Guid.Empty Then
                            ' Add throws on a duplicate key. It is reached only after
                            ' TryGetValue failed, and the SubscriptionLock write lock is held,
                            ' so no other update to this subscription adds the same id in
                            ' between.
                            .EffectivePermissionsForMFT.Add(PublisherInfo.RuleSetId, SubscriptionsEffectiveSubscriberPermissions)
                        Else
                            .EffectivePermissionsForSureSync.Add(PublisherInfo.ScheduleId, SubscriptionsEffectiveSubscriberPermissions)
                        End If
                    End If
                    ' Without CanStatusObject nothing is sent. The permission result is still
                    ' cached above, so later events for this job are rejected without
                    ' recomputing.
                    If (SubscriptionsEffectiveSubscriberPermissions And PermissionGrantedFlags.CanStatusObject) = 0 Then
                        ' If not then we will not send this data on to it
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subscriber lacks permission to view status of this job, RuleSetId={0}, ScheduleId={1}, EffectivePermissions={2}",
                                                    PublisherInfo.RuleSetId, PublisherInfo.ScheduleId, SubscriptionsEffectiveSubscriberPermissions) & Environment.NewLine &
                                                    SubItem.Request.ToString(), True, True)
                        ' add debug info here
                        If cMELRADEX.DebugMode OrElse ((cMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.SecurityDescriptors) <> 0) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("RequestorGroups=" & SubItem.Request.RequestorGroups, True, True)
                        End If
                        Exit Sub
                    End If

                    ' Make sure we are actually interested in this one: Job ID matches or no Job ID was requested
                    If .Request.JobId = PublisherInfo.JobId OrElse .Request.JobId = Guid.Empty Then
                        ' fall through to okay

                        If (PublisherInfo.Flags And PublisherInfo.StatusFlags.IsEndpointStatusFlag) <> 0 Then
                            ' SureSync Endpoint status Server load

                            ' Only pass this information if they care about the machine it's coming from or they want summary
                            If PublisherMachine <> DorleTra.MachineName.LocalMachine.ComputerNameUpper OrElse (PublisherInfo.PublisherType = MELRADEXProgramIds.SureSyncEndpointClient AndAlso
                                            (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.SubscribersRefreshOfDetailLevel) = 0) Then

                                ' See if we should use this new status information
                                If .Request.SubscriberType <> MELRADEXProgramIds.MediaFilesWizard AndAlso .Request.SubscriberType <> MELRADEXProgramIds.SureSyncStatus AndAlso
                                                    .Request.SubscriberType <> MELRADEXProgramIds.SyncDriverStatus Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Endpoint status is ignoring non-status Subscription", True, True)
                                    ' Non-status subscribers get nothing from endpoint status
                                    ' events. The summary and detail passes below are skipped
                                    ' as well.
                                    Exit Sub '"Not a status subscriber. Endpoint status is ignoring non-status request"
                                End If

                                Dim AffectedMachine As String = ""

                                ' Len treats Nothing as 0, so a missing ClientMachine means no
                                ' filter, the same as an empty one.
                                If Len(.Request.ClientMachine) > 0 Then
                                    AffectedMachine = .Request.ClientMachine.ToUpperInvariant
                                End If

                                Dim CurrentClientMachinesString As String

                                ' If the subscriber wants the SureSync Endpoint Summary
                                ' OR
                                ' the filter names the Publisher's machine AND
                                ' the Publisher's list of machines is nothing or lacks it (likely occurs right after manager start)
                                If .Request.SubscriberType <> MELRADEXProgramIds.SureSyncStatus OrElse Len(.Request.ClientMachine) = 0 OrElse
                                    ((AffectedMachine = PublisherMachine) AndAlso
                                        (Pub_EndpointClientStatus Is Nothing OrElse
                                        Not Pub_EndpointClientStatus.ContainsKey(AffectedMachine))) Then

                                    ' We will pass the summary Sync Engine info
                                    Dim OrigStatusChange As PublisherInfo.StatusChangeFlags = PublisherInfo.StatusChange
                                    ' The summary is what is in the Pub_PublisherCurrentStatus along with whatever has just transpired in PublisherInfo
                                    If Pub_PublisherCurrentStatus IsNot Nothing Then
                                        ' We replace the publisher info with the latest totals which are contained in the summary data attached to the job
                                        PublisherInfo = Pub_PublisherCurrentStatus
                                        ' We make clear that this is the total data and this message is meaningless
                                        PublisherInfo.Messages = "Totals from all SureSync Endpoint Clients"
                                    End If
                                    ' A switch from per-client to summary reporting forces a
                                    ' full refresh, so the viewer drops the data of the single
                                    ' client it was showing.
                                    If Not .ReportingEndpointSummary Then
                                        .ReportingEndpointSummary = True
                                        ' Essentially clear the object (vs setting to empty because dictionaries will all be cleared)
                                        .ChangesPending = True
                                        PublisherInfo.StatusChange = PublisherInfo.StatusChangeFlags.AllStatus Or PublisherInfo.StatusChangeFlags.SubscribersRefreshOfDetailLevel
                                    Else
                                        ' The flags of the event that just arrived are kept,
                                        ' since the summary object that replaced PublisherInfo
                                        ' carries its own StatusChange.
                                        PublisherInfo.StatusChange = OrigStatusChange
                                    End If

                                Else  ' A SureSyncStatus subscriber for a different machine
                                    ' This is a SureSyncStatus subscriber with a client
                                    ' filter. Events from any other endpoint machine are
                                    ' dropped.
                                    If AffectedMachine <> PublisherMachine Then
                                        ' Ignore... not interested in this publisher info
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring event for filtered Endpoint client", True, True)
                                        Exit Sub
                                    End If

                                    ' The flags of the incoming event are saved before
                                    ' PublisherInfo is replaced by the entry for the filtered
                                    ' client.
                                    Dim OrigStatusChange As PublisherInfo.StatusChangeFlags = PublisherInfo.StatusChange
                                    ' The following makes the status change more for the current client than the summary
                                    PublisherInfo = Pub_EndpointClientStatus(AffectedMachine)
                                    ' A switch from summary to single-client reporting forces
                                    ' a full refresh, so the totals are replaced rather than
                                    ' merged with one client's figures.
                                    If .ReportingEndpointSummary Then
                                        .ReportingEndpointSummary = False
                                        ' Essentially clear the object (vs setting to empty because dictionaries will all be cleared)
                                        PublisherInfo.StatusChange = PublisherInfo.StatusChangeFlags.AllStatus Or PublisherInfo.StatusChangeFlags.SubscribersRefreshOfDetailLevel
                                    Else
                                        PublisherInfo.StatusChange = OrigStatusChange
                                    End If

                                    ' A change of the filtered client, e.g. from PC1 to PC2,
                                    ' also forces a full refresh, even when the reporting mode
                                    ' did not change.
                                    If AffectedMachine <> .LastClientReported Then
                                        .LastClientReported = AffectedMachine
                                        PublisherInfo.StatusChange = PublisherInfo.StatusChangeFlags.AllStatus Or PublisherInfo.StatusChangeFlags.SubscribersRefreshOfDetailLevel
                                    End If
                                End If

                                ' Compute the status of all clients connected to manager... if there are a lot then could become a problem
                                CurrentClientMachinesString = ""
                                If Pub_EndpointClientStatus IsNot Nothing Then
                                    ' The joined keys act as a signature of the connected
                                    ' clients, e.g. PC1 and PC2 give "PC1|PC2". Enumeration
                                    ' order counts, so the same machines in a different order
                                    ' are treated as a new list and resent in full.
                                    CurrentClientMachinesString = String.Join("|", Pub_EndpointClientStatus.Keys)
                                End If
                                ' This looks at the list of machines and if different than the last list given out, it sends out a full update on the new list
                                ' to change any disconnects or machine take-offs.  If we also add in a time threshold, this forces the item to stay around
                                ' even when client disconnects... that way we can see activity and it's end.
                                If CurrentClientMachinesString <> .LastClientMachineListReported Then
                                    ' Stored before the package is built, so later updates
                                    ' with an unchanged client list carry no ClientMachines.
                                    .LastClientMachineListReported = CurrentClientMachinesString
                                    ' NewPkg is Nothing before this call and is used on the
                                    ' next line, so this call must supply it.
                                    GetStatusPkgForPublisher(SubItem, NewPkg, PublisherInfo)
                                    NewPkg.StatusChange = PublisherInfo.StatusChange Or PublisherInfo.StatusChangeFlags.JobLastUpdateTime
                                    If Pub_EndpointClientStatus Is Nothing Then
                                        ' Nothing means there is no client dictionary at all.
                                        ' An empty list means the dictionary exists but holds
                                        ' no clients.
                                        NewPkg.ClientMachines = Nothing
                                    Else
                                        NewPkg.ClientMachines = New List(Of String)(Pub_EndpointClientStatus.Keys)
                                    End If
                                End If
                            End If

                        End If ' IsEndPointInfo (SureSyncEndpoint)
                    Else
                        Exit Sub
                    End If

                    ' Do main status update for subscriber
                    If PassSummaryInfo(SubItem, PublisherInfo, NewPkg) = False Then Exit Sub
                    ' Do Database update
                    PassDatabaseInfo(SubItem, PublisherInfo, NewPkg)
                    ' Do Object Status update for all reported objects changed or moved into a category... maybe detailed
                    ' but could be summary only
                    Dim ObjectChangesReported As New List(Of ObjectChange)
                    ' PassObjectChanges fills ObjectChangesReported, and PassDetailedStatus
                    ' reads it, so the two calls must stay in this order.
                    PassObjectChanges(SubItem, PublisherInfo, NewPkg, ObjectChangesReported)
                    ' Now note all the detail info
                    PassDetailedStatus(SubItem, PublisherInfo, NewPkg, ObjectChangesReported)
                    ' Send lock information
                    PassLockStatus(SubItem, PublisherInfo, NewPkg, RefreshLockList, PublishersJobKey, Pub_PublisherLockStatus)
                    ' Send subscription pending processing information
                    PassJobStatus(SubItem, PublisherInfo, NewPkg, bPendingChanges)
                End With
            End Using
        Catch ex As Exception
            ' Errors are logged and swallowed. The caller gets no sign that this subscriber
            ' was not updated.
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            ' The read lock on the publisher's subscription is held until after the subscriber
            ' write lock is released, and it is released on every exit path, including the
            ' early Exit Subs and exceptions.
            If SubReadLock IsNot Nothing Then
                SubReadLock.Dispose()
                SubReadLock = Nothing
            End If
            ' Must pair with the push at the start and receive its returned value.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub  ' UpdateStatusForSubscriber

End Class

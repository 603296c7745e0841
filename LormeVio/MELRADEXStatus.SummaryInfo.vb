' Merges a publisher's reported state into the status package that one subscription keeps, and
' raises change flags so that only real differences are marked for delivery. PassDatabaseInfo
' handles database connection details, and PassSummaryInfo handles identity fields, messages, scan
' subfolder, job status and both statistics blocks. Both first filter on the request's detail
' flags and job id, then call GetStatusPkgForPublisher with the package before comparing fields.
' Whenever the package's ChangesPending is set, both mark the subscription as changed and stamp
' its LastUpdateTime in UTC. PubInfoWrapper bundles a service operation context with publisher
' info, a subscription and a refresh flag.
Imports System.ServiceModel
Imports MELRADEXComConfigLib.ConnectionConfig
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.PublisherInfo
Imports MELRADEXFileIOShared.StatusPackage.StatusPkg_Flags
Imports RalveTec.MELRADEXServiceBus

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase

    ''' <summary>
    ''' Copies the publisher's connection info into the package only when four things hold: the
    ''' publisher has connection info, the subscriber asked for DatabaseInfo details, the job
    ''' matches, and the machine rule below allows it.
    ''' </summary>
    Private Sub PassDatabaseInfo(SubItem As Subscription, PublisherInfo As PublisherInfo, StatusPkg As StatusPackage)
        With SubItem
            ' DetailsNeeded is a bit set, so the And isolates the DatabaseInfo bit; a request
            ' without that bit never receives connection info from this method.
            If PublisherInfo.DBConnectInfo IsNot Nothing AndAlso (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.DatabaseInfo) <> 0 Then
                ' An empty JobId in the request acts as a wildcard, so any job's publisher
                ' qualifies.
                If PublisherInfo.JobId = .Request.JobId OrElse .Request.JobId = Guid.Empty Then
                    ' A LocalMachineOnly publisher is passed only to a requestor on the same
                    ' machine, compared case-insensitively. Scheduler publishers and publishers
                    ' without that flag pass to every requestor.
                    If PublisherInfo.PublisherType = MELRADEXProgramIds.Scheduler OrElse
                        (PublisherInfo.Flags And StatusPackage.StatusPkg_Flags.LocalMachineOnly) = 0 OrElse
                        PublisherInfo.PublisherMachine.Equals(.Request.RequestorMachine, StringComparison.InvariantCultureIgnoreCase) Then
                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
                        With StatusPkg
                            If .DBConnectInfo Is Nothing Then
                                ' Stores a clone rather than the publisher's own object, so later
                                ' changes on the publisher side do not reach the package without a
                                ' new comparison here.
                                .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone()
                                .StatusChange = .StatusChange Or StatusChangeFlags.DatabaseInfo
                                .ChangesPending = True
                            ' Only DBGuid is compared, so a publisher whose connection info
                            ' changes in other members under the same DBGuid leaves the package's
                            ' copy as it was.
                            ElseIf .DBConnectInfo.DBGuid <> PublisherInfo.DBConnectInfo.DBGuid Then
                                .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone()
                                .StatusChange = .StatusChange Or StatusChangeFlags.DatabaseInfo
                                .ChangesPending = True
                            End If
                            ' The package's ChangesPending may already be true from an earlier
                            ' pass, so the subscription is flagged even when this call changed
                            ' nothing.
                            If .ChangesPending Then
                                SubItem.ChangesPending = True
                                SubItem.LastUpdateTime = DateTime.UtcNow
                            End If
                        End With
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns False only through the two Exit Function paths, which leave the Boolean result at
    ''' its default. Every other path, including requests filtered out by detail flags, job or
    ''' database, ends at the final assignment and returns True.
    ''' </summary>
    Private Function PassSummaryInfo(SubItem As Subscription, PublisherInfo As PublisherInfo, StatusPkg As StatusPackage) As Boolean
        With SubItem
            ' A request bound to neither a database nor a job is tied to the first publisher that
            ' knows both. Until then the call logs and returns False without touching the package.
            If .Request.DBGuid = Guid.Empty AndAlso .Request.JobId = Guid.Empty Then
                If PublisherInfo.DBGuid = Guid.Empty OrElse PublisherInfo.JobId = Guid.Empty Then
                    If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PassSummaryInfo PublisherJobId={0}, RequestorJobId={1}, ChangesPending={2}", PublisherInfo.JobId.ToString(), .Request.RequestorJobId.ToString(), .ChangesPending), True, True)
                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Cannot update subscriber because publisher database and job are not yet known. ", True, True)
                    End If
                    Exit Function
                End If
                ' After this assignment the request's DBGuid is no longer empty, so the database
                ' check below limits this subscription to that database from now on, while its
                ' JobId stays a wildcard.
                .Request.DBGuid = PublisherInfo.DBGuid
            End If
            ' Summary details must be requested; otherwise the whole merge is skipped but the
            ' function still returns True.
            If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Summary) <> 0 Then
                If PublisherInfo.JobId = .Request.JobId OrElse .Request.JobId = Guid.Empty Then
                    ' An empty request DBGuid accepts any database; a set one must equal the
                    ' publisher's.
                    If .Request.DBGuid = Guid.Empty OrElse .Request.DBGuid = PublisherInfo.DBGuid Then
                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
                        With StatusPkg
                            ' Scheduler publishers overwrite only the running and paused bits of
                            ' the package flags and the bare JobStatus value, not the rest of the
                            ' job status.
                            If PublisherInfo.PublisherType = MELRADEXProgramIds.Scheduler Then
                                Dim copyFlags As StatusPackage.StatusPkg_Flags = StatusPackage.StatusPkg_Flags.JobRunning Or StatusPackage.StatusPkg_Flags.JobPaused
                                ' The mask keeps every other package bit and takes just these two
                                ' from the publisher. For example, package LocalMachineOnly plus
                                ' JobRunning, merged with publisher JobPaused, gives
                                ' LocalMachineOnly plus JobPaused.
                                .Flags = (.Flags And Not copyFlags) Or (PublisherInfo.Flags And copyFlags)
                                ' This branch updates LastChangeDate but raises no StatusChange
                                ' bit or ChangesPending. The change only goes out if a later
                                ' comparison in this method flags something.
                                If .JobStatus IsNot Nothing AndAlso PublisherInfo.JobStatus IsNot Nothing Then
                                    If .JobStatus.JobStatus <> PublisherInfo.JobStatus.JobStatus Then
                                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Updating JobStatus in status package from  Publisher status", True, True)
                                        .JobStatus.JobStatus = PublisherInfo.JobStatus.JobStatus
                                        .LastChangeDate = DateTime.UtcNow
                                    End If
                                ' A package with no job status adopts the scheduler's JobStatus
                                ' only when the package itself carries LocalMachineOnly.
                                ElseIf .JobStatus Is Nothing AndAlso PublisherInfo.JobStatus IsNot Nothing AndAlso (.Flags And StatusPackage.StatusPkg_Flags.LocalMachineOnly) <> 0 Then
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Setting JobStatus in status package from publisher status", True, True)
                                    .JobStatus = PublisherInfo.JobStatus
                                    .LastChangeDate = DateTime.UtcNow
                                End If
                            End If
                            ' While the scheduler reports an active job, a package changed in the
                            ' last two minutes is left alone for most subscribers. The flags and
                            ' JobStatus set above have already been applied by then.
                            If PublisherInfo.PublisherType = MELRADEXProgramIds.Scheduler AndAlso PublisherInfo.JobStatus IsNot Nothing Then
                                If PublisherInfo.JobStatus.JobStatus = JobObjectStatus.Running OrElse
                                    PublisherInfo.JobStatus.JobStatus = JobObjectStatus.Paused OrElse
                                    PublisherInfo.JobStatus.JobStatus = JobObjectStatus.Stopping Then
                                    ' Example: a package last changed 90 seconds ago for a
                                    ' subscriber other than StatusMonitor or WebConsole exits here
                                    ' with False. At 150 seconds the merge continues.
                                    ' StatusMonitor and WebConsole subscribers are never stopped
                                    ' by this check.
                                    If .LastChangeDate > DateTime.UtcNow.AddMinutes(-2) AndAlso
                                        SubItem.Request.SubscriberType <> MELRADEXProgramIds.StatusMonitor AndAlso
                                        SubItem.Request.SubscriberType <> MELRADEXProgramIds.WebConsole Then
                                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PassSummaryInfo PublisherJobId={0}, RequestorJobId={1}, ChangesPending={2}", PublisherInfo.JobId.ToString(), SubItem.Request.RequestorJobId.ToString(), SubItem.ChangesPending), True, True)
                                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring scheduler status for active job.", True, True)
                                        End If
                                        Exit Function
                                    End If
                                End If
                            End If
                            ' JobKey is not part of this comparison but is copied along with the
                            ' other identity fields whenever any compared field differs.
                            If .DBGuid <> PublisherInfo.DBGuid OrElse
                                .ScheduleId <> PublisherInfo.ScheduleId OrElse
                                .RuleSetId <> PublisherInfo.RuleSetId OrElse
                                .PublisherMachine <> PublisherInfo.PublisherMachine OrElse
                                .JobId <> PublisherInfo.JobId OrElse
                                .PublisherDetailLevel <> PublisherInfo.PublisherDetailLevel OrElse
                                .PublisherType <> PublisherInfo.PublisherType Then
                                .DBGuid = PublisherInfo.DBGuid
                                .ScheduleId = PublisherInfo.ScheduleId
                                .JobKey = PublisherInfo.JobKey
                                .PublisherMachine = PublisherInfo.PublisherMachine
                                .JobId = PublisherInfo.JobId
                                .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                                .PublisherType = PublisherInfo.PublisherType
                                .RuleSetId = PublisherInfo.RuleSetId
                                .StatusChange = .StatusChange Or StatusChangeFlags.Summary
                                .ChangesPending = True
                            End If
                            ' A Nothing value from the publisher means no report and leaves the
                            ' package as is. A Nothing package value is compared as an empty
                            ' string, so an empty publisher string does not count as a change.
                            If PublisherInfo.Messages IsNot Nothing Then
                                If If(.Messages, "") <> PublisherInfo.Messages Then
                                    .Messages = PublisherInfo.Messages
                                    .StatusChange = .StatusChange Or StatusChangeFlags.Summary
                                    .ChangesPending = True
                                End If
                            End If
                            ' Same null handling as Messages: a Nothing publisher subfolder is
                            ' ignored, and a Nothing package subfolder counts as empty.
                            If PublisherInfo.ScanSubFolder IsNot Nothing Then
                                If PublisherInfo.ScanSubFolder <> If(.ScanSubFolder, "") Then
                                    .ScanSubFolder = PublisherInfo.ScanSubFolder
                                    .StatusChange = .StatusChange Or StatusChangeFlags.Summary
                                    .ChangesPending = True
                                End If
                            End If
                            ' Only CurStep, RelationId, JobCompletedTime and the status value are
                            ' compared to detect a change.
                            If PublisherInfo.JobStatus IsNot Nothing Then
                                If .JobStatus Is Nothing OrElse
                                    .JobStatus.CurStep <> PublisherInfo.JobStatus.CurStep OrElse
                                    .JobStatus.RelationId <> PublisherInfo.JobStatus.RelationId OrElse
                                    .JobStatus.JobCompletedTime <> PublisherInfo.JobStatus.JobCompletedTime OrElse
                                    .JobStatus.JobStatus <> PublisherInfo.JobStatus.JobStatus Then
                                    ' Replicator, replicator service and job agent publishers, or
                                    ' a package without job status, replace the whole object.
                                    ' Other publishers copy only the status value, so their
                                    ' CurStep and other fields are flagged as changed but not
                                    ' copied.
                                    If .JobStatus Is Nothing OrElse
                                        PublisherInfo.PublisherType = MELRADEXProgramIds.Replicator OrElse
                                        PublisherInfo.PublisherType = MELRADEXProgramIds.ReplicatorService OrElse
                                        PublisherInfo.PublisherType = MELRADEXProgramIds.JobAgent Then
                                        .JobStatus = PublisherInfo.JobStatus
                                    Else
                                        .JobStatus.JobStatus = PublisherInfo.JobStatus.JobStatus
                                    End If
                                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatus
                                    .ChangesPending = True
                                End If
                            End If
                            ' Any single counter difference replaces the package's statistics with
                            ' the publisher's object as a whole and raises the JobStatistics bit.
                            If PublisherInfo.JobStatistics IsNot Nothing Then
                                If .JobStatistics Is Nothing OrElse
                                    .JobStatistics.BytesCopied <> PublisherInfo.JobStatistics.BytesCopied OrElse
                                    .JobStatistics.BytesTransmitted <> PublisherInfo.JobStatistics.BytesTransmitted OrElse
                                    .JobStatistics.FilesAdded <> PublisherInfo.JobStatistics.FilesAdded OrElse
                                    .JobStatistics.FilesAltered <> PublisherInfo.JobStatistics.FilesAltered OrElse
                                    .JobStatistics.FilesDeleted <> PublisherInfo.JobStatistics.FilesDeleted OrElse
                                    .JobStatistics.FilesScanned <> PublisherInfo.JobStatistics.FilesScanned OrElse
                                    .JobStatistics.FoldersAdded <> PublisherInfo.JobStatistics.FoldersAdded OrElse
                                    .JobStatistics.FoldersAltered <> PublisherInfo.JobStatistics.FoldersAltered OrElse
                                    .JobStatistics.FoldersDeleted <> PublisherInfo.JobStatistics.FoldersDeleted OrElse
                                    .JobStatistics.FoldersScanned <> PublisherInfo.JobStatistics.FoldersScanned OrElse
                                    .JobStatistics.JournalItemsProcessed <> PublisherInfo.JobStatistics.JournalItemsProcessed OrElse
                                    .JobStatistics.JournalItemsSkipped <> PublisherInfo.JobStatistics.JournalItemsSkipped OrElse
                                    .JobStatistics.NumActiveTasks <> PublisherInfo.JobStatistics.NumActiveTasks OrElse
                                    .JobStatistics.NumExceptions <> PublisherInfo.JobStatistics.NumExceptions OrElse
                                    .JobStatistics.NumLocks <> PublisherInfo.JobStatistics.NumLocks OrElse
                                    .JobStatistics.NumQueuedForRetry <> PublisherInfo.JobStatistics.NumQueuedForRetry OrElse
                                    .JobStatistics.NumQueuedTasks <> PublisherInfo.JobStatistics.NumQueuedTasks OrElse
                                    .JobStatistics.NumWarnings <> PublisherInfo.JobStatistics.NumWarnings Then
                                    .JobStatistics = PublisherInfo.JobStatistics
                                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatistics
                                    .ChangesPending = True
                                End If
                            End If
                            ' Same rule for the second statistics block, under its own
                            ' JobStatisticsL change bit, so subscribers can tell which block
                            ' moved.
                            If PublisherInfo.JobStatisticsL IsNot Nothing Then
                                If .JobStatisticsL Is Nothing OrElse
                                    .JobStatisticsL.BytesCopied <> PublisherInfo.JobStatisticsL.BytesCopied OrElse
                                    .JobStatisticsL.BytesTransmitted <> PublisherInfo.JobStatisticsL.BytesTransmitted OrElse
                                    .JobStatisticsL.FileStateCompares <> PublisherInfo.JobStatisticsL.FileStateCompares OrElse
                                    .JobStatisticsL.FoldersScanned <> PublisherInfo.JobStatisticsL.FoldersScanned OrElse
                                    .JobStatisticsL.ItemsAdded <> PublisherInfo.JobStatisticsL.ItemsAdded OrElse
                                    .JobStatisticsL.ItemsAltered <> PublisherInfo.JobStatisticsL.ItemsAltered OrElse
                                    .JobStatisticsL.ItemsDeleted <> PublisherInfo.JobStatisticsL.ItemsDeleted OrElse
                                    .JobStatisticsL.ItemsReplaced <> PublisherInfo.JobStatisticsL.ItemsReplaced OrElse
                                    .JobStatisticsL.ItemsScanned <> PublisherInfo.JobStatisticsL.ItemsScanned OrElse
                                    .JobStatisticsL.JournalItemsProcessed <> PublisherInfo.JobStatisticsL.JournalItemsProcessed OrElse
                                    .JobStatisticsL.JournalItemsSkipped <> PublisherInfo.JobStatisticsL.JournalItemsSkipped OrElse
                                    .JobStatisticsL.NumActiveActions <> PublisherInfo.JobStatisticsL.NumActiveActions OrElse
                                    .JobStatisticsL.NumActiveFileStateScans <> PublisherInfo.JobStatisticsL.NumActiveFileStateScans OrElse
                                    .JobStatisticsL.NumActiveFolderScans <> PublisherInfo.JobStatisticsL.NumActiveFolderScans OrElse
                                    .JobStatisticsL.NumDelayedStateScans <> PublisherInfo.JobStatisticsL.NumDelayedStateScans OrElse
                                    .JobStatisticsL.NumExceptions <> PublisherInfo.JobStatisticsL.NumExceptions OrElse
                                    .JobStatisticsL.NumFileStateFolderScans <> PublisherInfo.JobStatisticsL.NumFileStateFolderScans OrElse
                                    .JobStatisticsL.NumLocks <> PublisherInfo.JobStatisticsL.NumLocks OrElse
                                    .JobStatisticsL.NumPendingActions <> PublisherInfo.JobStatisticsL.NumPendingActions OrElse
                                    .JobStatisticsL.NumResolvedAlerts <> PublisherInfo.JobStatisticsL.NumResolvedAlerts OrElse
                                    .JobStatisticsL.NumUnresolvedAlerts <> PublisherInfo.JobStatisticsL.NumUnresolvedAlerts OrElse
                                    .JobStatisticsL.NumWarnings <> PublisherInfo.JobStatisticsL.NumWarnings OrElse
                                    .JobStatisticsL.QueuedAlters <> PublisherInfo.JobStatisticsL.QueuedAlters OrElse
                                    .JobStatisticsL.QueuedCopies <> PublisherInfo.JobStatisticsL.QueuedCopies OrElse
                                    .JobStatisticsL.QueuedDeletes <> PublisherInfo.JobStatisticsL.QueuedDeletes OrElse
                                    .JobStatisticsL.QueuedDestBytes <> PublisherInfo.JobStatisticsL.QueuedDestBytes OrElse
                                    .JobStatisticsL.QueuedFileStateScans <> PublisherInfo.JobStatisticsL.QueuedFileStateScans OrElse
                                    .JobStatisticsL.QueuedFolderScans <> PublisherInfo.JobStatisticsL.QueuedFolderScans OrElse
                                    .JobStatisticsL.QueuedRetries <> PublisherInfo.JobStatisticsL.QueuedRetries OrElse
                                    .JobStatisticsL.TotalUnresolvedAlerts <> PublisherInfo.JobStatisticsL.TotalUnresolvedAlerts Then
                                    .JobStatisticsL = PublisherInfo.JobStatisticsL
                                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatisticsL
                                    .ChangesPending = True
                                End If
                            End If
                            ' Bridges the package-level flag to the subscription, whose
                            ' LastUpdateTime records when a change was last queued.
                            If .ChangesPending Then
                                SubItem.ChangesPending = True
                                SubItem.LastUpdateTime = DateTime.UtcNow
                            End If
                        End With
                    End If
                End If
            End If
            ' Reached after every filter, matched or not, so True only means the request was not
            ' blocked by an unknown publisher database or job or by the active-job check.
            PassSummaryInfo = True
        End With
    End Function

    ''' <summary>
    ''' Groups a service operation context with a publisher's info, a job subscription and a
    ''' RefreshLockList flag, so the four can be passed as one object.
    ''' </summary>
    Private Class PubInfoWrapper
        Public Property OpContext As OperationContext
        Public Property PublisherInfo As PublisherInfo
        Public Property JobPubSub As Subscription
        Public Property RefreshLockList As Boolean
    End Class

End Class

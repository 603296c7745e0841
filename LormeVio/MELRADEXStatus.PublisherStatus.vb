' Merges status reports from publishers into a subscription's in-memory state, and finds or
' creates the per-publisher status packages a subscription keeps. SavePublisherStatus takes the
' subscription and the incoming PublisherInfo from a wrapper and works under the subscription's
' write lock. It first applies the report's lock-list entries, then updates the job's
' PublisherCurrentStatus along one of three paths: AppHost reports, reports from endpoint clients
' on other machines, and all other publishers. Remote endpoint clients are kept one entry per
' machine in EndpointClientStatus, and the job-level statistics are rebuilt as sums over those
' entries. GetStatusPkgForPublisher keys packages by schedule and job id and returns the found or
' new package through its ByRef parameter.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports System.Runtime.CompilerServices
Imports System.IO.Path
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Interaction
Imports DorleTra
Imports DorleTra.MELRADEXCommon 
Imports DorleTra.MELRADEXCommonTools
Imports DorleTra.MELRADEXReaderWriterWait
Imports PelneVex
Imports PelneVex.DRSEnums
Imports SyviRel
Imports SyviRel.SPIDBConnection
Imports SyviRel.SPIDBTools
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXComHostingInfoLib4
Imports MELRADEXComHostingInfoLib4.MELRADEXComHostingSupport 
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports MELRADEXComConfigLib
Imports MELRADEXComConfigLib.MELRADEXComVariables
Imports RalveTec.MELRADEXServiceBusInterface


Public Partial Class MELRADEXStatus : Inherits MELRADEXServiceBase : Implements ISPIStatus, IDisposable

#Region "Save Publisher Status"

#Region "SavePublisherStatus"

''' <summary>
''' Returns True only when the report held a lock entry with an empty LockId, which cleared the lock
''' table; no other change sets the result. Statistics, flags and other field changes never affect
''' the return value.
''' </summary>
Private Function SavePublisherStatus(PubInfoWrapper As PubInfoWrapper) As Boolean
Dim bStatusChanged As Boolean = False 

Dim JobItem As Subscription = PubInfoWrapper.JobPubSub 
Dim PubStatusInfo As PublisherInfo = PubInfoWrapper.PublisherInfo 

' Every read and write of the subscription's lock table, current status and endpoint dictionary
' happens inside this write lock. The early Return further down leaves through the Using block, so
' the lock is still released.
Using MELRADEXReaderWriterWait.CreateWriteLock(JobItem.SubscriptionLock)
' The machine name is compared without regard to case. The result decides whether endpoint-client
' reports are folded into the per-machine table and whether their connection info is copied.
Dim IsLocalMachine As Boolean = PubStatusInfo.PublisherMachine.Equals(MachineName.LocalMachine.ComputerName,
                                                                      StringComparison.InvariantCultureIgnoreCase)

' Entries are applied in list order. An empty-LockId entry wipes the table, so entries before it
' in the same list are lost and entries after it build the fresh table.
If PubStatusInfo.LockStatuses IsNot Nothing Then
    For Each LockItem As LockStatus In PubStatusInfo.LockStatuses
        With LockItem
            If .LockId = Guid.Empty Then 
                JobItem.PublisherLockStatus.Clear()
                bStatusChanged = True 

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("PublisherLockStatus cleared to prepare for full lock list refresh from SyncFiles.", True, True)
                End If
            Else
                ' Len returns 0 for both Nothing and an empty string, so either one marks the
                ' entry as a deletion. Deleting an unknown LockId does nothing.
                If Len(.FileName) = 0 Then
                    If JobItem.PublisherLockStatus.ContainsKey(.LockId) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            _
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Deleting LockId={0}, JobKey={1}, for Publisher JobId={2}",
                                                  .LockId, .JobKey,
                                                  PubStatusInfo.JobId.ToString), True, True)
                        End If

                        JobItem.PublisherLockStatus.Remove(.LockId)
                    End If
                Else
                    ' Each added or replaced lock is stamped with the current UTC time as its next
                    ' test time, so it is due for testing at once.
                    LockItem.NextLockTestTime = DateTime.UtcNow 

                    If JobItem.PublisherLockStatus.ContainsKey(.LockId) Then
                        JobItem.PublisherLockStatus(.LockId) = LockItem 
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            _
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Updated LockId={0}, JobKey={1}, for Publisher JobId={2}",
                                                  .LockId, .JobKey,
                                                  PubStatusInfo.JobId.ToString), True, True)
                        End If
                    Else
                        JobItem.PublisherLockStatus.Add(.LockId, LockItem)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            _
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Added LockId={0}, JobKey={1}, for Publisher JobId={2}",
                                                  .LockId, .JobKey,
                                                  PubStatusInfo.JobId.ToString), True, True)
                        End If
                    End If
                End If
            End If
        End With
    Next
End If


' On the first report for a job, the stored status is seeded from a clone of the incoming report.
' Clone is passed every change flag except LockStatus, because locks live in PublisherLockStatus.
If JobItem.PublisherCurrentStatus Is Nothing Then
    JobItem.PublisherCurrentStatus = PubStatusInfo.Clone(PublisherInfo.StatusChangeFlags.All And
                                                         (Not PublisherInfo.StatusChangeFlags.LockStatus))
End If

With JobItem.PublisherCurrentStatus
    ' The counter reset applies to endpoint-client reports from another machine, and to AppHost
    ' reports even when they come from this machine.
    If (PubStatusInfo.Flags And StatusPackage.StatusPkg_Flags.EndpointClient) AndAlso
       (Not IsLocalMachine OrElse PubStatusInfo.PublisherType = MELRADEXProgramIds.AppHost) Then
        If (DateTime.UtcNow > JobItem.EndpointCounterClearTime) Then
            ' The next reset is local midnight of the next day converted to UTC. In a zone two
            ' hours ahead of UTC, that is 22:00 UTC on the current UTC day, so the reset happens
            ' at most once per local day.
            JobItem.EndpointCounterClearTime = Today.AddDays(1).ToUniversalTime()

            ' Only one statistics object is reset. If JobStatisticsL exists it is replaced and
            ' JobStatistics is kept; otherwise JobStatistics is replaced.
            If .JobStatisticsL IsNot Nothing Then
                .JobStatisticsL = New JobStatisticsL()
            Else
                .JobStatistics = New JobStatistics()
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cleared Endpoint statistics for JobId={0}", .JobId), True, True)
            End If
        End If
    End If

    If PubStatusInfo.PublisherType = MELRADEXProgramIds.AppHost Then
        If PubStatusInfo.DBConnectInfo IsNot Nothing Then ' If IsDBIdentSvc, this can be nothing
            .DBConnectInfo = PubStatusInfo.DBConnectInfo.Clone
            .DBGuid = PubStatusInfo.DBGuid
        End If

        ' Only the AppHost and Service bits are cleared before the incoming flags are ORed in, so
        ' those two bits follow the latest report while every other stored bit stays set. For
        ' example, stored AppHost|X with incoming Y gives X|Y.
        .Flags = (.Flags And (Not (StatusPackage.StatusPkg_Flags.AppHost Or
                                   StatusPackage.StatusPkg_Flags.Service))) Or PubStatusInfo.Flags 
        .JobDisplayId = PubStatusInfo.JobDisplayId
        .JobId = PubStatusInfo.JobId
        .Messages = PubStatusInfo.Messages
        .PublisherDetailLevel = PubStatusInfo.PublisherDetailLevel
        .PublisherMachine = PubStatusInfo.PublisherMachine
        .PublisherType = PubStatusInfo.PublisherType
        .PublisherUserId = PubStatusInfo.PublisherUserId 
        .RuleSetId = PubStatusInfo.RuleSetId
        .ScanSubFolder = PubStatusInfo.ScanSubFolder
        .ScheduleId = PubStatusInfo.ScheduleId
        .JobKey = PubStatusInfo.JobKey
        ' SendImmediately is sticky here: once any report sets it, it stays True until something
        ' outside this method clears it.
        .SendImmediately = .SendImmediately Or PubStatusInfo.SendImmediately 
        ' When a JobStatus is already stored, only the two exec ids and the status value are
        ' copied into it. Its other fields are kept, and the incoming object is not stored.
        If (PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.StatusWithMFTExecId) Then
            If .JobStatus Is Nothing Then
                .JobStatus = PubStatusInfo.JobStatus 
            Else
                .JobStatus.ExecId = PubStatusInfo.JobStatus.ExecId
                .JobStatus.MFTExecId = PubStatusInfo.JobStatus.MFTExecId
                If .JobStatus.JobStatus <> PubStatusInfo.JobStatus.JobStatus Then
                    .JobStatus.JobStatus = PubStatusInfo.JobStatus.JobStatus                       
                End If
            End If
        End If

        ' Only some of an AppHost's change bits are added to StatusChange, and the set depends on
        ' whether the report carries FIPS mode information. Other AppHost change bits are ignored.
        ' Bits are ORed in, so earlier unconsumed changes remain.
        If (PubStatusInfo.Flags And StatusPackage.StatusPkg_Flags.HasFIPS140ModeInfo) Then
            _
                .StatusChange =
                .StatusChange _
                Or (PubStatusInfo.StatusChange And
                    (PublisherInfo.StatusChangeFlags.DetailLevelChanged Or
                     PublisherInfo.StatusChangeFlags.StatusWithFIPSMode Or
                     PublisherInfo.StatusChangeFlags.StatusWithMFTExecId)) 
        Else
            _
                .StatusChange =
                .StatusChange _
                Or (PubStatusInfo.StatusChange And
                    (PublisherInfo.StatusChangeFlags.ServerStatus Or
                     PublisherInfo.StatusChangeFlags.StatusWithMFTExecId))
        End If
    Else
        ' Non-AppHost path. Reports from remote endpoint clients end at the Return below; all
        ' other reports continue to the direct update that follows it.
        .ComServiceId = PubStatusInfo.ComServiceId 

        If PubStatusInfo.DBConnectInfo IsNot Nothing Then
            ' Connection info is copied unless the report is an endpoint client or endpoint sync
            ' report from another machine. Local reports always supply it, whatever their flags.
            If Not ((PubStatusInfo.Flags And StatusPackage.StatusPkg_Flags.EndpointClient) OrElse
                    (PubStatusInfo.Flags And StatusPackage.StatusPkg_Flags.EndpointMELRADEXSync)) OrElse IsLocalMachine _
            Then _
                .DBConnectInfo = PubStatusInfo.DBConnectInfo.Clone
        End If

        ' DBGuid is copied on every non-AppHost report, even when DBConnectInfo was not.
        .DBGuid = PubStatusInfo.DBGuid

        ' This tests the incoming report's flags, not the stored .Flags, so only
        ' a report that carries the endpoint-client flag and comes from another
        ' machine takes this branch.
        If (PubStatusInfo.Flags And StatusPackage.StatusPkg_Flags.EndpointClient) AndAlso Not IsLocalMachine Then
            ' The per-machine table is created on first use with room for 256 machines and a
            ' case-insensitive comparer.
            If JobItem.EndpointClientStatus Is Nothing Then
                JobItem.EndpointClientStatus = New Dictionary(Of String, PublisherInfo)(256,
                                                                                        StringComparer.OrdinalIgnoreCase)
            End If

            Dim PI As PublisherInfo = Nothing
            ' The key is the upper-cased machine name, so reports from "host1" and "HOST1" update
            ' the same entry.
            Dim pubKey As String = PubStatusInfo.PublisherMachine.ToUpperInvariant
            If Not JobItem.EndpointClientStatus.TryGetValue(pubKey, PI) Then
                ' A machine seen for the first time starts as a full clone of its report. The
                ' updates below then apply the same report to it again.
                PI =
                    PubStatusInfo.Clone(PublisherInfo.StatusChangeFlags.All)
                JobItem.EndpointClientStatus.Add(pubKey, PI)
            End If

            With PI
                If (PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStudies) Then
                    .FileActionStatuses = PubStatusInfo.FileActionStatuses
                End If

                ' The stored JobStatus is replaced by the incoming object, and the prior exec ids
                ' are written back into that object. The ids therefore keep the values already
                ' held for this machine, and the incoming JobStatus is changed in place.
                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus Then
                    Dim PriorJobStatus As JobStatus = .JobStatus
                    .JobStatus = PubStatusInfo.JobStatus 
                    If PriorJobStatus IsNot Nothing Then
                        .JobStatus.ExecId = PriorJobStatus.ExecId
                        .JobStatus.MFTExecId = PriorJobStatus.MFTExecId
                    End If
                End If

                ' Only five bits survive from the stored flags, and every other bit is taken from
                ' the report. For example, stored Service|A with incoming B gives Service|B,
                ' because A is dropped.
                .Flags = (.Flags And (StatusPackage.StatusPkg_Flags.Service Or
                                      StatusPackage.StatusPkg_Flags.MELRADEXSync Or
                                      StatusPackage.StatusPkg_Flags.EndpointMELRADEXSync Or 
                                      StatusPackage.StatusPkg_Flags.EndpointClient Or 
                                      StatusPackage.StatusPkg_Flags.PubHasActiveLocks)) Or PubStatusInfo.Flags 
                .JobDisplayId = PubStatusInfo.JobDisplayId
                .JobId = PubStatusInfo.JobId
                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics Then
                    .JobStatistics = PubStatusInfo.JobStatistics 
                End If

                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL Then
                    .JobStatisticsL = PubStatusInfo.JobStatisticsL 
                End If

                .Messages = PubStatusInfo.Messages

                ' Only the first incoming object change is kept, and it replaces the previous
                ' list. A missing or empty incoming list leaves the stored list unchanged.
                If PubStatusInfo.ObjectChangeList IsNot Nothing AndAlso PubStatusInfo.ObjectChangeList.Count > 0 Then
                    If .ObjectChangeList Is Nothing Then
                        .ObjectChangeList = New List(Of ObjectChange)
                    End If

                    .ObjectChangeList.Clear()
                    .ObjectChangeList.Add(PubStatusInfo.ObjectChangeList(0)) 
                End If

                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions Then
                    .PendingActions = PubStatusInfo.PendingActions 
                End If

                .PublisherDetailLevel = PubStatusInfo.PublisherDetailLevel
                .PublisherMachine = PubStatusInfo.PublisherMachine
                .PublisherType = PubStatusInfo.PublisherType
                .PublisherUserId = PubStatusInfo.PublisherUserId

                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.Retries Then
                    .QueuedForRetry = PubStatusInfo.QueuedForRetry 
                End If

                If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationStatistics Then
                    .RelationStatistics = PubStatusInfo.RelationStatistics
                End If

                .RuleSetId = PubStatusInfo.RuleSetId
                .ScanSubFolder = PubStatusInfo.ScanSubFolder
                .ScheduleId = PubStatusInfo.ScheduleId
                .JobKey = PubStatusInfo.JobKey
                ' The per-machine entry never asks for immediate sending. Its StatusChange keeps
                ' accumulating until something else consumes it.
                .SendImmediately = False
                .StatusChange = .StatusChange Or PubStatusInfo.StatusChange 
            End With

            ' The job-level status takes the identifying fields of the latest remote report. Its
            ' Flags, Messages and JobStatus are not updated on this path.
            .RuleSetId = PubStatusInfo.RuleSetId
            .ScheduleId = PubStatusInfo.ScheduleId
            .JobKey = PubStatusInfo.JobKey
            ' The machine's accumulated change bits are ORed in, not just this report's, so
            ' changes from earlier reports still pending on that machine are raised again at the
            ' job level.
            .StatusChange = .StatusChange Or PI.StatusChange 
            .SendImmediately = False 
            .PublisherDetailLevel = PubStatusInfo.PublisherDetailLevel
            .PublisherMachine = PubStatusInfo.PublisherMachine
            .PublisherType = PubStatusInfo.PublisherType
            .PublisherUserId = PubStatusInfo.PublisherUserId

            ' The job totals are rebuilt from zero by summing every machine's stored statistics,
            ' skipping machines without any. Rebuilding instead of adding avoids double counting
            ' repeated reports. For example, FilesAdded of 3 and 5 on two machines gives 8.
            If (PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) Then
                .JobStatistics = New JobStatistics() 
                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics
                With .JobStatistics
                    For Each pubInfoItem As PublisherInfo In JobItem.EndpointClientStatus.Values
                        If pubInfoItem.JobStatistics IsNot Nothing Then
                            .BytesCopied += pubInfoItem.JobStatistics.BytesCopied
                            .BytesTransmitted += pubInfoItem.JobStatistics.BytesTransmitted
                            .FilesAdded += pubInfoItem.JobStatistics.FilesAdded
                            .FilesAltered += pubInfoItem.JobStatistics.FilesAltered
                            .FilesDeleted += pubInfoItem.JobStatistics.FilesDeleted
                            .FilesReplaced += pubInfoItem.JobStatistics.FilesReplaced
                            .FilesScanned += pubInfoItem.JobStatistics.FilesScanned
                            .FolderAndSubScans += pubInfoItem.JobStatistics.FolderAndSubScans
                            .FolderRootScans += pubInfoItem.JobStatistics.FolderRootScans
                            .FoldersAdded += pubInfoItem.JobStatistics.FoldersAdded
                            .FoldersAltered += pubInfoItem.JobStatistics.FoldersAltered
                            .FoldersDeleted += pubInfoItem.JobStatistics.FoldersDeleted
                            .FolderSingleScans += pubInfoItem.JobStatistics.FolderSingleScans
                            .FoldersScanned += pubInfoItem.JobStatistics.FoldersScanned
                            .JournalItemsProcessed += pubInfoItem.JobStatistics.JournalItemsProcessed
                            .JournalItemsSkipped += pubInfoItem.JobStatistics.JournalItemsSkipped
                            .NumActiveTasks += pubInfoItem.JobStatistics.NumActiveTasks
                            .NumExceptions += pubInfoItem.JobStatistics.NumExceptions
                            .NumLocks += pubInfoItem.JobStatistics.NumLocks
                            .NumQueuedForRetry += pubInfoItem.JobStatistics.NumQueuedForRetry
                            .NumQueuedTasks += pubInfoItem.JobStatistics.NumQueuedTasks
                            .NumWarnings += pubInfoItem.JobStatistics.NumWarnings
                            .QueuedFolderItems += pubInfoItem.JobStatistics.QueuedFolderItems
                            .QueuedFolderScans += pubInfoItem.JobStatistics.QueuedFolderScans
                            .QueuedJrnlEvents += pubInfoItem.JobStatistics.QueuedJrnlEvents
                        End If
                    Next
                End With
            End If

            ' Same rebuild for the extended statistics. It runs only when this report flags a
            ' JobStatisticsL change, even though every machine's stored values are summed.
            If (PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL) Then
                .JobStatisticsL = New JobStatisticsL()
                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatisticsL
                With .JobStatisticsL
                    For Each pubInfoItem As PublisherInfo In JobItem.EndpointClientStatus.Values
                        If pubInfoItem.JobStatisticsL IsNot Nothing Then
                            .BytesCopied += pubInfoItem.JobStatisticsL.BytesCopied
                            .BytesTransmitted += pubInfoItem.JobStatisticsL.BytesTransmitted
                            .DataBytesCopied += pubInfoItem.JobStatisticsL.DataBytesCopied
                            .DeltaLocalBytes += pubInfoItem.JobStatisticsL.DeltaLocalBytes
                            .FileStateCompares += pubInfoItem.JobStatisticsL.FileStateCompares
                            .FoldersScanned += pubInfoItem.JobStatisticsL.FoldersScanned
                            .ItemsAdded += pubInfoItem.JobStatisticsL.ItemsAdded
                            .ItemsAltered += pubInfoItem.JobStatisticsL.ItemsAltered
                            .ItemsDeleted += pubInfoItem.JobStatisticsL.ItemsDeleted
                            .ItemsReplaced += pubInfoItem.JobStatisticsL.ItemsReplaced
                            .ItemsScanned += pubInfoItem.JobStatisticsL.ItemsScanned
                            .JournalItemsProcessed += pubInfoItem.JobStatisticsL.JournalItemsProcessed
                            .JournalItemsSkipped += pubInfoItem.JobStatisticsL.JournalItemsSkipped
                            .NumActiveActions += pubInfoItem.JobStatisticsL.NumActiveActions
                            .NumActiveFileStateScans += pubInfoItem.JobStatisticsL.NumActiveFileStateScans
                            .NumActiveFolderScans += pubInfoItem.JobStatisticsL.NumActiveFolderScans
                            .NumDelayedStateScans += pubInfoItem.JobStatisticsL.NumDelayedStateScans
                            .NumExceptions += pubInfoItem.JobStatisticsL.NumExceptions
                            .NumFileStateFolderScans += pubInfoItem.JobStatisticsL.NumFileStateFolderScans
                            .NumLocks += pubInfoItem.JobStatisticsL.NumLocks
                            .NumPendingActions += pubInfoItem.JobStatisticsL.NumPendingActions
                            .NumResolvedAlerts += pubInfoItem.JobStatisticsL.NumResolvedAlerts
                            .NumUnresolvedAlerts += pubInfoItem.JobStatisticsL.NumUnresolvedAlerts
                            .NumWarnings += pubInfoItem.JobStatisticsL.NumWarnings
                            .QueuedAlters += pubInfoItem.JobStatisticsL.QueuedAlters
                            .QueuedCopies += pubInfoItem.JobStatisticsL.QueuedCopies
                            .QueuedDeletes += pubInfoItem.JobStatisticsL.QueuedDeletes
                            .QueuedDestBytes += pubInfoItem.JobStatisticsL.QueuedDestBytes
                            .QueuedFileStateScans += pubInfoItem.JobStatisticsL.QueuedFileStateScans
                            .QueuedFolderScans += pubInfoItem.JobStatisticsL.QueuedFolderScans
                            .QueuedRetries += pubInfoItem.JobStatisticsL.QueuedRetries
                            .TotalUnresolvedAlerts += pubInfoItem.JobStatisticsL.TotalUnresolvedAlerts
                        End If
                    Next
                End With
            End If
            ' The remote endpoint path ends here, so none of the direct field updates below apply
            ' to the job-level status for these reports.
            Return bStatusChanged
        End If
        ' Direct update for local or non-endpoint publishers. Each optional block copies its field
        ' only when the matching StatusChange bit is set, so a report without that bit leaves the
        ' stored value alone.
        If (PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStudies) Then
            .FileActionStatuses = PubStatusInfo.FileActionStatuses
        End If

        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus Then
            Dim PriorJobStatus As JobStatus = .JobStatus
            .JobStatus = PubStatusInfo.JobStatus 
            ' This test reads the stored Flags before the merge below updates them, so it depends
            ' on what earlier reports set. Once EndpointClient is stored, the previous exec ids
            ' are kept on top of the new JobStatus, which is changed in place.
            If PriorJobStatus IsNot Nothing AndAlso
               (.Flags And StatusPackage.StatusPkg_Flags.EndpointClient) Then
                .JobStatus.ExecId = PriorJobStatus.ExecId
                .JobStatus.MFTExecId = PriorJobStatus.MFTExecId
            End If
        End If

        ' As in the per-machine merge, the five listed bits are sticky and every other stored bit
        ' is replaced by the report's flags. Because the sticky bits are never cleared here, they
        ' stay set once any report sets them.
        .Flags = (.Flags And (StatusPackage.StatusPkg_Flags.Service Or
                              StatusPackage.StatusPkg_Flags.MELRADEXSync Or
                              StatusPackage.StatusPkg_Flags.EndpointMELRADEXSync Or 
                              StatusPackage.StatusPkg_Flags.EndpointClient Or 
                              StatusPackage.StatusPkg_Flags.PubHasActiveLocks)) Or PubStatusInfo.Flags 
        .JobDisplayId = PubStatusInfo.JobDisplayId
        .JobId = PubStatusInfo.JobId
        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics Then
            .JobStatistics = PubStatusInfo.JobStatistics 
        End If

        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL Then
            .JobStatisticsL = PubStatusInfo.JobStatisticsL 
        End If

        .Messages = PubStatusInfo.Messages
        ' The system alert count is copied on every direct update, with no change flag gating it.
        .NumSystemUnresolvedAlerts = PubStatusInfo.NumSystemUnresolvedAlerts

        ' Only the first incoming object change is kept, and it replaces the stored list. An
        ' absent or empty list keeps the stored one.
        If PubStatusInfo.ObjectChangeList IsNot Nothing AndAlso PubStatusInfo.ObjectChangeList.Count > 0 Then
            If .ObjectChangeList Is Nothing Then
                .ObjectChangeList = New List(Of ObjectChange)
            End If

            .ObjectChangeList.Clear()
            .ObjectChangeList.Add(PubStatusInfo.ObjectChangeList(0)) 
        End If

        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions Then
            .PendingActions = PubStatusInfo.PendingActions 
        End If

        .PublisherDetailLevel = PubStatusInfo.PublisherDetailLevel
        .PublisherMachine = PubStatusInfo.PublisherMachine
        .PublisherType = PubStatusInfo.PublisherType
        .PublisherUserId = PubStatusInfo.PublisherUserId

        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.Retries Then
            .QueuedForRetry = PubStatusInfo.QueuedForRetry 
        End If

        If PubStatusInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationStatistics Then
            .RelationStatistics = PubStatusInfo.RelationStatistics 
        End If

        .RuleSetId = PubStatusInfo.RuleSetId
        .ScanSubFolder = PubStatusInfo.ScanSubFolder
        .ScheduleId = PubStatusInfo.ScheduleId
        .JobKey = PubStatusInfo.JobKey
        ' Unlike the remote path, this path keeps SendImmediately sticky and ORs in the report's
        ' full StatusChange without masking it.
        .SendImmediately = .SendImmediately Or PubStatusInfo.SendImmediately 
        .StatusChange = .StatusChange Or PubStatusInfo.StatusChange 
    End If
End With
End Using

Return bStatusChanged
End Function

#End Region

#End Region

#Region "PublisherStatus Maintenance"

#Region "GetStatusPkgForPublisher"

''' <summary>
''' Finds or creates the status package for one publisher under a subscription. The result goes back
''' through the ByRef parameter, and non-AppHost publishers get their flags and timestamp refreshed.
''' </summary>
Private Sub GetStatusPkgForPublisher(SubItem As Subscription,
                             ByRef StatusPkg As StatusPackage,
                             PublisherInfo As PublisherInfo)

With SubItem
' The package dictionary is created on first use with the default comparer, so its keys are
' case-sensitive.
If .PublisherStatus Is Nothing Then
    .PublisherStatus = New Dictionary(Of String, StatusPackage)
End If

' A package passed in by the caller is used as it is. It is neither looked up in nor added to the
' subscription's dictionary.
If StatusPkg Is Nothing Then
    ' The key joins schedule and job id with a bar. ScheduleId 7 gives "7|" followed by the JobId
    ' text, so one job under two schedules gets two packages.
    Dim JobPubKey As String = CStr(PublisherInfo.ScheduleId) & "|" &
                              PublisherInfo.JobId.ToString
    If Not .PublisherStatus.TryGetValue(JobPubKey, StatusPkg) Then
        ' A new package gets a fresh RequestId and is marked as having pending changes, so it is
        ' treated as changed from the start.
        StatusPkg = New StatusPackage()
        With StatusPkg
            .RequestId = Guid.NewGuid
            .ChangesPending = True
            .Flags = PublisherInfo.Flags
            .JobId = PublisherInfo.JobId
            .PublisherType = PublisherInfo.PublisherType
            .PublisherMachine = PublisherInfo.PublisherMachine
            .LastChangeDate = DateTime.UtcNow
        End With
        ' The new package is stored before the caller receives it, so later calls with the same
        ' key find this instance.
        .PublisherStatus.Add(JobPubKey, StatusPkg)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(
                String.Format("GetStatusPkgForPublisher created new StatusPackage for Publisher Key={0}, Subscriber Key={1}",
                              JobPubKey, .Key), True, True)
        End If
    End If
End If

' For AppHost publishers an existing package keeps its flags, type and change date. Only a package
' created above gets their initial values.
If PublisherInfo.PublisherType <> MELRADEXProgramIds.AppHost Then
    With StatusPkg
        .Flags = PublisherInfo.Flags
        .PublisherType = PublisherInfo.PublisherType
        .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
        .LastChangeDate = DateTime.UtcNow
    End With
End If
End With

End Sub

#End Region

#End Region

End Class

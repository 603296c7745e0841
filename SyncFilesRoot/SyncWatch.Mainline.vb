#Region "Imports"

Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdBaseLib.SPIException
Imports SPILicenseLib
Imports SPILicenseLib.SPILicense
Imports QuaroTo
Imports QuaroTo.SPIServerItem
Imports WelreRix.SPIEntityHelper
Imports SPIFileIOShared

Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncCommonLib.CommonConstants
Imports SyncQMgrLib.TaskQueueManager
Imports SyncCommonLib.JobItemsSet
Imports SyncCommonLib.JobItem
Imports SyncCommonLib.JobItem.ItemList
Imports SyncObjSecurityLib.ObjSecurity
Imports SyncLicenseLib.SyncLicense

#End Region

Namespace SyncFilesRoot
Partial Class SyncWatch

#Region "Watch Loop - Manager"

    Public Sub Mainline()

        Dim nTraceNo As Integer

        'This is the main loop that orchestrates the processing of each job, mostly device cycling
        Try

            nTraceNo = cSPI.SPIEnter("SyncWatch.Mainline", SPIBase.EnterExitTraceLevels.MethodDefault)

            cSyncCommon.SyncStatus = SyncStsTypes.Starting

            'Set up the pointers to needed functions in other libraries
            cQueueMgr.ptrReleaseFileLock = AddressOf ReleaseFileLock
            cQueueMgr.ptrAnyScanPending = AddressOf ScanManager.AnyScanPending

            'Start a status timer to send progress back to server, if in service mode
            cProgress.CheckIfStatusTimerIsNeeded()

            'Scan watch-devices to see if full scans are needed at start-up
            If SyncObjType = SyncObjectTypes.ReplicationSet Then

                'Get jobs that should do a full scan now
                For Each lJobItem As JobItem In JobSet.InitializedJobs
                    ScanManager.GenerateNeededFullScan(lJobItem, ScanReasons.Startup)
                Next

                'Run the process-relation code one time only, it will decide what to do
                ProcessRelationOrMonitor()
                ' The replication set path handles all jobs in the single call above and goes
                ' directly to shutdown, skipping the job loop and preview.
                Exit Try

            End If

            'Cycle thru the JobSet process each job one by one, while monitoring device stats JIC
            Do

            Dim lRecCnt As Integer
            Dim lCtr As Integer
            ' The count is read once per pass, and items are fetched by 1-based position.
            lRecCnt = JobSet.Count
            For lCtr = 1 To lRecCnt

                If IsJobCanceling(SyncStsTypes.CanceledE) Then Exit For

                Dim lJobTmp As JobItem
                Try
                    lJobTmp = JobSet.Item(lCtr, True)
                Catch ex As Exception
                    ' Rethrowing reaches the outer Catch, which cancels the whole run with
                    ' CanceledE.
                    If SyncObjType <> SyncObjectTypes.Monitor Then
                        'Any other type than monitor do not allow the record to be deleted
                        Throw
                    Else
                        'If in monitor mode it is possible that the db-record has been deleted, in that case just ignore
                        'Continue on to the next job record
                        Continue For
                    End If
                End Try

                'Remove old preview records that the server didn't run in time to process if a new preview scan is initiated
                If SyncRunMode = SyncRunModes.Preview AndAlso lJobTmp IsNot Nothing Then
                    JobSet.DeleteOldPreviewRecords(lJobTmp.RelationId)
                End If

                If IsJobCanceling(SyncStsTypes.Canceling) AndAlso
                    cSyncCommon.SyncStatus >= SyncStsTypes.CanceledE Then Exit For

                If lJobTmp IsNot Nothing AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.Canceling Then

                Dim lFound As Boolean = False
                Dim lAllFound As Boolean = False

                For Each lRootPathItem As RootPathItem In lJobTmp.Roots.RootPathDictionary.Values
                    If lRootPathItem.Server Is ServerSet.LocalServer Then
                        lFound = True
                    End If
                Next

                Dim lSkipJob As Boolean = False

                'Only check the license if a local root was found, and never from the console
                If lFound AndAlso cSPI.ProductCategory <> SPIBase.ProductCategories.pcConsole Then

                Dim lServerItem As SPIServerItem
                If lAllFound OrElse SyncObjType = SyncObjectTypes.ReplicationSet Then
                    'Now check the license of localserver, and keep count of jobs/workstations
                    lServerItem = ServerSet.LocalServer
                    If (lServerItem.Flags And SPIServerItem.ServersFlags.Workstation) Then
                        'Is a Job on a Workstation
                        If (lServerItem.LicensedUse And ProductFlags.JobOnWorkstation) = 0 Then
                            Dim lLsum As SPILicense.SPI_LicenseSummary
                            lLsum = cSyncLicense.cSPILicense.LicenseSummary(SPIBase.ProductIds.piSureSyncLP)
                            lLsum.UsedWrksta += 1
                            ' The used count already includes this machine, so equalling the
                            ' licensed total is still allowed.
                            If lLsum.UsedWrksta > lLsum.Workstations Then
                                cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.License, SPI_Msg(4806), Nothing, "", False, ServerSet.LocalServer.ComService.DisplayName(False), False, 0, 0, -1, False, True, Nothing, Nothing, 0, "",
                                                     AlertFilter_FilterTypes.ftRepeated)
                                lSkipJob = True 'Skip this job running on this workstation, with error message
                            Else
                                'It might not be the "first" job, but add the flag
                                ServerSet.LocalServer.LicensedUse = ServerSet.LocalServer.LicensedUse Or ProductFlags.JobOnWorkstation
                            End If
                        End If
                    Else
                        'Is a Job on a Server
                        If (lServerItem.LicensedUse And ProductFlags.JobOnWorkstation) = 0 Then
                            Dim lLsum As SPILicense.SPI_LicenseSummary
                            lLsum = cSyncLicense.cSPILicense.LicenseSummary(SPIBase.ProductIds.piSureSyncLP)
                            lLsum.UsedServers += 1
                            If lLsum.UsedServers > lLsum.Servers Then
                                cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.License, String.Format(SPI_Msg(4807), SyncObjTypeName), Nothing, "", False, ServerSet.LocalServer.ServerName, False, 0, 0, -1, False, True, Nothing, Nothing, 0, "",
                                                     AlertFilter_FilterTypes.ftRepeated)
                                lSkipJob = True 'Skip this job running on this server, with error message
                            Else
                                'It might not be the "first" job, but add the flag
                                ServerSet.LocalServer.LicensedUse = ServerSet.LocalServer.LicensedUse Or ProductFlags.JobOnWorkstation
                            End If
                        End If
                    End If
                End If

                End If

                If Not lSkipJob Then

                If IsJobCanceling(SyncStsTypes.CanceledE) Then Exit For

                CurJobItem = lJobTmp
                ScanManager.ClearScanCache()

                'Now determine if we need to do full scans or delta scans.. or sync all scanned objects or all previewed objects...
                ProcessRelationOrMonitor()

                End If

                End If

                '========JOB LOOP COMPLETE, EVALUATE

                If IsJobCanceling(SyncStsTypes.Canceling) AndAlso
                    cSyncCommon.SyncStatus = SyncStsTypes.CanceledE Then Exit Try 'Regardless of job-type
                ' A Canceling that never reached CanceledE only stops the current job; going back
                ' to Starting lets the next job pass the check before ProcessRelationOrMonitor.
                If cSyncCommon.SyncStatus = SyncStsTypes.Canceling Then _
                    cSyncCommon.SyncStatus = SyncStsTypes.Starting

            Next 'lCntr Job Item


            'Up the count here
            Dim JS As JobStatistics = cProgress.CurrentJobStatistics
            ' For example 3 files added, 2 deleted and 1 folder added gives 6 preview items;
            ' scanned folders count toward PreviewJobScanFiles as well.
            PreviewJobFiles = JS.FilesAdded + JS.FilesDeleted + JS.FilesAltered + JS.FilesReplaced +
                JS.FoldersAdded + JS.FoldersAltered + JS.FoldersDeleted
            PreviewJobBytes = JS.BytesCopied
            PreviewJobScanFiles = JS.FilesScanned + JS.FoldersScanned
            JS = Nothing

            cProgress.SendStatus()  'Force an update for this

            'Critical! Don't let us fall below starting unless we are intentionally canceling below
            If cSyncCommon.SyncStatus < SyncStsTypes.CanceledE Then cSyncCommon.SyncStatus = SyncStsTypes.Starting

            ' Only preview mode gets a second pass; every other run mode leaves after one pass
            ' over the jobs.
            If SyncRunMode <> SyncRunModes.Preview OrElse IsJobCanceling(SyncStsTypes.CanceledE) Then Exit Do

            '=========================================================================
            '                         PREVIEW TO RUN
            '=========================================================================

            'At this point, we are running to preview, so we just need to update our listing
            '  and generate the preview listing
            SyncRunMode = SyncRunModes.Run
            cSyncCommon.LogEvent(SPIBase.EventSeverity.Info, SPIBase.EventCategory.None, "", ,,,,,,,, True)


            ' The run mode is already Run at this point, so the next pass of the outer Do syncs
            ' the approved preview instead of previewing again.
            Dim FR As New SPIFileIOShared.CommandRequest
            FR.CommandType = SPIFileIOShared.CommandRequest.CommandTypes.rsMonitorBldPrev
            ' New Guid throws if the stored value is not a valid GUID; the outer Catch then
            ' cancels the job with CanceledE.
            FR.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
            FR.JobId = g_PreviewJobId

            ServiceSet.LocalServiceItem.StatusSendCommand(FR)
            ' A non-Nothing ExData means the server failed to build the preview, so the job is
            ' canceled and the exit code stays 4.
            If FR.ExData IsNot Nothing Then
                Dim lError As SPIException = FR.ExData.CreateSPIException(cSPI)
                lError.AddMessagePrefix(SPI_Msg(4768, New String(-1) {}))
                cSyncCommon.LogEvent(lError, "", "", , , , , , , , , )
                CancelJob(SyncStsTypes.CanceledE)
                Exit Do
            End If

            If IsJobCanceling(SyncStsTypes.CanceledE) Then Exit Do

            '==================Await Response
            cProgress.StartInitTask(SPI_Msg(4726), True, True)
            cProgress.TimerPreview = New SPITimer(5000, SPITimer.TimerTypes.SyncProgressTimer)
            cProgress.TimerPreview.EventType = Progress.EnumTimers.PingPreview
            cProgress.TimerPreview.StartTimer(0)

            Do
                ' Resetting before the flag check means a Set that arrives between the check and
                ' WaitOne leaves the event signalled, so WaitOne returns at once instead of
                ' sleeping through it.
                m_WorkIsReadyEvent.Reset()
                ' A cancel here leaves straight for the shutdown block, skipping the rest of the
                ' preview handling.
                If IsJobCanceling(SyncStsTypes.Canceling) Then cProgress.TimerPreview.StopTimer() : Exit Try
                If cProgress.WaitingForPreview Then
                    m_WorkIsReadyEvent.WaitOne(10000)
                Else
                    Exit Do
                End If
            Loop

            cProgress.TimerPreview.StopTimer()
            If IsJobCanceling(SyncStsTypes.Canceling) Then Exit Do

            ' If the preview is not to be used, the CanceledE status makes the next check leave
            ' the loop.
            If SyncFiles.SyncUsingPreview = False Then cSyncWatch.CancelJob(SyncStsTypes.CanceledE)
            If cSyncCommon.SyncStatus <> SyncStsTypes.Starting Then Exit Do

            'Now run from preview...
            cSPI.cSPILog.InsertMsg("Clearing counters and starting run from preview", True, True)
            ' The counters are cleared so the run totals do not include what the preview pass
            ' counted.
            cProgress.ResetJobCounters()

            Loop

        Catch lException As Exception

            AssertDebugNotify(lException, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncStsTypes.CanceledE)
        End Try

        'Job PROCESSING COMPLETE, CLOSE EVERYTHING DOWN Now

        Try

            ' The exit code starts as 4 and only becomes 0 once the status is set to Complete, so
            ' a CanceledE job or a failure before that point leaves it at 4.
            Environment.ExitCode = 4

            If cSyncCommon.SyncStatus <> SyncStsTypes.CanceledE Then
                cSyncCommon.SyncStatus = SyncStsTypes.Complete
                Environment.ExitCode = 0
            End If
            SyncFiles.SyncCloseJob()

        Catch lException As Exception
            DebugNotify(lException, "", EventLogEntryType.Error)
        Finally

            ' This pairs with SPIEnter; nTraceNo is still 0 if SPIEnter itself threw.
            cSPI.SPIExit(nTraceNo)
            ' The memory report is written before the log is stopped and cSPI is disposed and set
            ' to Nothing.
            cSPI.cSPILog.InsertMsg(cSPIW.SPI_MemoryReport(), True, True)

            cSPI.cSPILog.LogStop()
            cSPI.Dispose()
            cSPI = Nothing

        End Try

    End Sub

#End Region


End Class
End Namespace

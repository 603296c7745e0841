' SyncFiles: a SQL protection job's step sent as a file task, and the journal work for the new
' name of a renamed file or folder.
Namespace SyncFilesRoot
Partial Module SyncFiles

    ''' <summary>
    ''' A step of a SQL protection job (JobItem.GetNextSQLEvent: the database's backup or the
    ''' restore of its backup files) goes to the agent as a file task. Its completion comes back
    ''' through the task completions, which hand it to JobItem.SQLTaskCompleted.
    ''' </summary>
    Friend Sub ProcessSQLJob(ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest)
        Dim EnterId As Integer = cSPI.SPIEnter("SyncFiles.ProcessSQLJob")
        Try
            QueueFileTaskRequest(TriggerRequest)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the journal work for the new name of a renamed file or folder: NewFileName is its
    ''' path under the root (subfolder and name), on the roots of the trigger's job, with the
    ''' trigger's path (FRN) and event time as a rename to that name. With ProcessNow the work is
    ''' due at once; otherwise after the priority's event delay (one second at least), as the
    ''' journal's other derived events.
    ''' </summary>
    Friend Sub GenerateRenameNewJrnl(ByVal NewFileName As String, ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest, ByVal ProcessNow As Boolean)
        Dim EnterId As Integer = cSPI.SPIEnter("SyncFiles.GenerateRenameNewJrnl")
        Try
            Dim Job As JobItem = JobSet(TriggerRequest.IdxRel, False)
            Dim TriggerRootPathId As Guid = Guid.Empty
            Dim TriggerFRN As New SPIFileIOShared.FRN With {.FRN1 = 0, .FRN2 = 0}
            If TriggerRequest.TriggerPathIdx >= 0 Then
                With TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx)
                    TriggerRootPathId = Job.Roots.RootPathsByRootIndex(.RootIndex).RootPathId
                    TriggerFRN = .FRN
                End With
            End If
            Dim WhenToProcess As Date = Date.UtcNow
            If Not ProcessNow Then WhenToProcess = WhenToProcess.AddSeconds(Math.Max(1.0, JobSet.PriorityDefs.EventDelay(PriorityIdx)))

            Dim JrnlWork As SPIFileIOShared.FileTaskRequest = cSyncWatch.CreateJrnlWorkItem(Job, TriggerRootPathId,
                cSPI.SPI_GetDirFromPath(NewFileName, True), cSPI.SPI_GetFileFromPath(NewFileName), TriggerRequest.IsFolder,
                WhenToProcess, TriggerRequest.EventTime, SPIEnums.USN_ReasonCodes.USN_REASON_RENAME_NEW_NAME,
                SPIBase.EventCategory.RenameNew, TriggerFRN, 0, Guid.NewGuid, False, TriggerRequest.RuleNum)
            If cQueueMgr.QueueJrnlWork(JrnlWork) Then cSyncWatch.NewJournalItemAdded(JrnlWork.WhenToProcess)
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Queued the new name of a rename: " & NewFileName, True, True)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

End Module
End Namespace

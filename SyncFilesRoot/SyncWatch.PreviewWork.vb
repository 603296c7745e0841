' Reads up to 32000 stored preview rows and turns each one into a file task request that is split
' and queued for the job's roots. For each row it resets every root's scratch FileHist, fills the
' source and destination entries from the row's columns, and builds a FileTaskRequest with one
' action path per root. It then optionally loads saved history and adds delete or archive flags
' before queuing. Later calls read the row's state from shared Globals fields such as ActnRuleNum,
' ActnFlags, DirFound, SourceRootPathForFile and CurJobItem.CurrentNodeItem. Those fields must
' therefore be set before CreateFileTaskRequest and the queuing calls run.
Imports SPIFileIOShared
Imports SPIStdEnumLib.WinAPIs
Imports SyncSQLDBLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SPIEnums
Imports SyncQMgrLib
Imports WelreRix

Namespace SyncFilesRoot
  Partial Friend Class SyncWatch
    ''' <summary>
    ''' Any exception stops the whole pass, including the one thrown for an unknown destination
    ''' FileAction. The rows after the failing one are not processed.
    ''' </summary>
    Private Sub QueueWorkFromPreview()
      Const MeName$ = "SyncWatch.QueueWorkFromPreview"
      Dim lEnterTraceLevel&
      Dim tPreview As List(Of Preview)
      Dim tPreviewEnm As List(Of Preview).Enumerator
      Dim tRootPath As RootPathItem
      Dim tSourceRootPath As RootPathItem
      Dim tDestRootPath As RootPathItem
      Dim tSourceFileHist As FileHist
      Dim tDestFileHist As FileHist
      Dim tFileRequest As FileTaskRequest
      Dim tCreateNodeItem As NodeItem

      Try
        ' The returned level is kept so the Finally block can pass it back to SPIExit on every
        ' exit path.
        lEnterTraceLevel& = cSPI.SPIEnter(MeName, SPIBase.EnterExitTraceLevels.Level_1)

        ' The counters are cleared first so the IncrementScanned calls below count only the rows
        ' of this pass.
        Globals.cProgress.ClearRelationStatistics()

        Using cDBCntxt = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, OpenContextFlagTypes.None, False)
          ' ToList reads all rows at once, so the loop does not keep a reader open on the context.
          ' Rows beyond the first 32000 are not handled by this call.
          tPreview = EntityHelper.ExecuteLinqQuery(Of List(Of Preview))(Function()
                                                                          Return (From p In cDBCntxt.Previews
                                                                                  Select p).Take(32000).ToList()
                                                                        End Function,
                                                                        "PreviewList")
          ' The scheduler servers are connected once, before any request is queued.
          Globals.cProgress.ConnectToSchedulerServers(False)

          tPreviewEnm = tPreview.GetEnumerator
          While tPreviewEnm.MoveNext
            Dim SourceFileId As Long

            ' Cancellation is checked once per row. ProcessRelationComplete runs, then the loop
            ' ends and the remaining rows are ignored.
            If Globals.IsJobCanceling(SyncStsTypes.stsCanceled) Then
              ProcessRelationComplete()
              Exit While
            End If

            ' Each root gets a new FileHist for every row, so values from the previous row never
            ' leak in. Roots not named by this row keep default values.
            For Each lRootPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
              lRootPath.RootFileHist = New FileHist
            Next

            ' The node found here is the one that ReadFileHistory, the FileActions lookup and the
            ' wait loop use later for this row.
            Globals.CurJobItem.CurrentNodeItem = Globals.CurJobItem.FindOrCreateNodeFromFolderId(tPreviewEnm.Current.NodeId, Nothing)

            tSourceRootPath = Nothing
            ' tSourceRootPath stays Nothing when SourceRootIdx is unknown. The row
            ' is then handled as destination-only, and DirFound comes from DestAttr.
            tSourceRootPath = Globals.CurJobItem.Roots.RootPathDictionary.Values.FirstOrDefault(Function(r) r.RootNumber = tPreviewEnm.Current.SourceRootIdx)
            ' CreateFileTaskRequest marks the source path of the request by this global.
            Globals.SourceRootPathForFile = tSourceRootPath
            ' These globals carry the row's rule, flags and name to the calls made later in this
            ' iteration. ActnFileSizeFiltered is reset so a value from the previous row does not
            ' remain.
            Globals.ActnRuleNum = tPreviewEnm.Current.RuleNum
            SourceFileId = tPreviewEnm.Current.FileId
            Globals.ActnFlags = CType(tPreviewEnm.Current.Flags, FileTaskRequest.FileActionsFlags)
            Globals.ActnFileSizeFiltered = False
            Globals.ActnFileName = tPreviewEnm.Current.FileName
            If Not tSourceRootPath Is Nothing Then
              ' A root that asked for invalidation is invalidated now, and this row is dropped
              ' without a request.
              If tSourceRootPath.InvalidateRequested Then
                Globals.CurJobItem.InvalidatePath(tSourceRootPath, True)
                Continue While
              End If

              ' An invalid source root drops the whole row, so no destination request is made for
              ' it either.
              If Not tSourceRootPath.IsValid Then Continue While

              ' DirFound tests only the Directory attribute bit. For example, SourceAttr 0x30 has
              ' bit 0x10 set and gives True.
              Globals.DirFound = ((tPreviewEnm.Current.SourceAttr And FileAttributes.Directory) <> 0)
              tSourceFileHist = tSourceRootPath.RootFileHist
              If tPreviewEnm.Current.SourceModDate = DBDateZero Then
                tSourceFileHist.AccessDate = DBDateZero
              Else
                tSourceFileHist.AccessDate = tPreviewEnm.Current.SourceModDate
              End If
              ' Both dates on the source history take the row's SourceModDate value.
              tSourceFileHist.ModificationDate = tSourceFileHist.AccessDate
              tSourceFileHist.ArchiveSelVer = 0
              tSourceFileHist.ArchiveType = ArchInternalTypes.archiveNone
              tSourceFileHist.Attr = tPreviewEnm.Current.SourceAttr
              tSourceFileHist.CreateDate = tPreviewEnm.Current.SourceCreateDate
              ' Only a move keeps the move action on the source. Every other action counts as a
              ' copy from it, or as unchanged when the source is an archive root.
              Select Case tPreviewEnm.Current.FileAction
                Case FileTaskRequest.ActionRequests.actionMove
                  tSourceFileHist.DirAction = SyncActions.actnMove
                Case Else
                  tSourceFileHist.DirAction = SyncActions.actnCopy
                  If tSourceRootPath.IsArchiveRoot Then
                    tSourceFileHist.DirAction = SyncActions.actnArchivedUnchged
                  End If
              End Select

              tSourceFileHist.FileAction = tSourceFileHist.DirAction
              tSourceFileHist.FileName = tPreviewEnm.Current.FileName
              tSourceFileHist.FileSize = tPreviewEnm.Current.SourceFileSize
              tSourceFileHist.Flags = ActionPath.FileHistoryFlags.fhfNone
              If tSourceFileHist.OrigModDate < DBDateZero Then
                tSourceFileHist.OrigModDate = DBDateZero
              End If
              ' Archive version fields are read from the row only for archive roots. Other roots
              ' keep ArchiveSelVer 0 and archiveNone, as set above.
              If tSourceRootPath.IsArchiveRoot Then
                tSourceFileHist.ArchiveSelVer = tPreviewEnm.Current.ArchiveSelVerNum
                tSourceFileHist.ArchiveFileVer = tPreviewEnm.Current.ArchiveFileVerNum
                tSourceFileHist.ArchiveType = tPreviewEnm.Current.ArchiveType
              End If
              ' Only the local reference is cleared. The filled FileHist stays attached to
              ' tSourceRootPath.RootFileHist for the calls made later.
              tSourceFileHist = Nothing
            Else
              ' With no source root the row is destination-only, so the folder test uses the
              ' destination attributes.
              Globals.DirFound = ((tPreviewEnm.Current.DestAttr And FileAttributes.Directory) <> 0)
            End If
            tDestRootPath = Nothing
            tDestRootPath = Globals.CurJobItem.Roots.RootPathDictionary.Values.FirstOrDefault(Function(r) r.RootNumber = tPreviewEnm.Current.DestRootIdx)

            If Not tDestRootPath Is Nothing Then
              If tDestRootPath.InvalidateRequested Then
                Globals.CurJobItem.InvalidatePath(tDestRootPath, True)
                Continue While
              End If

              If Not tDestRootPath.IsValid Then Continue While

              tDestFileHist = tDestRootPath.RootFileHist
              tDestFileHist.AccessDate = tPreviewEnm.Current.DestModDate
              tDestFileHist.ModificationDate = tDestFileHist.AccessDate
              tDestFileHist.ArchiveSelVer = 0
              tDestFileHist.ArchiveType = ArchInternalTypes.archiveNone
              tDestFileHist.Attr = tPreviewEnm.Current.DestAttr
              tDestFileHist.CreateDate = tPreviewEnm.Current.DestCreateDate
              ' The requested action is mapped to the destination's history action. A copy becomes
              ' a replace when the destination has a mod date other than DBDateZero, and a new
              ' copy otherwise. Rename is recorded as actnCreateDestDir.
              Select Case tPreviewEnm.Current.FileAction
                Case FileTaskRequest.ActionRequests.actionCreateDir
                  tDestFileHist.DirAction = SyncActions.actnCreateDestDir
                Case FileTaskRequest.ActionRequests.actionSkipArchive
                  tDestFileHist.DirAction = SyncActions.actnSkipArchive
                Case FileTaskRequest.ActionRequests.actionSkip
                  tDestFileHist.DirAction = SyncActions.actnSkipped
                Case FileTaskRequest.ActionRequests.actionDeleteToArchive
                  tDestFileHist.DirAction = SyncActions.actnArchiveDelete
                Case FileTaskRequest.ActionRequests.actionCopy
                  If tPreviewEnm.Current.DestModDate <> DBDateZero Then
                    tDestFileHist.DirAction = SyncActions.actnReplace
                  Else
                    tDestFileHist.DirAction = SyncActions.actnCopyNew
                  End If
                Case FileTaskRequest.ActionRequests.actionDelete
                  tDestFileHist.DirAction = SyncActions.actnDelete
                Case FileTaskRequest.ActionRequests.actionRename
                  tDestFileHist.DirAction = SyncActions.actnCreateDestDir
                Case Else
                  ' This exception reaches the Catch block below and is rethrown, ending the pass
                  ' at this row.
                  Throw New ApplicationException("Unknown FileAction=" & tPreviewEnm.Current.FileAction)
              End Select
              tDestFileHist.FileAction = tDestFileHist.DirAction
              tDestFileHist.FileName = tPreviewEnm.Current.FileName
              tDestFileHist.FileSize = tPreviewEnm.Current.DestFileSize
              ' Unlike the source, whose flags are reset to fhfNone, the destination takes its
              ' history flags straight from the row.
              tDestFileHist.Flags = CType(tPreviewEnm.Current.FileHistoryFlags, ActionPath.FileHistoryFlags)
              If tDestRootPath.IsArchiveRoot Then
                tDestFileHist.ArchiveSelVer = tPreviewEnm.Current.ArchiveSelVerNum
                tDestFileHist.ArchiveFileVer = tPreviewEnm.Current.ArchiveFileVerNum
                tDestFileHist.ArchiveType = tPreviewEnm.Current.ArchiveType
              End If
              tDestFileHist = Nothing

              If Not tSourceRootPath Is Nothing Then
                ' Security copying is checked only when both a source and a destination root are
                ' known for the row.
                CanCopySecurity(tSourceRootPath, tDestRootPath, False, False)
              End If
            Else
              ' A row whose destination root is not one of the job's roots has no path to act on, so
              ' it is skipped as a row whose destination root is not valid.
              Continue While
            End If

            ' The request is sized by the number of roots, and ActionPaths is indexed from 0 to
            ' that count minus 1.
            tFileRequest = New FileTaskRequest(Globals.CurJobItem.Roots.RootPathDictionary.Count)
            With tFileRequest
              ' RequestId and QID are both new for every row.
              .RequestId = Guid.NewGuid()
              .EventTime = Date.UtcNow
              .FromQueuedScan = False
              .QID = Guid.NewGuid
              .TriggerPathIdx = tPreviewEnm.Current.TriggerRootIdx
              ' The USN is stored only when the trigger index is zero or more. A negative index
              ' leaves every action path's USN unchanged.
              If .TriggerPathIdx >= 0 Then .ActionPaths(.TriggerPathIdx).USN = tPreviewEnm.Current.USN
              ' For a rename, the new name is the new node's FullSubFolder followed by
              ' NewFileName. For example, "Docs\" and "b.txt" give "Docs\b.txt". It is stored only
              ' on the path whose RootIndex matches the destination root.
              If tPreviewEnm.Current.FileAction = FileTaskRequest.ActionRequests.actionRename Then
                For lPath = 0 To .ActionPaths.Count - 1
                  If .ActionPaths(lPath).RootIndex = tDestRootPath.RootIndex Then
                    tCreateNodeItem = Globals.CurJobItem.FindOrCreateNodeFromFolderId(tPreviewEnm.Current.NewNodeId, Nothing)
                    .ActionPaths(lPath).NewFileName = tCreateNodeItem.FullSubFolder & tPreviewEnm.Current.NewFileName
                    Exit For
                  End If
                Next
              End If
              ' Every action path gets IdxPath equal to its position and a 1-based RootIndex, so
              ' path 0 gets root 1 and path 2 gets root 3.
              For lPath = 0 To .ActionPaths.Count - 1
                With .ActionPaths(lPath)
                  .IdxPath = lPath
                  .RootIndex = lPath + 1
                  ' tDestRootPath is used here without a null check: rows without a destination
                  ' root in RootPathDictionary were skipped above.
                  If tDestRootPath.UseChangeJournal Then
                    .Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal
                  End If
                End With
              Next
            End With

            ' Saved history is read only for jobs that keep history. It is read before the
            ' FileActions lookup below.
            If Globals.CurJobItem.SavesHistory Then
              Globals.CurJobItem.CurrentNodeItem.ReadFileHistory(tPreviewEnm.Current.FileName, tFileRequest)
              ' A FileId of 0 means the preview row has no file id. The id is then looked up by
              ' name among the node's FileActions rows that have no FileNameKey, and that
              ' file's history rows are loaded.
              If SourceFileId = 0 Then
                ' Both sides are upper-cased with the invariant culture, so "Report.TXT" and
                ' "report.txt" match.
                Dim sFileNameUpper$ = tPreviewEnm.Current.FileName.ToUpperInvariant()
                Globals.ActnFileActionsRow = EntityHelper.ExecuteLinqQuery(Of FileAction)(Function() (From cFA In Globals.CurJobItem.CurrentNodeItem.FileActions
                                                                                                      Where cFA.FileNameKey Is Nothing AndAlso
                                                                                                            cFA.FileName.ToUpperInvariant = sFileNameUpper
                                                                                                      Select cFA).FirstOrDefault(),
                                                                                          "ActnFileActionsRow")

                ' If no FileActions row matches, SourceFileId stays 0 and no history rows are
                ' loaded.
                If Not Globals.ActnFileActionsRow Is Nothing Then
                  SourceFileId = Globals.ActnFileActionsRow.FileId

                  ' The file's history rows are loaded from all roots and ordered by root index.
                  Dim cFileHistoryRows As List(Of FileHistory) = EntityHelper.ExecuteLinqQuery(Of List(Of FileHistory))(Function() (From cFH In Globals.CurJobItem.CurrentNodeItem.FileHistories
                                                                                                                                     Join cRP In Globals.CurJobItem.Roots.RootPathQuery On cFH.RootPathId Equals cRP.RootPathId
                                                                                                                                     Where cFH.FileId = SourceFileId
                                                                                                                                     Order By cRP.RootIndex
                                                                                                                                     Select cFH).ToList(),
                                                                                                                         "FileHistoryRows")
                  For Each tFileHistRow In cFileHistoryRows
                    With tFileHistRow
                      tRootPath = Nothing
                      ' History rows whose RootPathId is not in the job's dictionary are ignored.
                      ' OrigDate is stored as a file time and is converted to a UTC Date.
                      If Globals.CurJobItem.Roots.RootPathDictionary.TryGetValue(.RootPathId, tRootPath) Then
                        tRootPath.RootFileHist.FileHistoryRow = tFileHistRow
                        ' OrigModDate and OrigAttr are copied onto RootFileHist, so they stay
                        ' available after the row references are cleared below.
                        tRootPath.RootFileHist.OrigModDate = Date.FromFileTimeUtc(CLng(.OrigDate))
                        tRootPath.RootFileHist.OrigAttr = .OrigAttr
                      End If
                    End With
                  Next
                End If
              End If
            End If

            ' The entity row references are dropped before the request is built, so the next row
            ' cannot see them.
            Globals.ActnFileActionsRow = Nothing
            For Each lRootPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
              lRootPath.RootFileHist.FileHistoryRow = Nothing
            Next
            ' The scanned counter is advanced as a folder or a file, according to DirFound.
            Globals.cProgress.IncrementScanned(Globals.DirFound)

            ' Share migration is considered only for folder rows that have a source root and a
            ' rule number above zero.
            If Globals.DirFound _
            AndAlso Not tSourceRootPath Is Nothing _
            AndAlso Globals.ActnRuleNum > 0 Then
              ' in case this folder is a Folder to migrate
              If Globals.ActnRuleItem.Method = RuleMethods.rmMigrateShadowToShadow _
              OrElse Globals.ActnRuleItem.Method = RuleMethods.rmMigrateToCIFS Then
                MigrateNeededShares()
              End If
            End If

            ' The steps below work on the request that CreateFileTaskRequest leaves in tQRequest.
            Dim tQRequest As FileTaskRequest = Nothing
            If Not tSourceRootPath Is Nothing Then
              CreateFileTaskRequest(tQRequest, tFileRequest, tPreviewEnm.Current.FileAction, tDestRootPath.RootPathId, tPreviewEnm.Current.FileName, Globals.ActnFlags, tPreviewEnm.Current.NewFileName)
            End If
            If Not tDestRootPath Is Nothing Then
              CreateFileTaskRequest(tQRequest, tFileRequest, tPreviewEnm.Current.FileAction, tDestRootPath.RootPathId, tPreviewEnm.Current.FileName, Globals.ActnFlags, tPreviewEnm.Current.NewFileName)
            End If
            Select Case tPreviewEnm.Current.FileAction
              ' A truncating delete is flagged only when all of these hold: a folder, a one-way
              ' mirror rule, exactly one rule in the job, subfolders not excluded, a non-archive
              ' destination, and a rule that allows it. The flag goes only on the destination
              ' root's action path.
              Case FileTaskRequest.ActionRequests.actionDelete
                ' only when specific conditions, can we skip getting info about the destination file before deleting it
                If Globals.DirFound _
                AndAlso Globals.ActnRuleNum > 0 _
                AndAlso Globals.ActnRuleItem.Method = RuleMethods.rmOneWayMirror _
                AndAlso Globals.CurJobItem.Rules.RulesList.Count = 1 _
                AndAlso (Globals.CurJobItem.Flags And SureSyncJobs.JobOptFlags.optRuleNoSubdirs) = 0 _
                AndAlso Not tDestRootPath.IsArchiveRoot _
                AndAlso Globals.ActnRuleItem.AllowTruncateDelete Then
                  For lActnPath = 0 To tQRequest.ActionPaths.Count - 1
                    If tQRequest.ActionPaths(lActnPath).RootIndex = tDestRootPath.RootIndex Then
                      tQRequest.ActionPaths(lActnPath).Flags = tQRequest.ActionPaths(lActnPath).Flags Or ActionPath.ActionPathFlags.truncateDel
                      Exit For
                    End If
                  Next
                End If

              Case FileTaskRequest.ActionRequests.actionCreateDir,
                   FileTaskRequest.ActionRequests.actionCopy,
                   FileTaskRequest.ActionRequests.actionMove,
                   FileTaskRequest.ActionRequests.actionSkip,
                   FileTaskRequest.ActionRequests.actionSkipArchive
                ' On each action path that maps to an archive root, the root's selected version
                ' and the row's prior version are stored, and the path is told to use that
                ' version's path. Paths whose RootIndex is not in RootPathsByRootIndex are left as
                ' they are.
                SetCopyRequestFlags(tQRequest, tDestRootPath)
                For Each lActnPath In tQRequest.ActionPaths
                  Dim tDestRootPath2 As RootPathItem = Nothing
                  If Globals.CurJobItem.Roots.RootPathsByRootIndex.TryGetValue(lActnPath.RootIndex, tDestRootPath2) Then
                    If tDestRootPath2.IsArchiveRoot Then
                      lActnPath.ArchiveVersion = tDestRootPath2.RootFileHist.ArchiveSelVer
                      lActnPath.ArchiveVersionPrior = tPreviewEnm.Current.ArchiveVerPrior
                      lActnPath.Flags = lActnPath.Flags Or ActionPath.ActionPathFlags.ArchiveUseThisVerPath
                    End If
                  End If
                Next

            End Select

            Dim sChildSourceFolderNodeItemId$ = ""
            Dim sChildFileName$ = ""
            ' The node id and name are captured before queuing, because the wait below needs them.
            ' They are set only for a folder copy with a path marked before-rename-create-dir
            ' whose CurLastWriteTime is 0.
            If tQRequest.IsFolder _
            AndAlso tQRequest.FileAction = FileTaskRequest.ActionRequests.actionCopy Then
              For Each lActnPath In tQRequest.ActionPaths
                If lActnPath.ActionResult = ActionPath.ActionResults.actionBeforeRenameCreateDir AndAlso
                   lActnPath.SuperOpenParams.CurLastWriteTime = 0 Then
                  sChildSourceFolderNodeItemId = tQRequest.NodeItemId
                  sChildFileName = tQRequest.PrimaryFileName
                  Exit For
                End If
              Next
            End If
            ' The request is queued even when no wait follows.
            SplitAndQueueRequest(tQRequest)

            ' When the job has archive roots, the loop waits for the folder create. It polls every
            ' 200 ms and handles completed tasks while it waits. It stops after 30 seconds, about
            ' 150 polls, or as soon as any root stops being valid.
            If Len(sChildSourceFolderNodeItemId) > 0 Then
              If Globals.CurJobItem.HasArchiveRoots Then
                If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg("Waiting for folder create to finish. ", True, True)
                Dim dTimeOut As Date = Date.UtcNow.AddSeconds(30)
                While Globals.cQueueMgr.FileInUse(sChildSourceFolderNodeItemId, sChildFileName)
                  ProcessCompletedFileTasks(Globals.CurJobItem.CurrentNodeItem.NodeItemId)
                  If Date.UtcNow > dTimeOut OrElse Globals.CurJobItem.Roots.NumValidPaths <> Globals.CurJobItem.Roots.RootPathDictionary.Count Then Exit While
                  System.Threading.Thread.Sleep(200)
                End While
              End If
            End If

          End While
        End Using

      Catch ex As Exception
        ' The error is given context and rethrown unchanged. The Finally block still clears the
        ' current node and closes the trace.
        SPICommonSource.SPI_AssertErrAttach(ex, "", "")
        Throw
      Finally
        Globals.CurJobItem.CurrentNodeItem = Nothing
        cSPI.SPIExit(lEnterTraceLevel)
      End Try

    End Sub
  End Class
End Namespace

' Picks which root a multi-way sync item should be copied from, and sets shared per-item state on
' the job's roots. GetMultiWaySourcePath reads each root's RootFileHist (current versus stored
' dates, attributes, sizes, names) together with the module's ActnMethod, ActnFileName and
' HistoricalFileName, and returns one root or Nothing. SetFileActionAll writes an action and flag
' bits onto every root's history. MarkDeletesToCleanArchive sets the IsDeleted bit in the module's
' ActnFlags when a cleaning archive root still holds the item. Every root's RootFileHist must be
' filled for the current item before any of these run.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports SPIFileIOShared
Imports SPIFileIOShared.FileIOFileOps
Imports SPIFileIOShared.FileIOItems
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SyncCmnEnums
Imports SPIFileIOShared.FileIOEnums
Imports SPIQMgrLib.SureSyncClientPublished
Imports SPIQMgrLib.SureSyncClientCallbacks
Imports SyncCommonLib
Imports SyncSQLDBLib.SyncFilesHistDataSet
Imports System.IO
Imports System.Security.Permissions
Imports SPIFileIOShared.FileIOParams
Imports SPIQMgrLib
Imports SPIStdEnumLib
Imports SPILicenseLib.LicenseItem
Imports SPILicenseLib.LicenseItems
Imports SPILicenseLib
Imports SPIComConfigLib
Imports SyncLicenseLib.LicSetBase.LicenseSettings
Imports SyncObjSecurityLib
Imports SPIComServiceSetLib

Namespace SyncFilesRoot
	Partial Module SyncFiles
        ''' <summary>
        ''' First scans the rule's valid destination roots, tallying date changes, tracking the
        ''' newest root, the root with an attribute or name-case change, and file sizes. It then
        ''' applies a fixed order of preference. For example, with three roots where two lost the
        ''' item and one modified it, NumDateChanges=3 and NumDelChanges=2, so the newest surviving
        ''' root wins. Nothing means no root stands out as the source.
        ''' </summary>
        Private Function GetMultiWaySourcePath(ByVal Rule As RuleItem, ByVal TriggerRequest As FileTaskRequest, ByVal NewFileName As String) As RootPathItem
            ' Returns the root that should be used as the source for the current item.
            Dim RootHasModDateDiffs As Boolean
            ' NumDateChanges counts roots whose item differs from its stored history.
            ' NumDelChanges counts Backup roots where the item is gone. NumAddChanges counts roots
            ' where the item appeared with no stored date.
            Dim NumDateChanges As Integer, NumDelChanges As Integer, NumAddChanges As Integer
            ' Size of the first file seen is the reference. A zero size leaves it at 0, so the
            ' next root becomes the reference instead.
            Dim FileSizeCompare As Long
            Dim FileSizeVaries As Boolean
            ' True when the trigger root really holds the file the trigger names; see the check
            ' inside the loop.
            Dim KnownFileNewFile As Boolean
            Dim HiDateRoot As RootPathItem = Nothing
            ' Starts at DBDateZero so the first root with a date becomes HiDateRoot without
            ' setting RootHasModDateDiffs.
            Dim MostRecentFileModDate As Date = DBDateZero
            ' These identify the roots that have the desired date, attribute and case changes
            Dim ActnFolderModRoot As RootPathItem = Nothing
            Dim ActnFolderAttrRoot As RootPathItem = Nothing
            Dim ActnFolderCaseChgRoot As RootPathItem = Nothing
            Dim FileSizeRoot As RootPathItem = Nothing
            Dim TriggerActionPath As ActionPath
            ' We use the trigger root path item in order to prefer the root that received the event.
            Dim TriggerRoot As RootPathItem

            ' Starts at Nothing so the Finally block logs only when a root was chosen.
            GetMultiWaySourcePath = Nothing
            TriggerRoot = Nothing
            ' A negative TriggerPathIdx means no path raised the event. TriggerRoot also stays
            ' Nothing when TryGetValue finds no root for the index.
            If TriggerRequest.TriggerPathIdx >= 0 Then
                TriggerActionPath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx)
                CurJobItem.Roots.RootPathsByRootIndex.TryGetValue(TriggerActionPath.RootIndex, TriggerRoot)
            End If

            Try
                Dim YesterdayUtc As Date
                ' Holds the UTC time one hour before now; items created after it may count by
                ' create date.
                YesterdayUtc = Date.UtcNow.AddMinutes(-60)
                ' The early return still passes through Finally, so the choice is logged.
                If Len(NewFileName) > 0 AndAlso Not TriggerRoot Is Nothing Then
                    ' Never change a new file trigger from the trigger folder. 
                    GetMultiWaySourcePath = TriggerRoot
                    Exit Function
                End If
                ' Invalid folders are skipped. Archive roots are skipped unless the method is
                ' Restore.
                For Each R In Rule.DestRootsForRule
                    If R.IsFolderValid Then
                        ' Ignore archived roots when processing other actions which won't restore
                        If ActnMethod = RuleMethods.Restore OrElse Not R.IsArchiveRoot Then
                            ' Files count as changed when their mod date differs from the stored date;
                            '   folders only when they were added or removed.
                            If ((R.RootFileHist.Attr And System.IO.FileAttributes.Directory) = 0 AndAlso
                                        CompareDates(R.RootFileHist.ModificationDate, R.RootFileHist.OrigModDate) <> 0) OrElse
                                    ((R.RootFileHist.Attr And System.IO.FileAttributes.Directory) <> 0 AndAlso
                                        (R.RootFileHist.ModificationDate = DBDateZero AndAlso
                                            R.RootFileHist.OrigModDate <> DBDateZero OrElse
                                        R.RootFileHist.ModificationDate <> DBDateZero AndAlso
                                            R.RootFileHist.OrigModDate = DBDateZero)) Then
                                NumDateChanges += 1
                                ' In Backup, a root where the item was deleted is kept only if
                                ' none was chosen yet. A root that still has a changed item always
                                ' overwrites it, so the latest such root in enumeration order wins
                                ' over deletions.
                                If ActnMethod = RuleMethods.Backup Then
                                    If R.RootFileHist.ModificationDate = DBDateZero Then
                                        NumDelChanges += 1
                                        If ActnFolderModRoot Is Nothing Then ActnFolderModRoot = R
                                    Else
                                        ActnFolderModRoot = R
                                    End If
                                End If
                                ' An add is a root whose item now has a date but had no stored
                                ' one.
                                If R.RootFileHist.ModificationDate <> DBDateZero AndAlso
                                   R.RootFileHist.OrigModDate = DBDateZero Then NumAddChanges += 1
                            End If
                            ' For files (and folders for known file changes) check mod date to find most recent.
                            If R.RootFileHist.ModificationDate <> DBDateZero Then
                                ' Size tracking applies only to files, and only when every volume
                                ' in the job is NTFS or ReFS.
                                If (R.RootFileHist.Attr And System.IO.FileAttributes.Directory) = 0 AndAlso CurJobItem.AllNTFSandReFSVolumes Then
                                    If FileSizeCompare = 0 Then
                                        FileSizeCompare = R.RootFileHist.FileSize
                                        FileSizeRoot = R
                                    Else
                                        If R.RootFileHist.FileSize <> FileSizeCompare Then
                                            FileSizeVaries = True
                                        End If
                                        ' Among roots after the first, FileSizeRoot moves to the
                                        ' one with the newest modification date.
                                        If FileSizeRoot Is Nothing OrElse R.RootFileHist.ModificationDate > FileSizeRoot.RootFileHist.ModificationDate Then
                                            FileSizeRoot = R
                                        End If
                                    End If
                                End If
                                Dim RootModDate = R.RootFileHist.ModificationDate
                                ' The create date replaces the modification date only when the
                                ' item was created within the last hour after its last
                                ' modification, the method is Backup or Copy, and no root raised
                                ' the event.
                                If R.RootFileHist.CreateDate >= YesterdayUtc AndAlso
                                            R.RootFileHist.CreateDate > R.RootFileHist.ModificationDate Then
                                    ' A recently created item counts by its create date.
                                    If ActnMethod = RuleMethods.Backup OrElse ActnMethod = RuleMethods.Copy Then
                                        If TriggerRoot Is Nothing Then
                                            RootModDate = R.RootFileHist.CreateDate
                                        End If
                                    End If
                                End If
                                Dim DateCompare As Integer = CompareDates(RootModDate, MostRecentFileModDate)
                                ' Set when a file's date differs from the newest date seen so far.
                                ' Folders never set it.
                                If DateCompare <> 0 AndAlso MostRecentFileModDate <> DBDateZero AndAlso (R.RootFileHist.Attr And System.IO.FileAttributes.Directory) = 0 Then RootHasModDateDiffs = True
                                ' Equal dates keep the earlier root, so ties go to the first root
                                ' enumerated.
                                If DateCompare = 1 Then
                                    HiDateRoot = R
                                    MostRecentFileModDate = RootModDate
                                End If
                                ' Attribute and name-case changes are only looked for when the
                                ' item had a stored date.
                                If R.RootFileHist.OrigModDate <> DBDateZero Then
                                    If (R.RootFileHist.Attr And System.IO.FileAttributes.Directory) <> 0 Then
                                        ' Folder attribute changes count only when the rule includes folders
                                        If (Rule.IncludeAttr And System.IO.FileAttributes.Directory) <> 0 Then
                                            ' Check that there is a change that the folder rules do not force
                                            If (((R.RootFileHist.Attr Xor R.RootFileHist.OrigAttr) And 23) And Not (Rule.FolderForceAttrOn Or Rule.FolderForceAttrOff)) <> 0 Then
                                                ActnFolderAttrRoot = R
                                            End If
                                        End If
                                    Else
                                        ' Will be a change that the rule does not force
                                        If (((R.RootFileHist.Attr Xor R.RootFileHist.OrigAttr) And 23) And Not (Rule.ForceAttrOn Or Rule.ForceAttrOff)) <> 0 Then
                                            ' The last root with such a change wins.
                                            ActnFolderAttrRoot = R
                                        End If
                                    End If
                                    ' The comparison is case-sensitive, so a name differing only
                                    ' in case from the stored name marks the root. When the root
                                    ' has no stored name, the action's name is compared instead.
                                    If Len(HistoricalFileName) > 0 Then
                                        If Len(R.RootFileHist.FileName) > 0 Then
                                            If R.RootFileHist.FileName <> HistoricalFileName Then ActnFolderCaseChgRoot = R
                                        ElseIf ActnFileName <> HistoricalFileName Then
                                            ActnFolderCaseChgRoot = R
                                        End If
                                    End If
                                End If
                            Else
                                ' The item is missing in this root.
                                RootHasModDateDiffs = True
                            End If
                            ' KnownFileNewFile is set when the trigger root holds the file that
                            ' the trigger names, and cleared when that item was modified or
                            ' created after the volume's last journal event.
                            If TriggerRoot IsNot Nothing AndAlso R Is TriggerRoot Then
                                ' The name match ignores case.
                                KnownFileNewFile = R.RootFileHist.ModificationDate <> DBDateZero AndAlso String.Equals(ActnFileName, TriggerRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase)
                                ' Without saved history, an item modified or created after the
                                ' volume's last journal event is not trusted as the trigger's
                                ' file.
                                If KnownFileNewFile AndAlso Not CurJobItem.SavesHistory Then
                                    Dim TriggerVolume As VolumeInfo = TriggerRoot.Volume
                                    If TriggerVolume IsNot Nothing Then
                                        If R.RootFileHist.ModificationDate > TriggerVolume.LastJournalEventTime OrElse R.RootFileHist.CreateDate > TriggerVolume.LastJournalEventTime Then
                                            KnownFileNewFile = False
                                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"File {R.RootFileHist.FileName} modified or created after trigger journal entry.", True, True)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' The Backup result is the base choice; the checks below may replace it.
                GetMultiWaySourcePath = ActnFolderModRoot
                ' With several changes and at least one that is not a deletion, the newest root
                ' wins. If every change is a deletion, ActnFolderModRoot stays.
                If NumDateChanges > 1 AndAlso Not HiDateRoot Is Nothing AndAlso NumDateChanges > NumDelChanges Then
                    GetMultiWaySourcePath = HiDateRoot
                End If
                ' A single change that is an add makes the root holding the new item the source.
                If NumDateChanges = 1 AndAlso NumAddChanges = 1 AndAlso Not HiDateRoot Is Nothing Then
                    GetMultiWaySourcePath = HiDateRoot
                End If
                ' With saved history and no choice yet, the order is: date differences, then
                ' attribute change, then trigger root, then case change, then size difference.
                If CurJobItem.SavesHistory Then
                    If GetMultiWaySourcePath Is Nothing Then
                        If RootHasModDateDiffs Then
                            GetMultiWaySourcePath = HiDateRoot
                        ElseIf ActnFolderAttrRoot IsNot Nothing Then
                            GetMultiWaySourcePath = ActnFolderAttrRoot
                        ElseIf TriggerRoot IsNot Nothing AndAlso KnownFileNewFile Then
                            GetMultiWaySourcePath = TriggerRoot
                        ElseIf Not ActnFolderCaseChgRoot Is Nothing Then
                            GetMultiWaySourcePath = ActnFolderCaseChgRoot
                        ElseIf FileSizeVaries Then
                            GetMultiWaySourcePath = FileSizeRoot
                        Else
                            GetMultiWaySourcePath = Nothing
                        End If
                    End If
                ElseIf TriggerRoot IsNot Nothing AndAlso KnownFileNewFile Then
                    GetMultiWaySourcePath = TriggerRoot
                ElseIf RootHasModDateDiffs Then
                    GetMultiWaySourcePath = HiDateRoot
                ElseIf FileSizeVaries Then
                    GetMultiWaySourcePath = FileSizeRoot
                Else
                    GetMultiWaySourcePath = Nothing
                End If
            Catch ex As Exception
                ' Error details are attached and the exception is rethrown unchanged.
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                If cSPI.cSPILog.LogIsActive AndAlso Not GetMultiWaySourcePath Is Nothing Then
                    cSPI.cSPILog.InsertMsg($"Selected Root={GetMultiWaySourcePath.DisplayName}" & vbNewLine &
                        String.Format("    TriggerPathIdx={0}, HiDateRoot={1}" & Environment.NewLine &
                            "    NumDateChanges={2}, NumDelChanges={3}, NumAddChanges={4}" & Environment.NewLine &
                            "    DateChgRoot={5}, HiDateVaries={6}" & Environment.NewLine &
                            "    AttrChgRoot={7}, EventRootPath={8}, CaseChgRoot={9}",
                            TriggerRequest.TriggerPathIdx, If(HiDateRoot Is Nothing, "Nothing", HiDateRoot(False)),
                            NumDateChanges, NumDelChanges, NumAddChanges,
                            If(ActnFolderModRoot Is Nothing, "Nothing", ActnFolderModRoot(False)), RootHasModDateDiffs,
                            If(ActnFolderAttrRoot Is Nothing, "Nothing", ActnFolderAttrRoot(False)),
                            If(TriggerRoot Is Nothing, "Nothing", TriggerRoot(False)),
                            If(ActnFolderCaseChgRoot Is Nothing, "Nothing", ActnFolderCaseChgRoot(False))), True, True)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Covers every root in the job, not only the rule's roots. Invalid roots are included
        ''' unless SkipInvalidPaths is True. HistFlag is Or'ed in, so existing flags are never
        ''' cleared, and the default 0 leaves them as they are.
        ''' </summary>
        Private Sub SetFileActionAll(ByRef Action As SyncActions, Optional ByRef HistFlag As ActionPath.FileHistoryFlags = 0,
                                     Optional ByRef SkipInvalidPaths As Boolean = False)

            For Each P In CurJobItem.Roots.RootPathDictionary.Values
                If P.IsFolderValid OrElse Not SkipInvalidPaths Then
                    P.RootFileHist.FileAction = Action
                    P.RootFileHist.Flags = P.RootFileHist.Flags Or HistFlag
                End If
            Next
        End Sub
        ''' <summary>
        ''' Sets IsDeleted on the shared ActnFlags once any valid cleaning archive root still holds
        ''' the item. It does nothing when the job restores, has no archive roots, or has subfolder
        ''' references outside BackupCatchup.
        ''' </summary>
        Private Sub MarkDeletesToCleanArchive()
            Dim TraceID As Integer

            Try
                TraceID = cSPI.SPIEnter("SyncFiles.MarkDeletesToCleanArchive", EnterExitTraceLevels.Normal)
                ' Exit Try still runs Finally, so every SPIEnter is matched by SPIExit.
                If CurJobItem.HasRestoreRule OrElse Not CurJobItem.HasArchiveRoots Then Exit Try
                If cRuleSet.HasSubfolderReferences AndAlso ActnMethod <> RuleMethods.BackupCatchup Then Exit Try
                For Each P In CurJobItem.Roots.RootPathDictionary.Values
                    With P
                        If .IsArchiveRoot AndAlso .ArchiveClean AndAlso .IsFolderValid AndAlso P.RootFileHist.ModificationDate <> DBDateZero Then
                            ' Or'ing is idempotent, so several matching roots set the same single
                            ' bit.
                            ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.IsDeleted
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Marking Archive item to delete because no rule applies. Path={CurJobItem.SubDir & ActnFileName}", True, True)
                        End If
                    End With
                Next
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.SPIExit(TraceID)
            End Try
        End Sub

    End Module
End Namespace

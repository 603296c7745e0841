Option Strict Off
Option Explicit On
Imports SPIStdBaseLib.SPIBase
Imports System.IO.Ports
Imports QuaroTo
Imports SPIComServiceSetLib.ComService
Imports SPIStdEnumLib.SPIEnums
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPICommonSource.SPIConvert
Imports SPIStdBaseWLib
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SyncQMgrLib
Imports SPIComConfigLib
Imports SPIStdEnumLib
Imports SPIFileIOShared.cFileTasks
Imports SPIStdBaseLib.SPI_ResourseTypeNums
Imports SPIStdBaseLib.SPI_ResourseNums_Commands
Imports SPIStdBaseLib.SPI_ResourseNums_Fields
Imports SPIStdBaseLib.SPI_ResourseNums_Title
Imports SPIStdBaseLib.SPI_ResourseNums_Logs
Imports SPIStdBaseLib.SPI_ResourseNums_Msgs
Imports WinAPIs = PelneVex.WinAPIs
Imports SyncObjSecurityLib
Imports SyncLicenseLib
Imports WelreRix.MemDB
Imports SQLParams = SyncSQLDBLib.SyncSQLDB.SQLParams
Imports SPILicenseLib
Imports GalbeTec
Imports SyncCommonLib.cSyncCommon


Namespace SyncFilesRoot
Partial Module SyncFiles
    Private Sub ScanFileChanges(ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest, ByVal NewFileName As String)
        ' *******************************************************************************
        '  Function:    ScanFileChanges
        '
        '  Intent:      This Function will exam all directories to determine what date/time comparison
        '                flags have been set.  It will determine if the source directory matches
        '                any of the other directories, and schedule Action if requested.
        '
        '  Parameters: - TriggerRequest:
        ' *******************************************************************************
        Dim Comp As Integer
        Dim LastDate As Date
        Dim LastSize As Long
        Dim ComparesDontMatch As Boolean
        Dim SourceFileChanging As Boolean
        Dim ArchiveDirCount = 0
        Dim FolderCount = 0
        Dim InvalidDestinationFolders = 0
        Dim ChangesToDestFiles As Integer
        Dim FoundChange As Boolean
        Dim ActiveDestFolderCnt As Integer
        Dim SecondPassRequired As Boolean
        Dim MultiChangesPossible As Boolean

        Try

            ' DifferMask only accumulates through Or below, so it must start from zero on each
            ' call.
            cFileTasks.DifferMask = 0
            If ActnRuleNum = 0 Then
                cFileTasks.SourceRootPathForFile = Nothing
            Else
                ' The direction picks the reference copy. Any direction not listed leaves it
                ' Nothing, which takes the missing-source path below.
                Select Case RuleDefs(ActnMethod).Direction
                    Case RuleDefinition.SyncDirections.eSrcToDest
                        cFileTasks.SourceRootPathForFile = cFileTasks.ActnRuleItem.RuleSourceRoot
                    Case RuleDefinition.SyncDirections.eMulti
                        cFileTasks.SourceRootPathForFile = GetMultiWaySourcePath(cFileTasks.ActnRuleItem, TriggerRequest, NewFileName)
                    Case Else
                        cFileTasks.SourceRootPathForFile = Nothing
                End Select
            End If

            ' Determine if directories are required to be synchronized
            For Each Root In CurJobItem.Roots.RootPathDictionary.Values
                ' One root whose history carries the Directory attribute makes the whole item be
                ' handled as a directory.
                If Root.RootFileHist.Attr And WinAPIs.FileAttributes.Directory Then
                    DirFound = True
                    Exit For
                End If
            Next

            If cFileTasks.SourceRootPathForFile Is Nothing Then
                ' This should only happen in rare cases.  One is if the source file is locked
                '  and couldn't be read for whatever reason
                If ActnRuleNum <> 0 Then
                    ' For now at least, if source data is not found on sync, treat source as
                    '  deleted.
                    For Each tmpRootItem In CurJobItem.Roots.RootPathDictionary.Values
                        With tmpRootItem
                            ' With the source unreadable, empty history records get the Directory
                            ' attribute. Only copies that really exist as files are then flagged
                            ' eMismatch below.
                            If DirFound AndAlso tmpRootItem.RootFileHist.ModificationDate = SPIBase.DBDateZero Then
                                tmpRootItem.RootFileHist.Attr = WinAPIs.FileAttributes.Directory
                            End If

                            If .IsFolderValid Then
                                ' A file sitting where a directory is expected is a type mismatch.
                                ' No other check catches it.
                                If DirFound AndAlso (tmpRootItem.RootFileHist.Attr And WinAPIs.FileAttributes.Directory) = 0 Then
                                    tmpRootItem.RootFileHist.Differ = tmpRootItem.RootFileHist.Differ Or FileDifferences.eMismatch
                                    cFileTasks.DifferMask = cFileTasks.DifferMask Or FileDifferences.eMismatch
                                End If
                                If tmpRootItem.IsArchiveRoot Then
                                    ArchiveDirCount = ArchiveDirCount + 1
                                Else
                                    FolderCount = FolderCount + 1
                                End If
                            End If
                        End With
                    Next

                    ' If there are both archive folders and non-archive folders, mark the
                    '  archive copies as older.
                    If ArchiveDirCount > 0 AndAlso FolderCount > 0 Then
                        For Each tmpRootItem In CurJobItem.Roots.RootPathDictionary.Values
                            If tmpRootItem.IsArchiveRoot AndAlso tmpRootItem.IsFolderValid Then
                                tmpRootItem.RootFileHist.Differ = tmpRootItem.RootFileHist.Differ Or FileDifferences.eOlder
                                cFileTasks.DifferMask = cFileTasks.DifferMask Or FileDifferences.eOlder
                            End If
                        Next
                    End If
                End If
                ' With no rule number there is nothing to compare, so the marks above are all that
                ' is kept.
                If ActnRuleNum = 0 Then Exit Sub
            Else
                For Each tmpRootItem In CurJobItem.Roots.RootPathDictionary.Values
                    With tmpRootItem
                        If DirFound AndAlso tmpRootItem.RootFileHist.CreateDate = SPIBase.DBDateZero Then
                            tmpRootItem.RootFileHist.Attr = WinAPIs.FileAttributes.Directory
                        End If
                    End With
                Next

                ' If there was already a folder here, there is no additional action to take, but
                ' If the prior was a file and were processing a directory we need to treat this as an
                '  attribute change as it isn't handled by any other means
                If DirFound AndAlso (cFileTasks.SourceRootPathForFile.RootFileHist.Attr And WinAPIs.FileAttributes.Directory) = 0 Then
                    cFileTasks.SourceRootPathForFile.RootFileHist.Differ = cFileTasks.SourceRootPathForFile.RootFileHist.Differ Or FileDifferences.eMismatch
                    cFileTasks.DifferMask = cFileTasks.DifferMask Or FileDifferences.eMismatch
                End If
            End If

            ' This pre-pass runs only for files on all-NTFS/ReFS jobs. It is skipped for folders.
            If DirFound = False AndAlso CurJobItem.AllNTFSandReFSVolumes Then
                If cFileTasks.SourceRootPathForFile IsNot Nothing AndAlso cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate <> SPIBase.DBDateZero Then
                    LastDate = cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate
                    LastSize = cFileTasks.SourceRootPathForFile.RootFileHist.FileSize
                End If
                ' Starts True and is cleared only when a valid copy's date differs from the first
                ' date seen. A size difference alone sets ComparesDontMatch but leaves this True.
                SourceFileChanging = True
                For Each DestItem In ActnRuleItem.DestRootsForRule
                    If DestItem.IsFolderValid AndAlso DestItem.RootFileHist.ModificationDate <> SPIBase.DBDateZero Then
                        ' A size of zero acts as "nothing recorded yet". For example, if the first
                        ' copy has size 0, the next copy with a date re-seeds LastSize and
                        ' LastDate instead of being compared.
                        If LastSize = 0 Then
                            LastSize = DestItem.RootFileHist.FileSize
                            LastDate = DestItem.RootFileHist.ModificationDate
                        Else
                            If Not DestItem.RootFileHist.FileSize = LastSize Then ComparesDontMatch = True
                            If CompareDates(DestItem.RootFileHist.ModificationDate, LastDate) <> 0 Then
                                SourceFileChanging = False
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
LoopDestinationEnum:
            For Each DestItem In cFileTasks.ActnRuleItem.DestRootsForRule

                If DestItem.IsFolderValid = False Then Continue For
                ' A local pointer to the destination to work with
                Dim DestFileHist As FileHist = DestItem.RootFileHist
                If DirFound AndAlso (DestFileHist.Attr And WinAPIs.FileAttributes.Directory) = 0 Then
                    DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eMismatch
                End If
                If CurJobItem.Flags And 16 Then
                    ' I don't want to count this entity if the subdir is newer and this is not a
                    ' subfolder of the newer version
                    If CurJobItem.SubDir <> "\" Then

                        ' Whether directory exists is a factor in determining whether a folder must be created.
                        If cFileTasks.SourceRootPathForFile IsNot Nothing Then
                            FoundChange = CurJobItem(cFileTasks.SourceRootPathForFile)
                            If FoundChange = False Then
                                ' Do this to reset the mod date in the reference node to force a
                                'resync.  This allows for batch processing of deletion of folders.
                                cFileTasks.SourceRootPathForFile.RootFileHist.OrigModDate = SPIBase.DBDateZero
                                cFileTasks.SourceRootPathForFile.RootFileHist.Flags = cFileTasks.SourceRootPathForFile.RootFileHist.Flags Or ActionPath.FileHistoryFlags.eTouched
                                ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.eOneFileOnly
                            End If
                        Else
                            FoundChange = True
                        End If
                        ' Allow it to be an override to show no change by saying either the
                        '  dirs are the same in both
                        If CurJobItem(DestItem) = True AndAlso FoundChange Then
                            GoTo SubFolderExists
                        End If

                        ' Set Arbitrary Date in this History record to indicate no file
                        DestFileHist.OrigModDate = SPIBase.DBDateZero
                        DestFileHist.Flags = DestFileHist.Flags Or ActionPath.FileHistoryFlags.eTouched
                        ' Counts destinations skipped this way. At the end of the loop, this count
                        ' equal to the destination total clears eOneFileOnly for folders.
                        If CurJobItem(DestItem) = False Then ActiveDestFolderCnt += 1
                        Continue For
                    Else
                        If DirFound = False Then
                            GoTo SubFolderExists
                        Else
                            ' Since this is a dir perform following tests
                        End If
                        If cFileTasks.SourceRootPathForFile IsNot Nothing Then
                            FoundChange = (cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate <> SPIBase.DBDateZero)
                            If FoundChange = False Then
                                ' Do this to reset the mod date in the reference node to force a
                                'resync.  This allows for batch processing of deletion of folders.
                                cFileTasks.SourceRootPathForFile.RootFileHist.OrigModDate = SPIBase.DBDateZero
                                cFileTasks.SourceRootPathForFile.RootFileHist.Flags = cFileTasks.SourceRootPathForFile.RootFileHist.Flags Or ActionPath.FileHistoryFlags.eTouched
                                ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.eOneFileOnly
                            End If
                        Else
                            FoundChange = True
                        End If

                        If (DestFileHist.ModificationDate = SPIBase.DBDateZero OrElse FoundChange = False) Then
                            DestFileHist.OrigModDate = SPIBase.DBDateZero
                            DestFileHist.Flags = DestFileHist.Flags Or ActionPath.FileHistoryFlags.eTouched
                            ' A copy that still exists while the source is gone is skipped without
                            ' counting. A missing copy is counted, so a missing destination cannot
                            ' set the NoActiveDestinationFolder flag.
                            If DestFileHist.ModificationDate <> SPIBase.DBDateZero Then
                                Continue For
                            Else
                                ' This is so Destination file/folder can't set the
                                '  NoActiveDestinationFolder flag
                                ActiveDestFolderCnt += 1
                            End If
                            Continue For
                        End If
                    End If
                End If
SubFolderExists:
                If cFileTasks.ActnRuleItem.Flags And RuleDefinition.RuleFlags.eCreateFolders Then
                    ' If making them, schedule for making, but only if path to
                    '  make folder exists in Source.
                    If (DirFound And DestFileHist.ModificationDate = SPIBase.DBDateZero) OrElse Not CurJobItem.SubfolderExists(DestItem) Then
                        ' Set Arbitrary Date in this History record while later to be overwritten
                        '  by correct date in a section of code located later in this routine
                        DestFileHist.OrigModDate = SPIBase.DBDateZero
                        DestFileHist.Flags = DestFileHist.Flags Or ActionPath.FileHistoryFlags.eCreatingSubDir
                        ' Destinations queued for folder creation are counted. They are compared
                        ' with the destination total after the loop.
                        InvalidDestinationFolders += 1
                        Continue For
                    End If
                End If
                ' Clearing the date makes an archive copy with ArchiveType 0 look absent whenever
                ' the source exists. As a result, the date, size and attribute comparisons below
                ' never run for it.
                If DestItem.IsArchiveRoot AndAlso DestFileHist.ArchiveType = 0 AndAlso cFileTasks.SourceRootPathForFile IsNot Nothing AndAlso cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate <> SPIBase.DBDateZero Then
                    DestFileHist.ModificationDate = SPIBase.DBDateZero
                End If

                ' Now for a new Feature in SureSync to copy files that are newer to any/all subscribing entities
                If RuleDefs(ActnMethod).Direction = RuleDefinition.SyncDirections.eMulti AndAlso DestItem.IsArchiveRoot = False AndAlso ActnMethod <> RuleMethods.eDeleteOlder Then
                    If CurJobItem.SavesHistory Then
                        ' Already have history and multiway so just go through
                        '  current and last history along with current differences in files.
                        If CompareDates(DestFileHist.ModificationDate, DestFileHist.OrigModDate) <> 0 OrElse
                            (DestItem.IsFtp = False AndAlso CompareAttr(DestFileHist.Attr, DestFileHist.OrigAttr, False, False)) Then
                            If DestFileHist.ModificationDate = SPIBase.DBDateZero Then
                                ' A missing copy counts as a deletion only if it existed at the
                                ' last sync. Only the copy chosen as source gets eDeleted.
                                If DestFileHist.OrigModDate <> SPIBase.DBDateZero Then
                                    ' Only consider deleted if file found in last sync
                                    If DestItem Is cFileTasks.SourceRootPathForFile Then
                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eDeleted
                                    End If
                                    ChangesToDestFiles += 1
                                End If
                            ElseIf (DestFileHist.Attr And WinAPIs.FileAttributes.Directory) = 0 Then
                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eChanged
                                ChangesToDestFiles += 1

                                ' On a copy's first use there is no earlier sync to compare
                                ' against, so the extra pass is skipped.
                                If Not DestItem.PathFirstUse Then
                                    ' If there are differences to files, see if there are multiple
                                    '  changes to potentially copy all files to all destinations
                                    For Each RootPath In ActnRuleItem.DestRootsForRule
                                        If RootPath.RootFileHist.OrigModDate <> SPIBase.DBDateZero Then
                                            SecondPassRequired = True
                                        End If
                                    Next

                                    If SecondPassRequired Then
                                        For Each RootPath In ActnRuleItem.DestRootsForRule
                                            If RootPath.IsFolderValid Then
                                                ' Each valid root whose last-sync date is later than
                                                ' this copy's adds one change, but only on the first
                                                ' open attempt. For example, if copy A changed and
                                                ' root B last synced after A, the count reaches 2,
                                                ' which can trigger eMultChanges below.
                                                If CompareDates(RootPath.RootFileHist.OrigModDate, DestFileHist.OrigModDate) > 0 AndAlso TriggerRequest.OpenRetriesAttempted = 0 Then
                                                    ChangesToDestFiles += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            ElseIf DestItem.IsFtp = False AndAlso CompareAttr(DestFileHist.Attr, DestFileHist.OrigAttr, False, False) Then
                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eChanged
                                ChangesToDestFiles += 1
                            End If
                        End If
                    Else
                        If cFileTasks.SourceRootPathForFile IsNot Nothing Then
                            ' This branch is taken when every valid copy reports one modification
                            ' date but their sizes differ, so dates alone cannot separate them.
                            ' Date.CompareTo is then used for an exact tick comparison instead of
                            ' CompareDates.
                            If SourceFileChanging AndAlso ComparesDontMatch Then
                                Comp = cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate.CompareTo(DestItem.RootFileHist.ModificationDate)
                            Else
                                Comp = CompareDates(cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate, DestFileHist.ModificationDate)
                            End If
                        End If
                        ' Any nonzero result is treated as True here, because Option Strict is
                        ' Off.
                        If Comp Then
                            ' Source and destination dates differ
                            DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eChanged
                        End If
                        If DestFileHist.ModificationDate = SPIBase.DBDateZero Then
                            If DestItem Is cFileTasks.SourceRootPathForFile Then
                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eDeleted
                            End If

                        ElseIf DestItem.IsFtp = False AndAlso cFileTasks.SourceRootPathForFile IsNot Nothing AndAlso cFileTasks.SourceRootPathForFile.IsFtp = False AndAlso CompareAttr(DestFileHist.Attr, cFileTasks.SourceRootPathForFile.RootFileHist.Attr, False, False) Then
                            ' Otherwise, check for attribute change.
                            DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eChanged
                        End If
                    End If
                End If
                ' First, see if the source isn't the destination
                If DestItem IsNot cFileTasks.SourceRootPathForFile Then
                    If cFileTasks.SourceRootPathForFile IsNot Nothing AndAlso cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate <> SPIBase.DBDateZero AndAlso DestFileHist.ModificationDate <> SPIBase.DBDateZero Then
                        ' Then, compare source with the destination modification date.
                        If SourceFileChanging AndAlso ComparesDontMatch Then
                            Comp = cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate.CompareTo(DestFileHist.ModificationDate)
                        Else
                            Comp = CompareDates(cFileTasks.SourceRootPathForFile.RootFileHist.ModificationDate, DestFileHist.ModificationDate)
                        End If
                        If DirFound = False AndAlso DestItem.NoDates = False Then
                            Select Case Comp
                                Case 0
                                    If (cFileTasks.SourceRootPathForFile.RootFileHist.FileSize <> DestFileHist.FileSize) AndAlso (cFileTasks.SourceRootPathForFile.IsArchiveRoot = False AndAlso DestItem.IsArchiveRoot = False AndAlso cFileTasks.SourceRootPathForFile.RootFileHist.FileName.EndsWith("~~A") = False) Then
                                        If cFileTasks.ActnRuleItem.Method = RuleMethods.eSynchronize OrElse cFileTasks.ActnRuleItem.Method = RuleMethods.eMirror Then
                                            If (cFileTasks.ActnRuleItem.Flags And RuleDefinition.RuleFlags.eUseLargeFile) Then
                                                If (cFileTasks.ActnRuleItem.Flags And RuleDefinition.RuleFlags.eUseSmallFile) Then
                                                    If DestFileHist.FileSize > cFileTasks.SourceRootPathForFile.RootFileHist.FileSize Then
                                                        ' With both eUseLargeFile and eUseSmallFile set, a
                                                        ' destination with the same date but a larger size
                                                        ' becomes the source here. The loop then starts
                                                        ' over, so every other copy is compared against the
                                                        ' new source. Each restart needs a strictly larger
                                                        ' size, so the restarts must end.
                                                        cFileTasks.SourceRootPathForFile = DestItem
                                                        ' Need to redo loop to ensure all source changes are detected
                                                        ' when change is detected (i.e., loop will be redone from zero)
                                                        GoTo LoopDestinationEnum
                                                    Else
                                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eSize
                                                    End If
                                                Else
                                                    If DestFileHist.FileSize < cFileTasks.SourceRootPathForFile.RootFileHist.FileSize Then
                                                        ' With eUseLargeFile alone, a destination with the
                                                        ' same date but a smaller size becomes the source
                                                        ' and the loop starts over. Each restart needs a
                                                        ' strictly smaller size. Differ bits and counters
                                                        ' set during earlier passes are not cleared by the
                                                        ' restart.
                                                        cFileTasks.SourceRootPathForFile = DestItem
                                                        GoTo LoopDestinationEnum
                                                    Else
                                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eSize
                                                    End If
                                                End If
                                            ElseIf (cFileTasks.ActnRuleItem.Flags And RuleDefinition.RuleFlags.eUseSmallFile) = 0 Then
                                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eSize
                                            End If
                                        Else
                                            DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eSize
                                        End If
                                    End If
                                Case -1
                                    ' Destination is newer
                                    DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eNewer
                                Case 1
                                    ' Destination is older
                                    DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eOlder
                            End Select
                        End If
                        ' Attribute and encryption checks run only when neither side is FTP.
                        If DestItem.IsFtp = False AndAlso cFileTasks.SourceRootPathForFile.IsFtp = False Then

                            Dim OverrideReadOnly As Boolean = False
                            ' Construct to support an option that will copy read only file over
                            '  a read-only destination copy without the user having to construct
                            '  a two part ActionPath (file read only flag followed by copy)
                            OverrideReadOnly = ((ActnRuleItem.Flags2 And RuleDefinition.RuleFlags2.eOverrideReadOnly) <> 0)

                            ' For clone and backup methods with eIgnoreClnAttrOn set, a
                            ' destination lacking Compressed gets eAttr. Without that flag and
                            ' without eIncRemArchive, a compressed destination gets eAttr unless
                            ' eOverrideReadOnly is set.
                            If cFileTasks.ActnRuleItem.Method = RuleMethods.eCloneBackup OrElse cFileTasks.ActnRuleItem.Method = RuleMethods.eBackupChanged Then
                                If ActnRuleItem.Flags2 And RuleDefinition.RuleFlags2.eIgnoreClnAttrOn Then
                                    If (DestFileHist.Attr And WinAPIs.FileAttributes.Compressed) = 0 Then
                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                    End If
                                ElseIf (cFileTasks.ActnRuleItem.Flags2 And RuleDefinition.RuleFlags2.eIncRemArchive) = 0 Then
                                    If ActnRuleItem.Flags2 And RuleDefinition.RuleFlags2.eOverrideReadOnly Then
                                        OverrideReadOnly = True
                                    ElseIf (DestFileHist.Attr And WinAPIs.FileAttributes.Compressed) Then
                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                    End If
                                End If
                            End If
                            ' Compare folder and file attributes
                            If (DestFileHist.Differ And FileDifferences.eAttr) = 0 Then
                                If (DestFileHist.Attr And WinAPIs.FileAttributes.Directory) Then
                                    ' Folder attributes are compared only when the rule includes
                                    ' the Directory attribute.
                                    If ActnRuleItem.IncludeAttr And WinAPIs.FileAttributes.Directory Then
                                        If ActnRuleItem.Flags And RuleDefinition.RuleFlags.eIgnoreAttrOn Then
                                            ' In ignore mode, the forced bits are masked out of
                                            ' both sides, so they never cause a difference.
                                            If CompareAttr(DestFileHist.Attr And Not (cFileTasks.ActnRuleItem.FolderForceAttrOn Or cFileTasks.ActnRuleItem.FolderForceAttrOff), _
                                                cFileTasks.SourceRootPathForFile.RootFileHist.Attr And Not (cFileTasks.ActnRuleItem.FolderForceAttrOn Or cFileTasks.ActnRuleItem.FolderForceAttrOff), False, OverrideReadOnly) Then
                                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                            End If
                                        Else
                                            ' The expected value is (source Or ForceAttrOn) And
                                            ' Not ForceAttrOff. For example, a ReadOnly source
                                            ' with On = Hidden and Off = ReadOnly expects a copy
                                            ' that is Hidden only.
                                            If CompareAttr(DestFileHist.Attr, (cFileTasks.SourceRootPathForFile.RootFileHist.Attr Or ActnRuleItem.FolderForceAttrOn) And Not ActnRuleItem.FolderForceAttrOff, True, OverrideReadOnly) Then
                                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                            End If
                                        End If
                                    End If
                                Else
                                    If ActnRuleItem.Flags And RuleDefinition.RuleFlags.eIgnoreAttrOn Then
                                        If CompareAttr(DestFileHist.Attr And Not (cFileTasks.ActnRuleItem.ForceAttrOn Or cFileTasks.ActnRuleItem.ForceAttrOff), _
                                                  cFileTasks.SourceRootPathForFile.RootFileHist.Attr And Not (cFileTasks.ActnRuleItem.ForceAttrOn Or cFileTasks.ActnRuleItem.ForceAttrOff), False, OverrideReadOnly) Then
                                            DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                        End If
                                    Else
                                        If CompareAttr(DestFileHist.Attr, (cFileTasks.SourceRootPathForFile.RootFileHist.Attr Or ActnRuleItem.ForceAttrOn) And Not ActnRuleItem.ForceAttrOff, True, OverrideReadOnly) Then
                                            DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eAttr
                                        End If
                                    End If
                                End If
                            End If
                            ' Next, trigger a difference if the encryption flags need changing.
                            If (cFileTasks.SourceRootPathForFile.RootFileHist.Attr And WinAPIs.FileAttributes.Encrypted) Then
                                If (DestFileHist.Attr And WinAPIs.FileAttributes.Encrypted) = 0 Then
                                    ' Adding encryption needs both source conditions, and And
                                    ' evaluates both of them. Removing encryption at the Else
                                    ' branch is always flagged.
                                    If cFileTasks.SourceRootPathForFile.Server.IsWin2K And cFileTasks.SourceRootPathForFile.Volume.Encryption Then
                                        DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eEncrypted
                                    End If
                                End If
                            ElseIf DestFileHist.Attr And WinAPIs.FileAttributes.Encrypted Then
                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eEncrypted
                            End If
                        End If
                        ' Next, compare the case of the names
                        If CompareCase(cFileTasks.SourceRootPathForFile, DestItem) Then
                            If cFileTasks.SourceRootPathForFile.RootFileHist.FileName <> DestFileHist.FileName Then
                                DestFileHist.Differ = DestFileHist.Differ Or FileDifferences.eCase
                            End If
                        End If
                    End If
                End If
                ' This gathers every destination's bits, so later tests can check their union.
                DifferMask = DifferMask Or DestFileHist.Differ

                ' Only the local reference is cleared. The history record stays on DestItem.
                DestFileHist = Nothing
            Next
            ' eMultChanges needs more than one change, at least one root with a prior sync date,
            ' and a newer, older, attribute or security difference.
            If ChangesToDestFiles > 1 AndAlso cFileTasks.ActnRuleItem.MultiWayRule Then
                For Each RootPath In ActnRuleItem.DestRootsForRule
                    If RootPath.RootFileHist.OrigModDate <> SPIBase.DBDateZero Then
                        MultiChangesPossible = True
                    End If
                Next
                If MultiChangesPossible AndAlso (cFileTasks.DifferMask And (FileDifferences.eNewer Or FileDifferences.eOlder Or FileDifferences.eAttr Or FileDifferences.eSecurity)) Then
                    cFileTasks.DifferMask = cFileTasks.DifferMask Or FileDifferences.eMultChanges
                End If
            End If

            ' Copy-like triggers on a multi-way rule without saved history get eMultChanges from
            ' the difference bits alone, because there is no history to count changes from.
            If TriggerRequest.TriggerPathIdx >= 0 AndAlso Not TriggerRequest.IsFolderScan _
                AndAlso cFileTasks.ActnRuleItem.MultiWayRule AndAlso (TriggerRequest.Flags And FileTaskRequest.FileActionsFlags.eLooksLikeCopy) _
                AndAlso Not CurJobItem.SavesHistory _
                AndAlso (cFileTasks.DifferMask And (FileDifferences.eNewer Or FileDifferences.eOlder Or FileDifferences.eAttr Or FileDifferences.eSecurity)) Then
                cFileTasks.DifferMask = cFileTasks.DifferMask Or FileDifferences.eMultChanges
            End If
            ' Don't process as a single file if all the destination folders are invalid or inactive
            If InvalidDestinationFolders = cFileTasks.ActnRuleItem.DestRootsForRule.Count OrElse
                ActiveDestFolderCnt = cFileTasks.ActnRuleItem.DestRootsForRule.Count Then
                If DirFound Then
                    ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.eOneFileOnly
                End If
            End If

        Catch ex As Exception
            ' The error is attached and rethrown, so the caller sees every failure.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        End Try

    End Sub
    Private Sub InvalidateFileHistory(ByVal RootItem As RootPathItem)
        ' *******************************************************************************
        '  Function:    InvalidateFileHistory
        '
        '  Intent:      This Function will set the file history record if the folder
        '               is being created but the session fails. Then next time
        '               you're guarenteed we are starting clean.
        '
        '  Parameters: - RootItem: The current root object with I need to invalidate.
        ' *******************************************************************************

        ' A local pointer to the destination to work with
        Dim tmpFileHist As FileHist = RootItem.RootFileHist
        With tmpFileHist
            ' Marks the item as absent, so a failed folder creation is redone from scratch on the
            ' next run.
            .FileAction = SyncActions.eDoesNotExist
            ' An empty NoScanSubDir never matches. When SubDir starts with NoScanSubDir (a
            ' case-sensitive prefix), the subfiles are touched instead of marking one file.
            If Len(RootItem.NoScanSubDir) > 0 AndAlso Left(CurJobItem.SubDir, Len(RootItem.NoScanSubDir)) = RootItem.NoScanSubDir Then
                .Flags = .Flags Or ActionPath.FileHistoryFlags.eTouchSubFiles
            Else
                .Flags = .Flags Or ActionPath.FileHistoryFlags.eIndividualFile
            End If
        End With

    End Sub
    Private Function StartNewDirectory(ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest) As Boolean
        ' *******************************************************************************
        '  Function:    StartNewDirectory
        '
        '  Intent:      This Function will initiate a new directory to be synchronized.
        '               It reads in the directory history, sets up for scanning of the
        '               source files in the directory against the destination directories,
        '               and reads in and compares the directory-level file differences.
        '
        '  Parameters: - TriggerRequest:
        ' *******************************************************************************
        Dim Retry As Boolean
        Dim Retried As Boolean = False
        Dim SPIExitLvl As Integer
        Dim ErrMsg As String = ""

        Const RoutineName As String = "SyncFiles.StartNewDirectory"
        StartNewDirectory = False
        SPIExitLvl = cSPI.SPIEnter(RoutineName, SPIBase.EnterExitTraceLevels.eNormal)
        Do
            Retry = False
            Try

                PurgeSelfGenFilters(False)
                cProgress.StartFolder(TriggerRequest)

                ' Check if the root datasource for a path has become invalid and treat
                '  the path as disabled if unavailable at this time
                CheckForInvalidPaths()
                ' Also test stop sync before continuing at this point
                If IsJobCanceling(SyncStsTypes.eCancelAll) Then
                    ' Retry is False here, so Continue Do leaves the loop and returns False.
                    Continue Do
                End If

                ' Read in History for source and possible destination file
                CurJobItem.CurrentNodeItem.ReadFileHistory(TriggerRequest.PrimaryFileName, TriggerRequest)

                ' This is set only after the history is read, so any exception leaves the result
                ' False.
                StartNewDirectory = True

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                If Len(ErrMsg) = 0 Then
                    ErrMsg = SPI_Msg(538)
                End If
                ' Minimal log event info must pass
                cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.eProcess, _
                    ErrMsg & " Job canceled.", Nothing, _
                    "<unknown root>" & CurJobItem.SubDir, False, "", False, 0, 0, CurJobItem.RelationId, _
                    False, True, Nothing, Nothing, 0, CurJobItem.SubDir, MFTEnums.AlertFilter_FilterTypes.eSync)

                ' These error codes are never retried. A cancel status at or above eCancelAll is
                ' not lowered to eError.
                If cSPI.MELRADEXErr_Number = -5 OrElse cSPI.MELRADEXErr_Number = -32 OrElse cSPI.MELRADEXErr_Number = -33 Then
                    If cSyncCommon.SyncStatus < SyncStsTypes.eCancelAll Then
                        cSyncCommon.SyncStatus = SyncStsTypes.eError
                    End If
                ElseIf CurJobItem.SavesHistory Then
                    If cSyncCommon.SyncStatus < SyncStsTypes.eCancelAll Then
                        cSyncCommon.SyncStatus = SyncStsTypes.eError
                    End If
                    ' Ignore the error because history can build
                ElseIf cSyncCommon.SyncStatus = SyncStsTypes.eOK AndAlso Not Retried Then
                    ' intent of the following is to retry the directory
                    cSPI.cSPILog.InsertMsg("Routine will be retried. ", True, True)
                    Retry = True
                    Retried = True
                End If

            Finally
                ' Any error status stops the retries and counts the folder as skipped. This runs
                ' even on the cancel exit.
                If cSyncCommon.SyncStatus >= SyncStsTypes.eError Then
                    ' Errors here mean folders weren't read in.
                    FoldersSkipped = FoldersSkipped + 1
                    Retry = False
                End If
            End Try
        Loop While Retry

        cSPI.SPIExit(SPIExitLvl)
    End Function
    ''' <summary>
    ''' Returns the attributes a copy is expected to have under the rule's forced bits. Ignore mode
    ''' returns them unchanged. Folders are adjusted only when the rule includes the Directory
    ''' attribute. The argument is not modified.
    ''' </summary>
    Private Function AttrWithoutCopying(ByRef Attr As WinAPIs.FileAttributes) As WinAPIs.FileAttributes
        If ActnRuleItem.Flags And RuleDefinition.RuleFlags.eIgnoreAttrOn Then
            AttrWithoutCopying = Attr
        ElseIf Attr And WinAPIs.FileAttributes.Directory Then
            If ActnRuleItem.IncludeAttr And WinAPIs.FileAttributes.Directory Then
                AttrWithoutCopying = (Attr Or ActnRuleItem.FolderForceAttrOn) And Not ActnRuleItem.FolderForceAttrOff
            Else
                AttrWithoutCopying = Attr
            End If
        Else
            AttrWithoutCopying = (Attr Or ActnRuleItem.ForceAttrOn) And Not ActnRuleItem.ForceAttrOff
        End If
    End Function
    Friend Sub SyncCloseJob()
        ' *******************************************************************************
        '  Function:    SyncCloseJob
        '
        '  Intent:      This function is called at the end of a sync job.
        '
        '  Parameters:  None.
        '
        ' *******************************************************************************
        Dim SPIExitLvl As Integer
        Const RoutineName As String = "SyncFiles.SyncCloseJob"
        Try

            SPIExitLvl = cSPI.SPIEnter(RoutineName, SPIBase.EnterExitTraceLevels.eNormal)

            ' Save all the history information of the job
            cProgress.StartInitTask(SPI_Msg(6707), False, True)
            ' History is flushed before status is sent and before the program may terminate.
            FlushHistoryRecords()

            cProgress.SendStatus()

            ' A scheduled sync terminates here only when it is being canceled.
            If cSyncStart.SyncRunMode <> SyncRunModes.eSchedSync OrElse IsJobCanceling(SyncStsTypes.eCancelAll) Then
                ' A Scheduled Sync deliberately doesn't close here.  The end task
                '  initiates it when all options are dealt with.
                TerminateSyncProg()
            End If

        Catch e As Exception
            ' Exceptions are reported and swallowed, so callers never see a close failure.
            AssertDebugNotify(e, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            ' SPIExit sits in Finally so the trace level is restored even after an error.
            cSPI.SPIExit(SPIExitLvl)
        End Try
    End Sub

End Module
End Namespace

' Decides, for one file or folder of a sync job, what each root path should do with it, by writing
' the action and history flags into each root's RootFileHist and collecting the roots that will
' receive work in Globals.DestinationRootsForFile. ProcessRule first handles cases that end the
' run early: a mismatch, no usable source root, a skipped folder, no rule, an ignore rule, a
' multi-change history overwrite or a file created after its last check. It then checks whether a
' pending rename can go ahead. Next it walks the rule's destination roots and maps each difference
' onto the rule definition's actions. It adjusts each result for the size filter, archive roots
' and the default method. Afterwards it settles the source root's own action, and when a folder is
' being processed it moves each root's file action into its directory action.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports SPIStdBaseLib.SPIBase
Imports SPICommonSource
Imports SyncCommonLib.MiscFunctions
Imports SPIStdEnumLib.SPIConstants
Imports SPIStdEnumLib.CommonEnums
Imports SPIStdEnumLib.PlatformEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.OSEnums
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdEnumLib.ComNetEnums
Imports SPIStdEnumLib.WinAPIs
Imports SPIDBConnectLib.Misc
Imports SPIStdBaseLib.SPICollections
Imports SPIStdBaseLib.SPIUtilities
Imports SPIFileIOShared.FileUtilities
Imports SPICommunications
Imports WelreRix
Imports SPIFileIOShared
Imports SPICommonEnums
Imports SPIStdEnumLib
Imports SyncCommonLib
Imports SyncQMgrLib
Imports SyncSQLDBLib
Imports SyncDatabase
Imports SPIStdBaseLib
Imports SPIDBConnect = SPIFileIOShared.SPIDBConnect
Imports SPIFindData = SPIFileIOShared.SPIFindData
Imports SPIFindDataMember = MELRADEXFileIOShared.MELRADEXFindDataMember
Imports SPINamedPath = SPIFileIOShared.SPINamedPath
Imports SPINamedPathItemView = SPIFileIOShared.SPINamedPathItemView
Imports Nullable = System.Nullable
Imports System.Linq
Imports System.Reflection
Imports SPIStdBaseLib.SPIEventMsg
Imports SyncLicenseLib
Imports Microsoft.Win32
Imports System.DirectoryServices.AccountManagement
Imports FileSecurityLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIRunShell
Imports SPIComServiceSetLib
Imports SPIComLib
Imports SPICommunications.SPINetAuth
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.Entity.Core.Objects
Imports SyncObjSecurityLib
Imports QuaroTo

Namespace SyncFilesRoot
Partial Module SyncFiles

    ''' <summary>
    ''' NewFileName is ByRef because every rename check below clears it to an empty string when the
    ''' rename must not go ahead, and the caller sees that result; TriggerRequest tells whether the
    ''' run is a full folder scan and is passed on to the security comparison.
    ''' </summary>
    Private Sub ProcessRule( _
    ByRef NewFileName As String, _
    ByVal TriggerRequest As FileTaskRequest)

        Try
            ' Per-file shared state is reset first, because SetFileActionAll, the root loop and
            ' later stages read these globals, and values left over from the previous file would
            ' otherwise leak into this one.
            Globals.DestinationRootsForFile.Clear()
            ' Set again below only when the size filter cancels an action on some root.
            Globals.ActnFileSizeFiltered = False
            Dim FileProcessed As Boolean
            Dim LastEleMask As Boolean
            Dim DoWork As Integer = 0
            Dim RuleDate As Date
            Dim DoAttrib As Boolean = False
            Dim DoTimeStamp As Boolean = False
            Dim NewFILde As SPIFindDataMember = Nothing
            Dim NumValids As Integer = 0

            Dim HasMove As Boolean = False
            Dim NoFileAction As Boolean = False
            Dim BreakOut As Boolean = False
            Dim DirExists As Boolean

            ' A content mismatch overrides every rule: all roots get the Mismatch action and the
            ' Mismatch flag, and no rule evaluation happens.
            If (Globals.DifferMask And FileDifferences.eMismatch) <> 0 Then
                Globals.ActnFlags = Globals.ActnFlags Or FileTaskRequest.FileActionsFlags.Mismatch
                SetFileActionAll(SyncActions.Mismatch)
                Exit Sub
            End If


            ' Multi-direction rules have no fixed source, so one is chosen here when the caller
            ' has not already set SourceRootPathForFile; rules in other directions keep whatever
            ' source root was already set.
            If Globals.ActnRuleNum <> 0 _
                AndAlso Globals.RuleDefs(CShort(Globals.ActnMethod)).Direction = RuleDefinition.SyncDirections.eMulti Then
                If Globals.SourceRootPathForFile Is Nothing Then
                    ' The default method takes the first root in the job's dictionary, or Nothing
                    ' when the dictionary is empty.
                    If Globals.ActnMethod = RuleMethods.DefaultMethod Then
                        Globals.SourceRootPathForFile = Globals.CurJobItem.Roots.RootPathDictionary.Values.ElementAtOrDefault(0)
                    Else
                        ' Otherwise the rule's own source root is used, but only if it passes both
                        ' IsValid and IsFolderValid; a root that fails either test is discarded.
                        Globals.SourceRootPathForFile = Globals.ActnRuleItem.RuleSourceRoot
                        If Globals.SourceRootPathForFile IsNot Nothing Then
                            If Not Globals.SourceRootPathForFile.IsValid OrElse Not Globals.SourceRootPathForFile.IsFolderValid Then
                                Globals.SourceRootPathForFile = Nothing
                            End If
                        End If
                        ' Falling back to the first valid job root sets BreakOut, and after the
                        ' loop that makes every root get None or InvalidatePath with the NoSrc
                        ' flag instead of the actions computed here.
                        If Globals.SourceRootPathForFile Is Nothing Then
                            BreakOut = True
                            Globals.SourceRootPathForFile = (From r In Globals.CurJobItem.Roots.RootPathDictionary.Values.Where(Function(r) r.IsValid) Select r).FirstOrDefault
                        End If
                        ' DirExists is assigned only on this path, so for every other rule or
                        ' method it stays False and the Mismatch flagging after the loop never
                        ' runs.
                        DirExists = Globals.SourceRootPathForFile IsNot Nothing
                        If Not DirExists Then
                            SetFileActionAll(SyncActions.InvalidatePath, ActionPath.FileHistoryFlags.NoSrc, False)
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' A folder marked to skip is forced to the Ignore method, and every root is flagged
            ' NoRule and Migrated, so later stages treat it as outside this operation.
            If Globals.CurJobItem.CurrentNodeItem.SkipProcessingFolder Then
                Globals.ActnMethod = RuleMethods.Ignore
                SetFileActionAll(SyncActions.None, ActionPath.FileHistoryFlags.NoRule Or ActionPath.FileHistoryFlags.Migrated, True)
                Exit Sub
            End If

            ' Rule number 0 means no rule matched: nothing is done to any root.
            If Globals.ActnRuleNum = 0 Then
                SetFileActionAll(SyncActions.None, 0, True)
                ' Archive cleanup of deletes runs only for a file, or for a folder scan whose
                ' primary name is "*", meaning a whole-folder pass rather than a single named
                ' entry.
                If Not Globals.DirFound OrElse (TriggerRequest.IsFolderScan AndAlso TriggerRequest.PrimaryFileName = "*") Then
                    MarkDeletesToCleanArchive()
                End If
                Exit Sub
            ElseIf Globals.ActnMethod = RuleMethods.DefaultMethod AndAlso Globals.DirFound Then
                SetFileActionAll(SyncActions.None, 0, True)
                Exit Sub
            ElseIf Globals.ActnMethod = RuleMethods.Ignore Then
                SetFileActionAll(SyncActions.None, ActionPath.FileHistoryFlags.NoRule, True)
                If Not Globals.DirFound OrElse (TriggerRequest.IsFolderScan AndAlso TriggerRequest.PrimaryFileName = "*") Then
                    MarkDeletesToCleanArchive()
                End If
                Exit Sub
            End If


            ' A rename is only possible when the source root no longer has the old name (its
            ' ModificationDate is DBDateZero); if the source still has it, or there is no source
            ' root, the rename is dropped. From here on, a non-empty NewFileName therefore implies
            ' a non-null source root.
            If Globals.SourceRootPathForFile Is Nothing OrElse Globals.SourceRootPathForFile.RootFileHist.ModificationDate <> DBDateZero Then
                NewFileName = ""
            ElseIf Len(NewFileName) > 0 Then

                ' Looks up the new name under the source root; an empty result or empty FileName
                ' means the new name is not on disk, so the rename is cancelled.
                Globals.SourceRootPathForFile.GetFindData(Globals.SourceRootPathForFile.Path & NewFileName, NewFILde, True, Nothing)
                If NewFILde Is Nothing OrElse String.IsNullOrEmpty(NewFILde.FileName) Then
                    If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                        SPICommonSource.cSPI.cSPILog.InsertMsg(
                            "Rename canceled because the source new name does not exist. ", True, True)
                    End If
                    NewFileName = ""
                Else
                    ' The new name's modified date and attributes are stored as the source's
                    ' original values, and the destination comparison below checks against them.
                    Globals.SourceRootPathForFile.RootFileHist.OrigModDate = NewFILde.Modified
                    Globals.SourceRootPathForFile.RootFileHist.OrigAttr = NewFILde.dwFileAttributes
                    ' Only files are checked against the destinations; for a directory the rename
                    ' goes ahead without this comparison.
                    If (NewFILde.dwFileAttributes And FileAttributes.Directory) = 0 Then
                        For Each RPI As RootPathItem In Globals.ActnRuleItem.DestRootsForRule
                            If (RPI Is Globals.SourceRootPathForFile) Then Continue For
                            ' Each destination other than the source must still hold the old name
                            ' with matching values: if CompareDates returns True for its date
                            ' against the new name's date, or its size differs, one mismatching
                            ' destination cancels the rename for all.
                            If CompareDates(RPI.RootFileHist.ModificationDate, Globals.SourceRootPathForFile.RootFileHist.OrigModDate) _
                            OrElse RPI.RootFileHist.FileSize <> NewFILde.FileSize Then
                                If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                                    SPICommonSource.cSPI.cSPILog.InsertMsg(
                                        "Rename canceled because the destination old name values do not match the source new name. ", True, True)
                                End If
                                NewFileName = ""
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            Dim RuleItem As RuleItem
            ' Even a rename that passed the checks above is dropped unless the new name falls
            ' under the same rule as the old one.
            If Len(NewFileName) > 0 Then
                RuleItem = Nothing
                Try
                    ' ProcessFile is run on the upper-cased file part and the directory part of
                    ' the new name; a False result, or a rule number in DoWork other than
                    ' ActnRuleNum, cancels the rename. Example: if the old name matched rule 3 and
                    ' the new name matches rule 5, NewFileName is cleared.
                    If Not Globals.cRuleSet.ProcessFile(NewFILde, SPICommonSource.cSPI.SPI_GetFileFromPath(NewFileName).ToUpperInvariant, FileProcessed, LastEleMask, DoWork, RuleItem, ArchInternalTypes.eNotArchive, SPICommonSource.cSPI.SPI_GetDirFromPath(NewFileName, True), RuleDate, False) OrElse DoWork <> Globals.ActnRuleNum Then
                        SPICommonSource.cSPI.cSPILog.InsertMsg("Rename suppressed because new file name uses a different rule that the original file name. NewFilePath:=" & NewFileName, True, True)
                        NewFileName = ""
                    End If
                Catch ex As Exception
                    ' A failure while evaluating the new name is logged against the source root
                    ' and cancels the rename instead of aborting the file; the source root is
                    ' non-null here for the reason given above.
                    SPI_AssertErrAttach(ex)
                    Globals.cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.eProcess, SPI_Msg(3959) & SPI_Msg(3960), Nothing, Globals.CurJobItem.SubDir & Globals.ActnFileName, False, Globals.SourceRootPathForFile.ComServiceName, True, 0, 0, Globals.CurJobItem.RelationId,
                                False, True, Nothing, Globals.SourceRootPathForFile.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId,
                                Globals.SourceRootPathForFile(False) & Globals.CurJobItem.SubDir & Globals.ActnFileName)
                    NewFileName = ""

                End Try
            End If


            ' Several changes since the last run: when the rule does not set eSkipMult, the job
            ' keeps history and this is not its first use, every root overwrites the newest
            ' history entry and processing stops. Otherwise the eMultChanges bit is cleared, so
            ' the OvrMultHist flag is never set later on for this file.
            If (Globals.DifferMask And FileDifferences.eMultChanges) Then
                If (Globals.ActnRuleItem.Flags And RuleItem.SyncFlagHists.eSkipMult) = 0 AndAlso Globals.CurJobItem.SavesHistory AndAlso Not Globals.CurJobItem.FirstUse Then
                    SetFileActionAll(SyncActions.OverwriteNewestHist, ActionPath.FileHistoryFlags.NewestHist, True)
                    Exit Sub
                End If
                ' This code handles case when rule is not to save history
                Globals.DifferMask = Globals.DifferMask And Not FileDifferences.eMultChanges
                ' end of handle case
            End If


            ' With eCreatedAfterLastChecked, an entry whose creation date is more than one second
            ' after its modification date is left alone. Example: created 10:00:05 and modified
            ' 10:00:03 gives 10:00:05 > 10:00:04, so no root gets an action.
            If Globals.SourceRootPathForFile IsNot Nothing AndAlso (Globals.ActnRuleItem.Flags And RuleItem.SyncFlagHists.eCreatedAfterLastChecked) Then
                If Globals.SourceRootPathForFile.RootFileHist.CreateDate > Globals.SourceRootPathForFile.RootFileHist.ModificationDate.AddSeconds(1) Then
                    SetFileActionAll(SyncActions.None, 0, True)
                    Exit Sub
                End If
            End If

            ' The rule definition for the current method supplies the direction and the what-to-do
            ' tables (DstExists, BothExist, NoDst, NoSrc, AnyDeleted) used for every root below.
            Dim RD As RuleDefinition = Globals.RuleDefs(CShort(Globals.ActnMethod))
            ' DestRootsForRule can include the source root itself, which is why the source is
            ' excluded by identity in several places below.
            For Each RPI As RootPathItem In Globals.ActnRuleItem.DestRootsForRule
                ' DoTimeStamp and both actions start clean for each root, so a decision made for
                ' one root does not carry over to the next.
                DoTimeStamp = False
                RPI.RootFileHist.FileAction = SyncActions.None
                RPI.RootFileHist.DirAction = SyncActions.None
                ' A root whose folder is not valid has its file history invalidated and takes no
                ' further part.
                If Not RPI.IsFolderValid Then
                    InvalidateFileHistory(RPI)
                    Continue For
                ElseIf RPI.IsArchiveRoot AndAlso Globals.ActnRuleItem.ArchiveRuleId = Guid.Empty AndAlso Globals.ActnMethod <> RuleMethods.DefaultMethod Then
                    ' With archive monitor, only default rule sets get expanded by each version.
                    ' Archive advanced monitor rules will only get the active archive item.
                    RPI.RootFileHist.FileAction = SyncActions.None
                    ' An archive root on a rule with no ArchiveRuleId, under any method except the
                    ' default, is skipped here.
                    Continue For
                ElseIf (RPI.RootFileHist.Flags And (ActionPath.FileHistoryFlags.NoRule Or ActionPath.FileHistoryFlags.Migrated)) Then
                    ' This root does not process files for this operation (destination root that others are syncing to.)
                    RPI.RootFileHist.FileAction = SyncActions.None
                    Continue For
                ElseIf RD.Direction = RuleDefinition.SyncDirections.eDestOnly Then
                    ' Destination-only rules act only when the rule handles existing destinations
                    ' and this root has the entry; they then delete from it (never from an archive
                    ' root) or stamp it.
                    If Not RD.DoIfDstExists OrElse RPI.RootFileHist.ModificationDate = DBDateZero Then
                    ElseIf RD.DstExists.DelFrom = RuleDefinition.DoToTypes.eDest Then
                        If RPI.IsArchiveRoot Then
                            RPI.RootFileHist.FileAction = SyncActions.None
                        Else
                            RPI.RootFileHist.FileAction = SyncActions.DoToDelete
                        End If
                    ElseIf RD.DstExists.StampAttr = RuleDefinition.DoToTypes.eDest Then
                        RPI.RootFileHist.FileAction = SyncActions.DoToStamp
                    End If
                ElseIf (Globals.SourceRootPathForFile IsNot Nothing) AndAlso Not RPI.IsFolderValid Then
                    RPI.RootFileHist.FileAction = SyncActions.InvalidatePath
                    RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.Invalid  'Setting this will query for this root even if am deleted up stream
                ElseIf (Globals.DifferMask And (FileDifferences.eDeleted)) AndAlso Len(NewFileName) = 0 AndAlso ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifAnyDeleted, RD.AnyDeleted, Globals.SourceRootPathForFile, RPI) AndAlso Globals.ActnMethod = RuleMethods.SyncMirrorAll Then
                    ' Return 'No need to process any more'
                Else
                    ' Comparisons below need a source root distinct from this destination.
                    If Not RPI Is Globals.SourceRootPathForFile _
                    AndAlso Globals.SourceRootPathForFile IsNot Nothing Then
                        Dim RenameDone As Boolean = False
                        ' When attributes differ and the rule stamps destinations, a stamp is set
                        ' up first; branches below may replace it with a different action.
                        If (RPI.RootFileHist.Differ And FileDifferences.eAttr) AndAlso RD.DstExists.StampAttr = RuleDefinition.DoToTypes.eDest Then
                            RPI.RootFileHist.FileAction = SyncActions.DoToStamp
                            Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromCopy
                        End If
                        ' Rename path: the new name is pending, this root is not an archive, it
                        ' still has the old name and the source no longer does.
                        If Len(NewFileName) > 0 _
                        AndAlso Not RPI.IsArchiveRoot _
                        AndAlso RPI.RootFileHist.ModificationDate <> DBDateZero _
                        AndAlso Globals.SourceRootPathForFile.RootFileHist.ModificationDate = DBDateZero Then
                            Dim NewFileExists As Boolean
                            ' A folder is checked by its full path under the root; a file is
                            ' checked by the bare new name.
                            If Globals.DirFound Then
                                NewFileExists = RPI.DirExists(RPI.Path & NewFileName)
                            Else
                                NewFileExists = RPI.FileExists(NewFileName)
                            End If
                            ' The destination does not have the new name yet, so it is renamed
                            ' through a stamp with the Renamed flag, and the other comparisons for
                            ' this root are skipped.
                            If Not NewFileExists Then
                                RPI.RootFileHist.FileAction = SyncActions.DoToStamp
                                Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromCopy
                                RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.Renamed
                                'Do not process other if file name differs
                                RenameDone = True
                            Else
                                If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                                    SPICommonSource.cSPI.cSPILog.InsertMsg(
                                        "Rename canceled because the destination already has the new name. ", True, True)
                                End If
                                ' Clearing NewFileName here cancels the rename for every later
                                ' root too, and it allows the NoSrc delete branch below, which
                                ' requires an empty NewFileName.
                                NewFileName = ""
                                If ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifAnyDeleted, RD.AnyDeleted, Globals.SourceRootPathForFile, RPI) AndAlso Globals.ActnMethod = RuleMethods.SyncMirrorAll Then
                                    RenameDone = True
                                End If
                            End If
                        End If


                        ' Both sides exist: the differences for this root choose which BothExist
                        ' entry applies, in the order newer, older, size, then same.
                        If RenameDone Then
                            ' Nothing more to compare for this root
                        ElseIf RPI.RootFileHist.ModificationDate <> DBDateZero _
                        AndAlso Globals.SourceRootPathForFile.RootFileHist.ModificationDate <> DBDateZero _
                        AndAlso RD.DoIfBothExist Then
                            ' eNewer on the destination's differences means the source is older;
                            ' DoTimeStamp is always False when the branch is entered, so the
                            ' OrElse still calls ProcessRuleDoIf.
                            If (RPI.RootFileHist.Differ And FileDifferences.eNewer) Then
                                ' file is newer
                                DoTimeStamp = DoTimeStamp OrElse ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcOlder, RD.BothExist.SrcOlder, Globals.SourceRootPathForFile, RPI)
                            ElseIf (RPI.RootFileHist.Differ And FileDifferences.eOlder) Then
                                ' file must be different
                                DoTimeStamp = DoTimeStamp Or ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcNewer, RD.BothExist.SrcNewer, Globals.SourceRootPathForFile, RPI)
                            ElseIf (RPI.RootFileHist.Differ And FileDifferences.eSize) Then
                                ' When the size-difference handling returns False, Exit For leaves
                                ' the whole root loop: later roots are not evaluated, and the
                                ' filter, archive and validation steps below are not run for this
                                ' root.
                                If Not ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSizeDiff, RD.BothExist.SizeDiff, Globals.SourceRootPathForFile, RPI) Then
                                    'Skip deleteing this archive version since source size is different'
                                    Exit For
                                End If
                                ' Any size difference that passed the handler counts as work,
                                ' whatever the handler returned for the stamp.
                                DoTimeStamp = True
                            Else
                                ' file is same create time
                                DoTimeStamp = DoTimeStamp Or ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcSame, RD.BothExist.SrcSame, Globals.SourceRootPathForFile, RPI)
                            End If


                            ' Attribute, case and date differences are each tried only while
                            ' nothing has been chosen yet, so the first one that yields work wins.
                            If Not DoTimeStamp AndAlso (RPI.RootFileHist.Differ And FileDifferences.eAttr) Then
                                DoTimeStamp = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RD.BothExist.AttrDiff, Globals.SourceRootPathForFile, RPI)
                            End If
                            If Not DoTimeStamp AndAlso (RPI.RootFileHist.Differ And FileDifferences.eCase) Then
                                DoTimeStamp = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RD.BothExist.CaseDiff, Globals.SourceRootPathForFile, RPI)
                            End If
                            If Not DoTimeStamp AndAlso (RPI.RootFileHist.Differ And FileDifferences.eDate) Then
                                DoTimeStamp = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RD.BothExist.DatesDiff, Globals.SourceRootPathForFile, RPI)
                            End If
                            Dim AttributeCompare As Boolean
                            ' Security is compared only when nothing else was found and
                            ' CanCopySecurity allows it for this pair of roots; an archive on
                            ' either side always compares, and otherwise the rule's quick or
                            ' thorough copy-attribute flags for directories or files decide.
                            If Not DoTimeStamp AndAlso CanCopySecurity(Globals.SourceRootPathForFile, RPI, False, False) Then
                                If (Globals.SourceRootPathForFile.IsArchiveRoot OrElse RPI.IsArchiveRoot) Then
                                    AttributeCompare = True
                                ElseIf (RPI.RootFileHist.Attr And FileAttributes.Directory) Then
                                    AttributeCompare = (Globals.ActnRuleItem.Flags And (RuleItem.SyncFlagHists.eQuickCopyDirAttr Or RuleItem.SyncFlagHists.eThoroughCopyDirAttr)) <> 0
                                Else
                                    AttributeCompare = (Globals.ActnRuleItem.Flags And (RuleItem.SyncFlagHists.eQuickCopyFileAttr Or RuleItem.SyncFlagHists.eThoroughCopyFileAttr)) <> 0
                                End If
                                ' A security mismatch is recorded as eSecurity even when the file
                                ' attributes match, and it is then handled like an attribute
                                ' difference.
                                If AttributeCompare AndAlso Not CompareSecurity(RPI, TriggerRequest) Then
                                    'Set diff on attribute even though the file attribute is same in new Repl mechanism
                                    RPI.RootFileHist.Differ = RPI.RootFileHist.Differ Or FileDifferences.eSecurity
                                    DoTimeStamp = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RD.BothExist.AttrDiff, Globals.SourceRootPathForFile, RPI)
                                End If
                            End If
                            ' Under either mirror method, a folder whose share settings differ
                            ' between source and destination (CompareShare returns False) gets
                            ' eShare and is handled like an attribute difference.
                            If Not DoTimeStamp AndAlso Globals.DirFound AndAlso
                               (Globals.ActnRuleItem.Method = RuleMethods.SyncMirrorAll OrElse Globals.ActnRuleItem.Method = RuleMethods.SyncMirrorSrc) AndAlso
                               Not MigratePro.CompareShare(Globals.SourceRootPathForFile.Server, Globals.SourceRootPathForFile.ComService, RPI.Server, RPI.ComService,
                                                Globals.SourceRootPathForFile.PathFromRoot(True, True, False), RPI.PathFromRoot(True, True, False), Globals.ActnRuleItem) Then
                                RPI.RootFileHist.Differ = RPI.RootFileHist.Differ Or FileDifferences.eShare
                                DoTimeStamp = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RD.BothExist.AttrDiff, Globals.SourceRootPathForFile, RPI)
                            End If
                        ElseIf Globals.SourceRootPathForFile.RootFileHist.ModificationDate <> DBDateZero _
                        AndAlso RD.DoIfNoDst Then
                            'src file exists dest does not
                            If RD.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest Then
                                ' Source only, copy to destination: the destination copies in and
                                ' the source is read from.
                                DoTimeStamp = True
                                RPI.RootFileHist.FileAction = SyncActions.DoToCopy
                                Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromCopy
                            ElseIf RD.NoDst.DelFrom = RuleDefinition.DoToTypes.eSrc Then
                                ' Source only, delete from source: skipped for an archive source,
                                ' and for a folder when the rule's eDoSrcDirDelete flag is set.
                                If Not Globals.SourceRootPathForFile.IsArchiveRoot AndAlso (Not Globals.DirFound OrElse (Globals.ActnRuleItem.Flags2 And RuleItem.SyncFlagHists.eDoSrcDirDelete) = 0) Then
                                    Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoToDelete
                                End If
                            ElseIf RD.NoDst.MoveTo = RuleDefinition.DoToTypes.eDest Then
                                ' Source only, move: the destination copies in; the source is then
                                ' deleted unless it is an archive or the entry is a folder with
                                ' eDoSrcDirDelete, in which case it is only read.
                                DoTimeStamp = True
                                RPI.RootFileHist.FileAction = SyncActions.DoToCopy
                                If Globals.SourceRootPathForFile.IsArchiveRoot OrElse (Globals.DirFound AndAlso (Globals.ActnRuleItem.Flags2 And RuleItem.SyncFlagHists.eDoSrcDirDelete)) Then
                                    Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromCopy
                                Else
                                    Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromDelete
                                End If
                            End If
                        ElseIf RPI.RootFileHist.ModificationDate <> DBDateZero _
                        AndAlso RD.DoIfNoSrc Then
                            ' Destination only, on an archive root with a selected version: that
                            ' version is removed instead of applying the NoSrc table.
                            If RPI.IsArchiveRoot AndAlso RPI.ArchiveSelVersionNum <> 0 Then
                                If (RPI.RootFileHist.Attr And FileAttributes.Directory) Then
                                    RPI.RootFileHist.FileAction = SyncActions.RemoveDirVer
                                Else
                                    RPI.RootFileHist.FileAction = SyncActions.DeleteVer
                                End If
                                RPI.RootFileHist.ArchiveSelVer = RPI.ArchiveSelVersionNum
                                DoTimeStamp = False
                            ElseIf RD.NoSrc.CopyTo = RuleDefinition.DoToTypes.eSrc Then
                                ' Copy back and move back reverse the roles: the source root
                                ' receives and the destination supplies; a delete from the
                                ' destination is allowed only when no rename is pending.
                                DoTimeStamp = True
                                Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoToCopy
                                RPI.RootFileHist.FileAction = SyncActions.DoFromCopy
                            ElseIf RD.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest AndAlso Len(NewFileName) = 0 Then
                                RPI.RootFileHist.FileAction = SyncActions.DoToDelete
                            ElseIf RD.NoSrc.MoveTo = RuleDefinition.DoToTypes.eSrc Then
                                DoTimeStamp = True
                                Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoToCopy
                                RPI.RootFileHist.FileAction = SyncActions.DoFromDelete
                            End If
                        End If
                    End If


                End If

                ' Once the source is set to DoFromDelete, HasMove stays True for all remaining
                ' roots, so each of them is size-filtered and the move can be cancelled at the
                ' source.
                If Not Globals.SourceRootPathForFile Is Nothing Then
                    'Update this item in case a quick test showed a differ
                    If Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromDelete Then
                        HasMove = True
                    End If
                End If

                ' The job's size filter applies only to files: a positive limit drops entries
                ' smaller than it, and a negative limit drops entries at or above its absolute
                ' value. Example: a limit of -1000 filters a 1000-sized source, while 1000 filters
                ' a 999-sized one.
                If RPI.RootFileHist.FileAction = SyncActions.DoToCopy OrElse RPI.RootFileHist.FileAction = SyncActions.DoToOverwrite OrElse RPI.RootFileHist.FileAction = SyncActions.DoToDelete OrElse HasMove Then
                    If Globals.JobSet.DefFilterFileSize <> 0 AndAlso Not Globals.DirFound Then
                        If RPI.RootFileHist.FileAction = SyncActions.DoToCopy OrElse RPI.RootFileHist.FileAction = SyncActions.DoToOverwrite OrElse HasMove Then
                            ' Copies and moves test the source's size; the delete branch below
                            ' tests this destination's own size.
                            If Globals.JobSet.DefFilterFileSize > 0 Then
                                If Globals.SourceRootPathForFile.RootFileHist.FileSize < Globals.JobSet.DefFilterFileSize Then
                                    RPI.RootFileHist.FileAction = SyncActions.None
                                    RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.FileSizeFiltered
                                    Globals.ActnFileSizeFiltered = True
                                    If HasMove Then
                                        Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.None
                                    End If
                                End If
                            ElseIf Globals.SourceRootPathForFile.RootFileHist.FileSize >= (Globals.JobSet.DefFilterFileSize * -1) Then
                                ' A filtered move must also stop the source delete, or the source
                                ' would be removed without being copied anywhere.
                                RPI.RootFileHist.FileAction = SyncActions.None
                                RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.FileSizeFiltered
                                Globals.ActnFileSizeFiltered = True
                                If HasMove Then
                                    Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.None
                                End If
                            End If
                        Else
                            ' Delete-only branch: the entry is measured on this root.
                            If Globals.JobSet.DefFilterFileSize > 0 Then
                                If RPI.RootFileHist.FileSize < Globals.JobSet.DefFilterFileSize Then
                                    RPI.RootFileHist.FileAction = SyncActions.None
                                    RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.FileSizeFiltered
                                    Globals.ActnFileSizeFiltered = True
                                End If
                            ElseIf RPI.RootFileHist.FileSize >= (Globals.JobSet.DefFilterFileSize * -1) Then
                                RPI.RootFileHist.FileAction = SyncActions.None
                                RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.FileSizeFiltered
                                Globals.ActnFileSizeFiltered = True
                            End If
                        End If
                    End If
                End If
                ' Archive roots store versions instead of plain files, so generic actions are
                ' turned into version actions here.
                If RPI.IsArchiveRoot Then
                    'Perhaps this should be done in QueryAttributes area but works here
                    If RPI.RootFileHist.Attr And FileAttributes.Directory Then
                        ' Folders: copy, overwrite and stamp create a directory version named
                        ' after the source entry; a delete removes a directory version only when a
                        ' version is selected and the root still has the entry.
                        Select Case RPI.RootFileHist.FileAction
                            Case SyncActions.DoToCopy, SyncActions.DoToOverwrite, SyncActions.DoToStamp
                                RPI.RootFileHist.FileName = Globals.SourceRootPathForFile.RootFileHist.FileName
                                RPI.RootFileHist.FileAction = SyncActions.CreateDirVer
                            Case SyncActions.DoToDelete
                                If RPI.ArchiveSelVersionNum <> 0 Then
                                    If RPI.RootFileHist.ModificationDate = DBDateZero Then
                                        RPI.RootFileHist.FileAction = SyncActions.None
                                    Else
                                        RPI.RootFileHist.FileAction = SyncActions.RemoveDirVer
                                    End If
                                End If
                        End Select
                    Else
                        ' Files: outside the default method an overwrite becomes a new copy, a
                        ' stamp becomes an attribute stamp of the eArchStamp type, and a delete
                        ' becomes a version delete, or nothing when the entry is absent.
                        Select Case RPI.RootFileHist.FileAction
                            Case SyncActions.DoToOverwrite
                                If Globals.ActnMethod <> RuleMethods.DefaultMethod Then
                                    RPI.RootFileHist.FileAction = SyncActions.DoToCopy
                                End If
                            Case SyncActions.DoToStamp
                                RPI.RootFileHist.FileAction = SyncActions.DoToStampAttr
                                RPI.RootFileHist.ArchiveType = ArchInternalTypes.eArchStamp
                            Case SyncActions.DoToDelete
                                If RPI.RootFileHist.ModificationDate = DBDateZero Then
                                    RPI.RootFileHist.FileAction = SyncActions.None
                                Else
                                    RPI.RootFileHist.FileAction = SyncActions.DeleteVer
                                End If
                        End Select
                    End If

                End If

                ' Final check of each root's action: it decides which roots are added to
                ' DestinationRootsForFile and counted in NumValids, and the source's action after
                ' the loop depends on that count.
                Select Case RPI.RootFileHist.FileAction
                    Case SyncActions.None
                    Case SyncActions.Skip
                        ' Skip stays on the source root only; on any other root it becomes None.
                        If RPI Is Globals.SourceRootPathForFile Then
                        Else
                            RPI.RootFileHist.FileAction = SyncActions.None
                        End If
                    Case SyncActions.DoToCopy
                        ' CanCopySecurity is called here only for its effect on the pair of roots;
                        ' its result is not used.
                        CanCopySecurity(Globals.SourceRootPathForFile, RPI, False, False)
                        ' eNoOvrWrite blocks copies to ordinary roots, and the default method
                        ' blocks every copy and logs an analysis error; both record NoOvrWrite.
                        If (Globals.ActnRuleItem.Flags And RuleItem.SyncFlagHists.eNoOvrWrite) AndAlso Not RPI.IsArchiveRoot Then   'Don't copy if file exist flag set
                            RPI.RootFileHist.FileAction = SyncActions.None
                            RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.NoOvrWrite
                        ElseIf Globals.ActnMethod = RuleMethods.DefaultMethod Then
                            RPI.RootFileHist.FileAction = SyncActions.None
                            RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.NoOvrWrite
                            Globals.cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.eAnalyze, SPI_Msg(2342), Nothing, RPI.PathFromRoot(True, True), False, RPI.ComServiceName, False, 0, 0,
                                                 Globals.CurJobItem.RelationId, False, True, Nothing,
                                                 RPI.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId,
                                                 String.Concat("[", RPI.ComServiceName, "]", RPI.PathFromRoot(True, True)))
                        Else
                            ' Only accepted copies count toward NumValids.
                            NumValids += 1
                            Globals.DestinationRootsForFile.Add(RPI)
                            If (Globals.DifferMask And FileDifferences.eMultChanges) Then
                                If Not RPI.IsArchiveRoot Then
                                    RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.OvrMultHist
                                End If
                            End If
                        End If
                    ' Under the default method an overwrite becomes DoToCreate; either way it
                    ' counts as valid work.
                    Case SyncActions.DoToOverwrite
                        'This should only happen to mirror real folders
                        If Globals.ActnMethod = RuleMethods.DefaultMethod Then
                            RPI.RootFileHist.FileAction = SyncActions.DoToCreate
                        Else
                            CanCopySecurity(Globals.SourceRootPathForFile, RPI, False, False)
                        End If
                        NumValids += 1
                        Globals.DestinationRootsForFile.Add(RPI)
                        If (Globals.DifferMask And FileDifferences.eMultChanges) Then
                            RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.OvrMultHist
                        End If
                    ' Under the default method a delete is blocked and logged; an accepted delete
                    ' joins the list but does not raise NumValids, so a file with only deletes
                    ' counts as having no valid destinations below.
                    Case SyncActions.DoToDelete
                        If Globals.ActnMethod = RuleMethods.DefaultMethod Then
                            RPI.RootFileHist.FileAction = SyncActions.None
                            RPI.RootFileHist.Flags = RPI.RootFileHist.Flags Or ActionPath.FileHistoryFlags.NoOvrWrite
                            Globals.cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.eAnalyze, SPI_Msg(2362), Nothing, RPI.PathFromRoot(True, True), False, RPI.ComServiceName, False, 0, 0,
                                                 Globals.CurJobItem.RelationId, False, True, Nothing,
                                                 RPI.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId,
                                                 String.Concat("[", RPI.ComService.DisplayName(False), "]", RPI.PathFromRoot(True, True)))
                        Else
                            Globals.DestinationRootsForFile.Add(RPI)
                        End If
                    ' Stamps and archive version actions become DoToCreate under the default
                    ' method and otherwise count as valid work.
                    Case SyncActions.DoToStamp, SyncActions.DeleteVer, SyncActions.DoToStampAttr, SyncActions.RemoveDirVer, SyncActions.CreateDirVer
                        If Globals.ActnMethod = RuleMethods.DefaultMethod Then
                            RPI.RootFileHist.FileAction = SyncActions.DoToCreate
                        Else
                            CanCopySecurity(Globals.SourceRootPathForFile, RPI, False, False)
                        End If
                        NumValids += 1
                        Globals.DestinationRootsForFile.Add(RPI)

                End Select
            Next
            ' RD is released before the source root's own action is settled.
            RD = Nothing

            If Not Globals.SourceRootPathForFile Is Nothing Then
                ' No destination received counted work: a move from the source becomes a plain
                ' delete only when every job path is valid, the file is not flagged deleted or
                ' missing, and it is not a folder with eDoSrcDirDelete; other pending source
                ' actions become None, except DoToDelete and InvalidatePath.
                If NumValids = 0 Then
                    If Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromDelete AndAlso
                       Globals.CurJobItem.NumValidPaths = Globals.CurJobItem.Roots.RootPathDictionary.Count AndAlso
                       (Globals.DifferMask And (FileDifferences.eDeleted Or FileDifferences.eMissing Or FileDifferences.eMissingArch)) = 0 AndAlso
                       (Not Globals.DirFound OrElse (Globals.ActnRuleItem.Flags2 And RuleItem.SyncFlagHists.eDoSrcDirDelete) = 0) Then
                        Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoToDelete
                    ElseIf Globals.SourceRootPathForFile.RootFileHist.FileAction <> SyncActions.DoToDelete _
                    AndAlso Globals.SourceRootPathForFile.RootFileHist.FileAction <> SyncActions.InvalidatePath Then
                        Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.None
                    End If
                ElseIf Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.Skip _
                OrElse Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.None Then
                    ' At least one destination needs data, so a source left at Skip or None is set
                    ' to be read from.
                    Globals.SourceRootPathForFile.RootFileHist.FileAction = SyncActions.DoFromCopy
                End If


                If Not Globals.SourceRootPathForFile Is Nothing Then
                    If NumValids > 0 Then
                        ' ActnFileName takes the name recorded in the source's history so that
                        ' later steps use the source's form of the name.
                        Globals.ActnFileName = Globals.SourceRootPathForFile.RootFileHist.FileName
                        ' A fallback source root cancels everything: all roots become None when
                        ' the rule's PermissionMask is 0, and InvalidatePath otherwise, both with
                        ' NoSrc.
                        If BreakOut Then
                            If Globals.ActnRuleItem.PermissionMask = 0 Then
                                SetFileActionAll(SyncActions.None, ActionPath.FileHistoryFlags.NoSrc, True)
                            Else
                                SetFileActionAll(SyncActions.InvalidatePath, ActionPath.FileHistoryFlags.NoSrc, True)
                            End If
                        ElseIf DirExists Then
                            ' With the rule's own source root in use, every root whose action is
                            ' not None, DoToOverwrite or DoFromCopy is flagged Mismatch.
                            For Each RPI As RootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                                With RPI.RootFileHist
                                    If .FileAction = SyncActions.None OrElse .FileAction = SyncActions.DoToOverwrite OrElse .FileAction = SyncActions.DoFromCopy Then Continue For
                                    .Flags = .Flags Or ActionPath.FileHistoryFlags.Mismatch
                                End With
                            Next
                        End If
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Errors are annotated and rethrown; the Finally block still runs first.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Runs on every exit, early ones included: for a folder, each root's action is moved
            ' into DirAction and FileAction becomes Skip, so file-level stages pass over it.
            If Globals.DirFound Then
                For Each Rooth As RootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                    ' Actions that sort at or after DoToMoveDirs in the enum, except DoToCreate,
                    ' stay as file actions and clear DirAction; this relies on the enum's numeric
                    ' order.
                    If Rooth.RootFileHist.FileAction >= SyncActions.DoToMoveDirs AndAlso Rooth.RootFileHist.FileAction <> SyncActions.DoToCreate Then
                        Rooth.RootFileHist.DirAction = SyncActions.None
                    Else
                        Rooth.RootFileHist.DirAction = Rooth.RootFileHist.FileAction
                        Rooth.RootFileHist.FileAction = SyncActions.Skip
                    End If
                Next
            End If

        End Try

    End Sub


End Module
End Namespace

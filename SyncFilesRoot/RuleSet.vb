' Loads one job's rules from the database into RuleItem objects, then decides for each scanned
' file or folder whether it is processed and by which rule. Initialize must run first. It reads
' the job's RelationRules rows in RuleNumber order and normalizes each rule's masks, method,
' attributes, permissions and date window. It attaches source and destination roots from
' RelationRulePaths and may append up to two generated ReportOnly rules, driven by job flags.
' While loading it gathers set-wide facts (multi-way, restore, security) that the read-only
' properties return, and ProcessFile walks RulesList per entry with a per-thread cache of the
' current subfolder.
Imports System.Runtime.CompilerServices
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SPIFileIOShared
Imports SyncSQLDBLib

Namespace SyncFilesRoot
''' <summary>
''' Owns the RuleItem objects it creates: Initialize disposes any earlier ones before reloading, and
''' Dispose disposes the current ones.
''' </summary>
Friend Class RuleSet
    Implements IDisposable
    ''' <summary>
    ''' Builds the trace name handed to SPIEnter in Dispose.
    ''' </summary>
    Private Const ModuleName As String = "RuleSet"

    '-----------------------------------------------
    Private m_RelItem As JobItem
    ''' <summary>
    ''' Rules in load order: database rows sorted by RuleNumber, then any generated rules with
    ''' higher numbers. ProcessFile reports the last rule that passes, so this order decides the
    ''' result when several rules match.
    ''' </summary>
    Private _RulesList As New List(Of RuleItem)
    ''' <summary>
    ''' Returns the list itself rather than a copy, so a caller that adds or removes items changes
    ''' what ProcessFile, TestSubFolder and the other members see.
    ''' </summary>
    Public ReadOnly Property RulesList() As List(Of RuleItem)
        Get
            Return _RulesList
        End Get
    End Property
    ''' <summary>
    ''' True when any rule other than a SQLCommand rule reports MultiWayRule; gathered with Or
    ''' during Initialize.
    ''' </summary>
    Private m_HasMultiWayRule As Boolean
    ''' <summary>
    ''' Set when any loaded rule uses one of the three restore methods; Initialize refuses to load
    ''' such rules together with the transfer methods it tracks in HasOtherRule.
    ''' </summary>
    Private m_HasRestoreRule As Boolean
    ''' <summary>
    ''' True once any database rule ends up with a nonzero PermissionMask; the generated rules never
    ''' set it.
    ''' </summary>
    Private m_HasRuleProcessingSecurity As Boolean
    ''' <summary>
    ''' Union of every database rule's PermissionMask. It starts at RuleCopyNoSecurity and
    ''' Initialize resets it there on each load, before merging again.
    ''' </summary>
    Private m_SecurityRequired As RuleItem.PermissionMaskEnum = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity


    '-----------------------------------------------
    Public ReadOnly Property NumValidRules() As Integer
        Get
            ' Counts every entry in RulesList, including the rules Initialize generates from job
            ' flags, so it can exceed the number of rule rows in the database.
            Return RulesList.Count
        End Get
    End Property

    '-----------------------------------------------
    Public Function FindRuleForRuleNumber(ByVal RuleNumber As Integer) As RuleItem
        ' Returns the first rule with that number in list order, or Nothing when no rule carries
        ' it.
        Return (From r In RulesList Where r.RuleNumber = RuleNumber Select r).FirstOrDefault()
    End Function

    '-----------------------------------------------
    Public ReadOnly Property HasSubfolderReferences() As Boolean
        Get
            Static sHasSubFolderReferences As Boolean

            Static sIsCalculated As Boolean

            ' A rule refers to a subfolder when its combined directory masks are anything other
            ' than the root mask "\". Initialize substitutes "\" for an empty SubDir, so a rule
            ' row with no SubDir does not count here.
            If sIsCalculated = False Then
                sHasSubFolderReferences = False
                For Each RuleItem As RuleItem In RulesList
                    If RuleItem.FileMasks.AllDirMasks <> "\" Then
                        sHasSubFolderReferences = True
                        Exit For
                    End If
                Next
            End If

            Return sHasSubFolderReferences
        End Get
    End Property


    '-----------------------------------------------
    Public Sub AddRuleMap(ByVal RuleFrom As SureSyncEnums.RuleMethods, ByVal RuleTo As SureSyncEnums.RuleMethods)
        ' Logs one warning, built from message 614 with the display names of RuleFrom and RuleTo,
        ' when at least one loaded rule uses RuleFrom. The rules themselves are not changed. Exit
        ' For limits it to a single warning however many rules match, and exceptions are reported
        ' through SPI_AssertNotify without being rethrown.
        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter("RuleSet.AddRuleMap", SPIBase.EnterExitTraceLevels.Exec)

            For Each tRuleItem As RuleItem In RulesList
                If tRuleItem.Method = RuleFrom Then
                    Dim Desc As String

                    cSPI.SPI_ErrClear()
                    Desc = SPI_Msg(614)
                    Desc = String.Format(Desc, cSyncCommon.MethodName(RuleFrom, False), cSyncCommon.MethodName(RuleTo, False))
                    ' The event is tagged with m_RelItem.RelationId, so this call depends on
                    ' Initialize having set the job first.
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.Warning,
                                         SPIBase.EventCategory.Logic,
                                         Desc,
                                         Nothing, "", False, "", False, 0, 0,
                                         m_RelItem.RelationId,
                                         False, True, Nothing, Nothing, 0, "",
                                         MFTEnums.AlertFilter_FilterTypes.Rules_Rules_IncompatOptions)
                    Exit For
                End If
            Next
        Catch Ex As Exception
            SPI_AssertNotify(Ex, "", "")
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    '-----------------------------------------------
    Public Function Initialize(ByVal RelationItem As JobItem) As Boolean
        ' Rebuilds RulesList from the database for RelationItem. It returns True on success; any
        ' failure is attached to the SPI error context and rethrown, so callers never receive
        ' False. Besides a job with no rule rows, it throws when a rule that needs a source root
        ' has none, and when restore rules are mixed with other transfer rules.
        Dim EnterId As Integer
        ' Set when any rule uses one of the nine transfer methods listed below; it is checked
        ' against m_HasRestoreRule only after all rows are read.
        Dim HasOtherRule As Boolean
        Try
            EnterId = cSPI.SPIEnter("RuleSet.Initialize", SPIBase.EnterExitTraceLevels.Exec)
            ' Rules from an earlier load are disposed, and the flags gathered from them reset,
            ' before reloading.
            If RulesList.Count > 0 Then
                For Each RuleItem As RuleItem In RulesList
                    RuleItem.Dispose()
                Next
                RulesList.Clear()
            End If
            ' These flags accumulate with Or across rules, so every load has to start them from
            ' their empty values.
            m_HasMultiWayRule = False
            m_HasRestoreRule = False
            m_HasRuleProcessingSecurity = False
            m_SecurityRequired = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity


            m_RelItem = RelationItem

            ' One ReadCommitted context serves the rule query, each rule's path query and the
            ' SQLCommand path update below. With AsNoTracking, the context does not track changes
            ' made here to loaded rows, such as the Flags bit set on path rows.
            Using lDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                Dim xResults = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.RelationRule))(Function() (From r In lDBContext.RelationRules.AsNoTracking()
                                                                         Where r.RelationId = m_RelItem.RelationId
                                                                         Order By r.RuleNumber
                                                                         Select r).ToList(), "RuleList")

                ' A job without any rule rows fails the load: message 5670 is formatted with the
                ' job name and thrown.
                If xResults.Count = 0 Then
                    Throw New Exception(String.Format(SPI_Msg(5670), m_RelItem.Name))
                End If

                Me.RulesList.Clear()
                For Each RuleData In xResults

                    Dim RuleItem As New RuleItem

                    Me.RulesList.Add(RuleItem)
                    With RuleItem
                        .RuleNumber = RuleData.RuleNumber
                        ' Empty masks mean everything: a missing file mask becomes "*" and a
                        ' missing subfolder becomes the root "\". HasSubfolderReferences relies on
                        ' the root form.
                        Dim FileMask As String = RuleData.FileMask
                        If Len(FileMask) = 0 Then FileMask = "*"
                        Dim DirMask As String = RuleData.SubDir
                        If Len(DirMask) = 0 Then DirMask = "\"

                        .Flags = CType(RuleData.Flags, SureSyncEnums.RulesFlags)
                        .Flags2 = CType(RuleData.Flags2, SureSyncEnums.RulesFlags2)
                        .Method = CType(RuleData.Method, SureSyncEnums.RuleMethods)
                        .DoSubs = RuleData.DoSubs
                        .IncludeAttr = CType(RuleData.IncludeAttr, WinAPIs.FileAttributes)
                        .ExcludeAttr = CType(RuleData.ExcludeAttr, WinAPIs.FileAttributes)
                        .ForceAttrOn = CType(RuleData.ForceAttrOn, WinAPIs.FileAttributes)
                        .ForceAttrOff = CType(RuleData.ForceAttrOff, WinAPIs.FileAttributes)
                        .FolderIncludeAttr = CType(RuleData.FolderIncludeAttr, WinAPIs.FileAttributes)
                        .FolderExcludeAttr = CType(RuleData.FolderExcludeAttr, WinAPIs.FileAttributes)
                        .FolderForceAttrOn = CType(RuleData.FolderForceAttrOn, WinAPIs.FileAttributes)
                        .FolderForceAttrOff = CType(RuleData.FolderForceAttrOff, WinAPIs.FileAttributes)
                        Dim ExcludeOnlyFolders As Boolean = False
                        ' ExcludeOnlyFolders, passed to RuleMasks.Initialize, is set in two cases.
                        ' One is a destination-filter rule that is not ReportOnly. The other is a
                        ' folder include set with the directory bit, where the file mask is "*",
                        ' "*.*" or "*." or the method is neither FileSize nor ReportOnly. Example:
                        ' a FileSize rule with the directory bit and mask "*.doc" leaves it False,
                        ' while the same rule with mask "*" sets it.
                        If (.Flags And SureSyncEnums.RulesFlags.RulesFlagDestinationFilter) <> 0 AndAlso .Method <> SureSyncEnums.RuleMethods.ReportOnly Then
                            ExcludeOnlyFolders = True
                        Else
                            If (.FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                                If FileMask = "*" OrElse FileMask = "*.*" OrElse FileMask = "*." OrElse
                                    .Method <> SureSyncEnums.RuleMethods.FileSize AndAlso .Method <> SureSyncEnums.RuleMethods.ReportOnly Then
                                    ExcludeOnlyFolders = True
                                End If
                            End If
                        End If
                        .FileMasks = New RuleMasks
                        .FileMasks.Initialize(DirMask, FileMask, RuleData.DoSubs, True, ExcludeOnlyFolders)

                        ' On FTP jobs a DirDelSrcFiles rule is downgraded to DirCopy and a warning
                        ' with message 616 is logged under the incompatible-options filter.
                        If .Method = SureSyncEnums.RuleMethods.DirDelSrcFiles AndAlso Globals.SyncObjType = SPIEnums.SyncObjectTypes.FTPObjectName Then
                            .Method = SureSyncEnums.RuleMethods.DirCopy
                            cSPI.SPI_ErrClear()
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Warning,
                                                 SPIBase.EventCategory.Logic,
                                                 SPI_Msg(616),
                                                 Nothing, "", False, "", False, 0, 0,
                                                 m_RelItem.RelationId,
                                                 False, True, Nothing, Nothing, 0, "",
                                                 MFTEnums.AlertFilter_FilterTypes.Rules_Rules_IncompatOptions)
                        End If

                        ' When the job has the scan-most-recent flag, a DirArchive rule is turned
                        ' into DirMirror before the classifications below see it.
                        If .Method = SureSyncEnums.RuleMethods.DirArchive AndAlso (m_RelItem.Flags And JobItem.RelationItemFlags.RelationItemFlagScanMostRecent) <> 0 Then
                            .Method = SureSyncEnums.RuleMethods.DirMirror
                            cSPI.SPI_ErrClear()
                            cSPI.cSPILog.InsertMsg("RecentMaster changed to Mirror for SQL Rule", True, True)
                        End If

                        ' SQLCommand rules are left out of the multi-way test.
                        If .Method <> SureSyncEnums.RuleMethods.SQLCommand Then
                            m_HasMultiWayRule = m_HasMultiWayRule Or .MultiWayRule
                        End If
                        ' Restore methods set the set-wide flag, while the listed transfer methods
                        ' only set the local HasOtherRule. Having both fails the load after the
                        ' loop.
                        If .Method = SureSyncEnums.RuleMethods.DirRestoreDeletedFiles OrElse .Method = SureSyncEnums.RuleMethods.DirRestoreModFiles OrElse .Method = SureSyncEnums.RuleMethods.DirRestoreMovedFiles Then
                            m_HasRestoreRule = True
                        ElseIf .Method = SureSyncEnums.RuleMethods.DirCopy OrElse
                                .Method = SureSyncEnums.RuleMethods.Sync OrElse
                                .Method = SureSyncEnums.RuleMethods.DirDelSrcFiles OrElse
                                .Method = SureSyncEnums.RuleMethods.DirDeleteFiles OrElse .Method = SureSyncEnums.RuleMethods.DirMigrateToNTFS OrElse
                                .Method = SureSyncEnums.RuleMethods.DirMirror OrElse
                                .Method = SureSyncEnums.RuleMethods.CompareSize OrElse .Method = SureSyncEnums.RuleMethods.Update OrElse
                                .Method = SureSyncEnums.RuleMethods.DirArchive Then
                            HasOtherRule = True
                        End If
                        .RetryBusyCount = RuleData.RetryBusyCount
                        .RetryBusyWait = RuleData.RetryBusyWait
                        .DeleteFileSize = RuleData.DeleteFileSize
                        .RestoreDate = RuleData.RestoreDate
                        .MigratedSharePrefix = ""
                        .MigratedShareSuffix = ""
                        ' A name is migrated with either a prefix or a suffix, never both. The
                        ' prefix flag is tested first, so when both flags are set the row's value
                        ' becomes the prefix and the suffix stays empty. The same order applies to
                        ' the user and group names below.
                        If (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigratePrefixShare) <> 0 Then
                            .MigratedSharePrefix = RuleData.NewShareName
                        ElseIf (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigrateSuffixShare) <> 0 Then
                            .MigratedShareSuffix = RuleData.NewShareName
                        End If
                        .MigratedUserPassword = RuleData.MigratedUserPassword
                        .MigratedUserPrefix = ""
                        .MigratedUserSuffix = ""
                        If (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigratePrefixUser) <> 0 Then
                            .MigratedUserPrefix = RuleData.NewUserName
                        ElseIf (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigrateSuffixUser) <> 0 Then
                            .MigratedUserSuffix = RuleData.NewUserName
                        End If
                        .MigratedGroupSuffix = ""
                        .MigratedGroupPrefix = ""
                        If (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigratePrefixGroup) <> 0 Then
                            .MigratedGroupPrefix = RuleData.NewGroupName
                        ElseIf (.Flags2 And SureSyncEnums.RulesFlags2.RulesFlagMigrateSuffixGroup) <> 0 Then
                            .MigratedGroupSuffix = RuleData.NewGroupName
                        End If

                        ' ArchiveRuleId is kept only when the job has archive roots; otherwise it
                        ' is forced to Guid.Empty whatever the row holds.
                        If m_RelItem.HasArchiveRoots = True Then
                            .ArchiveRuleId = RuleData.ArchiveRuleId
                        Else
                            .ArchiveRuleId = Guid.Empty
                        End If

                        ' A linked archive rule makes sure the shared cArchiveRuleSet exists,
                        ' creating it on first need. An unlinked rule has the bits of the mask
                        ' &H3C00000 cleared from Flags, so those flags survive only on rules with
                        ' an archive link.
                        If .ArchiveRuleId <> Guid.Empty Then
                            If cArchiveRuleSet Is Nothing Then
                                cArchiveRuleSet = New ArchiveRuleSet
                            End If
                        Else
                            .Flags = .Flags And Not CType(&H3C00000, SureSyncEnums.RulesFlags)
                        End If

                        ' PermissionMask is rebuilt from the three copy flags, one bit each for
                        ' permissions, auditing and owner. Example: a rule with the permissions
                        ' and owner flags gets RuleCopyPermissions Or RuleCopyOwner. That value is
                        ' nonzero, so it marks the set as needing security processing and is
                        ' merged into m_SecurityRequired.
                        .PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity
                        If (.Flags And SureSyncEnums.RulesFlags.RulesFlagCopyPermissions) <> 0 Then
                            .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyPermissions
                        End If
                        If (.Flags And SureSyncEnums.RulesFlags.RulesFlagCopyAuditing) <> 0 Then
                            .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyAuditing
                        End If
                        If (.Flags And SureSyncEnums.RulesFlags.RulesFlagCopyOwner) <> 0 Then
                            .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyOwner
                        End If
                        If .PermissionMask <> 0 Then
                            m_HasRuleProcessingSecurity = True
                            m_SecurityRequired = m_SecurityRequired Or .PermissionMask
                        End If
                        Const cAttributesToInclude As WinAPIs.FileAttributes =
                                CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                WinAPIs.FileAttributes)

                        ' HasQualifiers is True when the rule narrows selection beyond its masks.
                        ' That means a delete size, no subfolder recursion, an exclude attribute
                        ' other than temporary, or a file include set missing any of hidden,
                        ' system or normal. Folder filtering that excludes something or leaves out
                        ' one of those three, and a filter file size, count too. Example:
                        ' IncludeAttr of hidden plus normal lacks system and so sets it; the date
                        ' handling below can also set it.
                        .HasQualifiers = (.DeleteFileSize <> 0) OrElse
                                                 Not .DoSubs OrElse
                                                 (.ExcludeAttr And Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_TEMPORARY) <> 0 OrElse
                                                 (.IncludeAttr And cAttributesToInclude) <> cAttributesToInclude OrElse
                                                 ((.FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 AndAlso
                                                 ((.FolderIncludeAttr And cAttributesToInclude) <> cAttributesToInclude OrElse
                                                 (.FolderExcludeAttr) <> 0)) OrElse
                                                 (.FilterFileSize <> 0)

                        'always determine RelDateLow/RelDateHigh/DateLow/DateHigh whether Relative or Absolute dates
                        Dim LowDate As Date = RuleData.DateLow
                        Dim HighDate As Date = RuleData.DateHigh
                        ' A window shorter than about one minute, in either direction, counts as
                        ' unset. Both ends go back to DBDateZero and DateRelative is cleared on
                        ' the loaded row, so the rule has no date limits.
                        Dim DateDiff As TimeSpan = HighDate - LowDate
                        If Math.Abs(DateDiff.TotalMinutes) <= 1 Then
                            'bad dates. reset back to zero
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg($"Ignoring bad rule dates. LowDate={LowDate:yyyy-MM-dd HH:mm:ss}, HighDate={HighDate:yyyy-MM-dd HH:mm:ss}",
                                                       True, True)
                            End If
                            LowDate = SPIBase.DBDateZero
                            HighDate = SPIBase.DBDateZero
                            RuleData.DateRelative = False
                        End If

                        ' In relative mode the stored dates are offsets from DBDateZero, kept in
                        ' seconds as RelDateLow and RelDateHigh. Example: LowDate one day and
                        ' HighDate seven days after DBDateZero give RelDateLow 86400 and
                        ' RelDateHigh 604800. LowDate then becomes now minus one day and HighDate
                        ' now minus seven days, and the swap below puts them in order.
                        If RuleData.DateRelative Then
                            .HasQualifiers = True
                            .IsDateQualified = True
                            .DateRelative = True
                            .RelDateHigh = (HighDate - SPIBase.DBDateZero).TotalSeconds
                            .RelDateLow = (LowDate - SPIBase.DBDateZero).TotalSeconds
                            'determine absolute HighDate/LowDate
                            LowDate = Now().AddSeconds(-.RelDateLow)
                            HighDate = Now().AddSeconds(-.RelDateHigh)
                        Else
                            ' An absolute rule with no high date is open-ended up to
                            ' DBDateSafeMax; setting either end makes the rule date-qualified.
                            If HighDate = SPIBase.DBDateZero Then
                                HighDate = SPIBase.DBDateSafeMax
                            Else
                                .HasQualifiers = True
                                .IsDateQualified = True
                            End If
                            If LowDate <> SPIBase.DBDateZero Then
                                .HasQualifiers = True
                                .IsDateQualified = True
                            End If
                        End If

                        ' The ends may be entered in either order; after this swap LowDate is
                        ' never later than HighDate.
                        If LowDate > HighDate Then
                            Dim tmp As Date = LowDate
                            LowDate = HighDate
                            HighDate = tmp
                        End If
                        If HighDate = HighDate.Date Then
                            'round up the switch date to tomorrow b/c if user selects to backup
                            'after '1/3/2007 @ 6:45p', it doesn't make sense to exclude all xx/xx/2007
                            'files
                            HighDate = HighDate.AddDays(1)
                        End If
                        If LowDate > HighDate Then
                            Dim tmp As Date = LowDate
                            LowDate = HighDate
                            HighDate = tmp
                        End If
                        ' Both ends are treated as local time and stored as UTC file times;
                        ' ProcessFile compares these numbers directly with
                        ' FileData.ftLastWriteTime.
                        LowDate = Date.SpecifyKind(LowDate, DateTimeKind.Local)
                        HighDate = Date.SpecifyKind(HighDate, DateTimeKind.Local)
                        .DateLow = LowDate.ToFileTimeUtc()
                        .DateHigh = HighDate.ToFileTimeUtc()
                    End With

                    ' Each rule's path rows come from a separate query on the same context,
                    ' filtered by job and rule number, with no ordering applied.
                    Dim PathList = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From rp In lDBContext.RelationRulePaths.AsNoTracking()
                                                                                      Where rp.RelationId = m_RelItem.RelationId AndAlso rp.RuleNumber = RuleData.RuleNumber Select rp).ToList(), "RulePathRows")

                    ' Source and destinations are rebuilt from scratch. A later row that qualifies
                    ' as a source replaces an earlier one, so with several such rows the last one
                    ' returned wins.
                    RuleItem.DestRootsForRule.Clear()
                    RuleItem.RuleSourceRoot = Nothing
                    For Each RuleMapRow In PathList

                        ' For Update and Sync rules, an Action 4 row gains Flags bit 1 in memory.
                        ' That sends it down the destination branch below, and the second test
                        ' there also makes it the rule's source.
                        If RuleItem.Method = SureSyncEnums.RuleMethods.Update OrElse
                            RuleItem.Method = SureSyncEnums.RuleMethods.Sync Then
                            If RuleMapRow.Action = 4 AndAlso (RuleMapRow.Flags And 1) = 0 Then
                                RuleMapRow.Flags = RuleMapRow.Flags Or 1
                            End If
                        End If
                        ' For a SQLCommand rule, each Action 4 or 17 row runs a database update
                        ' that sets this rule's Action 4 rows to Action 5, writing this row's
                        ' Flags Or 1. The root is added as a destination and the row goes no
                        ' further, so SQLCommand rules never get a source root from it.
                        If RuleMapRow.Action = 4 OrElse RuleMapRow.Action = 17 Then
                            If RuleItem.Method = SureSyncEnums.RuleMethods.SQLCommand Then
                                cSyncDBAccess.ExecuteSqlCommand(lDBContext, "Update RelationRulePaths Set [Action]=@P0, Flags=@P1 Where RelationId=@P2 And RuleNumber=@P3 And [Action]=@P4 ",
                                                    5, RuleMapRow.Flags Or 1, m_RelItem.RelationId, RuleMapRow.RuleNumber, 4)
                                RuleItem.DestRootsForRule.Add(m_RelItem.Roots.RootPathDictionary(RuleMapRow.RootPathId))
                                Continue For
                            End If
                        End If
                        ' Rows with bit 1 are destinations. Rows without it but with Action 4 or
                        ' 17 become the source, and any other row is ignored.
                        If (RuleMapRow.Flags And 1) <> 0 Then
                            RuleItem.DestRootsForRule.Add(m_RelItem.Roots.RootPathDictionary(RuleMapRow.RootPathId))
                            If (RuleItem.Method = SureSyncEnums.RuleMethods.Update OrElse
                                RuleItem.Method = SureSyncEnums.RuleMethods.Sync) AndAlso
                                RuleMapRow.Action = 4 Then
                                RuleItem.RuleSourceRoot = m_RelItem.Roots.RootPathDictionary(RuleMapRow.RootPathId)
                            End If
                        ElseIf RuleMapRow.Action = 4 OrElse RuleMapRow.Action = 17 Then
                            RuleItem.RuleSourceRoot = m_RelItem.Roots.RootPathDictionary(RuleMapRow.RootPathId)
                        End If

                    Next

                    If cSPI.cSPILog.LogIsActive Then
                        'log only accepted stuff
                        cSPI.cSPILog.InsertMsg(RuleItem.DisplayRule, True, True)
                    End If
                    ' These eight methods need a source root. A rule without one fails the whole
                    ' load with a fatal SPIException naming the method.
                    If RuleItem.Method = SureSyncEnums.RuleMethods.DirCopy OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirDelSrcFiles OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirMirror OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.CompareSize OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirArchive OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreDeletedFiles OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreModFiles OrElse
                        RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreMovedFiles Then
                        If RuleItem.RuleSourceRoot Is Nothing Then
                            Throw New SPIException(cSPI, Nothing, 0,
                                                   String.Format("No source path was specified for the {0} rule. ", RuleItem.Method),
                                                   SPIBase.EventSeverity.Fatal_Error, , "")
                        End If
                    End If
                Next

                ' The check runs only after every row is read, so a restore rule mixed with a
                ' transfer rule fails the load in either order.
                If m_HasRestoreRule Then
                    If HasOtherRule Then
                        Throw New ApplicationException(SPI_Msg(4791))
                    End If
                End If

                ' The copy-to-subfolder flag adds a ReportOnly rule numbered one above the highest
                ' existing number. Example: with rules 1, 2 and 5 loaded it becomes rule 6. It
                ' masks the temporary-file patterns in every folder, includes read-only, hidden,
                ' system and normal files, has no source and uses every job root as a destination.
                If (m_RelItem.Flags And JobItem.RelationItemFlags.RelationItemFlagCopyToSubfolder) <> 0 Then
                    Dim ruleNumber As Integer = (From r In RulesList Order By r.RuleNumber Descending Select rn = r.RuleNumber).FirstOrDefault
                    ruleNumber += 1
                    Dim RuleItem As New RuleItem
                    Me.RulesList.Add(RuleItem)

                    RuleItem.RuleNumber = ruleNumber
                    RuleItem.Flags = SureSyncEnums.RulesFlags.RulesFlagCopyToSubfolder
                    RuleItem.Flags2 = 0
                    RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly
                    RuleItem.FileMasks = New RuleMasks()
                    With RuleItem
                        ' The temporary-file patterns are joined with "|" into one mask, applied
                        ' from the root with subfolders.
                        .FileMasks.Initialize("\", String.Join("|", SPIEnums.TemporaryFileMasks), True, True, False)
                        .DoSubs = True
                        .IncludeAttr = CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY Or
                                             WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                             WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                             WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                             WinAPIs.FileAttributes)
                        .ExcludeAttr = CType(0, WinAPIs.FileAttributes)
                        .ForceAttrOn = CType(0, WinAPIs.FileAttributes)
                        .ForceAttrOff = CType(0, WinAPIs.FileAttributes)
                        .FolderIncludeAttr = CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                         WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                         WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                         WinAPIs.FileAttributes)
                        .FolderExcludeAttr = CType(0, WinAPIs.FileAttributes)
                        .FolderForceAttrOn = CType(0, WinAPIs.FileAttributes)
                        .FolderForceAttrOff = CType(0, WinAPIs.FileAttributes)

                        .RetryBusyCount = 0
                        .RetryBusyWait = 0
                        .DeleteFileSize = 0
                        .RestoreDate = SPIBase.DBDateZero
                        .MigratedSharePrefix = ""
                        .MigratedShareSuffix = ""
                        .MigratedUserPassword = ""
                        .MigratedUserPrefix = ""
                        .MigratedUserSuffix = ""
                        .MigratedGroupSuffix = ""
                        .MigratedGroupPrefix = ""
                        .ArchiveRuleId = Guid.Empty
                        .PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity
                        .HasQualifiers = False

                        'always determine RelDateLow/RelDateHigh/DateLow/DateHigh whether Relative or Absolute dates
                        Dim LowDate As Date = SPIBase.DBDateZero
                        ' The window runs from DBDateZero to one day past DBDateSafeMax, so a file
                        ' is not rejected on date.
                        Dim HighDate As Date = SPIBase.DBDateSafeMax.AddDays(1)
                        LowDate = Date.SpecifyKind(LowDate, DateTimeKind.Local)
                        HighDate = Date.SpecifyKind(HighDate, DateTimeKind.Local)
                        .DateLow = LowDate.ToFileTimeUtc()
                        .DateHigh = HighDate.ToFileTimeUtc()
                    End With

                    RuleItem.DestRootsForRule.Clear()
                    RuleItem.RuleSourceRoot = Nothing
                    ' Every root of the job becomes a destination for this generated rule.
                    For Each destRoot In m_RelItem.Roots.RootPathDictionary.Values
                        RuleItem.DestRootsForRule.Add(destRoot)
                    Next

                    If cSPI.cSPILog.LogIsActive Then
                        'log only accepted stuff
                        cSPI.cSPILog.InsertMsg(RuleItem.DisplayRule, True, True)
                    End If
                End If

                ' The create-directories flag adds another generated ReportOnly rule, numbered
                ' after the highest so far. With rules up to 5 and both flags set, the rules are 6
                ' and 7. ProcessFile adds the normal bit to a plain file, which this exclude set
                ' then rejects. Folders never pass, because FolderIncludeAttr lacks the directory
                ' bit, which makes a ReportOnly rule skip folders.
                If (m_RelItem.Flags And JobItem.RelationItemFlags.RelationItemFlagCreateDirOnDest) <> 0 Then
                    Dim ruleNumber As Integer = (From r In RulesList Order By r.RuleNumber Descending Select rn = r.RuleNumber).FirstOrDefault
                    ruleNumber += 1
                    Dim RuleItem As New RuleItem
                    Me.RulesList.Add(RuleItem)

                    RuleItem.RuleNumber = ruleNumber
                    RuleItem.Flags = SureSyncEnums.RulesFlags.RulesFlagCopyToSubfolder
                    RuleItem.Flags2 = 0
                    RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly
                    RuleItem.FileMasks = New RuleMasks
                    With RuleItem
                        .FileMasks.Initialize("\", "*", True, True, False)
                        .DoSubs = True
                        .IncludeAttr = CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                             WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM,
                                             WinAPIs.FileAttributes)
                        .ExcludeAttr = CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                             WinAPIs.FileAttributes)
                        .ForceAttrOn = CType(0, WinAPIs.FileAttributes)
                        .ForceAttrOff = CType(0, WinAPIs.FileAttributes)
                        .FolderIncludeAttr = CType(WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                         WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                         WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                         WinAPIs.FileAttributes)
                        .FolderExcludeAttr = CType(0, WinAPIs.FileAttributes)
                        .FolderForceAttrOn = CType(0, WinAPIs.FileAttributes)
                        .FolderForceAttrOff = CType(0, WinAPIs.FileAttributes)

                        .RetryBusyCount = 0
                        .RetryBusyWait = 0
                        .DeleteFileSize = 0
                        .RestoreDate = SPIBase.DBDateZero
                        .MigratedSharePrefix = ""
                        .MigratedShareSuffix = ""
                        .MigratedUserPassword = ""
                        .MigratedUserPrefix = ""
                        .MigratedUserSuffix = ""
                        .MigratedGroupSuffix = ""
                        .MigratedGroupPrefix = ""
                        .ArchiveRuleId = Guid.Empty
                        .PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity
                        .HasQualifiers = False

                        'always determine RelDateLow/RelDateHigh/DateLow/DateHigh whether Relative or Absolute dates
                        Dim LowDate As Date = SPIBase.DBDateZero
                        Dim HighDate As Date = SPIBase.DBDateSafeMax.AddDays(1)
                        LowDate = Date.SpecifyKind(LowDate, DateTimeKind.Local)
                        HighDate = Date.SpecifyKind(HighDate, DateTimeKind.Local)
                        .DateLow = LowDate.ToFileTimeUtc()
                        .DateHigh = HighDate.ToFileTimeUtc()
                    End With

                    RuleItem.DestRootsForRule.Clear()
                    RuleItem.RuleSourceRoot = Nothing
                    For Each destRoot In m_RelItem.Roots.RootPathDictionary.Values
                        RuleItem.DestRootsForRule.Add(destRoot)
                    Next

                    If cSPI.cSPILog.LogIsActive Then
                        'log only accepted stuff
                        cSPI.cSPILog.InsertMsg(RuleItem.DisplayRule, True, True)
                    End If
                End If

            End Using
            Return True

        Catch Ex As Exception
            ' The error is attached to the SPI context and rethrown, so a failed load never
            ' returns False; RulesList keeps whatever rules were added before the failure.
            SPI_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Function

    '-----------------------------------------------
    Public ReadOnly Property HasMultiWayRule() As Boolean
        Get
            ' False until Initialize has loaded at least one qualifying rule.
            Return m_HasMultiWayRule
        End Get
    End Property

    '-----------------------------------------------
    Public ReadOnly Property HasRestoreRule() As Boolean
        Get
            ' When True, Initialize has already made sure no transfer rule was loaded alongside.
            Return m_HasRestoreRule
        End Get
    End Property

    '-----------------------------------------------
    Public ReadOnly Property HasRuleProcessingSecurity() As Boolean
        Get
            Return m_HasRuleProcessingSecurity
        End Get
    End Property

    '-----------------------------------------------
    Public ReadOnly Property SecurityRequired() As RuleItem.PermissionMaskEnum
        Get
            ' Generated rules do not add to this value, since their PermissionMask is set directly
            ' to RuleCopyNoSecurity.
            Return m_SecurityRequired
        End Get
    End Property

    '-----------------------------------------------
    Private Class ThreadVariables

        ''' <summary>
        ''' Result of DetermineProcessDir for LastSubfolder, reused while the thread stays in that
        ''' subfolder.
        ''' </summary>
        Public LastProcessDir As Boolean

        ''' <summary>
        ''' Uppercased with the invariant culture, so paths that differ only in letter case count as
        ''' the same subfolder. It starts as an empty string, so the first call on a thread always
        ''' computes LastProcessDir.
        ''' </summary>
        Public LastSubfolder As String
    End Class

    ''' <summary>
    ''' Keyed by ManagedThreadId; a thread's entry is created on its first ProcessFile call.
    ''' </summary>
    Private m_ThreadData As Dictionary(Of Integer, ThreadVariables) = New Dictionary(Of Integer, ThreadVariables)
    ''' <summary>
    ''' Guards m_ThreadData and the cached values while a thread reads or refreshes its entry.
    ''' </summary>
    Private m_ThreadDataLock As Object = New Object

    '-----------------------------------------------
    Private Function DetermineProcessDir(ByRef NewDirectory As String) As Boolean

        ' True as soon as one rule's masks include the subfolder. With no rules it is False, which
        ' makes ProcessFile skip every file.
        For Each RuleItem As RuleItem In RulesList
            If RuleItem.FileMasks.MaskIncludesSubfolder(NewDirectory) Then
                Return True
            End If
        Next

        Return False

    End Function

    '-----------------------------------------------
    Public Function TestSubFolder(ByRef NewDirectory As String) As Boolean

        ' Rules are applied in list order. A mirror, copy or delete-source rule that accepts the
        ' folder turns the result on, and a ReportOnly rule that accepts it turns it off until a
        ' later copy-style rule turns it back on. Example: DirCopy then ReportOnly, both
        ' accepting, give False; ReportOnly then DirCopy give True. Or and And evaluate both
        ' sides, so every such rule's TestSubFolder runs.
        TestSubFolder = False
        For Each RuleItem As RuleItem In RulesList
            If RuleItem.Method = SureSyncEnums.RuleMethods.DirMirror Or
                RuleItem.Method = SureSyncEnums.RuleMethods.DirCopy Or
                RuleItem.Method = SureSyncEnums.RuleMethods.DirDelSrcFiles Then
                TestSubFolder = TestSubFolder Or RuleItem.FileMasks.TestSubFolder(NewDirectory)
            ElseIf RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly Then
                TestSubFolder = TestSubFolder And (RuleItem.FileMasks.TestSubFolder(NewDirectory) = False)
            End If
        Next

    End Function

    '-----------------------------------------------
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function ProcessFile(ByVal FileData As SPIFindDataMember,
                                ByVal FileName As String,
                                ByRef IsParentDir As Boolean,
                                ByRef UnNestDir As Boolean,
                                ByRef RuleNumber As Integer,
                                ByRef SelectedRule As RuleItem,
                                ByVal ArchiveType As SPIEnums.ArchInternalTypes,
                                ByVal Subfolder As String,
                                ByRef NextRelDate As Date,
                                Optional ByVal ForLocking As Boolean = False) As Boolean
        'ForLocking is true when processing UNdeleted files.  They are ALSO locked.

        Dim RuleItem As RuleItem
        ' Decides whether the scanned entry is processed and reports the last rule in list order
        ' that it fully passes; RuleNumber is 0 and SelectedRule Nothing when none passes. For
        ' folders it also reports parent status and whether to descend, and for relative-date
        ' rules when a too-new file will qualify. Synchronized locks the instance, so only one
        ' ProcessFile call runs at a time on each RuleSet.
        Dim AttributesToIgnore As WinAPIs.FileAttributes
        Dim Attribs As WinAPIs.FileAttributes
        Dim IsDirectory As Boolean
        Dim dStart As Date
        Dim dEnd As Date

        Dim threadData As ThreadVariables = Nothing

        ProcessFile = False
        ' NextRelDate stays DBDateZero unless a relative rule rejects the file as too new.
        NextRelDate = SPIBase.DBDateZero

        ' This lock covers the shared per-thread dictionary; it is taken while the instance lock
        ' from Synchronized is already held.
        SyncLock m_ThreadDataLock
            If Not m_ThreadData.TryGetValue(System.Threading.Thread.CurrentThread.ManagedThreadId, threadData) Then
                threadData = New ThreadVariables With {.LastSubfolder = ""}
                m_ThreadData.Add(System.Threading.Thread.CurrentThread.ManagedThreadId, threadData)
            End If



            ' DetermineProcessDir runs only when this thread's subfolder changes, so consecutive
            ' entries from one folder reuse LastProcessDir.
            If Subfolder.ToUpperInvariant() <> threadData.LastSubfolder Then
                threadData.LastSubfolder = Subfolder.ToUpperInvariant()
                threadData.LastProcessDir = DetermineProcessDir(threadData.LastSubfolder)
            End If
        End SyncLock
        ' Outputs are reset on each call, so a rejected entry leaves RuleNumber 0 and SelectedRule
        ' Nothing.
        RuleNumber = 0
        SelectedRule = Nothing

        'set FILE_ATTRIBUTE_DIRECTORY=16

        IsParentDir = False
        UnNestDir = False
        ' Entries from or to a zip archive get the directory bit set on FileData, so they take the
        ' folder path below.
        Select Case ArchiveType
            Case SPIEnums.ArchInternalTypes.eArchiveFromTypeZip, SPIEnums.ArchInternalTypes.eArchiveToTypeZip
                FileData.dwFileAttributes = CType(FileData.dwFileAttributes Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY, WinAPIs.FileAttributes)
        End Select

        'use this test because we don't perform all the same rule functions for dirs/files;
        'always process dirs, EXCEPT when implementing Include/Exclude folders
        Attribs = FileData.dwFileAttributes
        IsDirectory = (Attribs And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0

        ' A file in a subfolder that no rule's masks include is skipped without testing any rule,
        ' leaving ProcessFile False; folders are always tested.
        If threadData.LastProcessDir OrElse IsDirectory Then
            For Each RuleItem In RulesList
                If IsDirectory = True Then
                    ' Folders are matched with TestDirMasks, which receives IsParentDir and the
                    ' current subfolder and is told whether the rule is ReportOnly.
                    If RuleItem.FileMasks.TestDirMasks(FileName, IsParentDir, (RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly), threadData.LastSubfolder) Then
                        GoTo FilePassesRuleMask
                    End If
                    Continue For
                Else
                    IsParentDir = False
                    If RuleItem.FileMasks.MaskIncludesSubfolder(threadData.LastSubfolder) Then
                        ' A file passes when its subfolder lies within the rule's masks and its
                        ' name matches the file masks. When ForLocking is set, names starting with
                        ' "~$" also pass any rule other than ReportOnly.
                        If RuleItem.FileMasks.TestFileMasks(FileName) OrElse
                                    (ForLocking AndAlso
                                    FileName.StartsWith("~$") AndAlso
                                    RuleItem.Method <> SureSyncEnums.RuleMethods.ReportOnly) Then
                            GoTo FilePassesRuleMask
                        End If
                    End If
                End If

                Continue For

FilePassesRuleMask:
                ' ProcessFile becomes True on any mask match, even if the attribute or date checks
                ' below reject this rule; only RuleNumber and SelectedRule depend on passing them.
                ProcessFile = True
                ' Xor inverts the not-content-indexed bit, so an include or exclude mask holding
                ' that bit matches entries where the bit is clear.
                Attribs = FileData.dwFileAttributes Xor WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
                'When dir is a Parent of a match, DoSubs should apply to subdirs
                If IsDirectory Then
                    ' A ReportOnly rule that processes subdirectories cancels parent-folder status
                    ' for this folder.
                    If RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly AndAlso RuleItem.FileMasks.ProcessSubDirs Then
                        IsParentDir = False
                    End If
                    ' FileSize and CompareSize rules that filter by size or date never select
                    ' folders.
                    If (RuleItem.Method = SureSyncEnums.RuleMethods.FileSize OrElse
                       RuleItem.Method = SureSyncEnums.RuleMethods.CompareSize) AndAlso
                       (RuleItem.FilterFileSize <> 0 OrElse RuleItem.IsDateQualified = True) Then
                        Continue For
                    End If
                    ' When FolderIncludeAttr has the directory bit, folders are filtered by
                    ' attributes, using only the bits listed below. A folder with neither hidden
                    ' nor system first gets the normal bit. Example: a FolderExcludeAttr holding
                    ' normal rejects plain folders, and one holding hidden rejects hidden folders.
                    If (RuleItem.FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                        If (Attribs And (WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)) = 0 Then
                            Attribs = Attribs Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                        End If
                        AttributesToIgnore =
                                CType(
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_REPARSE_POINT Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_OFFLINE Or
                                WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED,
                                WinAPIs.FileAttributes)
                        Attribs = Attribs And AttributesToIgnore
                        If (Attribs And (RuleItem.FolderIncludeAttr And AttributesToIgnore)) = 0 Then
                            Continue For
                        End If
                        If (Attribs And (RuleItem.FolderExcludeAttr And AttributesToIgnore)) <> 0 Then
                            Continue For
                        End If
                    ElseIf RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly Then
                        Continue For
                    End If
                    ' A folder that gets here skips the file attribute and date checks.
                    GoTo FileIsValid
                End If
                ' Files with none of read-only, hidden or system count as normal. Example: a file
                ' with only the archive bit gains normal and passes an IncludeAttr of hidden,
                ' system and normal.
                If (Attribs And (WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)) = 0 Then
                    Attribs = Attribs Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                End If
                If (Attribs And RuleItem.IncludeAttr) = 0 Then
                    Continue For
                End If
                If (Attribs And RuleItem.ExcludeAttr) <> 0 Then
                    Continue For
                End If
                'don't copy Temporary files
                If (Attribs And WinAPIs.FileAttributes.FILE_ATTRIBUTE_TEMPORARY) <> 0 AndAlso
                   (m_RelItem.Flags And JobItem.RelationItemFlags.RelationItemFlagCopyToSubfolder) <> 0 Then
                    ' ReportOnly rules, such as the one Initialize generates for this job flag,
                    ' are exempt and still accept temporary files.
                    If Not RuleItem.Method = SureSyncEnums.RuleMethods.ReportOnly Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Excluding FILE_ATTRIBUTE_TEMPORARY", True, True)
                        End If
                        Continue For

                    End If
                End If
                ' Entries with a zero write time skip the date window entirely.
                If FileData.ftLastWriteTime <> 0 Then
                    Dim RuleItemDateLow As Long = RuleItem.DateLow
                    Dim RuleItemDateHigh As Long = RuleItem.DateHigh
                    ' Relative windows are rebuilt from the current UTC time on each call. For
                    ' every rule the window is half-open: the low bound is included and the high
                    ' bound excluded.
                    If RuleItem.DateRelative Then
                        'determine absolute HighDate/LowDate in utc format
                        dStart = Date.UtcNow.AddSeconds(-RuleItem.RelDateLow)
                        dEnd = Date.UtcNow.AddSeconds(-RuleItem.RelDateHigh)
                        'sanity check
                        If dStart > dEnd Then
                            Dim tmp As Date = dEnd
                            dEnd = dStart
                            dStart = tmp
                        End If
                        RuleItemDateLow = dStart.ToFileTimeUtc
                        RuleItemDateHigh = dEnd.ToFileTimeUtc
                    End If
                    If FileData.ftLastWriteTime < RuleItemDateLow OrElse FileData.ftLastWriteTime >= RuleItemDateHigh Then
                        ' When a relative window rejects a file as too new, NextRelDate gives the
                        ' moment the file will enter the window. Example: RelDateLow of 1 day and
                        ' RelDateHigh of 7 days give, after the swap, dStart = now minus 7 days and
                        ' dEnd = now minus 1 day. A file written 1 hour ago fails the high bound and
                        ' gets NextRelDate = now plus 23 hours; a file older than the window never
                        ' enters it and gets none. Each relative rule that rejects a file as too new
                        ' overwrites the value, and any value other than DBDateZero makes
                        ' ProcessFile return True.
                        If RuleItem.DateRelative AndAlso (FileData.ftLastWriteTime >= RuleItemDateHigh) Then
                            'recalc next NextRelDate
                            NextRelDate = Date.UtcNow.Add(FileData.Modified - dEnd)
                        End If
                        Continue For
                    End If
                End If
FileIsValid:

                ' Later passing rules overwrite these, so the last passing rule in list order is
                ' the one reported.
                RuleNumber = RuleItem.RuleNumber
                SelectedRule = RuleItem

            Next RuleItem

            'Done Applying Mask, NOW See if File matches any selected Rule

            If IsDirectory Then
                ' A folder is unnested when it is a parent of a masked path or the selected rule
                ' recurses into subfolders. A ReportOnly rule that selected the folder itself,
                ' with IsParentDir False, stops the descent.
                UnNestDir = (IsParentDir OrElse (RuleNumber <> 0 AndAlso SelectedRule.DoSubs))
                If RuleNumber <> 0 AndAlso IsParentDir = False AndAlso SelectedRule.Method = SureSyncEnums.RuleMethods.ReportOnly Then
                    UnNestDir = False
                End If
            End If
            'these are explicit criterion for subsequent rules processing, but also
            'allow the file (besides not being included, it doesn't violate a previous include)
            ProcessFile = ProcessFile OrElse UnNestDir OrElse
                              IsParentDir OrElse (RuleNumber > 0) OrElse
                              NextRelDate <> SPIBase.DBDateZero

            ' Only folder decisions are written to the log.
            If cSPI.cSPILog.LogIsActive Then
                If IsDirectory Then
                    cSPI.cSPILog.InsertMsg(String.Format("ProcessFile={0}, UnNestDir={1}, IsParentDir={2}, RuleNumber={3}",
                                                         ProcessFile, UnNestDir, IsParentDir, RuleNumber), True, True)
                End If
            End If
        End If

    End Function

    '-----------------------------------------------
    Public ReadOnly Property MustScanRelation() As Boolean
        Get
            ' Computed on the first read and then returned unchanged for the life of this
            ' instance, since VB keeps Static locals of instance members per instance. A later
            ' Initialize does not recompute it. It is True when any rule deletes source files,
            ' runs an SQL command or restores files, and the log line names that rule's method.
            Static bMustScan As Boolean

            Static isCalculated As Boolean

            Try
                If isCalculated = False Then
                    isCalculated = True
                    For Each RuleItem As RuleItem In RulesList
                        If RuleItem.Method = SureSyncEnums.RuleMethods.DirDelSrcFiles _
                            OrElse RuleItem.Method = SureSyncEnums.RuleMethods.SQLCommand _
                            OrElse RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreDeletedFiles _
                            OrElse RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreModFiles _
                            OrElse RuleItem.Method = SureSyncEnums.RuleMethods.DirRestoreMovedFiles Then

                            cSPI.cSPILog.InsertMsg("Must scan Job and cannot use Journal because Rule=" & RuleItem.Method.ToString, True, True)
                            bMustScan = True
                            Exit For
                        End If
                    Next
                End If

            Catch Ex As Exception
                SPI_AssertNotify(Ex, "", "")
            End Try

            Return bMustScan
        End Get
    End Property

    ''' <summary>
    ''' Set by the first Dispose so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    '-----------------------------------------------
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim EnterId As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    EnterId = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, SPIBase.EnterExitTraceLevels.Exec)

                    ' Drops the job reference and disposes each rule. RulesList itself is not
                    ' cleared, so its items remain reachable in their disposed state.
                    Me.m_RelItem = Nothing
                    For Each RuleItem As RuleItem In RulesList
                        RuleItem.Dispose()
                    Next

                Catch Ex As Exception
                    ' Failures are logged and not rethrown, so disposedValue is still set
                    ' afterwards.
                    SPI_AssertErrAttach(Ex, "", "")

                    DebugNotify("", EventLogEntryType.Error, False)
                Finally
                    cSPI.SPIExit(EnterId)
                End Try
            End If

            Me.disposedValue = True
        End If
    End Sub

#Region " IDisposable Support "
    '-----------------------------------------------
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
End Namespace

Imports System.Text
Imports SPICommonLib.SPICommon
Imports SyncCommonLib.SyncCommon
Imports System.Threading
Imports SPICommonLib.WindowsAPIs
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.Compatibility.VB6

Namespace SyncFilesRoot
    Friend Class SPIRuleSet
        Implements IDisposable

        Private Const ModuleName As String = "SPIRuleSet"
        Private m_RelItem As SPIRelationItem
        ''' <summary>
        ''' Rules are stored from index 1. Slot 0 is never filled, so an empty set has UBound 0.
        ''' </summary>
        Private m_Rules() As SPIRuleItem = New SPIRuleItem(0) {}
        Private m_HasMultiWayRule As Boolean
        Private m_HasRestoreRule As Boolean
        Private m_ThreadData As New Dictionary(Of Integer, ThreadVariables)
        Private m_ThreadDataLock As New Object

        Private Class ThreadVariables
            Public LastProcessDir As Boolean
            Public LastSubfolder As String
        End Class

        Public NumValidRules As Integer
        Public ReadOnly Property HasSubfolderReferences() As Boolean
            Get
                ' These Static locals belong to each instance. The answer is True when any rule's
                ' folder masks are anything other than the bare root "\".
                Static AlreadyChecked As Boolean
                Static LocalSubFolders As Boolean
                If AlreadyChecked = False Then
                    LocalSubFolders = False
                    For lIndex As Integer = 1 To Count
                        If m_Rules(lIndex).FileMasks.AllDirMasks <> "\" Then
                            LocalSubFolders = True
                            Exit For
                        End If
                    Next
                End If
                HasSubfolderReferences = LocalSubFolders
            End Get
        End Property

        Public Sub AddRuleMap(ByRef RuleFrom As SyncCommonLib.SyncCommon.RuleMethods, ByRef RuleTo As SyncCommonLib.SyncCommon.RuleMethods)
            ' Parms: RuleFrom - Rule from which file processing is going to determine the action necessary at the
            '                   target of a relationship (left column)
            '        RuleTo - This is the rule which will be applied to the target directory/file of a
            '                 relationship based on the action chosen by the process which scans the source directory/file
            ' Retrn: None
            ' Note : See SP90 Design Update for a detail description of which mapping takes place (Phase II)

            Dim lIndex As Integer
            Dim stMessage As String

            Const cSUB_NAME = "SPIRuleSet.AddRuleMap"
            Dim lStackDepth As Integer

            Try
                lStackDepth = cSPI.SPI_RoutinePush(cSUB_NAME)
                ' Only the first rule using RuleFrom is considered. At most one warning is logged
                ' per call, and the rules are not changed.
                For lIndex = 1 To UBound(m_Rules)
                    If m_Rules(lIndex).Method = RuleFrom Then
                        'Look At Available action
                        cSPI.SPI_ErrClear()
                        stMessage = SPI_Msg(614)
                        stMessage = String.Format(stMessage, MSPIFileSync.cSyncCommon.MethodName(RuleFrom), _
                                                  MSPIFileSync.cSyncCommon.MethodName(RuleTo))
                        Call MSPIFileSync.cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.RuleMessages, stMessage)
                        Exit Sub
                    End If
                Next lIndex
            Catch Exc As Exception
                SPI_AssertNotify(Exc)
            Finally
                cSPI.SPI_RoutinePop(lStackDepth)
            End Try
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                ' Since slot 0 is unused, UBound is the number of rules.
                Count = UBound(m_Rules)
            End Get
        End Property
        Public ReadOnly Property HasMultiWayRule() As Boolean
            Get
                HasMultiWayRule = m_HasMultiWayRule
            End Get
        End Property
        Public ReadOnly Property HasRestoreRule() As Boolean
            Get
                HasRestoreRule = m_HasRestoreRule
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As SPIRuleItem
            Get
                ' Index 0 returns the unused slot. Valid rule indexes run from 1 to Count.
                Item = m_Rules(Index)
            End Get
        End Property

        Private Function DetermineProcessDir(ByRef NewDirectory As String) As Boolean
            ' The result is False when no rule's masks include the folder, including when there
            ' are no rules.
            For lRule As Integer = 1 To Count()
                If m_Rules(lRule).FileMasks.MaskIncludesSubfolder(NewDirectory) Then
                    Return True
                End If
            Next
        End Function

        ''' <summary>
        ''' Only one thread at a time runs this method on a given instance, because the whole object
        ''' is locked. Several threads can still take turns, so the cached subfolder state is kept
        ''' per thread.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Public Function ProcessFile(ByVal FileData As SPIFindData, _
                                    ByVal FileName As String, _
                                    ByRef IsParentDir As Boolean, _
                                    ByRef UnNestDir As Boolean, _
                                    ByRef RuleNumber As Integer, _
                                    ByVal ArchiveType As SyncCommonLib.SyncCommon.ArchInternalTypes, _
                                    ByVal Subfolder As String, _
                                    ByRef NextRelDate As Date, _
                                    Optional ByVal ForLocking As Boolean = False) _
            As Boolean
            'Desc: Must find a file that matches one of the rules and is not excluded by a subsequent rule
            'Parm: ForLocking is set to True if this function called from the lock file procedure


            Dim fa As SPICommonLib.WindowsAPIs.FileAttributes
            Dim RuleCount As Integer
            Dim ProcessType As Boolean
            Dim ProcessDir As Boolean
            Dim FilePattern As String = ""
            Dim ThreadVars As ThreadVariables = Nothing

            ProcessFile = False
            ' #1/1/1900# is the value meaning no relative retry date. The check at the end
            ' compares against it.
            NextRelDate = #1/1/1900#

            ' Each managed thread keeps its own last subfolder and include result. The rule scan
            ' in DetermineProcessDir runs again only when that thread moves to a different
            ' subfolder. The name is compared in lower case, so a change of letter case alone does
            ' not trigger a new scan. Entries are never removed.
            SyncLock m_ThreadDataLock
                If Not m_ThreadData.TryGetValue(Thread.CurrentThread.ManagedThreadId, ThreadVars) Then
                    ThreadVars = New ThreadVariables
                    ThreadVars.LastSubfolder = Subfolder.ToLower
                    ThreadVars.LastProcessDir = DetermineProcessDir(ThreadVars.LastSubfolder)
                    m_ThreadData.Add(Thread.CurrentThread.ManagedThreadId, ThreadVars)
                End If
                If Subfolder.ToLower <> ThreadVars.LastSubfolder Then
                    ThreadVars.LastSubfolder = Subfolder.ToLower
                    ThreadVars.LastProcessDir = DetermineProcessDir(ThreadVars.LastSubfolder)
                End If
            End SyncLock

            ' Nothing sets an Integer to 0, meaning no rule has matched yet.
            RuleNumber = Nothing
            IsParentDir = False
            UnNestDir = False

            Select Case ArchiveType
                ' For these archive types every entry takes the folder path below, so file masks,
                ' attribute and date tests are not applied to them.
                Case SyncCommonLib.SyncCommon.ArchInternalTypes.ArchiveReconciliation, _
                     SyncCommonLib.SyncCommon.ArchInternalTypes.ReconciliationOnTap
                    'Pretend it is a directory so we will pick it up
                    FileData.Attributes = FileData.Attributes Or FileAttributes.Directory
            End Select
            fa = FileData.Attributes
            ProcessType = (fa And FileAttributes.Directory) <> 0

            ' No rule includes this subfolder, so a plain file cannot match any rule. Folders
            ' still go through the loop so that deeper subfolders can be reached.
            If ThreadVars.LastProcessDir = False AndAlso ProcessType = False Then
                Return False
            End If

            ' The loop never exits early, so RuleNumber ends up as the highest-numbered rule that
            ' passes every test. Each rule is tested on its own.
            For RuleCount = 1 To Count()
                If ProcessType Then
                    'This is a directory
                    If m_Rules(RuleCount).FileMasks.TestDirMasks(FileName, IsParentDir, m_Rules(RuleCount).Method = SyncCommonLib.SyncCommon.RuleMethods.NoUnNestMove, ThreadVars.LastSubfolder) Then
                        ProcessDir = True
                    Else
                        Continue For
                    End If
                Else
                    'This is a file
                    IsParentDir = False
                    If m_Rules(RuleCount).FileMasks.MaskIncludesSubfolder(ThreadVars.LastSubfolder) Then
                        If m_Rules(RuleCount).FileMasks.TestFileMasks(FileName) = False Then
                            ' A file that fails the file masks is still taken only from the lock
                            ' procedure, only when its name starts with "~$", and only when the
                            ' rule is not NoUnNestMove.
                            If ForLocking = False Then Continue For
                            If FileName.StartsWith("~$") = False Then Continue For
                            If (m_Rules(RuleCount).Method = RuleMethods.NoUnNestMove) Then Continue For
                        End If
                    Else
                        Continue For
                    End If
                End If
                ' This is set as soon as the masks pass, before the attribute and date tests. So
                ' the function returns True for any entry whose masks match some rule, even when
                ' no rule passes every test and RuleNumber stays 0.
                ProcessFile = True

                If ProcessType Then
                    'This is a directory
                    If m_Rules(RuleCount).Method = RuleMethods.NoUnNestMove AndAlso _
                    m_Rules(RuleCount).FileMasks.ProcessSubDirs Then
                        IsParentDir = False
                    End If
                    ' Collection rules that have qualifiers skip the folder attribute tests and
                    ' never set RuleNumber from a folder. ProcessFile has already been set True at
                    ' this point.
                    If (m_Rules(RuleCount).Method = RuleMethods.FindAlterCollection _
                    OrElse m_Rules(RuleCount).Method = RuleMethods.FindReplaceCollection) _
                    AndAlso m_Rules(RuleCount).HasQualifiers Then

                        Continue For
                    End If

                    'Clear off the Process file flag but set the directory flag (clear off extra stuff)
                    fa = FileData.Attributes Xor FileAttributes.ProcessFile

                    'Normalized special attributes
                    If (fa And 6) = 0 Then fa = fa Or FileAttributes.Normal

                    'These attributes are allowed on a folder
                    Dim SpecialAttributesMask As FileAttributes = FileAttributes.Hidden _
                                                                Or FileAttributes.System _
                                                                Or FileAttributes.Directory _
                                                                Or FileAttributes.Normal _
                                                                Or FileAttributes.ReparsePoint _
                                                                Or FileAttributes.Offline _
                                                                Or FileAttributes.ProcessFile

                    ' Without this flag only the Directory bit is kept. Hidden, system or other
                    ' bits on a folder then play no part in the include and exclude tests.
                    If (m_Rules(RuleCount).Flags2 And SyncCommonLib.SyncCommon.RulesFlags2.IncludeExcludeFolderAttributes) = 0 Then
                        'This is the original behavior--only Directories can be used to control sub-folders
                        SpecialAttributesMask = FileAttributes.Directory
                    End If

                    fa = fa And SpecialAttributesMask

                    'Compare the masked included
                    If (fa And (m_Rules(RuleCount).IncludeAttr And SpecialAttributesMask)) = 0 Then
                        'No match on any include attributes
                        If (m_Rules(RuleCount).IncludeAttr And FileAttributes.Directory) <> 0 Then
                            ' Both branches skip this rule. With folder attributes enabled and
                            ' Directory included, IsParentDir is also cleared, so the folder is
                            ' not treated as a parent of the listed subfolders.
                            If (m_Rules(RuleCount).Flags2 And SyncCommonLib.SyncCommon.RulesFlags2.IncludeExcludeFolderAttributes) <> 0 Then
                                'datanote: since we specifically included folders with the directory attribute,
                                'we will assume the user wants to operate on all folders at the top of the sub-folder tree,
                                'which is actually the sub-folders listed in the SUBS= parameter.
                                'When IncludeExcludeFolderAttributes=Yes, eh?
                                IsParentDir = False
                                Continue For
                            End If
                        End If
                        Continue For
                    End If

                    ' As with the include test, the rule is skipped either way. With folder
                    ' attributes enabled, IsParentDir is also cleared.
                    If (fa And (m_Rules(RuleCount).ExcludeAttr And SpecialAttributesMask)) <> 0 Then
                        'Found that one of the exclude attributes is on
                        If (m_Rules(RuleCount).Flags2 And SyncCommonLib.SyncCommon.RulesFlags2.IncludeExcludeFolderAttributes) <> 0 Then
                            'datanote: since we specifically excluded folders with the directory attribute,
                            'we will assume the user wants to not operate on all folders at the top 
                            'of the sub-folder tree.
                            IsParentDir = False
                            Continue For
                        End If
                        Continue For
                    End If
                Else
                    'This is a File
                    'Normalized special attributes
                    fa = FileData.Attributes Xor FileAttributes.ProcessFile
                    ' Adding Normal lets a rule whose IncludeAttr contains Normal match a file
                    ' that has none of the tested bits set.
                    If (fa And 7) = 0 Then fa = fa Or FileAttributes.Normal

                    'We use a different procedure for directories right now (as of version 3.00)
                    'If you want to be able to process with a special attribute on, then include it
                    'with the intial exclude filter.

                    'Compare the masked included
                    If (fa And m_Rules(RuleCount).IncludeAttr) = 0 Then
                        'No match on any include attributes
                        Continue For
                    End If
                    If (fa And m_Rules(RuleCount).ExcludeAttr) <> 0 Then
                        'Found that one of the exclude attributes is on
                        Continue For
                    End If

                    ' A zero modified time skips the date test entirely, so such a file passes any
                    ' date range.
                    If FileData.ftModified <> 0 Then
                        Dim DateLowLocal As Int64 = m_Rules(RuleCount).DateLow
                        Dim DateHighLocal As Int64 = m_Rules(RuleCount).DateHigh
                        Dim StartOfRange As DateTime
                        Dim EndOfRange As DateTime
                        If m_Rules(RuleCount).DateRelative Then
                            ' Calculate values for both endpoints within the range.
                            StartOfRange = DateTime.UtcNow.AddSeconds(-m_Rules(RuleCount).RelDateLow)
                            EndOfRange = DateTime.UtcNow.AddSeconds(-m_Rules(RuleCount).RelDateHigh)
                            ' The bounds are swapped when needed, so the order of RelDateLow and
                            ' RelDateHigh does not matter. Example: RelDateLow=86400 and
                            ' RelDateHigh=3600 select files modified between one day and one hour
                            ' ago.
                            If StartOfRange > EndOfRange Then
                                Dim Temp As DateTime = EndOfRange
                                EndOfRange = StartOfRange
                                StartOfRange = Temp
                            End If
                            ' Convert to UTC FileTime so file timestamps can be compared with them.
                            DateLowLocal = StartOfRange.ToFileTime
                            DateHighLocal = EndOfRange.ToFileTime
                        End If

                        ' The range is half-open. A file stamped exactly at DateLow matches, and
                        ' one stamped exactly at DateHigh does not.
                        If FileData.ftModified < DateLowLocal OrElse _
                            FileData.ftModified >= DateHighLocal Then
                            ' If this rule has a relative date range, calculate when
                            ' the next rule test will succeed and remember it.
                            ' We know that at the current time the range is
                            ' < DateTime.UtcNow and the file timestamp is < that too.
                            ' Calculate when start of range will be > file timestamp,
                            ' which by the rule math will be the same as when file
                            ' timestamp will be >= end of range.
                            ' Do this by seeing when the time between the start of the
                            ' range and the file timestamp will be zero.
                            If m_Rules(RuleCount).DateRelative Then
                                ' Only a file at or after the end of the range will enter it;
                                ' an older one never does.
                                If FileData.ftModified >= DateHighLocal Then
                                    ' The difference between the file time and EndOfRange is added
                                    ' to the current time. Example: RelDateHigh=3600 puts
                                    ' EndOfRange one hour ago. A file modified 30 minutes ago
                                    ' gives a difference of +30 minutes, so NextRelDate is now
                                    ' plus 30 minutes, when the file turns one hour old. Each
                                    ' later rule that fails its relative range overwrites this
                                    ' value.
                                    NextRelDate = DateTime.UtcNow + _
                                      (DateTime.FromFileTimeUtc(FileData.ftModified) - EndOfRange)
                                End If
                            End If
                            Continue For
                        End If
                    End If

                    'Rule matches criteria listed in rule
                End If
                'Every thing checks out for this rule, but we must look at all possible rules before we take control
                RuleNumber = RuleCount
            Next RuleCount

            'If Not DoSub Then rule will apply to only the first level.  Otherwise multiple levels when
            'wild cards are used
            If ProcessType Then
                ' A value of Nothing for RuleNumber means 0, so no rule matched fully. A parent
                ' folder, or a matched rule with DoSubs, unnests the folder. A matched
                ' NoUnNestMove rule on a folder that is not a parent turns this off again.
                UnNestDir = (IsParentDir OrElse (RuleNumber <> Nothing AndAlso m_Rules(RuleNumber).DoSubs))
                If (RuleNumber <> Nothing) AndAlso (IsParentDir = False) AndAlso (m_Rules(RuleNumber).Method = RuleMethods.NoUnNestMove) Then UnNestDir = False
            End If
            If Not (ProcessFile) Then
                ' Even without a mask match, the entry is returned when it must be descended into,
                ' when all files are requested, or when a relative date rule gave a later retry
                ' time.
                ProcessFile = UnNestDir OrElse IsParentDir _
                  OrElse MSPIFileSync.ReturnAllFiles _
                  OrElse (RuleNumber > 0) OrElse (NextRelDate <> #1/1/1900#)
            End If

            If cSPI.cSPILog.LogIsActive Then
                If ProcessType Then
                    cSPI.cSPILog.InsertMsg(String.Format("ProcessFile={0}, UnNestDir={1}, IsParentDir={2}, ReturnAllFiles={3}, RuleNumber={4}", ProcessFile, UnNestDir, IsParentDir, MSPIFileSync.ReturnAllFiles, RuleNumber))
                End If
            End If
        End Function


        Public Function TestSubFolder(ByRef NewDirectory As String) As Boolean
            Dim lIndex As Integer
            TestSubFolder = False
            For lIndex = 1 To Count()
                If m_Rules(lIndex).Method = RuleMethods.Copy Or
                  m_Rules(lIndex).Method = RuleMethods.Move _
                  Or m_Rules(lIndex).Method = RuleMethods.SynchronizeArchive Then
                    ' Rule order matters here. A NoUnNestMove rule only clears the result built up
                    ' from earlier rules, and a later Copy, Move or SynchronizeArchive rule can
                    ' set it again. Every rule's mask test runs, because Or and And do not
                    ' short-circuit.
                    TestSubFolder = TestSubFolder Or m_Rules(lIndex).FileMasks.TestSubFolder(NewDirectory)
                ElseIf m_Rules(lIndex).Method = RuleMethods.NoUnNestMove Then
                    TestSubFolder = TestSubFolder And (Not m_Rules(lIndex).FileMasks.TestSubFolder(NewDirectory))
                End If
            Next lIndex
        End Function

        Private Function NewIntVariantArray(ByRef Elements As Integer) As Object
            ' This declares Elements+1 zeroed items, index 0 to Elements. For example, Elements=3
            ' gives four items.
            Dim Temp(Elements) As Integer

            NewIntVariantArray = CopyArray(Temp)
        End Function

#Region "IDisposable Support"
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(False)
            GC.SuppressFinalize(Me)
        End Sub
        Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)

            Dim lStackCount As Integer

            Try
                ' A call from finalization only logs. Rules are disposed only on the explicit
                ' Dispose path.
                If FromFinalize Then
                    cSPI.cSPILog.InsertMsg("SPIRuleSet.Finalize called", True)
                    Exit Sub
                End If
                lStackCount = cSPI.SPI_RoutinePush("SPIRuleSet.Dispose")
                m_RelItem = Nothing
                For lIndex As Integer = 1 To UBound(m_Rules)
                    ' Each slot is cleared after disposal, so a second Dispose call skips it.
                    If m_Rules(lIndex) IsNot Nothing Then
                        m_Rules(lIndex).Dispose()
                        m_Rules(lIndex) = Nothing
                    End If
                Next
                cSPI.SPI_RoutinePop(lStackCount)
            Catch Exc As Exception
                SPI_AssertErrAttach(Exc)
                cSPI.SPI_DebugNotify()
            End Try

        End Sub
#End Region

        Public ReadOnly Property MustScanRelation() As Boolean
            Get
                Static CheckedForRelation As Boolean
                Static ScanForRelations As Boolean
                Try
                    ' The flag is set before the loop, so the result is computed once per
                    ' instance. Rules changed later are not seen, and an exception part way
                    ' through keeps the partial result.
                    If Not CheckedForRelation Then
                        ' We have not checked yet. Default is false.
                        CheckedForRelation = True
                        For i As Integer = 1 To UBound(m_Rules)
                            If m_Rules(i).Method = RuleMethods.SynchronizeArchive OrElse
                              m_Rules(i).Method = RuleMethods.FullReconcileWithRelationship OrElse
                              m_Rules(i).Method = RuleMethods.ArchiveReconciliation OrElse
                              m_Rules(i).Method = RuleMethods.ReconciliationOnTap OrElse m_Rules(i).Method = RuleMethods.Renormalization Then
                                cSPI.cSPILog.InsertMsg("Must scan Relation and cannot use Journal because Rule=" + m_Rules(i).Method.ToString(), True)
                                ScanForRelations = True
                                Exit For
                            End If
                        Next
                    End If
                Catch exc As Exception
                    SPI_AssertNotify(exc)
                Finally
                End Try
                MustScanRelation = ScanForRelations
            End Get
        End Property

    End Class

    Friend Class SPIRuleItem
        Implements IDisposable

        Private Const ModuleName As String = "SPIRuleItem"
        Private Const ChunkSize As Integer = 10
        Public RuleNumber As Integer
        Public Flags As SyncCommonLib.SyncCommon.RulesFlags

        Public Flags2 As SyncCommonLib.SyncCommon.RulesFlags2
        Public FileMasks As SPIRuleMasks
        Public DoSubs As Boolean
        Public Method As SyncCommonLib.SyncCommon.RuleMethods
        Public IncludeAttr As SPICommonLib.WindowsAPIs.FileAttributes
        Public ExcludeAttr As SPICommonLib.WindowsAPIs.FileAttributes
        Public ForceAttrOn As SPICommonLib.WindowsAPIs.FileAttributes
        Public ForceAttrOff As SPICommonLib.WindowsAPIs.FileAttributes
        Public iSourceRoot As Short
        Public NumDestRoots As Integer
        Public RetryBusyCount As Integer
        Public RetryBusyWait As Double
        Public FilterFileSize As Int64      ' Minimum File Size to perform this rule
        Public DeleteFileSize As Int64      ' Minimum File Size left past end of file pointer to cause a EOF check
        Public PermissionMask As PermissionMaskEnum     ' When Copy is active, this determines if which
        '                                               attributes are copied (i.e File Security attributes )

        Public DateLow As Long                  ' Low date (as integer)
        Public DateHigh As Long                 ' High date (as integer)
        Public DateRelative As Boolean              ' True if this rule uses a relative date range
        Public RelDateLow As Double             ' Number of seconds before current date/time of earliest file date for a match
        Public RelDateHigh As Double            ' Number of seconds before current date/time of latest file date for a match

#Region "Rules Qualifiers"
        Private _HasQualifiers As Boolean       ' True if we have a qualifier that rules out combining sub-trees together 
        Public Property HasQualifiers As Boolean
            Get
                HasQualifiers = _HasQualifiers
            End Get
            Set(value As Boolean)
                _HasQualifiers = value
            End Set
        End Property
        Public ReadOnly Property MultiWayRule As Boolean
            Get
                ' This depends on RuleDefs having an entry for this Method.
                Return MSPIFileSync.RuleDefs(Method).Direction = SPISyncRuleDefinition.SyncDirections.eMulti
            End Get
        End Property
#End Region

        Public ArchiveRuleId As Integer             ' If destination root is encrypted, we write the second encryption key pass phrase to this Rule ID in the cResource table.
        ' Restore Version fields
        Public RestoreDate As Date                  ' Date for SmartRestore of Archives
        ' optional migration rule prefixes and suffixes
        Public MigratedSharePrefix As String    ' if not nothing, rename a shared resource with this prefix
        Public MigratedShareSuffix As String    ' rename a shared resource with this suffix, after the prefix and resource name.
        Public MigratedUserPassword As String   ' if not nothing, us this password for the migrated user Id.
        Public MigratedUserPrefix As String     ' if not nothing, rename a user resource with this prefix
        Public MigratedUserSuffix As String     ' if not nothing, rename a user resource with this suffix
        Public MigratedGroupPrefix As String    ' if not nothing, rename a user resource with this prefix
        Public MigratedGroupSuffix As String    ' if not nothing, rename a user resource with this suffix
        Private pDestRoots() As Integer = New Integer(10) {}

        Public Function DisplayRule() As String
            Dim sbResult = New StringBuilder(512)
            Dim lIndex As Integer
            Try
                sbResult.Append("--Rule #")
                sbResult.Append(RuleNumber)
                sbResult.Append("  Method=")
                sbResult.Append(Method.ToString())
                sbResult.Append(vbNewLine)
                sbResult.Append("IdxSource=")
                sbResult.Append(iSourceRoot)
                sbResult.Append(", DestIndexes=")
                ' Destination indexes are stored from 1 to NumDestRoots. Slot 0 is not shown.
                For lIndex = 1 To NumDestRoots
                    If lIndex > 1 Then
                        sbResult.Append(",")
                    End If
                    sbResult.Append(pDestRoots(lIndex))
                Next
                sbResult.Append(vbNewLine)
                sbResult.Append("DoSubs=")
                sbResult.Append(DoSubs)
                sbResult.Append(", SubFolders=")
                sbResult.Append(FileMasks.AllDirMasks)
                sbResult.Append(vbNewLine)
                sbResult.Append("FileMasks=")
                sbResult.Append(FileMasks.AllFileMasks)
                sbResult.Append(vbNewLine)
                sbResult.Append("IncludeAttr=")
                sbResult.Append(IncludeAttr.ToString())
                sbResult.Append(vbNewLine)
                sbResult.Append("ExcludeAttr=")
                sbResult.Append(ExcludeAttr.ToString())
                sbResult.Append(vbNewLine)
                sbResult.Append("ForceAttrOn=")
                sbResult.Append(ForceAttrOn.ToString)
                sbResult.Append(", ForceAttrOff=")
                sbResult.Append(ForceAttrOff.ToString)
                sbResult.Append(vbNewLine)
                sbResult.Append("FilterFileSize=")
                sbResult.Append(FilterFileSize)
                sbResult.Append(", DeleteFileSize=")
                sbResult.Append(DeleteFileSize)
                sbResult.Append(vbNewLine)
                sbResult.Append("PermissionMask=")
                sbResult.Append(PermissionMask.ToString)
                sbResult.Append(", RetryBusyCount=")
                sbResult.Append(RetryBusyCount.ToString)
                sbResult.Append(", RetryBusyWait=")
                sbResult.Append(RetryBusyWait.ToString)
                sbResult.Append(vbNewLine)
                sbResult.Append("ArchiveRuleId=")
                sbResult.Append(ArchiveRuleId.ToString)
                sbResult.Append(", RestoreDate=")
                sbResult.Append(RestoreDate.ToString)
                sbResult.Append(vbNewLine)
                sbResult.Append("HasQualifiers=")
                sbResult.Append(HasQualifiers.ToString)
                sbResult.Append(", DateRelative=")
                sbResult.Append(DateRelative.ToString)
                ' A relative rule keeps its range as seconds before now. A fixed rule keeps it as
                ' FILETIME ticks, shown here in UTC.
                If DateRelative Then
                    sbResult.Append(", RelDateLow=")
                    sbResult.Append(RelDateLow.ToString)
                    sbResult.Append(", RelDateHigh=")
                    sbResult.Append(RelDateHigh.ToString)
                Else
                    sbResult.Append(", UTC DateLow=")
                    sbResult.Append(DateTime.FromFileTimeUtc(DateLow).ToString)
                    sbResult.Append(", UTC DateHigh=")
                    sbResult.Append(DateTime.FromFileTimeUtc(DateHigh).ToString)
                End If
                sbResult.Append(vbNewLine)
                sbResult.AppendFormat("Flags={0}, Flags2={1}", Flags.ToString(), Flags2.ToString())
            Catch exc As Exception
                ' After an exception the text built so far is still returned.
                SPI_AssertErrAttach(exc)
            End Try
            Return sbResult.ToString
        End Function

        Default Public Property DestRoots(ByVal Index As Integer) As Integer
            Get
                DestRoots = pDestRoots(Index)
            End Get
            Set(ByVal value As Integer)
                ' The array grows by ChunkSize once the index reaches UBound, keeping one spare
                ' slot. Example: setting index 10 on the initial 0..10 array grows it to 0..20. An
                ' index more than ChunkSize past UBound still fails, and the getter never grows
                ' the array.
                If Index >= UBound(pDestRoots) Then
                    ReDim Preserve pDestRoots(UBound(pDestRoots) + ChunkSize)
                End If
                pDestRoots(Index) = value
            End Set
        End Property

        <Flags()>
        Public Enum PermissionMaskEnum
            RuleCopyNoSecurity = 0
            RuleCopyPermissions = 1
            RuleCopyAuditing = 2
            RuleCopyOwner = 4
            ''' <summary>
            ''' This is Permissions, Owner and Auditing together, which is 7.
            ''' </summary>
            RuleCopyAllSecurityObj = (RuleCopyPermissions + RuleCopyOwner + RuleCopyAuditing)
        End Enum

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(False)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
            Dim lStackCount As Integer

            Try
                If FromFinalize Then
                    cSPI.cSPILog.InsertMsg("SPIRuleItem.Finalize called", True)
                    Exit Sub
                End If
                lStackCount = cSPI.SPI_RoutinePush("SPIRuleItem.Dispose")
                FileMasks = Nothing
                cSPI.SPI_RoutinePop(lStackCount)
            Catch Exc As Exception
                SPI_AssertErrAttach(Exc)
                cSPI.SPI_DebugNotify()
            End Try
        End Sub
    End Class
End Namespace

Imports System.Runtime.InteropServices     'Used for Marshal object
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports SPICommonLib
Imports SPICommonLib.WindowsAPIs
Imports SPICommonLib.SPICommon
Imports SyncCommonLib.SyncCommon
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SyncFileTaskLib

Namespace SyncFilesRoot
Friend Module MSPIFileSync
    Private Const ModuleName As String = "MSPIFileSync"

    ' External declarations and constants
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="RtlMoveMemory")> _
    Private Sub CopyMemoryString(ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)
    End Sub

    Public DifferMask As FileDifferences
    Friend cAdoNet As SPIDBLib.SPIAdoNet
    Friend cSyncDBAccess As SyncDBLib.SyncDBAccess

    ''' <summary>
    ''' Captured by the module's field initializer on the thread that first touches the module,
    ''' normally the thread running Main. GetNewTokenID does not use it; that routine tests the
    ''' thread name set in Main instead.
    ''' </summary>
    Public SyncFileMainThreadId As Integer = Thread.CurrentThread.ManagedThreadId            'Save our Main ThreadID since a Dialog Box will leave the Main thread and return on another ID
    Public AllowTempFolderUse As Boolean = False
    Public IgnoreExistingTempFiles As Boolean = False
    ''' <summary>
    ''' SaveDBTables moves this to 30 seconds after every save attempt, including attempts that find
    ''' nothing to save or that fail; it stays at MinValue until the first save.
    ''' </summary>
    Public NextDBSaveTime As DateTime = DateTime.MinValue

    ' Special date used as the maximum date that can be used as an archive date version
    Public Const MaxArchiveThin As Date = #12/31/2099#

    ' Special process times
    Friend Const ProcessTime_RootScan As Date = #1/2/2002#
    Friend Const ProcessTime_SubFolderScan As Date = #1/3/2002#
    Friend Const ProcessTime_Locked As Date = #6/1/2059#
    Friend Const ProcessTime_OldEvent As Date = #1/2/2010#
    Friend Const ProcessTime_OldFolderRename As Date = #1/1/2010#
    Friend Const ProcessTime_DroppedPath As Date = #1/1/2100#

    ''' <summary>
    ''' Each WithEvents field below is wired to the handlers in this module through their Handles
    ''' clauses, so assigning a new object to the field moves those handlers onto that object, and
    ''' assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents cSyncCommon As SyncCommonLib.SyncCommon
    Friend WithEvents cSyncAsyncMsgs As SyncAsyncMsgsLib.SyncAsyncMsgs
    Friend WithEvents AgentSet As SPIAgentSetLib.SPIAgentSet
    Friend cSyncLicense As SyncLicenseLib.SyncLicense
    Friend WithEvents ServerSet As QuaroTo.SPIServerSet
    Friend cQueueMgr As SyncQMgrLib.TaskQueueManager
    Friend cTrialRun As TrialRun

    ' Global temp variables
    Friend InQueueActions As Boolean                        'True when in the Queue Action processing
    ''' <summary>
    ''' Node currently being worked on. SaveDBTables keeps the cached FileActions and FileHistory
    ''' rows of any node whose NodeItemId begins with this node's id, so the rows of the node itself
    ''' and of ids extending it stay in memory while it is busy.
    ''' </summary>
    Friend g_ActiveNode As SPINodeItem

    ' Greater than zero when the permissions status information is ready.
    Friend g_EffectiveRightsReady As Integer

    ' File history entries for each root path
    Friend Structure TFileHistory
        ''' <summary>
        ''' Differences found for this root, a combination of FileDifferences bits such as eSize Or
        ''' eNewer (&amp;HC).
        ''' </summary>
        Public Differ As FileDifferences
        Public ErrorCount As Integer
        Public OpenErrorCount As Integer
        Public ArchiveSelVer As Integer 'If Archive file, this var holds the actual version extracted from the file name
        Public ArchiveType As ArchInternalTypes
        Public WriteSecurity As Boolean 'If True, write out security info after file has been copied
        Public WriteSecurityAfter As Boolean
        Public AccessDate As Long   '64 bit number in Windows To Date format
        ''' <summary>
        ''' DeleteDBHistory marks this row deleted and then sets the field to Nothing, so Nothing
        ''' here means there is no cached history row for this root.
        ''' </summary>
        Public FileHistoryRow As SyncDBLib.DBTables.FileHistoryRow  'Cached insert or update record for this root path
        Public ActionCompleted As Boolean   'True when the action is completed, used to post closing action info
        Public EntryCreateTime As Date  'Time entry was created
        Public FileName As String 'Name of file representing this history record
        Public FileAction As SyncActions   'File Action to be taken
        Public DirAction As SyncActions   'Dir action can be different when we treat files in created or deleted dirs
        Public AlterDate As Long   '64 bit number in Windows To Date format
        Public CreateDate As Long   '64 bit number in Windows To Date format
        Public FileSize As Long
        Public Attr As FileAttributes       'File DIR bit is set if record is for a Dir
        Public OrigDate As Long   '64 bit number in Windows To Date format
        Public OrigAttr As FileAttributes
        Public OrigFileAction As SyncActions   'File Action to be taken
        Public OrigDirAction As SyncActions   'Dir action can be different when we treat files in created or deleted dirs
        Public Flags As FileTaskRequest.FileHistoryFlags
        Public NextRelDate As DateTime
    End Structure
    ''' <summary>
    ''' Indexed by root number: DeleteDBHistory walks Hist(1) through Hist(Rel.Roots.Count), so the
    ''' array must hold that many entries beyond element 0. Because it is an array of structures,
    ''' Hist(i).Field = value changes the stored element, while copying an element into a local
    ''' variable and changing the copy does not.
    ''' </summary>
    Public Hist() As TFileHistory
    Public HistX As TFileHistory

    Public WithEvents MonitorAgentSet As SPIAgentSetLib.SPIAgentSet

    ''' <summary>
    ''' Element type of the Ras list. A Handle of IntPtr.Zero marks an empty slot, which
    ''' RasConnectionFind never matches.
    ''' </summary>
    Public Structure TRasConnection
        Public Handle As IntPtr                     'Handle of the connection.
        Public Name As String                       'Name of the connection.
    End Structure

    Public RelSet As SPIRelationSet
    ''' <summary>
    ''' Relation being processed by the job. RasDialFunc1, IsJobCanceling, DeleteDBHistory and
    ''' CheckForInvalidPaths all read it, and IsJobCanceling compares Rel.Id with the relation named
    ''' in a pending cancel request.
    ''' </summary>
    Public Rel As SPIRelationItem
    Public RuleSet As SPIRuleSet
    Public ArchiveRuleSet As SPIArchiveRuleSet
    Public optForceFullScan As Boolean
    Public DirFound As Boolean
    Public ActnFlags As FileTaskRequest.FileActionsFlags
    Public AllDirPaths As Boolean
    Public ActnFileId As Integer
    Public ActnArchiveVersion As Integer
    Public HistoricalFileName As String
    Public ProcessDirsOnly As Boolean
    Public Destinations() As Integer
    Public NumDestinations As Integer
    Public iSrc As Integer
    Public AllDestPaths As Boolean
    Public ActnMethod As RuleMethods
    Public ActnSaveHistory As Boolean
    Public ActnFileSizeFiltered As Boolean
    ''' <summary>
    ''' While True, every IsJobCanceling call first runs SyncWatch.ScanMonitorIntervals(True), so
    ''' the interval scan rides on the frequent cancel polls of long loops.
    ''' </summary>
    Public NeedIntervalCheck As Boolean
    ''' <summary>
    ''' Set by DeleteDBHistory when DirFound is True after it has marked a file's history rows
    ''' deleted.
    ''' </summary>
    Public g_ForceHistoryCleanup As Boolean

    Public g_CmdSQLNodesForChildNodes As SqlCommand
    Public g_CmdOleNodesForChildNodes As OleDbCommand
    Public g_CmdSQLNodesForNodeId As SqlCommand
    Public g_CmdOleNodesForNodeId As OleDbCommand
    Public g_CmdSQLActionsForNode As SqlCommand
    Public g_CmdOleActionsForNode As OleDbCommand
    Public g_CmdSQLActionsForNodeFile As SqlCommand
    Public g_CmdOleActionsForNodeFile As OleDbCommand
    Public g_CmdSQLActionsForFileId As SqlCommand
    Public g_CmdOleActionsForFileId As OleDbCommand
    Public g_CmdSQLHistForNode As SqlCommand
    Public g_CmdOleHistForNode As OleDbCommand
    Public g_CmdSQLHistForNodeFile As SqlCommand
    Public g_CmdOleHistForNodeFile As OleDbCommand
    Public g_CmdSQLHistForFileId As SqlCommand
    Public g_CmdOleHistForFileId As OleDbCommand

    Public SchedLockStream As IO.FileStream
    Public PriorityIdx As Integer
    Public SchedPriorityIdx As Integer
    Public MultiWayJob As Boolean
    Public DailyTermTime As Date
    Public CancelCopiesAtIntervalEnd As Boolean
    Public FoldersSkipped As Integer
    Public PathRetryWait As Double

    ''' <summary>
    ''' Count of row changes made in memory since the last save; DeleteDBHistory adds one per row it
    ''' marks deleted, and SaveDBTables resets it to zero in its Finally block whether or not the
    ''' save succeeded.
    ''' </summary>
    Public NumPendingUpdates As Integer
    ''' <summary>
    ''' PurgeObsoleteLogs ends each batch loop when a batch deletes fewer than this many rows and
    ''' refreshes its progress text at each multiple of it, which lines up with the TOP 1000 in its
    ''' queries; changing this value without the query sizes changes when those loops stop.
    ''' </summary>
    Public Const MaxPendingUpdates As Integer = 1000
    Public Const MaxPendingLogMsgs As Integer = 200

    Public IntervalChanged As Boolean
    Public ActnFileName As String
    Public ActnFileActionsRow As SyncDBLib.DBTables.FileActionsRow
    Public RuleDefs As SPISyncRuleDefinitions
    Public PreviewUpdatedCountsRec As AgentMsg_PreviewUpdatedCounts
    ''' <summary>
    ''' Element 0 is a placeholder: RasConnectionFind searches from index 1 and RasConnectionAdd
    ''' appends at UBound + 1, so the first real connection lands at index 1.
    ''' </summary>
    Public Ras(0) As TRasConnection
    ''' <summary>
    ''' Left at its default value (Handle IntPtr.Zero, Name Nothing) and copied into Ras slots to
    ''' blank them in RasConnectionRemove.
    ''' </summary>
    Public RasX As TRasConnection
    Public DirLevel As Integer
    Public SyncWatch As SPISyncWatch
    Public SecurityInherited As Boolean
    Public DesktopId As Integer
    Public JobStep As Integer
    Public ActnRuleNum As Integer
    ''' <summary>
    ''' Once True, LookForAgentsWantingStatus returns at once and both agent connection-lost
    ''' handlers stop marking roots.
    ''' </summary>
    Public TerminateProg As Boolean
    Public SystemShutdown As Boolean
    Public ReturnToQueue As Boolean
    Public ReturnToQueueReason As String
    Public ReturnAllFiles As Boolean
    Public ReturnSkipped As Boolean
    Public AnyRelationAborted As Boolean
    Public JobPathsInvalidated As Integer
    Public Progress As SPISyncProgress
    Public Hidden As FSPIHidden
    Public InternalSyncCall As Boolean
    Public SyncObjType As SyncObjectTypes
    Public StandAloneRelId As Integer
    Public ClientComputer As String
    Public ServerComputer As String
    Public DelToRecycle As Boolean
    Public ExtAttrInARule As Boolean
    Public PreviewJobFiles As Integer
    Public PreviewJobBytes As Long
    Public PreviewJobScanFiles As Integer
    Public NextSchedConnect As Date
    Public PerformanceWarns As Integer
    Public MaxPerformanceWarns As Integer = 5
    Public PerfLimitBytesSec As Integer = 200
    Public AdjTime As Boolean = True
    ''' <summary>
    ''' CanceledBy and CanceledFrom are filled by cSyncAsyncMsgs_Cancel from the request that
    ''' arrived.
    ''' </summary>
    Public CanceledBy As String
    Public CanceledFrom As String
    Public UserId As String
    Public DeltaOption As String
    Public MinFileSizeForDelta As Integer
    ''' <summary>
    ''' Pending cancel request written by cSyncAsyncMsgs_Cancel: eRunAborting for a job abort,
    ''' eRunCanceling for a relation cancel, eNone when nothing is pending. IsJobCanceling reads it
    ''' and resets it to eNone, and cSyncAsyncMsgs_AsyncBlockComplete sets
    ''' SyncWatch.RunFromPreviewEvent while it is not eNone.
    ''' </summary>
    Public CancelRequestType As SyncStsTypes
    ''' <summary>
    ''' Backing field of SyncRunMode; writing the property instead of this field also logs the
    ''' change.
    ''' </summary>
    Private m_SyncRunMode As SyncRunModes
    ''' <summary>
    ''' Relation id carried with the pending cancel request; IsJobCanceling drops a relation cancel
    ''' whose id differs from Rel.Id and then resets this to 0.
    ''' </summary>
    Private m_CancelRelationId As Integer

    Private SQL_QueryCount(95) As Integer
    Private SQL_QueryDuration(95) As Double

    ''' <summary>
    ''' Members start at 1, so a variable of this type left at its default 0 matches none of them.
    ''' </summary>
    Public Enum TFileCopyStatus
        FileCopyStatus_Inactive = 1            ' This instance is not yet used
        FileCopyStatus_Busy = 2                ' This instance is checking out a file
        FileCopyStatus_Done = 3                ' Done with the file instance, ready for reuse
        FileCopyStatus_FileError = 4           ' File Error occured during copy
        FileCopyStatus_OpenError = 5           ' Open Error occured during copy
        FileCopyStatus_Disabled = 6            ' Disabled or File error has occured.
        FileCopyStatus_Source = 7              ' Waiting For user response on error source
        FileCopyStatus_Changed = 8             ' Waiting For user response on error changed file: size, date, or attr
        FileCopyStatus_OpenExcl = 9            ' Waiting For user response on error can t open file due to lock
        FileCopyStatus_Queued = 10             ' Processing is being held off until the next item period of running
    End Enum

    ''' <summary>
    ''' Values follow the Windows CopyFileEx progress callback reason codes, and CopyFileReturnCodes
    ''' below follows that callback's return codes, so the numbers must stay as they are.
    ''' </summary>
    Public Enum CopyFileState
        CALLBACK_CHUNK_FINISHED = 0
        CALLBACK_STREAM_SWITCH = 1
    End Enum

    Public Enum CopyFileReturnCodes
        PROGRESS_CONTINUE = 0                  'Continue with the copy
        PROGRESS_CANCEL = 1                    'Cancel the copy and DELETE the destination file
        PROGRESS_STOP = 2                      'Stop the copy but do not delete the file.
        PROGRESS_QUIET = 3                     'Hide file progress at completion of next message
    End Enum

    ''' <summary>
    ''' Flags enum: each member is a separate bit, so several differences combine in one value, e.g.
    ''' eSize Or eNewer = &amp;H4 Or &amp;H8 = &amp;HC, and one difference is tested with And, as in
    ''' (Differ And FileDifferences.eSize) &lt;&gt; 0.
    ''' </summary>
    <Flags()> _
    Public Enum FileDifferences
        eMismatch = &H1                         'Default if files are different by an unknown difference.
        eMultChanges = &H2                      'Files have had multiple changes since last cycle.
        eSize = &H4                             'Files have diff sizes.
        eNewer = &H8                            'Source file is newer than Destination
        eOlder = &H10                           'Destination file is newer than Source.
        eDeleted = &H20                         'File does not exist in SyncDB for this root path.
        eChanged = &H40                         'File has changed since last time
        eAttr = &H80                            'Destination file attributes are different than Source file
        eCase = &H100                           'File has case sensitive change in name
        eDate = &H200                           'File times are diff
        eSecurity = &H400                       'File Security is diff
        eEncrypted = &H800                      'File is encrypted and other file is not
        eShare = &H1000                         'File is shared
    End Enum

    ''' <summary>
    ''' Every assignment is logged while the log is active, even when the value does not change.
    ''' DeleteObsoleteNodes reads this to drop its 10-minute limit when the mode is ePurgeManual.
    ''' </summary>
    Public Property SyncRunMode() As SyncRunModes
        Get
            Return m_SyncRunMode
        End Get
        Set(ByVal value As SyncRunModes)
            m_SyncRunMode = value
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("SyncRunMode=" & m_SyncRunMode.ToString, True)
        End Set
    End Property

    ''' <summary>
    ''' STAThread puts the startup thread in a single-threaded COM apartment. A False from AppInit
    ''' ends Main without entering SyncWatch.Mainline, and any exception escaping initialization or
    ''' the main loop is reported through AssertDebugNotify before Main returns.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        Try
            ' GetNewTokenID compares against this exact name, so only this thread draws new token
            ' numbers; renaming it here alone would stop all token allocation.
            Thread.CurrentThread.Name = "Main Thread"
            Dim Initializer As New AppInitializeSyncFiles
            If Initializer.AppInit() Then
                ' Releasing the initializer before the long-running Mainline lets it be collected
                ' while the main loop runs.
                Initializer = Nothing
                SyncWatch.Mainline()
            End If
        Catch ex As Exception
            AssertDebugNotify(ex)
        End Try
    End Sub

    'This is the major internal call to cause agents to initiate.  Forceattempt is true when we are not
    'testing to see if it is time for a retry, but when it is time to look for work or when we are going
    'to take specific action to attempt connecting to agents.
    Sub LookForAgentsWantingStatus(Optional ByRef ForceAttempt As Boolean = False)
        ' Shared entry point for starting agent status checks. Both early exits come before
        ' SPI_RoutinePush, so no matching pop is owed for them.
        If TerminateProg Then Return

        'If ForceAttempt is not true, AND AT THE SAME TIME NextSchedConnect is not earlier than the current time, then just exit
        If NextSchedConnect >= Date.UtcNow AndAlso Not ForceAttempt Then Exit Sub
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.LookForAgentsWantingStatus")
            ' The next connect time is moved forward before the agent lookup, so a lookup that
            ' throws still waits the full 10 minutes before the next unforced attempt.
            NextSchedConnect = DateAdd(DateInterval.Minute, 10, Date.UtcNow)
            cSyncAsyncMsgs.FindActiveAgentsInDB()

            'Check to see if Status Update is needed.
            Progress.CheckIfStatusTimerIsNeeded()
        Catch ex As Exception
            AssertDebugNotify(ex, , MsgBoxStyle.Exclamation)
        End Try
        ' Reached after success and after failure, because the Catch block swallows the exception.
        cSPI.SPI_RoutinePop(nItem)
    End Sub

    'This routine compares attributes with a bitwise XOR and masks the bits that are relevant.
    'If the file is from a non-Windows system, then the extended attributes that are specific to that system are tested too.
    Function CompareAttr(ByVal Attr1 As FileAttributes, ByVal Attr2 As FileAttributes, Optional ByRef CompareArchive As Boolean = False, Optional ByRef CompareCompression As Boolean = False) As Integer
        If CompareArchive Then
            If CompareCompression Then
                CompareAttr = (Attr1 Xor Attr2) And &HFFFF0837
            Else
                CompareAttr = (Attr1 Xor Attr2) And &HFFFF0037
            End If
        Else
            If CompareCompression Then
                CompareAttr = (Attr1 Xor Attr2) And &HFFFF0817
            Else
                CompareAttr = (Attr1 Xor Attr2) And &HFFFF0017
            End If
        End If

        ' When only one side carries the &H40000000 extended flag, the upper half is dropped only
        ' if that side is Attr2, so argument order matters. Example: Attr1 = &H1, Attr2 =
        ' &H40010001 gives XOR &H40010000, cut to 0, a match; swapped, the same XOR stays nonzero,
        ' a mismatch.
        If (Attr1 And &H40000000) <> (Attr2 And &H40000000) Then        'If only one file has extended attributes defined then...
            If (Attr1 And &H40000000) = 0 Then                          'If the first file has no extended attributes,
                'then only the windows portion of the attributes is compared.
                CompareAttr = CompareAttr And &HFFFF
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps only the low 16 bits, dropping the extended flag and extended bits, e.g.
    ''' &amp;H40010021 becomes &amp;H21.
    ''' </summary>
    Function AttrWindowsOnly(ByRef Attr As FileAttributes) As FileAttributes
        AttrWindowsOnly = Attr And &HFFFF
    End Function

    ''' <summary>
    ''' Converts the extended bits &amp;H10000 through &amp;H800000 into NWExtendedAttibutes values,
    ''' one bit at a time. It returns -1 when the &amp;H40000000 flag is absent, which AttrCombine
    ''' treats as no extended attributes; a flagged word with none of those eight bits returns 0,
    ''' which is not the same as -1. AttrCombine maps the same eight bit positions back.
    ''' </summary>
    Function AttrExtendedOnly(ByVal Attr As FileAttributes) As NWExtendedAttibutes
        AttrExtendedOnly = 0
        ' Relies on a nonzero And result converting to True; the flag bit alone picks the branch.
        If (Attr And &H40000000) Then               ' If this is a NetWare File then...
            If (Attr And &H10000) <> 0 Then       'Converted NetWare attribute flag
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWCompress
            End If
            If (Attr And &H20000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWSalvage
            End If
            If (Attr And &H40000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWMigrated
            End If
            If (Attr And &H80000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWCopyInhibt
            End If
            If (Attr And &H100000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWDTI
            End If
            If (Attr And &H200000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWReadAudit
            End If
            If (Attr And &H400000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWImmPurge
            End If
            If (Attr And &H800000) <> 0 Then
                AttrExtendedOnly = AttrExtendedOnly Or NWExtendedAttibutes.eNWWriteAudit
            End If
        Else
            AttrExtendedOnly = -1
        End If
    End Function
    ''' <summary>
    ''' Reverse of AttrExtendedOnly: ExtAttr = -1 returns Attr untouched and without the flag; any
    ''' other value sets the &amp;H40000000 flag and ORs in one bit per NWExtendedAttibutes member
    ''' present. Bits already set in Attr are never cleared. Example: Attr = &amp;H21 with ExtAttr
    ''' holding only eNWSalvage gives &amp;H40020021, and ExtAttr = 0 gives &amp;H40000021.
    ''' </summary>
    Function AttrCombine(ByVal Attr As FileAttributes, ByVal ExtAttr As Integer) As FileAttributes
        If ExtAttr = -1 Then
            'Return only the original windows bits if there are no extended properties
            AttrCombine = Attr
        Else
            AttrCombine = CType(CType(Attr, Integer) Or &H40000000, FileAttributes)
            If ExtAttr And NWExtendedAttibutes.eNWCompress Then     'Set the converted NetWare attribute flag
                AttrCombine = AttrCombine Or CType(&H10000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWSalvage Then
                AttrCombine = AttrCombine Or CType(&H20000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWMigrated Then
                AttrCombine = AttrCombine Or CType(&H40000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWCopyInhibt Then
                AttrCombine = AttrCombine Or CType(&H80000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWDTI Then
                AttrCombine = AttrCombine Or CType(&H100000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWReadAudit Then
                AttrCombine = AttrCombine Or CType(&H200000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWImmPurge Then
                AttrCombine = AttrCombine Or CType(&H400000, FileAttributes)
            End If
            If ExtAttr And NWExtendedAttibutes.eNWWriteAudit Then
                AttrCombine = AttrCombine Or CType(&H800000, FileAttributes)
            End If
        End If
    End Function

    ''' <summary>
    ''' Treats both IntPtr.Zero and -1 as failure; ToInt64 sign-extends, so -1 is caught in 32-bit
    ''' and 64-bit processes alike. The error is raised through cSPI.SPI_ApiRaise with the negated
    ''' cSPI.SPIErr_Number.
    ''' </summary>
    Public Sub ValidateHandle(ByVal Handle As IntPtr, ByVal ErrSource As String, Optional ByVal ErrDesc As String = "")
        If (Handle = IntPtr.Zero) OrElse (Handle.ToInt64 = -1) Then        'Compare with an invalid handle
            cSPI.SPI_ApiRaise(-cSPI.SPIErr_Number, ErrSource, ErrDesc)
        End If
    End Sub
    ''' <summary>
    ''' Err.LastDllError holds the error of the latest platform call declared with SetLastError, so
    ''' this must run straight after the API call it checks, before any other such call replaces the
    ''' value.
    ''' </summary>
    Public Sub ValidateSuccess(ByVal ReturnCode As Boolean, ByVal ErrSource As String, Optional ByVal ErrDesc As String = "")
        If Not ReturnCode Then
            'Since we are raising only for API errors, use the API error code from the DLL
            cSPI.SPI_ApiRaise(Err.LastDllError, ErrSource, ErrDesc)
        End If
    End Sub

    ''' <summary>
    ''' Works in two modes. With SetValue False it counts elements equal to Value; with SetValue
    ''' True it overwrites each element that differs from Value and counts the overwrites. A
    ''' positive NumValuesSaught stops the scan once the count reaches it. Example: {True, False,
    ''' False, True} with Value False counts 2, or 1 with NumValuesSaught = 1; in set mode with
    ''' Value True it changes two elements and returns 2. Arrays are reference types, so the
    ''' caller's array sees the writes even though the parameter is ByVal.
    ''' </summary>
    Function ScanArrayBOOL(ByVal ArrayBOOL() As Boolean, ByVal Value As Boolean, Optional ByVal NumValuesSaught As Integer = 0, Optional ByVal SetValue As Boolean = False) As Integer

        Dim Idx As Integer
        Dim FoundCount As Integer = 0

        For Idx = LBound(ArrayBOOL) To UBound(ArrayBOOL)
            If ArrayBOOL(Idx) = Value And Not SetValue Then
                FoundCount = FoundCount + 1
            ElseIf ArrayBOOL(Idx) <> Value And SetValue Then
                ArrayBOOL(Idx) = Value
                FoundCount = FoundCount + 1
            End If
            If (NumValuesSaught > 0) And (NumValuesSaught = FoundCount) Then Exit For
        Next
        ScanArrayBOOL = FoundCount
    End Function

    Delegate Sub DelRasDialFunc1(ByVal hRasConn As IntPtr, ByVal unMsg As Integer, ByVal RasCS As Integer, ByVal dwError As Integer, ByVal dwExtendedError As Integer)
    ''' <summary>
    ''' Status and error notifier for a RAS dial on the current relation: it finds the root whose
    ''' hRAS matches the handle and records the state there, then either turns the error codes into
    ''' a logged message and hangs up, or logs a progress text for the connection state and shows it
    ''' in the progress dialog.
    ''' </summary>
    Sub RasDialFunc1(ByVal hRasConn As IntPtr, ByVal unMsg As Integer, ByVal RasCS As Integer, ByVal dwError As Integer, ByVal dwExtendedError As Integer)
        Dim Desc As String
        Dim hr As Integer
        Dim iRel As Integer
        Dim RelIdx As Integer
        Dim ErrMsgBase As String
        Dim ErrMsg As String = ""
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.RasDialFunc1")

            'Get the description of the RAS connection from the handle given to use by the API by using the Connection ID
            For iRel = 1 To Rel.Roots.Count
                ' The first root with this handle wins; RelIdx stays 0 when none matches.
                If Rel.Roots.Item(iRel).hRAS = hRasConn Then
                    ' Record the state of RAS for this particular root path and relation.
                    Rel.Roots.Item(iRel).RasLastState = CType(RasCS, MSPIRas.RasConnStates)
                    RelIdx = iRel
                    Exit For
                End If
            Next

            ' With no matching root the description falls back to message 112, and the error
            ' details below are logged but not stored on any root.
            If RelIdx = 0 Then
                Desc = SPI_Msg(112)    ' Use "Unknown connection"
            Else
                Desc = Rel.Roots.Item(RelIdx).RasEntryName           'Get the name from the connection items entry name
            End If

            'If there is an Error, then Hang up and display the error on the Status line.
            If dwError <> 0 Then
                ' Text lookup order is the RAS error table first, then the general API error
                ' decoder; an empty result from both adds nothing to the message.
                ErrMsg = MSPIRas.SPI_RasErrString(dwError)
                If ErrMsg = "" Then                 ' Use API String if RAS has no message
                    ErrMsg = cSPI.SPI_DecodeAPIError(CType(dwError, APIErrors))
                End If
                If ErrMsg <> "" Then
                    ErrMsg = ErrMsg & vbCrLf
                End If
                ' hRasConn is a ByVal copy, so zeroing it affects only this call: it keeps the
                ' extended-error branch and the Catch block from hanging up the same connection
                ' again.
                hr = MSPIRas.SPI_RasHangUp(hRasConn)
                hRasConn = IntPtr.Zero        'Clear handle to allow a recall to the API
            End If
            ' ErrMsgBase keeps the dwError text while ErrMsg is reused for the extended error; the
            ' two are joined next, each ending in a line break.
            ErrMsgBase = ErrMsg
            If dwExtendedError <> 0 Then
                ErrMsg = MSPIRas.SPI_RasErrString(dwExtendedError)
                If ErrMsg = "" Then                 ' Use API String if RAS has no message
                    ErrMsg = cSPI.SPI_DecodeAPIError(CType(dwExtendedError, APIErrors))
                End If
                If ErrMsg <> "" Then
                    ErrMsg = ErrMsg & vbCrLf
                End If

                If hRasConn <> IntPtr.Zero Then
                    hr = MSPIRas.SPI_RasHangUp(hRasConn)     'Hang up unless it was already done.
                    hRasConn = IntPtr.Zero        'Clear handle to allow a recall to the API
                End If
            End If

            ErrMsgBase = ErrMsgBase & ErrMsg
            If Len(ErrMsgBase) > 0 Then
                ' Message 366 serves as a format string with the connection description in slot
                ' {0}, followed by the collected error lines.
                ErrMsg = SPI_Msg(366) & vbCrLf
                ErrMsg = String.Format(ErrMsg, Desc) & ErrMsgBase
                cSyncCommon.LogEvent(50, 105, ErrMsg)

                ' Save the RAS error and descriptions for possible later display
                If RelIdx > 0 Then
                    ' Kept on the root so the error can be shown later; stored only when the
                    ' handle matched a root.
                    Rel.Roots.Item(RelIdx).RasErrorNum = dwError
                    Rel.Roots.Item(RelIdx).RasErrorStr = ErrMsg
                End If
                cSPI.cSPILog.InsertMsg(ErrMsg, True)
            Else
                'Display Connection Status to User

                ErrMsg = ""
                ' States without a message leave ErrMsg empty; it still goes to the log, but the
                ' progress dialog is only updated for non-empty text.
                Select Case RasCS
                    Case MSPIRas.RasConnStates.RASCS_OpenPort
                        ErrMsg = "RAS is opening port..."
                    Case MSPIRas.RasConnStates.RASCS_PortOpened
                        ErrMsg = "Port opened."
                    Case MSPIRas.RasConnStates.RASCS_ConnectDevice
                        ErrMsg = String.Format("Connecting with {0}...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_DeviceConnected
                        ErrMsg = String.Format("Connected with {0}. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_AllDevicesConnected
                        ErrMsg = String.Format("Connection established with {0}. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_Authenticate
                        ErrMsg = String.Format("{0} is authenticating...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_AuthNotify, MSPIRas.RasConnStates.RASCS_AuthRetry, MSPIRas.RasConnStates.RASCS_AuthCallback, _
                         MSPIRas.RasConnStates.RASCS_AuthChangePassword, MSPIRas.RasConnStates.RASCS_AuthProject, MSPIRas.RasConnStates.RASCS_AuthLinkSpeed, _
                         MSPIRas.RasConnStates.RASCS_AuthAck
                        ' No status message for these states
                    Case MSPIRas.RasConnStates.RASCS_ReAuthenticate
                        ErrMsg = String.Format("{0} is authenticating...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_Authenticated
                        ErrMsg = String.Format("{0} has authenticated. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_PrepareForCallback
                        ErrMsg = String.Format("Disconnecting from {0}...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_WaitForModemReset
                        ErrMsg = "Resetting modem..."
                    Case MSPIRas.RasConnStates.RASCS_WaitForCallback
                        ErrMsg = String.Format("Waiting for callback from {0}. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_Projected
                        ' No status message for this state
                    Case MSPIRas.RasConnStates.RASCS_StartAuthentication
                        ErrMsg = String.Format("{0} is authenticating... ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_CallbackComplete
                        ' No status message for this state
                    Case MSPIRas.RasConnStates.RASCS_LogonNetwork
                        ErrMsg = String.Format("Logging on to {0}...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_SubEntryConnected
                        ErrMsg = String.Format("{0} sub-entry connected. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_SubEntryDisconnected
                        ErrMsg = String.Format("{0} sub-entry disconnected. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_Interactive
                        ' No status message for this state
                    Case MSPIRas.RasConnStates.RASCS_RetryAuthentication
                        ErrMsg = String.Format("{0} is retrying authentication...", Desc)
                    Case MSPIRas.RasConnStates.RASCS_CallbackSetByCaller
                        ErrMsg = String.Format("Established callback with {0}. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_PasswordExpired
                        ErrMsg = "Password has expired, disconnecting."
                        dwError = -1                            ' Force an error status to disconnect.
                    Case MSPIRas.RasConnStates.RASCS_Connected
                        ErrMsg = String.Format("Connected with {0}. ", Desc)
                    Case MSPIRas.RasConnStates.RASCS_Disconnected
                        ErrMsg = String.Format("Disconnected from {0}. ", Desc)
                End Select

                cSPI.cSPILog.InsertMsg(ErrMsg, True)
                ' Insert message in the progress dialog box.
                If ErrMsg <> "" And Not Progress Is Nothing Then
                    Progress.StartInitTask(ErrMsg)
                End If
            End If

        Catch ex As Exception
            ' An unexpected failure also hangs up the connection, unless an earlier branch already
            ' did so.
            SPI_AssertErrAttach(ex)
            If hRasConn <> IntPtr.Zero Then
                hr = MSPIRas.SPI_RasHangUp(hRasConn)     'Hang up unless it was already done.
            End If
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try

    End Sub

    ''' <summary>
    ''' Linear search of Ras(1..UBound); returns 0, the function's default, for IntPtr.Zero or when
    ''' no slot holds the handle.
    ''' </summary>
    Function RasConnectionFind(ByVal hRAS As IntPtr) As Integer
        Dim idx As Integer
        Dim RasCount As Integer

        If hRAS = IntPtr.Zero Then Exit Function

        RasCount = UBound(Ras)
        For idx = 1 To RasCount
            If Ras(idx).Handle = hRAS Then
                RasConnectionFind = idx
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Adds the handle only when it is absent. The return value is the existing index for a
    ''' duplicate handle but 0 after appending, so a caller that needs the new slot's index must
    ''' read UBound(Ras).
    ''' </summary>
    Function RasConnectionAdd(ByVal hRAS As IntPtr, ByVal sName As String) As Integer

        Dim idx As Integer

        idx = RasConnectionFind(hRAS)
        If idx <= 0 Then
            ReDim Preserve Ras(UBound(Ras) + 1)
            Ras(UBound(Ras)).Handle = hRAS
            Ras(UBound(Ras)).Name = sName
        End If
        Return idx
    End Function

    ''' <summary>
    ''' Shifts every later entry down one slot and blanks the last slot with RasX; the array is not
    ''' shrunk. Example: slots 1 to 3 holding A, B, C become B, C, blank after removing A. Blank
    ''' slots keep Handle IntPtr.Zero and can never be found, but RasConnectionAdd still appends
    ''' past them, so UBound(Ras) only grows.
    ''' </summary>
    Sub RasConnectionRemove(ByRef hRAS As IntPtr)
        Dim idx As Integer
        Dim idx2 As Integer

        idx = RasConnectionFind(hRAS)
        If idx = 0 Then Exit Sub
        Ras(idx) = RasX
        For idx2 = idx To UBound(Ras) - 1
            Ras(idx2) = Ras(idx2 + 1) 'Move each connection down.
        Next
        Ras(UBound(Ras)) = RasX
    End Sub

    ' ********************
    ' ** MISCELLANEOUS  **
    ' ********************

    Public Function IsArchiveFile(ByRef FileName As String) As Boolean
        'This function tests the file name to see if it is in the form of *~NNNNT.~~A
        'where NNNN is a 4 digit decimal version and T is the archive type letter.

        If Len(FileName) > 10 Then
            ' Archive names end in a fixed 10-character suffix: '~' at Len-9, four version
            ' characters at Len-8 to Len-5, the type letter at Len-4 and '.~~A' in the last four;
            ' Len > 10 demands at least one character of real name. Example:
            ' 'report.doc~0012F.~~A' has length 20, with '~' at 11, '0012' at 12 to 15 and 'F' at
            ' 16. The type letter is not checked here, and the function returns False, its
            ' default, when any test fails.
            If Right(FileName, 4) = ".~~A" Then     'The last 4 chars of the file name indicate an archive file
                If Mid(FileName, Len(FileName) - 10 + 1, 1) = "~" Then        'The version is preceded by a ~
                    ' IsNumeric on those four characters decides the result; it is not a strict
                    ' digit-by-digit test.
                    IsArchiveFile = IsNumeric(Mid(FileName, Len(FileName) - 10 + 2, 4))       'This is the numeric version number
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Assumes the name already passed IsArchiveFile: it drops the last 10 characters, so
    ''' 'report.doc~0012F.~~A' gives 'report.doc', and a name shorter than 10 characters makes Left
    ''' throw.
    ''' </summary>
    Public Function ArchiveExtractName(ByRef FileName As String) As String
        '   PURPOSE:    To extract the actual file name from the Archive style file name in the form of *~NNNNT.~~A
        ArchiveExtractName = Left(FileName, Len(FileName) - 10)
    End Function
    ''' <summary>
    ''' Reads the four characters starting at Len-8, e.g. '0012' becomes 12.
    ''' </summary>
    Public Function ArchiveExtractVersion(ByRef FileName As String) As Integer
        '   PURPOSE:    To extract the version # from the Archive style file name in the form of *~NNNNT.~~A
        ArchiveExtractVersion = CInt(Mid(FileName, Len(FileName) - 8, 4))
    End Function
    ''' <summary>
    ''' The letter at Len-4 maps to its ArchInternalTypes member; the comparison is case-sensitive,
    ''' and any other letter falls through the If chain and returns the enum's default value.
    ''' </summary>
    Public Function ArchiveExtractType(ByRef FileName As String) As ArchInternalTypes
        '   PURPOSE:    To extract the archive type letter from the Archive style file name in the form of *~NNNNT.~~A
        Dim TypeChar As String
        TypeChar = Mid(FileName, Len(FileName) - 4, 1)
        If TypeChar = "F" Then
            Return ArchInternalTypes.eTypeF                       'This Is a full version backup copy
        ElseIf TypeChar = "A" Then
            Return ArchInternalTypes.eTypeA
        ElseIf TypeChar = "D" Then
            Return ArchInternalTypes.eTypeD
        ElseIf TypeChar = "C" Then
            Return ArchInternalTypes.eTypeC
        ElseIf TypeChar = "B" Then
            Return ArchInternalTypes.eTypeB
        ElseIf TypeChar = "R" Then
            Return ArchInternalTypes.eTypeR
        ElseIf TypeChar = "P" Then
            Return ArchInternalTypes.eTypeP
        End If
    End Function

    ' Build an archive file name by concatinating the name, version and code
    Public Function ArchiveBuildName(ByVal FileName As String, ByVal Version As Integer, ByVal ArchiveCode As ArchInternalTypes) As String
        ' Reverse of the Extract functions: the version is zero-padded to four digits, so
        ' ('a.txt', 12, eTypeF) gives 'a.txt~0012F.~~A'. Versions above 9999 produce five digits
        ' and no longer fit the fixed-width suffix, which ArchiveNextVersNbr avoids by wrapping;
        ' an ArchiveCode outside the listed cases leaves the letter empty and makes the name one
        ' character short.
        Dim Code As String = ""
        Select Case ArchiveCode
            Case ArchInternalTypes.eTypeF
                Code = "F"                       'This Is a full version backup copy
            Case ArchInternalTypes.eTypeA
                Code = "A"
            Case ArchInternalTypes.eTypeD
                Code = "D"
            Case ArchInternalTypes.eTypeC
                Code = "C"
            Case ArchInternalTypes.eTypeB
                Code = "B"
            Case ArchInternalTypes.eTypeR
                Code = "R"
            Case ArchInternalTypes.eTypeP
                Code = "P"
        End Select
        Return (FileName & "~" & Microsoft.VisualBasic.Compatibility.VB6.Support.Format(Version, "0000") & Code & ".~~A")
    End Function

    ''' <summary>
    ''' Wraps at 9999 so versions stay within the four-digit field: 9998 gives 9999, and 9999 or
    ''' anything above gives 1. This function never yields 0.
    ''' </summary>
    Function ArchiveNextVersNbr(ByRef CurrVersNbr As Integer) As Integer
        ' Increment to the next Archive Version #.
        If CurrVersNbr >= 9999 Then
            Return 1
        Else
            Return CurrVersNbr + 1
        End If
    End Function

    ''' <summary>
    ''' Polled by long-running loops. It returns True when SyncStatus already reaches StatusToTest
    ''' (default eRunCanceling), or when it has just applied a pending cancel request from
    ''' cSyncAsyncMsgs_Cancel; otherwise it returns False, including when a relation cancel is
    ''' dropped because Rel is not that relation.
    ''' </summary>
    Function IsJobCanceling(Optional ByRef StatusToTest As SyncStsTypes = SyncStsTypes.eRunCanceling) As Boolean
        Dim FromStatus As SyncStsTypes
        Dim RelativeId As Integer

        IsJobCanceling = False
        ' While a file named CrashSureSync.txt exists in the application folder, every call dumps
        ' the wrap trace and sets eRunAborting.
        If IO.File.Exists(cSPI.SPI_BackslashAtEnd(cSPI.SPI_GetAppPath(True)) & "CrashSureSync.txt") Then 'Test file forces the job to abort
            cSPI.cSPILog.DumpWrapTrace(True)
            cSyncCommon.SyncStatus = SyncStsTypes.eRunAborting
        End If
        If NeedIntervalCheck Then
            SyncWatch.ScanMonitorIntervals(True)
        End If
        ' Checked before the pending request, so a status already at or past StatusToTest returns
        ' True and leaves any queued request for a later call.
        If cSyncCommon.SyncStatus >= StatusToTest Then Return True
        If CancelRequestType <> SyncStsTypes.eNone Then
            FromStatus = CancelRequestType
            RelativeId = m_CancelRelationId
            ' The request is copied and cleared before it is acted on, so each request is handled
            ' once even if another arrives meanwhile.
            CancelRequestType = SyncStsTypes.eNone
            m_CancelRelationId = 0
            If Progress.WaitingForPreview Then Progress.WaitingForPreview = False
            If FromStatus = SyncStsTypes.eRunCanceling Then      'Preview cancel can go from Running Jobs thread or Cancel from Preview thread
                ' A relation cancel applies only to the relation in progress; the request is
                ' already cleared, so a mismatched cancel is dropped, not retried.
                If Rel Is Nothing OrElse Rel.Id <> RelativeId Then
                    cSPI.cSPILog.InsertMsg(String.Format("Ignoring request to cancel RelationId={0} because that Relation is not busy. ", RelativeId))
                    Exit Function
                End If
                ' Without SyncWatch the status is set directly; otherwise SyncWatch.CancelJob
                ' applies it.
                If SyncWatch Is Nothing Then
                    cSyncCommon.SyncStatus = SyncStsTypes.eRunCanceling          'Set the CancelStats right away if we are not running a job
                Else
                    SyncWatch.CancelJob(SyncStsTypes.eRunCanceling)
                End If
            Else                                                    'Aborts can only come in from live running jobs thread
                ' Abort requests are not checked against Rel and always apply.
                If SyncWatch Is Nothing Then
                    cSyncCommon.SyncStatus = SyncStsTypes.eRunAborting          'Set the CancelStats right away if we are not running a job
                Else
                    SyncWatch.CancelJob(SyncStsTypes.eRunAborting)
                End If
            End If
            Return True
        End If
    End Function

    'This routine is used for both Purge of Sync History and for root level Purge of the local Folder
    Function DeleteObsoleteNodes(ByVal RelId As Integer) As Integer

        ' Deletes node rows of relation RelId, with their FileActions and FileHistory rows, that
        ' no longer belong to the tree, and returns the number of database rows deleted across all
        ' three tables, not the node count. Phase one, skipped for relations with archive roots,
        ' removes child nodes whose parent has no matching FileActions row; phase two removes
        ' nodes whose parent node no longer exists. Each phase repeats until a pass deletes
        ' nothing, since removing one level can expose the next. Except in ePurgeManual mode it
        ' stops once this single 10-minute deadline passes, and it stops whenever IsJobCanceling
        ' is True, returning the partial total.
        Dim TimeoutTime As DateTime = Date.UtcNow.AddMinutes(10)
        Dim NodeTableX As New SyncDBLib.DBTables.NodesDataTable
        Dim TotalDeleted As Integer = 0 'Total number of records deleted in this run
        Dim NumDeleted As Integer    'Number of records deleted in this pass
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.DeleteObsoleteNodes")
            SPINodeItem.PurgeObsoleteNodes(True)    'Remove all Node items in memory that are missing a root path.

            ' Pending in-memory changes are saved first, so the direct SQL deletes below work on
            ' the saved state of the tables.
            SaveDBTables()

            ' Only those child sub nodes who have no direct file actions will be removed.
            If Not RelSet(RelSet.FindRelIndexFromId(RelId), False).HasArchiveRoots Then
                Dim SQLNodesForChildNodes As SqlCommand = Nothing
                Dim OleNodesForChildNodes As OleDbCommand = Nothing
                'This routine removes any child nodes below root paths that no longer have a child sub folder match.
                Do
                    'If we have run for at least 10 minutes or we have been canceled, then stop
                    If SyncRunMode <> SyncRunModes.ePurgeManual AndAlso Date.UtcNow > TimeoutTime Then Return TotalDeleted
                    ' Checked at the top of every pass; a cancel leaves the remaining obsolete
                    ' nodes for a later run.
                    If IsJobCanceling() Then Return TotalDeleted

                    NumDeleted = 0
                    'Jet 4.0 does not accept a Distinct or Group by with a Recordcount>1024.  Distinct is the only options when embedded in an IN clause
                    'So, to make it work for Jet 4.0, we cannot use it as an IN clause.
                    If cAdoNet.IsJet Then
                        ' Jet takes positional '?' parameters and SQL Server the named
                        ' @RelationId; the same value and name arrays go to both. Each pass loads
                        ' at most 200 nodes whose parent has no FileActions row named like the
                        ' node (file name plus a trailing backslash); nodes with ParentNodeId 0
                        ' are never selected.
                        cAdoNet.FillDataTable("Select top 200 Nodes.* From Nodes Left Join FileActions as F on F.NodeId = Nodes.ParentNodeId and (F.FileName + '\') = Nodes.NodeName and Nodes.RelationId = F.RelationId  Where Nodes.RelationId=?  and F.NodeId Is Null and Nodes.ParentNodeId <> 0", , , 1200, New Object() {RelId}, New String() {"@RelationId"}, False, NodeTableX, , SQLNodesForChildNodes, OleNodesForChildNodes, True)
                    ElseIf cAdoNet.IsSqlServer2005 Then
                        cAdoNet.FillDataTable("Select top 200 Nodes.* From Nodes Left Join FileActions as F on F.NodeId = Nodes.ParentNodeId and (F.FileName + '\') = Nodes.NodeName and Nodes.RelationId = F.RelationId  Where Nodes.RelationId=@RelationId and F.NodeId Is Null and Nodes.ParentNodeId <> 0 ", , , 1200, New Object() {RelId}, New String() {"@RelationId"}, False, NodeTableX, , SQLNodesForChildNodes, OleNodesForChildNodes, True)
                    Else
                        ' Other providers join on node and relation only, so here a node survives
                        ' whenever its parent has any FileActions row at all.
                        cAdoNet.FillDataTable("Select top 200 Nodes.* From Nodes Left Join FileActions as F on F.NodeId = Nodes.ParentNodeId and Nodes.RelationId = F.RelationId  Where Nodes.RelationId=@RelationId and F.NodeId Is Null and Nodes.ParentNodeId <> 0 ", , , 1200, New Object() {RelId}, New String() {"@RelationId"}, False, NodeTableX, , SQLNodesForChildNodes, OleNodesForChildNodes, True)
                    End If

                    ' Node ids are collected into a comma list and deleted in groups of 100: 230
                    ' rows give flushes at 100 and 200 inside the loop and a final flush of 30
                    ' after it.
                    If NodeTableX.Rows.Count > 0 Then
                        Dim Buf As New Text.StringBuilder(2048)

                        Dim NumInBuf As Integer
                        For Each NodeR As SyncDBLib.DBTables.NodesRow In NodeTableX.Rows
                            If Buf.Length > 0 Then Buf.Append(","c)
                            ' The matching row of the in-memory Nodes table is removed too, so the
                            ' cached table and the database agree.
                            Dim FN As SyncDBLib.DBTables.NodesRow = cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(RelId, NodeR.NodeId)
                            If FN IsNot Nothing Then
                                cSyncDBAccess.Tables.Nodes.RemoveNodesRow(FN)
                            End If
                            Buf.Append(NodeR.NodeId.ToString)
                            NumInBuf = NumInBuf + 1
                            ' Each group deletes history rows, then action rows, then the nodes
                            ' themselves, adding every ExecuteCmd row count to NumDeleted. The ids
                            ' are integers read from the database, joined with commas.
                            If NumInBuf >= 100 Then
                                If cAdoNet.IsJet Then
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                                Else
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                    NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                                End If
                                ' The buffer is emptied after each flush, so the deadline check
                                ' that follows never abandons ids already removed from memory.
                                Buf.Remove(0, Buf.Length)
                                NumInBuf = 0
                                'If we have run for at least 10 minutes or we have been canceled, then stop
                                If SyncRunMode <> SyncRunModes.ePurgeManual AndAlso Date.UtcNow > TimeoutTime Then Return TotalDeleted
                            End If
                        Next
                        If NumInBuf > 0 Then
                            If cAdoNet.IsJet Then
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                            Else
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                            End If
                            Buf.Remove(0, Buf.Length)
                            NumInBuf = 0
                        End If
                    End If
                    ' A pass that finds rows but deletes none also ends the loop, because the exit
                    ' test is on rows deleted, not rows found.
                    TotalDeleted = TotalDeleted + NumDeleted        'Add in the total purged count
                Loop Until NumDeleted = 0
            End If

            Dim SQLNodesForNodeId As SqlCommand = Nothing
            Dim OleNodesForNodeId As OleDbCommand = Nothing
            'This routine deletes the childern of obsolete nodes.
            Do
                'If we have run for at least 10 minutes or we have been canceled, then stop
                If SyncRunMode <> SyncRunModes.ePurgeManual AndAlso Date.UtcNow > TimeoutTime Then Return TotalDeleted
                If IsJobCanceling() Then Return TotalDeleted

                NumDeleted = 0
                If cAdoNet.IsJet Then
                    ' Orphan query: nodes whose ParentNodeId points to no node of the same
                    ' relation. There is no TOP limit, so one pass can handle every orphan at that
                    ' depth, and their children become orphans for the next pass.
                    cAdoNet.FillDataTable("Select Nodes.* From Nodes Left Join Nodes as P on P.NodeId = Nodes.ParentNodeId and Nodes.RelationId = P.RelationId Where Nodes.RelationId=? and P.NodeId Is Null and Nodes.ParentNodeId <> 0 ", , , 600, New Object() {RelId}, New String() {"@RelationId"}, False, NodeTableX, , SQLNodesForNodeId, OleNodesForNodeId, True)
                Else
                    cAdoNet.FillDataTable("Select Nodes.* From Nodes Left Join Nodes as P on P.NodeId = Nodes.ParentNodeId and Nodes.RelationId = P.RelationId Where Nodes.RelationId=@RelationId and P.NodeId Is Null and Nodes.ParentNodeId <> 0 ", , , 600, New Object() {RelId}, New String() {"@RelationId"}, False, NodeTableX, , SQLNodesForNodeId, OleNodesForNodeId, True)
                End If

                If NodeTableX.Rows.Count > 0 Then
                    Dim Buf As New Text.StringBuilder(2048)

                    Dim NumInBuf As Integer
                    For Each NodeR As SyncDBLib.DBTables.NodesRow In NodeTableX.Rows
                        If Buf.Length > 0 Then Buf.Append(","c)
                        Dim FN As SyncDBLib.DBTables.NodesRow = cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(RelId, NodeR.NodeId)
                        If FN IsNot Nothing Then
                            cSyncDBAccess.Tables.Nodes.RemoveNodesRow(FN)
                        End If
                        Buf.Append(NodeR.NodeId.ToString)
                        NumInBuf = NumInBuf + 1
                        If NumInBuf >= 100 Then
                            If cAdoNet.IsJet Then
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                            Else
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                                NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                            End If
                            Buf.Remove(0, Buf.Length)
                            NumInBuf = 0
                            'If we have run for at least 10 minutes or we have been canceled, then stop
                            If SyncRunMode <> SyncRunModes.ePurgeManual AndAlso Date.UtcNow > TimeoutTime Then Return TotalDeleted
                        End If
                    Next
                    If NumInBuf > 0 Then
                        If cAdoNet.IsJet Then
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                        Else
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelId & " and H.NodeId in (" & Buf.ToString & ")")
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelId & " and F.NodeId in (" & Buf.ToString & ")")
                            NumDeleted = NumDeleted + cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelId & " and N.NodeId in (" & Buf.ToString & ")")
                        End If
                        Buf.Remove(0, Buf.Length)
                        NumInBuf = 0
                    End If
                End If
                TotalDeleted = TotalDeleted + NumDeleted        'Add in the total purged count
            Loop Until NumDeleted = 0

        Catch ex As Exception
            ' Errors are reported and swallowed; the function still returns the rows deleted so
            ' far.
            AssertDebugNotify(ex, , MsgBoxStyle.Exclamation)
        Finally
            If NodeTableX IsNot Nothing Then
                NodeTableX.Dispose() ' Member objects must be explicitly disposed
                NodeTableX = Nothing
            End If

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("{0} total records deleted. ", TotalDeleted))
            cSPI.SPI_RoutinePop(nItem)
        End Try
        Return TotalDeleted
    End Function

    ''' <summary>
    ''' Fills a property-change message from a schedule row: NextExecution, the page type
    ''' (eMonitorInterval when ScheduleType is 1, eSchedule otherwise), the name length and a single
    ''' status flag. LenObjName counts UTF-16 bytes plus a terminating null, e.g. a 5-character name
    ''' gives (5 + 1) * 2 = 12.
    ''' </summary>
    Private Sub SetChangeStatusFlags(ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow, ByRef ObjChanges As AgentMsg_PropertyChange)

        Try
            ObjChanges.NextExecution = ScheduleItem.NextExecution
            ObjChanges.PropertyType = PropertyPageTypes.eSchedule
            If ScheduleItem.ScheduleType = 1 Then
                ObjChanges.PropertyType = PropertyPageTypes.eMonitorInterval
            End If
            ObjChanges.LenObjName = (Len(ScheduleItem.ScheduleName) + 1) * 2   'Get number of bytes and include the terminating null
            'Remove any existing status flags to avoid conflicts
            ObjChanges.Flags = ObjChanges.Flags And Not (SyncPropFlags.gblnRunning Or SyncPropFlags.gblnActive Or SyncPropFlags.gblnStatusBacklogged Or SyncPropFlags.gblnStatusHolding Or SyncPropFlags.gblnDisabled)
            ' Exactly one status flag is set after the clearing step above; 'D' and 'M' share
            ' gblnDisabled, and any other letter, an empty status included, counts as active.
            Select Case ScheduleItem.Status
                Case "H" 'Holding
                    ObjChanges.Flags = ObjChanges.Flags Or SyncPropFlags.gblnStatusHolding
                Case "B" 'Backlogged
                    ObjChanges.Flags = ObjChanges.Flags Or SyncPropFlags.gblnStatusBacklogged
                Case "D", "M" 'Disabled, or Schedule For Manual Execution only
                    ObjChanges.Flags = ObjChanges.Flags Or SyncPropFlags.gblnDisabled
                Case "R"
                    ObjChanges.Flags = ObjChanges.Flags Or SyncPropFlags.gblnRunning
                Case Else
                    '   This is the default which is the Active status
                    ObjChanges.Flags = ObjChanges.Flags Or SyncPropFlags.gblnActive
            End Select

        Catch ex As Exception
            AssertDebugNotify(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Opens the SyncDB, points the SQL data adapters at the hidden form's designer adapters, and
    ''' makes every adapter command use cAdoNet's current connection; for databases other than SQL
    ''' Server it first builds matching OleDb adapters by converting the SQL commands. Table adapter
    ''' setup runs only on the first call, then the configuration tables are filled with constraint
    ''' checking off, and constraints stay off when this returns. Errors are reported with up to
    ''' four row errors per table and are not rethrown.
    ''' </summary>
    Sub LoadDBTables()

        ' Locals
        Dim Idx As Integer
        Dim nItem As Integer

        ' Static, so the value survives between calls and DataAdapterInit runs only on the first
        ' call.
        Static TablesInitialized As Boolean

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.LoadDBTables")

            ' Make a connection to the SyncDB
            cAdoNet.OpenDatabase("", False, True)

            ' Use the data adapters of the hidden form
            cSyncDBAccess.daSQLSchedules = Hidden.FdaSQLSchedules
            cSyncDBAccess.daSQLRelationRoots = Hidden.FdaSQLRelationRoots
            cSyncDBAccess.daSQLAgentLogons = Hidden.FdaSQLAgentLogons
            cSyncDBAccess.daSQLQueue = Hidden.FdaSQLQueue
            cSyncDBAccess.daSQLNodes = Hidden.FdaSQLNodes
            cSyncDBAccess.daSQLFileActions = Hidden.FdaSQLFileActions
            cSyncDBAccess.daSQLFileHistory = Hidden.FdaSQLFileHistory
            cSyncDBAccess.daSQLSPI_Control = Hidden.FdaSQLSPI_Control
            'This code fixes up any old SyncDBs that have smaller path limits
            If cAdoNet.IsSqlServer Then
                cSyncDBAccess.Tables.Queue.Columns("QItemSubPath").MaxLength = 400
                ' The RelationRoots update command is the marker for all seven SQL adapters: when
                ' it already uses the current connection, none are rewired. An adapter added to
                ' this list must go inside this block, or it keeps its old connection.
                If Not Object.Equals(cSyncDBAccess.daSQLRelationRoots.UpdateCommand.Connection, cAdoNet.SQLDBConnection) Then
                    cSyncDBAccess.daSQLSchedules.SelectCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.UpdateCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.InsertCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLRelationRoots.SelectCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLRelationRoots.UpdateCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLRelationRoots.InsertCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLRelationRoots.DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    With cSyncDBAccess.daSQLQueue
                        .SelectCommand.Connection = cAdoNet.SQLDBConnection
                        .UpdateCommand.Connection = cAdoNet.SQLDBConnection
                        .InsertCommand.Connection = cAdoNet.SQLDBConnection
                        .DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    End With
                    With cSyncDBAccess.daSQLNodes
                        .SelectCommand.Connection = cAdoNet.SQLDBConnection
                        .UpdateCommand.Connection = cAdoNet.SQLDBConnection
                        .InsertCommand.Connection = cAdoNet.SQLDBConnection
                        .DeleteCommand.Connection = cAdoNet.SQLDBConnection

                    End With
                    With cSyncDBAccess.daSQLFileActions
                        .SelectCommand.Connection = cAdoNet.SQLDBConnection
                        .UpdateCommand.Connection = cAdoNet.SQLDBConnection
                        .InsertCommand.Connection = cAdoNet.SQLDBConnection
                        .DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    End With
                    With cSyncDBAccess.daSQLFileHistory
                        .SelectCommand.Connection = cAdoNet.SQLDBConnection
                        .UpdateCommand.Connection = cAdoNet.SQLDBConnection
                        .InsertCommand.Connection = cAdoNet.SQLDBConnection
                        .DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    End With
                    cSyncDBAccess.daSQLAgentLogons.SelectCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLAgentLogons.UpdateCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLAgentLogons.InsertCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLAgentLogons.DeleteCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSPI_Control.SelectCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSPI_Control.UpdateCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSPI_Control.InsertCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSPI_Control.DeleteCommand.Connection = cAdoNet.SQLDBConnection
                End If
            Else
                ' daOleRelationRoots being Nothing marks the OleDb adapters as not yet built; they
                ' are built once from the SQL adapters' commands, and later calls only rewire
                ' their connections.
                If cSyncDBAccess.daOleRelationRoots Is Nothing Then
                    cSyncDBAccess.daOleSchedules = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.SelectCommand, cSyncDBAccess.daSQLSchedules.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.UpdateCommand, cSyncDBAccess.daSQLSchedules.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.InsertCommand, cSyncDBAccess.daSQLSchedules.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.DeleteCommand, cSyncDBAccess.daSQLSchedules.DeleteCommand)

                    cSyncDBAccess.daOleRelationRoots = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleRelationRoots.SelectCommand, cSyncDBAccess.daSQLRelationRoots.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleRelationRoots.UpdateCommand, cSyncDBAccess.daSQLRelationRoots.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleRelationRoots.InsertCommand, cSyncDBAccess.daSQLRelationRoots.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleRelationRoots.DeleteCommand, cSyncDBAccess.daSQLRelationRoots.DeleteCommand)

                    ' This fixes a problem for the JET Oledb driver which does not handle column names that are reserved words.  In this case, "Compression" needs to be enclosed in square brackets.
                    If cSyncDBAccess.daOleRelationRoots.SelectCommand.CommandText.IndexOf("[Compression]") < 0 Then
                        cSyncDBAccess.daOleRelationRoots.SelectCommand.CommandText = Replace(cSyncDBAccess.daOleRelationRoots.SelectCommand.CommandText, "Compression", "[Compression]")
                        cSyncDBAccess.daOleRelationRoots.UpdateCommand.CommandText = Replace(cSyncDBAccess.daOleRelationRoots.UpdateCommand.CommandText, "Compression", "[Compression]")
                        cSyncDBAccess.daOleRelationRoots.InsertCommand.CommandText = Replace(cSyncDBAccess.daOleRelationRoots.InsertCommand.CommandText, "Compression", "[Compression]")
                    End If


                    cSyncDBAccess.daOleQueue = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleQueue.SelectCommand, cSyncDBAccess.daSQLQueue.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleQueue.UpdateCommand, cSyncDBAccess.daSQLQueue.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleQueue.InsertCommand, cSyncDBAccess.daSQLQueue.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleQueue.DeleteCommand, cSyncDBAccess.daSQLQueue.DeleteCommand)

                    cSyncDBAccess.daOleNodes = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleNodes.SelectCommand, cSyncDBAccess.daSQLNodes.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleNodes.UpdateCommand, cSyncDBAccess.daSQLNodes.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleNodes.InsertCommand, cSyncDBAccess.daSQLNodes.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleNodes.DeleteCommand, cSyncDBAccess.daSQLNodes.DeleteCommand)

                    cSyncDBAccess.daOleFileActions = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileActions.SelectCommand, cSyncDBAccess.daSQLFileActions.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileActions.UpdateCommand, cSyncDBAccess.daSQLFileActions.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileActions.InsertCommand, cSyncDBAccess.daSQLFileActions.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileActions.DeleteCommand, cSyncDBAccess.daSQLFileActions.DeleteCommand)

                    cSyncDBAccess.daOleFileHistory = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileHistory.SelectCommand, cSyncDBAccess.daSQLFileHistory.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileHistory.UpdateCommand, cSyncDBAccess.daSQLFileHistory.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileHistory.InsertCommand, cSyncDBAccess.daSQLFileHistory.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleFileHistory.DeleteCommand, cSyncDBAccess.daSQLFileHistory.DeleteCommand)

                    cSyncDBAccess.daOleAgentLogons = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleAgentLogons.SelectCommand, cSyncDBAccess.daSQLAgentLogons.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleAgentLogons.UpdateCommand, cSyncDBAccess.daSQLAgentLogons.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleAgentLogons.InsertCommand, cSyncDBAccess.daSQLAgentLogons.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleAgentLogons.DeleteCommand, cSyncDBAccess.daSQLAgentLogons.DeleteCommand)

                    cSyncDBAccess.daOleSPI_Control = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSPI_Control.SelectCommand, cSyncDBAccess.daSQLSPI_Control.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSPI_Control.UpdateCommand, cSyncDBAccess.daSQLSPI_Control.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSPI_Control.InsertCommand, cSyncDBAccess.daSQLSPI_Control.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSPI_Control.DeleteCommand, cSyncDBAccess.daSQLSPI_Control.DeleteCommand)
                End If
                ' Same marker rule as the SQL branch, using the OleDb RelationRoots update
                ' command.
                If Not Object.Equals(cSyncDBAccess.daOleRelationRoots.UpdateCommand.Connection, cAdoNet.OleDBConnection) Then
                    cSyncDBAccess.daOleSchedules.SelectCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.UpdateCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.InsertCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.DeleteCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleRelationRoots.SelectCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleRelationRoots.UpdateCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleRelationRoots.InsertCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleRelationRoots.DeleteCommand.Connection = cAdoNet.OleDBConnection
                    With cSyncDBAccess.daOleQueue
                        .SelectCommand.Connection = cAdoNet.OleDBConnection
                        .UpdateCommand.Connection = cAdoNet.OleDBConnection
                        .InsertCommand.Connection = cAdoNet.OleDBConnection
                        .DeleteCommand.Connection = cAdoNet.OleDBConnection
                    End With
                    With cSyncDBAccess.daOleNodes
                        .SelectCommand.Connection = cAdoNet.OleDBConnection
                        .UpdateCommand.Connection = cAdoNet.OleDBConnection
                        .InsertCommand.Connection = cAdoNet.OleDBConnection
                        .DeleteCommand.Connection = cAdoNet.OleDBConnection

                    End With
                    With cSyncDBAccess.daOleFileActions
                        .SelectCommand.Connection = cAdoNet.OleDBConnection
                        .UpdateCommand.Connection = cAdoNet.OleDBConnection
                        .InsertCommand.Connection = cAdoNet.OleDBConnection
                        .DeleteCommand.Connection = cAdoNet.OleDBConnection
                    End With
                    With cSyncDBAccess.daOleFileHistory
                        .SelectCommand.Connection = cAdoNet.OleDBConnection
                        .UpdateCommand.Connection = cAdoNet.OleDBConnection
                        .InsertCommand.Connection = cAdoNet.OleDBConnection
                        .DeleteCommand.Connection = cAdoNet.OleDBConnection
                    End With
                    cSyncDBAccess.daOleAgentLogons.SelectCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleAgentLogons.UpdateCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleAgentLogons.InsertCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleAgentLogons.DeleteCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSPI_Control.SelectCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSPI_Control.UpdateCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSPI_Control.InsertCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSPI_Control.DeleteCommand.Connection = cAdoNet.OleDBConnection
                End If
            End If

            If Not TablesInitialized Then
                ' Make sure all the linked Tables also have the special feature properies set.
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, True)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationAgents, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MonitorIntervals, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRules, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRulePaths, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertData, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, False)

                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobStatistics, True)
                TablesInitialized = True
            End If

            'Let everthing Fill.  Turn off constraint checking until we are done.
            cSyncDBAccess.Tables.EnforceConstraints = False
            ' SPI_Control is filled first; Nodes, FileActions and FileHistory are not filled here.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.SPI_Control, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationAgents, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRules, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRulePaths, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AlertData, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRules, False)

        Catch ex As Exception
            ' And report whether there are row errors.
            Dim ErrMsg As New Text.StringBuilder()
            Dim tmpTable As DataTable
            ' Idx > 3 exits the loop, so at most four row errors per table (indexes 0 to 3) go
            ' into the report.
            If cSyncDBAccess.Tables.HasErrors Then
                For Each tmpTable In cSyncDBAccess.Tables.Tables
                    If tmpTable.HasErrors Then
                        Dim errRows As DataRow() = tmpTable.GetErrors
                        For Idx = 0 To errRows.GetLength(0) - 1
                            If Idx > 3 Then Exit For
                            ErrMsg.Append(errRows(Idx).RowError)
                            ErrMsg.Append(vbCrLf)
                        Next
                    End If
                Next
            End If
            AssertDebugNotify(ex, ErrMsg.ToString)
        End Try
        ' Reached after success and after a reported failure, because the Catch block does not
        ' rethrow.
        cSPI.SPI_RoutinePop(nItem)

    End Sub

    ''' <summary>
    ''' Writes in-memory changes to the SyncDB in a fixed order, then drops cached FileActions and
    ''' FileHistory rows of files not in use, and saves and clears JobStatistics. When
    ''' daSQLFileActions sends one row at a time, the table updates run inside a transaction
    ''' committed at the end. On a concurrency error the rest is committed and the job aborted; on
    ''' any other error every pending change is rejected, the transaction committed and the job
    ''' aborted. The Finally block always resets NumPendingUpdates and sets NextDBSaveTime 30
    ''' seconds ahead.
    ''' </summary>
    Sub SaveDBTables()
        Dim OldEnforceConstraints As Boolean
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.SaveDBTables")

            ' Exit Sub inside Try still runs the Finally block, so the pending counter and next
            ' save time are reset even when nothing was saved.
            If cSyncDBAccess.Tables.HasChanges = False Then Exit Sub

            ' Make a connection to the SyncDB
            cAdoNet.OpenDatabase("", False, True)

            'Save the control table first.
            If cSyncDBAccess.Tables.SPI_Control.GetChanges IsNot Nothing Then
                ' The control table is saved on its own before the rest.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SPI_Control)
            End If
            cSyncCommon.LogEvent(0, 0, "", "", False, "", False, 0, 0, -1, True, True)
            If cSyncDBAccess.Tables.HasChanges = False Then Exit Sub ' Conditional speed enhancement since above Updates could have also updated the other tables.

            'This triggers importing all the queued SQL Actions before updating the rest of the tables.
            If cSyncDBAccess.daSQLFileActions.UpdateBatchSize = 1 Then cAdoNet.BeginTransaction()

            ' The caller's constraint setting is kept and put back after the updates; constraints
            ' are off meanwhile so related tables can be written one at a time.
            OldEnforceConstraints = cSyncDBAccess.Tables.EnforceConstraints
            cSyncDBAccess.Tables.EnforceConstraints = False

            ' Order matters: configuration tables first, then Nodes before FileActions and
            ' FileHistory, so rows reach the database before the rows that refer to them by
            ' NodeId.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)

            ' Memory trimming is skipped while queue actions are processed. Otherwise every cached
            ' FileActions row is dropped with its FileHistory rows, unless its node is still in
            ' memory and either has DBHistLoaded, the row has the TempAction flag, the file is in
            ' a queue item, or the node lies under g_ActiveNode. Rows whose node is no longer in
            ' memory are always dropped.
            If Not InQueueActions Then
                Dim FARows() As SyncDBLib.DBTables.FileActionsRow = CType(cSyncDBAccess.Tables.FileActions.Select, SyncDBLib.DBTables.FileActionsRow())
                Dim Count As Integer
                Dim Idx As Integer
                ' Select returns a snapshot array, so removing rows from the table during the walk
                ' does not skip any element.
                For Idx = FARows.Length - 1 To 0 Step -1
                    Dim FARow As SyncDBLib.DBTables.FileActionsRow = FARows(Idx)
                    Dim FoundNode As SPINodeItem = SPINodeItem.FindNodeByNodeId(FARow.RelationId, FARow.NodeId)
                    If FoundNode IsNot Nothing Then         'Node is still active
                        If FoundNode.DBHistLoaded Then Continue For
                        If (FARow.Flags And FileTaskRequest.FileActionsFlags.TempAction) <> 0 Then Continue For
                        If cQueueMgr.FileInUse(FoundNode.NodeItemId, FARow.FileName) Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("No records purged from memory for NodeItemId=" & FoundNode.NodeItemId & ", FileName=" & FARow.FileName & ", FileId=" & FARow.FileId & " because file is in a queue item.", True)
                            Continue For
                        End If
                        ' StartsWith matches the active node itself and every node whose id
                        ' extends its id.
                        If g_ActiveNode IsNot Nothing AndAlso FoundNode.NodeItemId.StartsWith(g_ActiveNode.NodeItemId) Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("No records purged from memory for NodeItemId=" & FoundNode.NodeItemId & ", FileName=" & FARow.FileName & ", FileId=" & FARow.FileId & " because node is busy.", True)
                            Continue For
                        End If
                    End If
                    ' The filter is built from integer ids, so no quoting is needed; it finds this
                    ' file's history rows for every root.
                    Dim HistRows() As SyncDBLib.DBTables.FileHistoryRow = CType(cSyncDBAccess.Tables.FileHistory.Select("RelationId=" & FARow.RelationId.ToString & " and FileId=" & FARow.FileId.ToString), SyncDBLib.DBTables.FileHistoryRow())
                    Dim HistR As SyncDBLib.DBTables.FileHistoryRow
                    For Each HistR In HistRows
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("FileHistory record is being removed from memory for RelationId=" & FARow.RelationId & ", FileId=" & FARow.FileId & ", RootNumber=" & HistR.RootNumber)
                        cSyncDBAccess.Tables.FileHistory.RemoveFileHistoryRow(HistR)
                    Next
                    'Remove FileActions object representing the action items for the current relationship
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("FileActions record is being removed from memory for NodeId=" & FARow.NodeId & ", FileName=" & FARow.FileName & ", RelationId=" & FARow.RelationId & ", FileId=" & FARow.FileId)
                    FARow = Nothing
                    cSyncDBAccess.Tables.FileActions.RemoveFileActionsRow(FARows(Idx))
                    Count = Count + 1
                Next
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(Count & " FileActions rows removed from memory")
            End If

            ' Need to do this to get all SQL Database batch actions posted before saving the JobStatistic table.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobStatistics)
            ' JobStatistics rows are written and then discarded from memory; they are not kept
            ' cached between saves.
            cSyncDBAccess.Tables.JobStatistics.Clear()

            cSyncDBAccess.Tables.EnforceConstraints = OldEnforceConstraints         'Restore to previous state

            ' Commits the transaction opened earlier under the same UpdateBatchSize test.
            If cSyncDBAccess.daSQLFileActions.UpdateBatchSize = 1 Then cAdoNet.CommitTransaction()               'Commit queued SQL Actions and the balance of the load

            ' Each set updates only when the dataset still reports changes after the table updates
            ' above.
            If ServerSet IsNot Nothing AndAlso cSyncDBAccess.Tables.HasChanges Then ServerSet.UpdateDatabase() 'This checks itself to see if there is anything to update
            If ArchiveRuleSet IsNot Nothing AndAlso cSyncDBAccess.Tables.HasChanges Then ArchiveRuleSet.UpdateDatabase() 'This checks itself to see if there is anything to update.

        Catch ex As DBConcurrencyException
            ' A concurrency conflict logs the details, commits what was already sent, logs an
            ' event and aborts the running job; in-memory changes are not rejected on this path.
            cSPI.cSPILog.InsertMsg(ex.ToString, True)
            cAdoNet.CommitTransaction()         'If we have a concurrency error, then try to commit whatever is left and close the tranasction to free the resources
            cSyncCommon.LogEvent(90, 137, SPI_Msg(2924) & vbCrLf & SPIException.SPI_ExceptionMessage(ex))
            SyncWatch.CancelJob(SyncStsTypes.eRunAborting)

        Catch ex As Exception
            Dim errStr As New Text.StringBuilder()
            Dim tmpTable As DataTable
            Dim idx As Integer
            ' And report whether there are row errors.
            Try
                ' Up to four error texts per table go into the report; every row with an error is
                ' then rolled back and its error cleared.
                If cSyncDBAccess.Tables.HasErrors Then
                    For Each tmpTable In cSyncDBAccess.Tables.Tables
                        If tmpTable.HasErrors Then
                            Dim errRows As DataRow() = tmpTable.GetErrors
                            For idx = 0 To errRows.GetLength(0) - 1
                                If idx > 3 Then Exit For
                                errStr.Append(errRows(idx).RowError)
                                errStr.Append(vbCrLf)
                            Next idx
                            Dim dr As DataRow
                            For Each dr In errRows
                                dr.RejectChanges()
                                dr.ClearErrors()
                            Next dr
                        End If
                    Next
                End If
                ' Then all remaining unsaved changes in every table are discarded, not only the
                ' rows that failed, before the transaction is committed.
                cSyncDBAccess.Tables.RejectChanges()
                cAdoNet.CommitTransaction()         'If we have a SQL Server timeout, then try to commit whatever is left and close the tranasction to free the resources
            Catch ex1 As Exception
            End Try
            ' The inner Try swallows any failure of that cleanup, so the original exception is the
            ' one reported.
            AssertDebugNotify(ex, errStr.ToString)
            SyncWatch.CancelJob(SyncStsTypes.eRunAborting)

        Finally

            ' Reset pending database update counter
            NumPendingUpdates = 0
            NextDBSaveTime = Date.UtcNow.AddSeconds(30)
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub


    ' Fetch the next control number for the given item name.
    Function GetNewControlNum(ByVal ItemName As String, Optional ByVal Increment As Integer = 1) As Integer
        ' Delegates to cAdoNet.ControlNumIncrement, which advances the named counter by Increment,
        ' and logs each number handed out.
        GetNewControlNum = cAdoNet.ControlNumIncrement(ItemName, Increment)
        cSPI.cSPILog.InsertMsg("ItemName =" & ItemName & ", GetNewControlNum=" & GetNewControlNum, True)
    End Function

    ' Fetch the next available token ID in the database.  A new value is only assigned inside the main thread.
    Function GetNewTokenID() As Integer
        ' Shared by all threads because it is Static. Only the thread named 'Main Thread' in Main
        ' draws a new number; every other thread gets the last number issued, which is 0 until the
        ' main thread has drawn one.
        Static TokenID As Integer
        If Thread.CurrentThread.Name <> "Main Thread" Then  'Return what we previously assigned
            Return TokenID
        Else    'If we are running inside the Main thread, then assign a new value and return it.
            TokenID = cAdoNet.ControlNumIncrement("Token")
            Return TokenID
        End If
    End Function


    '*********************************************************************
    'This routine deletes all Levels History for the current file and level
    '*********************************************************************
    Sub DeleteDBHistory(Optional ByVal Force As Boolean = False)
        ' Deletes the cached FileActions row of the current file (ActnFileActionsRow) and its
        ' FileHistory row for each root of Rel; the rows are only marked deleted and reach the
        ' database at the next SaveDBTables. It refuses when the file is in a queue item or,
        ' unless Force is True, when any root path is not valid. Nothing happens when
        ' ActnFileActionsRow is Nothing.
        Dim RelIdx As Integer
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.DeleteDBHistory")
            ' Exit Try jumps to the Finally block, so the routine stack stays balanced.
            If ActnFileActionsRow Is Nothing Then Exit Try

            If cQueueMgr.FileInUse(Rel.CurrentNodeItem.NodeItemId, ActnFileActionsRow.FileName) Then
                cSPI.cSPILog.InsertMsg("Cannot delete history for file because file is in use. ", True)
                Exit Sub
            End If
            If (Not Rel.Roots.NumValidPaths = Rel.Roots.Count) And Not Force Then
                cSPI.cSPILog.InsertMsg("Cannot delete history for file because not all root paths are active. ", True)
                Exit Sub
            End If


            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting file history for " & Rel.SubDir & ActnFileActionsRow.FileName, True)

            ' NumPendingUpdates grows by one per row marked: an action row plus history rows on
            ' three roots adds 4.
            ActnFileActionsRow.Delete()
            ActnFileActionsRow = Nothing
            NumPendingUpdates = NumPendingUpdates + 1
            ' Walks Hist(1) to Hist(Rel.Roots.Count), so Hist must be sized for the current
            ' relation before this runs.
            For RelIdx = 1 To Rel.Roots.Count
                If Hist(RelIdx).FileHistoryRow IsNot Nothing Then
                    Hist(RelIdx).FileHistoryRow.Delete()
                    Hist(RelIdx).FileHistoryRow = Nothing
                    NumPendingUpdates = NumPendingUpdates + 1
                End If
            Next

            If DirFound Then
                g_ForceHistoryCleanup = True
            End If

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    ''' <summary>
    ''' Sends MsgText to the address of the first AlertData row named AlertName through that row's
    ''' SMTP profile. A non-empty user name or password passed in overrides the profile's
    ''' SmtpRegister1 or SmtpRegister2 value. Returns True only when the mail was sent; a missing
    ''' alert, a missing profile or a send failure is attached as an error with severity 50,
    ''' reported through DebugNotify, and the function returns False.
    ''' </summary>
    Public Function SendEmailAlertByAlertName(ByVal AlertName As String, _
                                              ByVal MsgSubject As String, _
                                              ByVal MsgText As String, _
                                              Optional ByVal strUserName As String = "", _
                                              Optional ByVal strPassword As String = "") As Boolean

        Dim UserName As String = ""         'User name to authenticate with 
        Dim Password As String = ""         'Password to authenticate with 

        Dim ErrDetail As String             'Text returned by SendEmail if there is an error
        Dim Profiles() As SyncDBLib.DBTables.AlertDataRow 'Array of alerts that match the incoming alert name
        Dim SmtpProfile As SyncDBLib.DBTables.SmtpProfilesRow   'Specific SMTP profile
        Dim Sent As Boolean                 'Sent flag returned by SendEmail
        Dim ObjSendEmailer As SPIEMailLib.SendEmail         'External Send Email Object

        Dim nItem As Integer = cSPI.SPI_RoutinePush("MSPIFileSync.SendEmailAlertByAlertName")

        Try

            If Len(strUserName) > 0 Then UserName = strUserName
            If Len(strPassword) > 0 Then Password = strPassword

            ' An empty subject is replaced by message 3896 formatted with the product name.
            If Len(MsgSubject) = 0 Then
                MsgSubject = String.Format(SPI_Msg(3896), cSPI.ProductName)    ' "Alert message from {0}"
            End If

            ' Single quotes are doubled for the DataTable filter, so an alert named Disk's full is
            ' matched as 'Disk''s full'. Only the first matching row is used.
            Profiles = CType(cSyncDBAccess.Tables.AlertData.Select("AlertName='" & Replace(AlertName, "'", "''") & "'"), SyncDBLib.DBTables.AlertDataRow())
            If Profiles.Length > 0 Then
                With Profiles(0)
                    cSPI.cSPILog.InsertMsg("Sending alert to: " & .AlertAddress & ", Subject=" & MsgSubject & ControlChars.CrLf & "Msg=" & MsgText, True, True)
                    ' SmtpProfiles is loaded lazily, the first time an alert finds it empty.
                    If cSyncDBAccess.Tables.SmtpProfiles.Rows.Count = 0 Then
                        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.SmtpProfiles, False)
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.SmtpProfiles, False)
                    End If
                    SmtpProfile = cSyncDBAccess.Tables.SmtpProfiles.FindByProfileId(.AlertProfile)

                    If SmtpProfile Is Nothing Then
                        Throw New Exception(String.Format(SPI_Msg(3723), .AlertProfile))
                    End If
                    If (Len(UserName) = 0) AndAlso (Not SmtpProfile.IsSmtpRegister1Null) Then UserName = SmtpProfile.SmtpRegister1
                    If (Len(Password) = 0) AndAlso (Not SmtpProfile.IsSmtpRegister2Null) Then Password = SmtpProfile.SmtpRegister2

                    ObjSendEmailer = New SPIEMailLib.SendEmail(cSPI)
                    ErrDetail = ""
                    Sent = ObjSendEmailer.SendEmail(ErrDetail, MsgText, .AlertAddress, Nothing, MsgSubject, _
                                        SmtpProfile.SenderAddress, SmtpProfile.SenderName, SmtpProfile.ReplyAddress, SmtpProfile.SmtpAddress, _
                                        UserName, Password, SmtpProfile.SmtpPort)
                    ObjSendEmailer.Dispose()
                    If Not Sent Then
                        Throw New ApplicationException(SPI_Msg(3324) & .AlertAddress & vbCrLf & ErrDetail)    ' Error sending alert to 
                    End If
                End With

            Else
                Throw New Exception(SPI_Msg(3325) & AlertName)    ' Destination e-mail address is missing for alert 
            End If

            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.SPIErr_EventSeverity = 50    'eFailure
            cSyncCommon.DebugNotify(cSPI.SPIErr_LastException, , MsgBoxStyle.Exclamation)

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Function


    ' This simply tests each path to see if they are flagged as needing to be invalidated.
    Public Sub CheckForInvalidPaths()
        Dim RootIdx As Integer
        ' Only the roots of the current relation Rel are examined; the connection-lost handlers
        ' set the flags on every relation, and a relation's roots are invalidated when this runs
        ' while that relation is Rel.
        For RootIdx = 1 To Rel.Roots.Count
            If Rel.Roots.Item(RootIdx).InvalidateRequested Then
                Rel.InvalidatePath(RootIdx, True)               ' Invalidate this root path but do not delete files.
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does not invalidate anything directly: it marks every root, in every relation, whose agent
    ''' has the lost agent's AgentIndex, and CheckForInvalidPaths later invalidates those roots for
    ''' the relation being processed. Exit Sub inside Try still reaches the Finally pop.
    ''' </summary>
    Private Sub AgentSet_AgentConnectionLost(ByVal Agent As SPIAgentSetLib.SPIAgentItem) Handles AgentSet.AgentConnectionLost
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.AgentSet_AgentConnectionLost")
            If TerminateProg OrElse RelSet Is Nothing Then Exit Sub
            Dim RelIdx As Integer
            For RelIdx = 1 To RelSet.Count
                Dim ThisRel As SPIRelationItem = RelSet(RelIdx, False)
                If Not ThisRel Is Nothing Then
                    If Not ThisRel.Roots Is Nothing Then
                        Dim RootIdx As Integer
                        For RootIdx = 1 To ThisRel.Roots.Count
                            If ThisRel.Roots.Item(RootIdx) IsNot Nothing AndAlso ThisRel.Roots.Item(RootIdx).Agent IsNot Nothing AndAlso ThisRel.Roots.Item(RootIdx).Agent.AgentIndex = Agent.AgentIndex Then
                                ThisRel.Roots.Item(RootIdx).InvalidateRequested = True
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            cSPI.SPI_DebugNotify(ex, , MsgBoxStyle.Critical)
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    ''' <summary>
    ''' Same marking as AgentSet_AgentConnectionLost, for agents of MonitorAgentSet; roots are
    ''' matched only by AgentIndex.
    ''' </summary>
    Private Sub MonitorAgentSet_AgentConnectionLost(ByVal Agent As SPIAgentSetLib.SPIAgentItem) Handles MonitorAgentSet.AgentConnectionLost
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.MonitorAgentSet_AgentConnectionLost")
            If TerminateProg OrElse RelSet Is Nothing Then Exit Sub
            Dim RelIdx As Integer
            For RelIdx = 1 To RelSet.Count
                Dim ThisRel As SPIRelationItem = RelSet(RelIdx, False)
                If Not ThisRel Is Nothing Then
                    If Not ThisRel.Roots Is Nothing Then
                        Dim RootIdx As Integer
                        For RootIdx = 1 To ThisRel.Roots.Count
                            If ThisRel.Roots.Item(RootIdx) IsNot Nothing AndAlso ThisRel.Roots.Item(RootIdx).Agent IsNot Nothing AndAlso ThisRel.Roots.Item(RootIdx).Agent.AgentIndex = Agent.AgentIndex Then
                                ThisRel.Roots.Item(RootIdx).InvalidateRequested = True
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            cSPI.SPI_DebugNotify(ex, , MsgBoxStyle.Critical)
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both agent sets. Turns the event into one SPIException before logging: a new one is
    ''' built when none came with the event; otherwise its severity is raised to at least
    ''' EventSeverity, a zero category is filled in, and a non-empty EventDesc is appended to its
    ''' messages. Example: an attached exception with a lower severity than the event takes the
    ''' event's severity, while a higher one is kept.
    ''' </summary>
    Private Sub AgentSet_AgentSet_LogEvent(ByVal EventSeverity As SPICommonLib.SPICommon.EventSeverity, _
                                           ByVal EventCategory As SPICommonLib.SPICommon.EventCategory, _
                                           ByVal EventDesc As String, _
                                           ByVal FileName As String, _
                                           ByVal ForceEntry As Boolean, _
                                           ByVal AgentName As String, _
                                           ByVal SPIException As SPICommonLib.SPIException) Handles AgentSet.AgentSet_LogEvent, MonitorAgentSet.AgentSet_LogEvent

        If SPIException Is Nothing Then
            SPIException = New SPICommonLib.SPIException(cSPI, SPIException, 0, EventDesc, EventSeverity, EventCategory)
        Else
            If SPIException.EventSeverity < EventSeverity Then SPIException.EventSeverity = EventSeverity
            If SPIException.EventCategory = 0 Then SPIException.EventCategory = EventCategory
            If Len(EventDesc) > 0 Then
                ' Add EventDesc text to the Inner Message property
                SPIException.AddMessage(EventDesc)
            End If
        End If

        cSyncCommon.LogEvent(SPIException, AgentName, FileName, ForceEntry)
    End Sub

    ''' <summary>
    ''' Same merging rules as AgentSet_AgentSet_LogEvent, for server set events.
    ''' </summary>
    Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As SPICommonLib.SPICommon.EventSeverity, _
                                             ByVal EventCategory As SPICommonLib.SPICommon.EventCategory, _
                                             ByVal EventDesc As String, _
                                             ByVal FileName As String, _
                                             ByVal ForceEntry As Boolean, _
                                             ByVal AgentName As String, _
                                             ByVal SPIException As SPICommonLib.SPIException) Handles ServerSet.ServerSet_LogEvent
        If SPIException Is Nothing Then
            SPIException = New SPICommonLib.SPIException(cSPI, SPIException, 0, EventDesc, EventSeverity, EventCategory)
        Else
            If SPIException.EventSeverity < EventSeverity Then SPIException.EventSeverity = EventSeverity
            If SPIException.EventCategory = 0 Then SPIException.EventCategory = EventCategory
            If Len(EventDesc) > 0 Then
                ' Add EventDesc text to the Inner Message property
                SPIException.AddMessage(EventDesc)
            End If
        End If
        cSyncCommon.LogEvent(SPIException, AgentName, FileName, ForceEntry)
    End Sub

    ''' <summary>
    ''' Thin wrapper so code in this module reports through cSyncCommon.DebugNotify with the same
    ''' optional message and icon.
    ''' </summary>
    Sub AssertDebugNotify(Optional ByVal Exception As Exception = Nothing, _
                          Optional ByVal OptMsg As String = "", _
                          Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.OkOnly)

        cSyncCommon.DebugNotify(Exception, OptMsg, OptIcon)
    End Sub

    ''' <summary>
    ''' Every logged event updates the progress counters. Events of failure severity or higher
    ''' outside the file and job categories also dump the trace wraps of both agent sets, where they
    ''' exist.
    ''' </summary>
    Private Sub cSyncCommon_EventLogged(ByVal EventSeverity As SPICommonLib.SPICommon.EventSeverity, _
                                        ByVal EventCategory As SPICommonLib.SPICommon.EventCategory, _
                                        ByVal CallingProgram As String) Handles cSyncCommon.EventLogged
        Const ModuleName As String = "MSPIFileSync.cSyncCommon_EventLogged"
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush(ModuleName)

            Progress.UpdateCountersByEvent(EventSeverity, EventCategory, False, MSPISyncProgress.ProgressTypes.estep)

            If EventSeverity >= SPICommon.EventSeverity.eFailure AndAlso _
                EventCategory <> SPICommon.EventCategory.eFiles AndAlso EventCategory <> SPICommon.EventCategory.eJob Then
                If AgentSet IsNot Nothing Then AgentSet.TraceSessionDumpWrap()
                If MonitorAgentSet IsNot Nothing Then MonitorAgentSet.TraceSessionDumpWrap()
            End If

        Catch ex As Exception
            SPI_AssertNotify(ex, , , MsgBoxStyle.Critical)

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub

    ''' <summary>
    ''' Turns a job failure into an abort unless the run is already canceling or aborting, so later
    ''' failures in the same run change nothing.
    ''' </summary>
    Private Sub cSyncCommon_JobFailed(ByVal Sender As SyncCommonLib.SyncCommon, ByVal Severity As SPICommonLib.SPICommon.EventSeverity) Handles cSyncCommon.JobFailed
        Const ModuleName As String = "MSPIFileSync.cSyncCommon_JobFailed"
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush(ModuleName)

            If cSyncCommon.SyncStatus >= SyncStsTypes.eRunCanceling Then Exit Sub
            'Set the CancelStats right away if we are not running a job
            If SyncWatch Is Nothing Then
                cSyncCommon.SyncStatus = SyncStsTypes.eRunAborting
            Else
                SyncWatch.CancelJob(SyncStsTypes.eRunAborting)
            End If

        Catch ex As Exception
            cSPI.SPI_ErrAttach(0, , , , , , , , ex)

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub

    ''' <summary>
    ''' Monitor events make SyncWatch write out its queue collection.
    ''' </summary>
    Private Sub MonitorAgentSet_AgentSet_MonitorEvent(ByVal Sender As SPIAgentSetLib.SPIAgentSet) Handles MonitorAgentSet.AgentSet_MonitorEvent
        SyncWatch.WriteQueueCollection()
    End Sub

    ''' <summary>
    ''' Runs when an async message block completes. It always wakes threads waiting on
    ''' WorkIsReadyEvent, and also wakes the main job or preview loop when a cancel request is
    ''' pending, where IsJobCanceling then applies it.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_AsyncBlockComplete(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal OnMainThread As Boolean) Handles cSyncAsyncMsgs.AsyncBlockComplete
        Const ModuleName As String = "MSPIFileSync.cSyncAsyncMsgs_AsyncBlockComplete"
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush(ModuleName)

            SyncWatch.WorkIsReadyEvent.Set()      ' Trigger any agents that are blocked on a new data or changed status

            If CancelRequestType <> SyncStsTypes.eNone Then SyncWatch.RunFromPreviewEvent.Set() 'Return to the main Job/Preview loop for processing.

        Catch ex As Exception
            SPI_AssertNotify(ex, , , MsgBoxStyle.Critical)

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub

    ''' <summary>
    ''' A change in an agent's lock user list only re-evaluates whether the status timer is needed.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_ChangedLockUserList(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, _
                                                   ByVal Agent As SPIAgentSetLib.SPIAgentItem, _
                                                   ByVal Index As Integer) Handles cSyncAsyncMsgs.ChangedLockUserList
        Const ModuleName As String = "MSPIFileSync.cSyncAsyncMsgs_ChangedLockUserList"
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush(ModuleName)

            Progress.CheckIfStatusTimerIsNeeded()

        Catch ex As Exception
            SPI_AssertNotify(ex, , , MsgBoxStyle.Critical)

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub

    ''' <summary>
    ''' Ignored unless the preview is waiting; then the run status is reset to eRunContinue, the
    ''' wait flag cleared and the main loop woken.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_RunFromPreview(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs) Handles cSyncAsyncMsgs.RunFromPreview
        If Progress.WaitingForPreview Then
            cSyncCommon.SyncStatus = SyncStsTypes.eRunContinue      'Reset current run status
            Progress.WaitingForPreview = False

            SyncWatch.RunFromPreviewEvent.Set() 'Return to the main Job/Preview loop for processing.
        End If
    End Sub

    ' This procedure can be called several times for each agent that is connecting.
    ' The GroupString variable can be passed in if we are connecting to a DB profile that is also logged on as a member of a domain group
    ' that has special Rights in the SyncDB
    Private Sub cSyncAsyncMsgs_NeedEffectiveRights(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal Index As Integer, ByVal GroupString As String) Handles cSyncAsyncMsgs.NeedEffectiveRights
        ' Sets the Rights of monitored agent Index. It polls g_EffectiveRightsReady every 250 ms
        ' until it is above zero; after 30 seconds, about 120 polls, or once the run is canceling
        ' or aborting, it gives up and grants only secPUBLIC. Otherwise rights come from the
        ' Security table for DesktopId and the current ScheduleId, using GroupString or, when that
        ' is empty, the current user's groups.
        Dim TimeOutTime As DateTime
        Dim ObjAcl As New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSyncCommon)
        Dim QueueState As Integer

        If String.IsNullOrEmpty(GroupString) Then GroupString = ObjAcl.GetUserGroups()

        'Wait for the effective rights to be ready or a 30 second timeout.
        TimeOutTime = Date.UtcNow.AddSeconds(30)
        Do
            If Date.UtcNow >= TimeOutTime OrElse cSyncCommon.SyncStatus >= SyncStsTypes.eRunCanceling Then
                cSyncAsyncMsgs.MonitoredAgents(Index).Rights = AgentMsg_SecurityGrantedFlags.secPUBLIC
                Exit Sub
            Else
                ' Add zero value used to fetch the current uninterrupted value
                QueueState = Interlocked.Add(g_EffectiveRightsReady, 0)
                If QueueState > 0 Then Exit Do
                cSPI.SPI_Sleep(250)
            End If
        Loop

        cSyncAsyncMsgs.MonitoredAgents(Index).Rights = ObjAcl.EffectiveRights(DesktopId, cSyncCommon.ScheduleId, 0, cSyncDBAccess.Tables.Security, SecurityInherited, GroupString)
        ObjAcl = Nothing
    End Sub

    ''' <summary>
    ''' Queues a forced full rescan from the root folder for relation RelationId, or for every
    ''' relation when RelationId is 0. The all-relations case is refused only once the run is
    ''' aborting, while a single relation also requires that the run is not canceling. Each work
    ''' item goes straight to the database queue with ProcessTime_RootScan as its process time, and
    ''' workers are woken once after all items are queued.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_ReScanFiles(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal RelationId As Integer) Handles cSyncAsyncMsgs.ReScanFiles
        Dim RelIdx As Integer
        Dim WorkItem As FileTaskRequest
        For RelIdx = 1 To RelSet.Count
            If Not RelSet(RelIdx, False) Is Nothing AndAlso cSyncCommon.SyncStatus < SyncStsTypes.eRunAborting Then
                If RelationId = 0 OrElse (RelSet(RelIdx, False).Id = RelationId AndAlso cSyncCommon.SyncStatus < SyncStsTypes.eRunCanceling) Then
                    ' Create a new work item to rescan everything in all directories.
                    WorkItem = SyncWatch.CreateJrnlWorkItem(RelSet(RelIdx, False), 1, "\", "*", False, ProcessTime_RootScan, Date.UtcNow, SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.DirWrite, SPIAgentSetLib.SPIAgentItem.USN_ReasonCodes.Sps_Reason_Folder_Any, 0, 0, #1/1/1900#, Guid.NewGuid, False, 0, 0, FileTaskRequest.RequestFlags.JrnlScanForced)
                    'Force this work item into the Main DB queue to be processed
                    SyncWatch.QueueRequestToDBQueue(WorkItem, True, #1/1/1900#)
                End If
            End If
        Next
        SyncWatch.WorkIsReadyEvent.Set()
    End Sub

    ''' <summary>
    ''' Applies a trace command from a remote request. Each bit of TraceTypes is handled on its own,
    ''' so one message can start or stop several traces, and its wrap size is used for every trace
    ''' it starts. MonitorAgentSet is optional and checked for Nothing; AgentSet is not. Memory
    ''' tracing also switches cSPI.DebugMode.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_ChangeTracing(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal TraceRec As SyncAsyncMsgsLib.SyncAsyncMsgs.AgentMsg_Trace) Handles cSyncAsyncMsgs.ChangeTracing

        Select Case TraceRec.Action
            Case AgentMsg_TraceActions.eTraceStop
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLogging) <> 0 Then
                    cSPI.cSPILog.LogStop()
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceCtl) <> 0 Then
                    AgentSet.TraceAllSessionsStop()
                    If MonitorAgentSet IsNot Nothing Then
                        MonitorAgentSet.TraceAllSessionsStop()
                    End If
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLocalCtl) <> 0 Then
                    AgentSet.LocalAgent.SPIAgent_TraceCtlStop()
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLocalSocks) <> 0 Then
                    AgentSet.LocalAgent.SPIAgent_TraceSocksStop()
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceMemoryM) Then         'MemoryM(anager) includes Life statistics
                    cSPI.DebugMode = False
                    cSPI.cSPILog.MemoryStatsStop()
                End If
            Case AgentMsg_TraceActions.eTraceStart                      'Prepare the buffers for Tracing
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLogging) <> 0 Then
                    cSPI.cSPILog.LogStart(True, True, TraceRec.WrapSize)
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceCtl) Then
                    AgentSet.TraceAllWrapSize = TraceRec.WrapSize
                    AgentSet.TraceAllSessionsStart()
                    If MonitorAgentSet IsNot Nothing Then
                        MonitorAgentSet.TraceAllWrapSize = TraceRec.WrapSize
                        MonitorAgentSet.TraceAllSessionsStart()
                    End If
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLocalCtl) Then
                    AgentSet.LocalAgent.SPIAgent_TraceCtlStart(TraceRec.WrapSize)
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLocalSocks) Then
                    AgentSet.LocalAgent.SPIAgent_TraceSocksStart(TraceRec.WrapSize)
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceMemoryM) Then
                    cSPI.DebugMode = True
                    cSPI.cSPILog.MemoryStatsStart()
                End If
            Case AgentMsg_TraceActions.eTraceDumpWrap
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTraceLogging) Then
                    cSPI.cSPILog.DumpWrapTrace(False)
                End If
                If (TraceRec.TraceTypes And AgentMsg_TraceFlags.eTrace_Remote) Then     'Includes Local Ctl, local socks and remote ctl wrap.
                    AgentSet.LocalAgent.SPIAgent_TraceDumpWrapAlt()
                    If Not MonitorAgentSet Is Nothing Then MonitorAgentSet.LocalAgent.SPIAgent_TraceDumpWrapAlt()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Answers a preview agent's request for the archived versions of one file. The versions come
    ''' back as 1-based arrays and are packed into one control buffer, header first and detail
    ''' records after it, sent in as many blocks as needed. A record with VersionNumber 0 ends the
    ''' list and is counted in the last block's RecCnt, so a file with no versions still gets one
    ''' block holding only that end record.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_VersionRequest(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal VersionReqRec As SyncAsyncMsgsLib.SyncAsyncMsgs.AgentMsg_RequestVersions, ByVal VersionReqFileName As String) Handles cSyncAsyncMsgs.VersionRequest
        Dim ArchVer() As Integer = Nothing
        Dim ArchDates() As Long = Nothing, ArchCreateDates() As Long = Nothing, ArchSizeAttr(,) As Long = Nothing, ArchTypes() As String = Nothing
        Dim NumVers As Integer
        Dim Done As Boolean = False
        Dim CurVers As Integer
        Dim tmpMemBase As IntPtr        'Pointer to Versions buffer
        Dim tmpMem As IntPtr            'Pointer to the current record in the buffer
        Dim iRec As Integer             'Count of actual detail records in a block
        Dim HdrList As AgentMsg_VersionsListHdr
        Dim DetailRec As AgentMsg_VersionsListRec
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.cSyncAsyncMsgs_VersionRequest")
            SyncFiles.ArchiveVersions(VersionReqFileName, VersionReqRec.RelationId, CShort(VersionReqRec.RootNumber), NumVers, ArchVer, ArchDates, ArchCreateDates, ArchSizeAttr, ArchTypes, Nothing)

            'Regardless of how many versions we have, send them back to the requesting preview agent
            'The Header is sent even if there are no records to send
            CurVers = 1
            ' One buffer of the agent's maximum control size is reused for every block and freed
            ' in the Finally block, also when sending fails.
            tmpMemBase = cSPI.SPI_MemoryAllocate(AgentSet.SPIAgent_MaxControlBufsize)
            While Done = False
                ' A record is added only while two records' worth of space remains from where it
                ' starts, which keeps room for the end record. Example, assuming an 8-byte header,
                ' 40-byte records and a 200-byte buffer: records start at offsets 8, 48 and 88;
                ' 128 + 80 exceeds 200, so the block holds three versions and the end record, when
                ' due, fits at 128.
                tmpMem = New IntPtr(tmpMemBase.ToInt64 + Marshal.SizeOf(HdrList)) 'Reset to the first detail record
                iRec = 0
                'Add as many records as will fit in the control buffer ensuring that at least two more records will fit
                While CurVers <= NumVers AndAlso (tmpMem.ToInt64 + (Marshal.SizeOf(DetailRec) * 2) - tmpMemBase.ToInt64) <= AgentSet.SPIAgent_MaxControlBufsize
                    DetailRec.VersionNumber = ArchVer(CurVers)
                    DetailRec.ModDate = ArchDates(CurVers)
                    DetailRec.CreateDate = ArchCreateDates(CurVers)
                    DetailRec.FileSize = ArchSizeAttr(CurVers, 1)
                    DetailRec.Attributes = CInt(ArchSizeAttr(CurVers, 2))
                    DetailRec.EntryType = CChar(ArchTypes(CurVers))
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(DetailRec.ToString, True)
                    Marshal.StructureToPtr(DetailRec, tmpMem, False)
                    tmpMem = New IntPtr(tmpMem.ToInt64 + Marshal.SizeOf(DetailRec)) 'Bump the local buffer pointer
                    CurVers = CurVers + 1
                    iRec = iRec + 1
                End While
                ' The end record goes into the same block as the last versions, and Done stops the
                ' outer loop after this send.
                If CurVers > NumVers Then
                    DetailRec.VersionNumber = 0
                    Marshal.StructureToPtr(DetailRec, tmpMem, True)
                    tmpMem = New IntPtr(tmpMem.ToInt64 + Marshal.SizeOf(DetailRec)) 'Bump the local buffer pointer
                    iRec = iRec + 1
                    Done = True
                End If
                'Send each header block
                HdrList.RecCnt = iRec
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(HdrList.ToString, True)
                Marshal.StructureToPtr(HdrList, tmpMemBase, False)
                ' The length sent is the number of bytes actually filled, from the buffer start to
                ' the current write position.
                cSyncAsyncMsgs.ASyncMsgSend(AgentMsg_RecType.gintGetVersRecX, tmpMemBase, Guid.Empty, Nothing, cSyncCommon.ProgIdPreview, "", 0, 0, "", CInt(tmpMem.ToInt64 - tmpMemBase.ToInt64))
            End While

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_MemoryFree(tmpMemBase)
            cSPI.SPI_RoutinePop(nItem)
        End Try

    End Sub

    ''' <summary>
    ''' Only records the request: who sent it, from where, for which relation, and whether it is a
    ''' job abort (CancelJob True) or a relation cancel. SyncStatus is not touched here;
    ''' IsJobCanceling applies the request on its next call, and an abort applies whichever relation
    ''' is running.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_Cancel(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal RelationId As Integer, ByVal NodeItemId As String, ByVal FileName As String, ByVal ReqCanceledBy As String, ByVal ReqCanceledFrom As String, ByVal CancelJob As Boolean) Handles cSyncAsyncMsgs.Cancel
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.cSyncAsyncMsgs_CancelJob")
            If Progress.WaitingForPreview Then
                Progress.WaitingForPreview = False
            End If
            CanceledBy = ReqCanceledBy
            CanceledFrom = ReqCanceledFrom
            m_CancelRelationId = RelationId
            If CancelJob Then
                CancelRequestType = SyncStsTypes.eRunAborting
            Else
                CancelRequestType = SyncStsTypes.eRunCanceling
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    Private Sub cSyncAsyncMsgs_ConnectionAdded(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal Agent As SPIAgentSetLib.SPIAgentItem) Handles cSyncAsyncMsgs.ConnectionAdded
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.cSyncAsyncMsgs_ConnectionAdded")
            If Not Progress Is Nothing Then
                Progress.CheckIfStatusTimerIsNeeded()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    ''' <summary>
    ''' Returns before SPI_RoutinePush when there is no progress object, so no pop is owed. Nothing
    ''' changes while the run is canceling or aborting; otherwise a dropped preview connection stops
    ''' the preview timer and the need for the status timer is checked again.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_ConnectionDropped(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal Agent As SPIAgentSetLib.SPIAgentItem, ByVal IsPreview As Boolean) Handles cSyncAsyncMsgs.ConnectionDropped
        If Progress Is Nothing Then Exit Sub
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.cSyncAsyncMsgs_ConnectionDropped")
            If cSyncCommon.SyncStatus <> SyncStsTypes.eRunAborting AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.eRunCanceling Then
                If IsPreview AndAlso Not Progress.TimerPreview Is Nothing AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.eRunAborting Then
                    Progress.TimerPreview.StopTimer()
                End If
                Progress.CheckIfStatusTimerIsNeeded()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the latest counts record; each message overwrites the one before.
    ''' </summary>
    Private Sub cSyncAsyncMsgs_UpdatePreviewCounts(ByVal Sender As SyncAsyncMsgsLib.SyncAsyncMsgs, ByVal UpdatedCountsRec As SyncAsyncMsgsLib.SyncAsyncMsgs.AgentMsg_PreviewUpdatedCounts) Handles cSyncAsyncMsgs.UpdatePreviewCounts
        Dim nItem As Integer
        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.cSyncAsyncMsgs_UpdatePreviewCounts")
            PreviewUpdatedCountsRec = UpdatedCountsRec
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(nItem)
        End Try
    End Sub


    ''' <summary>
    ''' Purges old job log and statistics rows. NextCleanup is first set to tomorrow and license
    ''' changes are saved; then, if PurgeLogInterval (default 14 days) is above zero, pending table
    ''' changes are saved and job log rows older than today minus the interval are deleted in
    ''' batches of 1000, while statistics rows are kept twice as long. Cancellation is checked after
    ''' every batch and ends the routine early. Lock-related OleDb errors are only logged; other
    ''' errors are reported.
    ''' </summary>
    Public Sub PurgeObsoleteLogs()
        Dim JermLogPurgeCount As Integer
        Dim EvtCountLic As Integer
        Dim EvtCountProd As Integer
        Dim nItem As Integer

        Try
            nItem = cSPI.SPI_RoutinePush("MSPIFileSync.PurgeObsoleteLogs")

            Progress.StartInitTask(SPI_Msg(3536))            'Purge Log'
            ' NextCleanup already points to tomorrow even if the purge below fails or is canceled.
            Dim NextCleanup As Date = Today.AddDays(1)
            cAdoNet.ControlValueSet("NextCleanup", NextCleanup)

            ' Example: the default 14 gives a log cutoff of today's midnight minus 14 days and a
            ' statistics cutoff of minus 28 days; 0 turns purging off.
            Dim PurgeLogInterval As Integer = cAdoNet.ControlValueGet("PurgeLogInterval", 14)
            Dim PurgeDate As Date = Today.AddDays(-PurgeLogInterval)

            ' Runs even when purging is turned off.
            cSyncLicense.SaveLicenseChanges(EvtCountLic, EvtCountProd)
            'If the purge log interval is not zero, then purge data
            If PurgeLogInterval > 0 Then

                ' Execute any pending database changes before purging the JobLog.
                SaveDBTables()

                Dim OldJobExecTable As New Data.DataTable
                Dim DeleteCount As Integer
                If cAdoNet.IsJet Then
                    ' Finds the executions whose rows with EventSeverity = 20 and EventCategory =
                    ' 1 are older than the cutoff; rows with ExecId 0 are handled separately
                    ' below.
                    cAdoNet.FillDataTable("Select ExecId from JobLog WHERE JobLog.EventTime < ? AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 and ExecId<>0 ", , , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"}, False, OldJobExecTable)
                Else
                    cAdoNet.FillDataTable("Select ExecId from JobLog WHERE JobLog.EventTime < @PurgeDate AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 and ExecId<>0 ", , , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"}, False, OldJobExecTable)
                End If
                Dim RowR As DataRow
                For Each RowR In OldJobExecTable.Rows
                    ' For each such execution, its other rows older than the cutoff are deleted
                    ' 1000 at a time; the rows matching severity 20 and category 1 themselves are
                    ' kept here.
                    Do
                        'Deletes in batches of 1000 records at a time.
                        If cAdoNet.IsSqlServer Then
                            ' SQL Server deletes each batch in one statement by joining JobLog to
                            ' its top 1000 matches on EventTime, EventNum and ExecId.
                            DeleteCount = cAdoNet.ExecuteCmd("Delete Joblog from JobLog inner join (select top 1000 EventTime, EventNum, ExecId from JobLog WHERE ExecId=@ExecId and JobLog.EventTime < @PurgeDate and not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1)) as Obs on Obs.EventTime = JobLog.EventTime and obs.EventNum = JobLog.EventNum and obs.ExecId = JobLog.ExecId ", , 600, New Object() {CStr(RowR.Item("ExecId")), PurgeDate}, New String() {"@ExecId", "@PurgeDate"})
                        Else
                            ' Other databases load up to 1000 matching rows into the in-memory
                            ' JobLog table, mark them deleted and push the deletes through the
                            ' adapter.
                            cAdoNet.FillDataTable("Select top 1000 * FROM JobLog WHERE ExecId=? and JobLog.EventTime < ? and not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1)", Nothing, , 600, New Object() {CStr(RowR.Item("ExecId")), PurgeDate}, New String() {"@ExecId", "@PurgeDate"}, False, cSyncDBAccess.Tables.JobLog)
                            DeleteCount = cSyncDBAccess.Tables.JobLog.Rows.Count
                            Dim LogR As SyncDBLib.DBTables.JobLogRow
                            For Each LogR In cSyncDBAccess.Tables.JobLog.Rows
                                LogR.Delete()
                            Next
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobLog)
                        End If
                        ' Exit Sub inside Try still runs the Finally pop.
                        If IsJobCanceling() Then Exit Sub
                        JermLogPurgeCount = JermLogPurgeCount + DeleteCount
                        ' Progress text is refreshed when the running total is an exact multiple
                        ' of 1000. Example: batches of 1000, 1000 and 500 update the text at 1000
                        ' and 2000, and the 500-row batch ends the loop because it is below
                        ' MaxPendingUpdates; exactly 2000 rows need a third, empty batch to end.
                        If JermLogPurgeCount > 0 AndAlso JermLogPurgeCount Mod MaxPendingUpdates = 0 Then
                            Progress.StartInitTask(SPI_Msg(3536) & String.Format("({0:#,##0})", JermLogPurgeCount))           'Purge Log'
                        End If
                    Loop Until DeleteCount < MaxPendingUpdates
                Next

                'Kill Job start records older than the log interval from the joblog
                Do
                    ' Second sweep: job log rows with ExecId 0 older than the cutoff, with the
                    ' same batching and cancel checks.
                    If cAdoNet.IsSqlServer Then
                        DeleteCount = cAdoNet.ExecuteCmd("Delete Joblog from JobLog inner join (select top 1000 EventTime, EventNum, ExecId from JobLog WHERE JobLog.EventTime < @PurgeDate and ExecId=0 ) as Obs on Obs.EventTime = JobLog.EventTime and obs.EventNum = JobLog.EventNum and obs.ExecId = JobLog.ExecId ", , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"})
                    Else
                        cAdoNet.FillDataTable("Select top 1000 * FROM JobLog WHERE JobLog.EventTime < ? and ExecId=0 ", Nothing, , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"}, False, cSyncDBAccess.Tables.JobLog)
                        DeleteCount = cSyncDBAccess.Tables.JobLog.Rows.Count
                        Dim LogR As SyncDBLib.DBTables.JobLogRow
                        For Each LogR In cSyncDBAccess.Tables.JobLog.Rows
                            LogR.Delete()
                        Next
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobLog)
                    End If
                    If IsJobCanceling() Then Exit Sub
                    JermLogPurgeCount = JermLogPurgeCount + DeleteCount
                    If JermLogPurgeCount > 0 AndAlso JermLogPurgeCount Mod MaxPendingUpdates = 0 Then
                        Progress.StartInitTask(SPI_Msg(3536) & String.Format("({0:#,##0})", JermLogPurgeCount))           'Purge Log'
                    End If
                Loop Until DeleteCount < MaxPendingUpdates

                'Purge the Job log start lines.
                cAdoNet.ExecuteCmd("DelJobLogStartLines", CommandType.StoredProcedure, 600, New Object() {Today.AddDays(-PurgeLogInterval)}, New String() {"@paramDate"})

                'Kill Job statistic records older than 2 X the log interval
                JermLogPurgeCount = 0
                ' The running total restarts for the statistics sweep, so its progress text counts
                ' only statistics rows.
                Progress.StartInitTask("Purging obsolete Job Statistics...")
                ' Statistics are kept twice as long as log rows.
                PurgeDate = Today.AddDays(-PurgeLogInterval * 2)
                Do
                    If cAdoNet.IsSqlServer Then
                        DeleteCount = cAdoNet.ExecuteCmd("Delete JobStatistics from JobStatistics inner join (select top 1000 EventNum, ExecId from JobStatistics as JS WHERE JS.CompletionTime < @PurgeDate ) as Obs on obs.EventNum = JobStatistics.EventNum and obs.ExecId = JobStatistics.ExecId ", , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"})
                    Else
                        cAdoNet.FillDataTable("Select top 1000 * FROM JobStatistics WHERE CompletionTime < ? ", Nothing, , 600, New Object() {PurgeDate}, New String() {"@PurgeDate"}, False, cSyncDBAccess.Tables.JobStatistics)
                        DeleteCount = cSyncDBAccess.Tables.JobStatistics.Rows.Count
                        Dim SR As SyncDBLib.DBTables.JobStatisticsRow
                        For Each SR In cSyncDBAccess.Tables.JobStatistics.Rows
                            SR.Delete()
                        Next
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobStatistics)
                    End If
                    If IsJobCanceling() Then Exit Sub
                    JermLogPurgeCount = JermLogPurgeCount + DeleteCount
                    If JermLogPurgeCount > 0 AndAlso JermLogPurgeCount Mod MaxPendingUpdates = 0 Then
                        Progress.StartInitTask("Purging obsolete Job Statistics..." & String.Format("({0:#,##0})", JermLogPurgeCount))
                    End If
                Loop Until DeleteCount < MaxPendingUpdates

            End If

        Catch ex As Exception
            'Record lock errors are logged only, other errors are reported.
            Dim bRecordDeleted As Boolean 'We can't purge a record that is no longer there!
            Dim bLockCountExceeded As Boolean
            Const RC_Locked As Integer = 3167   'Returned if record is locked by another user
            Const JET_LOCK_MAX As Integer = 3052

            ' Only OleDbException errors are inspected; a SqlException or any other exception type
            ' is always reported.
            If ex.GetType Is GetType(OleDb.OleDbException) Then
                Dim OleErr As OleDb.OleDbError
                For Each OleErr In CType(ex, OleDb.OleDbException).Errors
                    If CInt(OleErr.SQLState) = RC_Locked Then
                        bRecordDeleted = True
                        Exit For
                    ElseIf CInt(OleErr.SQLState) = JET_LOCK_MAX Then
                        bLockCountExceeded = True
                        Exit For
                    End If
                Next
            End If

            If bRecordDeleted OrElse bLockCountExceeded Then
                cSPI.cSPILog.InsertMsg("Record is deleted or Lock Count Exceeded error when purging log.", True)
            Else
                AssertDebugNotify(ex, , MsgBoxStyle.Exclamation)
            End If

        Finally
            cSPI.SPI_RoutinePop(nItem)

        End Try

    End Sub

End Module
End Namespace

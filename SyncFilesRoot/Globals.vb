Namespace SyncFilesRoot
Module Globals
  Private Const ModuleName As String = "Globals"

  <Flags()>
  Friend Enum FileDifferences
    eMismatch = 1 ' File mismatch and conflict.
    eMultChanges = eMismatch << 1
    eSize = eMultChanges << 1 ' File sizes are different
    eNewer = eSize << 1 'Source file is newer than destination file. 
    eOlder = eNewer << 1 'Source file is older than destination file. 
    eDeleted = eOlder << 1 'File only exists in the destination directory (deleted in the source directory). 
    eChanged = eDeleted << 1 'File only exists in the source directory (recently added). 
    eAttr = eChanged << 1 'Cannot compare attributes when file contents are identical on both sides. 
    eCase = eAttr << 1
    eDate = eCase << 1
    eSecurity = eDate << 1
    eEncrypted = eSecurity << 1
    eShare = eEncrypted << 1
    ' names its callers use
    eMissing = &H2000
    ''' <summary>
    ''' eMissing (&amp;H2000 = 8192) and eMissingArch (&amp;H4000 = 16384) are the next two free
    ''' bits after eShare (4096), so they combine with the shifted members without sharing a bit.
    ''' </summary>
    eMissingArch = &H4000
    ''' <summary>
    ''' Zero means no difference at all. Test for it with = None, because (value And None) is always
    ''' zero.
    ''' </summary>
    None = 0
  End Enum

  ''' <summary>
  ''' Module-wide mask of FileDifferences bits. Being typed as the Flags enum, it can hold any
  ''' Or-combination of the members above.
  ''' </summary>
  Friend DifferMask As FileDifferences

  ' The selected archive version of a file (a class: RootPathItem keeps one and tests it for
  ' Nothing). Its callers test both indexes for < 0 as "none found" (a new one holds none).
    Public Class ArchiveNativeVersion
        Public VersionCount As Integer              'Number of versions in VersionList
        Public FileCacheIdx As Integer = -1         'Index to archive file list cache
        Public FileVersionNum As Integer            'This is the version# from the file name in the file list cache
        Public SelVerIdx As Integer = -1            '1 based index to the selected archive version
        Public SelVersionNum As Integer             'This is the version# from the selected file name
        Public SelArchiveType As ArchInternalTypes
        Public SelAttr As Integer                   'File attributes for selected version.
    End Class

  ''' <summary>
  ''' Shared service objects for the whole process. They are assigned during start-up, and the event
  ''' handlers and properties further down use them without checking for Nothing, apart from the few
  ''' places that test cSyncCommon, cSyncWatch, cProgress or JobSet first.
  ''' </summary>
  Friend cSPIW As SPIBaseW
  ''' <summary>
  ''' WithEvents fields: every Sub below with a Handles clause for one of these is attached when the
  ''' field is assigned and detached when it is reassigned or cleared, so the handlers run only
  ''' while a live object sits in the field.
  ''' </summary>
  Friend WithEvents cSyncDBAccess As SyncSQLDBLib.SyncSQLDB
  Friend WithEvents cSyncCommon As SyncCommonLib.SyncCommon
  Friend WithEvents ServiceSet As SPIComServiceSetLib.ComServiceSet
  Friend WithEvents cSyncLicense As SyncLicenseLib.SyncLicense
  Friend WithEvents ServerSet As SPIServerSet
  Friend cQueueMgr As SyncQMgrLib.TaskQueueManager
  Friend cTrialRun As TrialRun
  ''' <summary>
  ''' Backing field for g_ActiveNode. Giving the property a different node clears
  ''' g_NeedHistoryVerify, so the cached history rows are not reloaded for the new node until a
  ''' caller asks for verification again.
  ''' </summary>
  Private _ActiveNode As NodeItem
  Private _g_NeedHistoryVerify As Boolean
  ''' <summary>
  ''' Read through Threading.Interlocked.Add with an increment of zero, which gives an atomic read.
  ''' The eGetEffectiveRights command waits until this is above zero before asking for effective
  ''' rights.
  ''' </summary>
  Friend g_EffectiveRightsReady As Integer
  ''' <summary>
  ''' Nothing when lock control is off. Every branch here that takes, releases or refreshes a lock
  ''' first tests this field, except the FileClosed path in ProcessMonitorEvent.
  ''' </summary>
  Friend g_LockingController As LockingController
  ''' <summary>
  ''' Set by Main from the thread that runs it. It is separate from MainThreadId further down, which
  ''' IsJobCanceling compares against.
  ''' </summary>
  Friend g_MainThreadId As Integer
  Friend g_DelayFileCopies As Boolean
  Friend g_TriggerRequest As SPIFileIOShared.FileTaskRequest
  ''' <summary>
  ''' Set True by ServiceSet_ConnectionLost whenever any service connection drops. This module never
  ''' clears it.
  ''' </summary>
  Friend g_PathLostOnCurrentJournalItem As Boolean
  ''' <summary>
  ''' Set True under g_LockCommandQueue when a connection is re-established or recovered, to mark
  ''' that root paths may have come back.
  ''' </summary>
  Friend g_PathRecovered As Boolean
  Friend JobSet As JobItemsSet

  'DestinationRootsForFile is an array of roots that contain copies of the same file.
  Friend DestinationRootsForFile As New List(Of RootPathItem)
  ''' <summary>
  ''' Rule sets for the current job. They are module-wide, so only one job's rules are visible at a
  ''' time.
  ''' </summary>
  Friend cRuleSet As RuleSet
  Friend cArchiveRuleSet As ArchiveRuleSet

  Friend optForceFullScan As Boolean

  Friend DirFound As Boolean
  Friend ActnFlags As SPIFileIOShared.FileTaskRequest.FileActionsFlags
  Friend AllDirPaths As Boolean
  Friend ActnArchiveVersion As Integer
  Friend HistoricalFileName As String 'used for restoring from archive versions.
  Friend SourceRootPathForFile As RootPathItem
  Friend AllDestPaths As Boolean

  'Relevant sync rule options:
  Friend ActnMethod As SureSyncEnums.RuleMethods
  Friend ActnSaveHistory As Boolean
  Friend ActnFileSizeFiltered As Boolean

  ''' <summary>
  ''' When True and the job is not canceling, IsJobCanceling calls cSyncWatch.ScanMonitorIntervals
  ''' on the main thread. Any code that polls IsJobCanceling therefore also drives the interval
  ''' checks.
  ''' </summary>
  Friend NeedIntervalCheck As Boolean

  Friend g_PreviewJobId As Guid

  Friend PriorityIdx As Integer 'Current priority setting for a job.
  Friend SchedPriorityIdx As Integer 'Priority used for scanning.
  Friend MultiWayJob As Boolean 'true if the job contains a multiway rule.

  'These apply to the current job:
  Friend DailyTermTime As Date
  Friend CancelCopiesAtIntervalEnd As Boolean
  Friend FoldersSkipped As Integer

  Friend PathRetryWait As Double

  ''' <summary>
  ''' Besides limiting pending log messages, the same count is passed to ControlNumIncrement by
  ''' GetNewFileId as part of each FileId allocation request.
  ''' </summary>
  Friend Const MaxPendingLogMsgs As Int32 = 200

  ''' <summary>
  ''' FlushHistoryRecords makes its periodic cSyncCommon.LogEvent call only once this time has
  ''' passed, then moves it 10 seconds ahead. The calls are therefore at least 10 seconds apart
  ''' however often records are flushed.
  ''' </summary>
  Private m_NextLogSaveTime As Date = Date.UtcNow

  Friend IntervalChanged As Boolean

  Friend ActnFileName As String

  ''' <summary>
  ''' Guards the four pending-write dictionaries below, ActnFileActionsRow and the FileHistoryRow
  ''' caches on the root paths. It is taken either with WaitOne plus ReleaseMutex in a Finally, or
  ''' through a SPIMutexWait Using block. FlushHistoryRecords also takes it while callers such as
  ''' FindOrCreateFileActionsRow already hold it.
  ''' </summary>
  Friend g_LockFileTables As New SPIMutexTraced("g_LockFileTables") ' Controls access to File* Table records.  
  ''' <summary>
  ''' FileActions row of the file now being acted on. VerifyHistory reloads it from the database,
  ''' DeleteDBHistory clears it after deleting the file's records, and a Nothing value makes
  ''' DeleteDBHistory succeed without doing anything.
  ''' </summary>
  Friend ActnFileActionsRow As SyncSQLDBLib.FileAction

  ''' <summary>
  ''' Write-behind buffers. Rows collect here keyed by their entity key and reach the database in
  ''' batches through FlushHistoryRecords, which clears each pair of dictionaries only after its
  ''' SaveChanges call returns.
  ''' </summary>
  Friend g_PreviewsToWrite As New List(Of SyncSQLDBLib.Preview)
  Friend g_NewFileActionsToWrite As New Dictionary(Of SyncSQLDBLib.FileAction.FileActionKey, SyncSQLDBLib.FileAction)
  Friend g_UpdatedFileActionsToWrite As New Dictionary(Of SyncSQLDBLib.FileAction.FileActionKey, SyncSQLDBLib.FileAction)
  Friend g_NewFileHistoryToWrite As New Dictionary(Of SyncSQLDBLib.FileHistory.FileHistoryKey, SyncSQLDBLib.FileHistory)
  Friend g_UpdatedFileHistoryToWrite As New Dictionary(Of SyncSQLDBLib.FileHistory.FileHistoryKey, SyncSQLDBLib.FileHistory)

  Friend RuleDefs As RuleDefinitions
  Friend cSyncWatch As SyncWatch

  ''' <summary>
  ''' Passed to SyncObjSecurity.EffectiveRights together with DesktopFolderId when an
  ''' eGetEffectiveRights command is answered.
  ''' </summary>
  Friend SecurityInherited As Boolean ' Indicates whether the current folder has explicit security.

  Friend DesktopFolderId As Integer
  Friend ParentFolderIds As System.Collections.Generic.List(Of Integer) 'Index of parent folder Ids.
  Friend ParentFolderNames As System.Collections.Generic.List(Of String) 'Index of parent folder names.
  Friend DesktopFolderName As String
  Friend JobStep As Integer
  ''' <summary>
  ''' Kept in step with _ActnRuleItem by the ActnRuleNum setter. Never assign one without the other.
  ''' </summary>
  Private _ActnRuleNum As Integer
  Private _ActnRuleItem As RuleItem

  ''' <summary>
  ''' Checked first by several connection and monitor handlers, so that events arriving during
  ''' shutdown are dropped instead of processed.
  ''' </summary>
  Friend TerminateProg As Boolean
  Friend SystemShutdown As Boolean
  Friend ReturnToQueue As Boolean
  Friend ReturnToQueueReason As String
  Friend ReturnToQueueRetryReason As SPIBase.EventCategory
  Friend AnyRelationAborted As Boolean
  Friend JobPathsInvalidated As Integer 'Incremented each time root path is invalidated.
  Friend cProgress As Progress

  Friend InternalSyncCall As Boolean
  Friend SyncObjType As SPIEnums.SyncObjectTypes ' Type of object currently being processed.
  Friend StandAloneRelId As Integer 'RelationId for the single relation which is target of stand-alone EXE operation.
  Friend g_NodeIdsForBackupThin As New List(Of Long)

  Friend ServerComputer As String 'Stores the ComputerName of the remote machine that will do the file copying.
  Friend DelToRecycle As Boolean
  Friend PreviewJobFiles As Integer
  Friend PreviewJobBytes As Long
  Friend PreviewJobScanFiles As Integer
  Friend PerformanceWarns As Integer
  Friend MaxPerformanceWarns As Integer = 5
  Friend PerfLimitBytesSec As Integer = 200 '200 KBytes/sec
  Friend CanceledBy As String
  Friend CanceledFrom As String
  ''' <summary>
  ''' Filled, together with CanceledBy, CanceledFrom and CancelFlags, from the requesting command
  ''' when an eCancelPackage command passes its permission check.
  ''' </summary>
  Friend CancelComment As String = ""
  Friend CancelFlags As SPIFileIOShared.CommandRequest.CommandFlags

#Region " Start/Cancel Comments variables "
  Friend JobStartComment As String
  Friend UserIdStartingJob As String = ""
#End Region

  ' Relevant DELTA option values
  Friend DeltaOption As String
  Friend MinFileSizeForDelta As Integer

  ' Used to decide if dates shall be adjusted by 1 hour when DST is present.
  Friend AdjTime As Boolean = True
  Friend OverrideSQLBkupType As Integer = -1
  'These values cannot be changed by the user.
  Friend Const ProcessTime_RootScan As DateTime = #1/2/2002#
  Friend Const ProcessTime_CheckArchive As DateTime = #2/1/2002#
  Friend Const ProcessTime_SubFolderScan As DateTime = #3/1/2002#

  Friend Const ProcessTime_OldEvent As DateTime = #1/2/2010#
  Friend Const ProcessTime_OldFolderRename As DateTime = #1/1/2010#
  'The following constant controls how often a warning message is generated for a network 
  'failure.  This value, times two, indicates the approximate interval between these network errors.
  Friend g_MinTimeToReportPathLoss As Integer = 10 * 60  'Ten minutes.

  ''' <summary>
  ''' Initialized when the module is first touched, so it records whichever thread first uses the
  ''' module. IsJobCanceling compares the calling thread with it to decide whether commands, cancels
  ''' and interval checks may run.
  ''' </summary>
  Friend MainThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId 'Id of main thread in the appication.

  ''' <summary>
  ''' Journal requests waiting for a reply, keyed by request Guid. JrnlMonRequest and
  ''' JrnlQueryJournal add and remove entries, the Response and QueryJournal handlers complete them,
  ''' and AbortJournalRequests releases them all. Every access goes through m_LockStartRequests.
  ''' </summary>
  Private m_StartedRequests As New Generic.Dictionary(Of Guid, JrnlRequestItem)
  Private m_LockStartRequests As New Object

  ''' <summary>
  ''' Commands from ServiceSet_StatusCommand are queued here under g_LockCommandQueue on the event
  ''' thread. ExecuteCommands drains them later, only on the main thread.
  ''' </summary>
  Private m_CommandQueue As New Generic.Queue(Of CommandWrapper)

  ''' <summary>
  ''' Pairs a command with the service connection it came from, so that ExecuteCommands can send the
  ''' completion back through the same ComServiceItem.
  ''' </summary>
  Private Class CommandWrapper
    Public ComServiceItem As SPIComServiceSetLib.ComServiceItem
    Public Command As SPIFileIOShared.CommandRequest
  End Class

  ''' <summary>
  ''' Guards m_CommandQueue. It also serializes the g_PathRecovered and NeedFullLockList updates
  ''' made by the connection handlers.
  ''' </summary>
  Friend g_LockCommandQueue As New Object
#Region " Variables for Historical Files "
  ''' <summary>
  ''' Setting a different node always resets g_NeedHistoryVerify to False, while reassigning the
  ''' same node leaves it alone. A caller that wants a reload for the new node must set
  ''' g_NeedHistoryVerify after changing the node, not before.
  ''' </summary>
  Friend Property g_ActiveNode() As NodeItem
    Get
      Return _ActiveNode
    End Get
    Set(ByVal value As NodeItem)
      If value IsNot _ActiveNode Then
        _ActiveNode = value
        g_NeedHistoryVerify = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' VerifyHistory reloads the cached FileActions and FileHistory rows only while this is True.
  ''' DeleteDBHistoryRecords sets it after deleting records, and changing g_ActiveNode clears it.
  ''' </summary>
  Friend Property g_NeedHistoryVerify() As Boolean
    Get
      Return _g_NeedHistoryVerify
    End Get
    Set(ByVal value As Boolean)
      _g_NeedHistoryVerify = value
    End Set
  End Property

  ''' <summary>
  ''' Compared without regard to case. SendConfigToAgent sends nothing while this set is empty.
  ''' </summary>
  Friend g_ServerNameList As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' DBDateZero means no recorded loss. ServiceSet_ConnectionLost stamps the first loss of the
  ''' local service, and IsJobCanceling clears the stamp once both local connections are back, or
  ''' terminates the run once more than ten minutes have passed.
  ''' </summary>
  Friend g_LastLocalAgentConnectionLoss As Date = SPIBase.DBDateZero
#End Region

  ''' <summary>
  ''' Setting a nonzero number looks the rule up in CurJobItem.Rules, so CurJobItem must already be
  ''' set. Setting 0 clears ActnRuleItem without touching CurJobItem.
  ''' </summary>
  Friend Property ActnRuleNum() As Integer
    Get
      Return _ActnRuleNum
    End Get
    Set(ByVal value As Integer)
      _ActnRuleNum = value
      If _ActnRuleNum = 0 Then
        _ActnRuleItem = Nothing
      Else
        _ActnRuleItem = CurJobItem.Rules.FindRuleForRuleNumber(_ActnRuleNum)
      End If
    End Set
  End Property

  Friend ReadOnly Property ActnRuleItem() As RuleItem
    Get
      Return _ActnRuleItem
    End Get
  End Property

  Private _CurJobItem As JobItem
  ''' <summary>
  ''' The setter acts only when the job actually changes. It logs the change and, outside
  ''' stand-alone runs, resets JobSet.RelationIdList to the new job's id alone. Setting Nothing
  ''' leaves that list as it was.
  ''' </summary>
  Friend Property CurJobItem() As JobItem
    Get
      Return _CurJobItem
    End Get
    Set(ByVal value As JobItem)
      If value IsNot _CurJobItem Then
        _CurJobItem = value
        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          If _CurJobItem Is Nothing Then
            SPICommonSource.cSPI.cSPILog.InsertMsg("CurJobItem=(Nothing)", True, True)
          Else
            SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("CurJobItem Id={0}, RelIndex={1}, Name={2}", _CurJobItem.RelationId, _CurJobItem.RelIndex, _CurJobItem.Name), True, True)
          End If
        End If
        If _CurJobItem IsNot Nothing AndAlso SyncObjType <> SPIEnums.SyncObjectTypes.StandAlone Then
          JobSet.RelationIdList.Clear()
          JobSet.RelationIdList.Add(_CurJobItem.RelationId)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' 0 when no job is current, so callers such as the ServerSet log handler can pass it without a
  ''' Nothing check.
  ''' </summary>
  Friend ReadOnly Property g_CurRelationId() As Integer
    Get
      If CurJobItem Is Nothing Then
        Return 0
      Else
        Return CurJobItem.RelationId
      End If
    End Get
  End Property

  ''' <summary>
  ''' Localized label chosen by SPI_Msg message number. Any SyncObjType other than Schedule or
  ''' StandAlone gets the same third label.
  ''' </summary>
  Friend ReadOnly Property SyncObjTypeName() As String
    Get
      Select Case SyncObjType
        Case SPIEnums.SyncObjectTypes.Schedule : Return SPICommonSource.SPI_Msg(752)
        Case SPIEnums.SyncObjectTypes.StandAlone : Return SPICommonSource.SPI_Msg(4715)
        Case Else : Return SPICommonSource.SPI_Msg(4716)
      End Select
    End Get
  End Property

#Region " Command Queue Handlers "
  ''' <summary>
  ''' Removes one command under the lock and returns Nothing when the queue is empty, which ends the
  ''' ExecuteCommands loop. Each command is taken out before it runs, so the lock is not held while
  ''' the command is processed.
  ''' </summary>
  Private Function NextCommandQueueItem() As CommandWrapper
    SyncLock g_LockCommandQueue
      If m_CommandQueue.Count = 0 Then Return Nothing

      Return m_CommandQueue.Dequeue
    End SyncLock
  End Function

#End Region

  Private m_SyncRunMode As SureSyncEnums.SyncRunModes
  ''' <summary>
  ''' Every assignment is logged, even when the value does not change.
  ''' </summary>
  Friend Property SyncRunMode() As SureSyncEnums.SyncRunModes
    Get
      Return m_SyncRunMode
    End Get
    Set(ByVal value As SureSyncEnums.SyncRunModes)
      m_SyncRunMode = value
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg("SyncRunMode=" & m_SyncRunMode.ToString, True, True)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Range state that GetNewFileId passes to ControlNumIncrement along with the counter name and
  ''' block size.
  ''' </summary>
  Private m_FileIdLastAllocated As Long
  Private m_FileIdEndOfRange As Long

  <System.STAThread()> _
  Friend Sub [Main]()
    Try
      ' Thread.Name can be assigned only once in .NET, so the name is given only when the thread
      ' has none.
      If Threading.Thread.CurrentThread.Name Is Nothing Then
        Threading.Thread.CurrentThread.Name = "Main Thread"
      End If
      g_MainThreadId = Threading.Thread.CurrentThread.ManagedThreadId

      Dim AppInitProg As New AppInitializeSyncFiles()
      If AppInitProg.AppInit Then
        cSyncWatch.Mainline()
      End If

    Catch ex As Exception
      ' The attach happens before the trace dump, so the dump includes this exception.
      ' AssertDebugNotify then falls back to SPI_AssertNotify if cSyncCommon was never created.
      SPICommonSource.cSPI.SPI_ErrAttach(0, "", Exception:=ex)
      SPICommonSource.cSPI.cSPILog.DumpWrapTrace(False)
      AssertDebugNotify(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Performs a bitwise comparison of two file attributes.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>Returns difference flags.  FileAttributeMask is active.</remarks>
  Friend Function CompareAttr(ByVal Attr1 As WinAPIs.FileAttributes, ByVal Attr2 As WinAPIs.FileAttributes, _
                              Optional ByVal CompareArchive As Boolean = False, Optional ByVal CompareCompression As Boolean = False) As Integer

    ' Xor leaves a 1 in every attribute bit that differs, and the mask keeps only the compared
    ' bits. For example, &H21 (ReadOnly plus Archive) against &H1 gives &H20; with CompareArchive
    ' the &H37 mask keeps it (a difference), without it the &H17 mask (&H37 minus Archive) gives
    ' 0. &H837 adds the &H800 bit, which System.IO.FileAttributes names Compressed.
    If CompareArchive Then
      If CompareCompression Then
        Return (Attr1 Xor Attr2) And &H837
      Else
        Return (Attr1 Xor Attr2) And &H37
      End If
    Else
      If CompareCompression Then
        Return (Attr1 Xor Attr2) And (&H837 - System.IO.FileAttributes.Archive)
      Else
        Return (Attr1 Xor Attr2) And (&H37 - System.IO.FileAttributes.Archive)
      End If
    End If
  End Function
  Friend Sub ValidateHandle(ByVal Handle As IntPtr, ByVal ErrSource As String, _
    Optional ByVal ErrDesc As String = "")
    ' Rejects both zero and -1, the two values Win32 calls use to report a failed handle.
    If Handle = IntPtr.Zero OrElse Handle.ToInt64 = -1 Then 'Invalid handles are -1 
      Throw New ApplicationException("Invalid handle. " & ErrDesc)
    End If

  End Sub
  ''' <summary>
  ''' Err.LastDllError holds the error code from the most recent API call declared to set it. Call
  ''' this directly after the API call, before any other such call replaces the code.
  ''' </summary>
  Friend Sub ValidateSuccess(ByVal ReturnCode As Boolean, ByVal ErrSource As String, _
   Optional ByVal ErrDesc As String = "")
    If Not ReturnCode Then
      Throw New ApplicationException(String.Format("Error {0} from {1}. {2}", Err.LastDllError, ErrSource, ErrDesc))
    End If
  End Sub
  ''' <summary>
  ''' Has two modes. Without SetValue it counts the elements equal to Value; with SetValue it sets
  ''' every differing element to Value and counts the changes. NumValuesSaught above 0 stops the
  ''' scan at that count. For {True, False, False} and Value False, counting returns 2; setting to
  ''' True changes two elements and returns 2, or 1 if NumValuesSaught is 1.
  ''' </summary>
  Friend Function ScanArrayBOOL(ByVal ArrayBOOL() As Boolean, ByVal Value As Boolean, _
    Optional ByVal NumValuesSaught As Integer = 0, _
    Optional ByVal SetValue As Boolean = False) As Integer
    Dim I As Integer, NumValuesFound As Integer

    ' LBound and UBound make the scan work for any lower bound. An empty array runs no iterations
    ' and returns 0.
    For I = LBound(ArrayBOOL) To UBound(ArrayBOOL)
      ' The array is a reference type, so the writes in set mode reach the caller's array even
      ' though it is passed ByVal.
      If ArrayBOOL(I) = Value And Not SetValue Then
        NumValuesFound += 1
      ElseIf ArrayBOOL(I) <> Value And SetValue Then
        ArrayBOOL(I) = Value
        NumValuesFound += 1
      End If
      If NumValuesSaught > 0 And NumValuesSaught = NumValuesFound Then
        Exit For
      End If
    Next I

    ScanArrayBOOL = NumValuesFound
  End Function

#Region " Archive Functions "

  ''' <summary>
  ''' Recognizes names ending in a 10-character suffix: "~", four numeric characters, one character
  ''' this test does not inspect, then ".~~A". For example, "a.txt~0012Q.~~A" (15 characters) passes
  ''' because character 6 is "~" and characters 7 to 10 are "0012".
  ''' </summary>
  Friend Function IsArchiveFile(ByRef FileName As String) As Boolean

    ' Archive versions must retain original extension.
    If Len(FileName) > 10 AndAlso Right(FileName, 4) = ".~~A" _
       AndAlso Mid(FileName, Len(FileName) - 10 + 1, 1) = "~" Then
      Return IsNumeric(Mid(FileName, Len(FileName) - 10 + 2, 4))
    End If

    Return False
  End Function

  ''' <summary>
  ''' Precondition: IsArchiveFile is True. The name is everything before the 10-character suffix, so
  ''' "a.txt~0012Q.~~A" gives "a.txt". A name of 10 characters or fewer gives Left a negative
  ''' length, which throws.
  ''' </summary>
  Friend Function ArchiveExtractName(ByVal FileName As String) As String
    Dim Name As String

    Name = Left(FileName, Len(FileName) - 10)

    Return Name
  End Function

  ''' <summary>
  ''' Reads the four characters that start 8 characters before the end, the same ones IsArchiveFile
  ''' checked. "a.txt~0012Q.~~A" gives 12, and CInt throws if they are not numeric.
  ''' </summary>
  Friend Function ArchiveExtractVersion(ByVal FileName As String) As Integer
    Dim Version As Integer

    Version = CInt(Mid(FileName, Len(FileName) - 8, 4))

    Return Version
  End Function

  ' ArchiveExtractType and ArchiveBuildName live in PelneVex.ArchiveNames, which the file-IO
  ' service (016) uses too; the worker's calls go there.
  Friend Function ArchiveExtractType(ByVal FileName As String) As SPIEnums.ArchInternalTypes
    Return PelneVex.ArchiveNames.ArchiveExtractType(FileName)
  End Function

  Friend Function ArchiveBuildName(ByVal FileName As String, ByVal Version As Integer, _
   ByVal ArchiveCode As SPIEnums.ArchInternalTypes) As String
    Return PelneVex.ArchiveNames.ArchiveBuildName(FileName, Version, ArchiveCode)
  End Function

  ''' <summary>
  ''' Versions wrap: 41 gives 42, while 9999 (or anything larger) gives 1. This keeps the number
  ''' inside the four-digit field of the archive name.
  ''' </summary>
  Friend Function ArchiveNextVersNbr(ByRef CurrVersNbr As Integer) As Integer

    If CurrVersNbr >= 9999 Then   'This number cannot go higher than 9999.
      Return 1
    Else
      Return CurrVersNbr + 1
    End If

  End Function

#End Region

  ''' <summary>
  ''' Polled by long-running work. It first updates SyncStatus from the terminate flag, the
  ''' local-agent outage timer and the stand-alone rule; then it runs queued commands and cancels
  ''' the job on the main thread. It returns True once SyncStatus has reached StatusToTest.
  ''' </summary>
  Friend Function IsJobCanceling(Optional ByVal StatusToTest As SureSyncEnums.SyncStsTypes = SureSyncEnums.SyncStsTypes.eiPauseImmediate) As Boolean
    'Return true if job has been canceled or is in the process of being canceled.
    Dim Result As Boolean = False
    Dim MainThread As Boolean = (MainThreadId = Threading.Thread.CurrentThread.ManagedThreadId)

    ' Copies the process-wide terminate flag into SyncStatus, so the comparisons below treat a
    ' program shutdown like a terminate request.
    If SPICommonSource.cSPI.MELRADEX_TerminateProgram AndAlso (cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.eixTerminate) Then
      cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
    End If

    ' Only runs while a local-agent loss is recorded. When both the FileIO and Status connections
    ' are back, the stamp is cleared. Otherwise, once more than ten minutes have passed, the run
    ' is set to terminate and an error event is logged: a loss stamped at 10:00 terminates on the
    ' first poll after 10:10.
    If g_LastLocalAgentConnectionLoss <> SPIBase.DBDateZero Then
      With ServiceSet.LocalServiceItem
        If .FileIOConnected AndAlso .StatusConnected Then
          g_LastLocalAgentConnectionLoss = SPIBase.DBDateZero
        ElseIf (Date.UtcNow - g_LastLocalAgentConnectionLoss).TotalMinutes > 10 Then
          'Cancel operation if connection lost for ten minutes.
          cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
          SPICommonSource.cSPI.SPI_ErrClear()
          cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.CategorySPISyncError, SPICommonSource.SPI_Msg(6665))
        End If
      End With
    End If

    ' A stand-alone run is not paused: an immediate pause is turned into a terminate.
    If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eiPauseImmediate AndAlso SyncObjType = SPIEnums.SyncObjectTypes.StandAlone Then
      cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
    End If

    ' Queued commands run only on the main thread and only before termination, so a command queued
    ' from the event thread waits until the main thread next polls here.
    If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eixTerminate Then
      If MainThread Then ExecuteCommands()
    End If

    ' Uses the order of SyncStsTypes values: any status at or beyond StatusToTest counts as
    ' canceling. With the default eiPauseImmediate, both a pause and a terminate return True.
    If cSyncCommon.SyncStatus >= StatusToTest Then
      Result = True
      'It is important to set IsJobCanceling prior to calling CancelJob because
      'the latter routine also sets it.  We could get into a loop if we don't.
      If MainThread Then cSyncWatch.CancelJob(cSyncCommon.SyncStatus)
    End If

    ' Interval checks run only when the job is not canceling, and only on the main thread.
    If NeedIntervalCheck AndAlso Not Result Then
      If MainThread Then cSyncWatch.ScanMonitorIntervals(True)
    End If

    Return Result
  End Function
  ''' <summary>
  ''' Drains the command queue one item at a time. For each command it works out the requester's
  ''' permissions, runs the command type's handler, records any refusal or failure in
  ''' Command.ExData, and always sends a completion back to the originating service.
  ''' </summary>
  Private Sub ExecuteCommands()
    Dim CommandWrapItem As CommandWrapper

    While True
      CommandWrapItem = NextCommandQueueItem()
      If CommandWrapItem Is Nothing Then
        Exit While
      End If

      Dim Command As SPIFileIOShared.CommandRequest = CommandWrapItem.Command
      ' ExData carries the outcome back to the requester. It is cleared first so only what this
      ' pass produces is returned.
      Command.ExData = Nothing

      ' For the combo product category, a request from this machine or from the server log agent
      ' receives the fixed grant &H503F and skips the group-based lookup.
      If SPICommonSource.cSPI.ProductCategory = SPIBase.ProductCategories.eSureSyncProCombo Then
        'A SureSync combo user can submit a request using SPIFileIOV2.dll version of API.
        If Command.RequestorMachine.ToUpperInvariant = MachineName.LocalMachine.ComputerName.ToUpperInvariant _
        OrElse (cSyncCommon.ServerLogAgent IsNot Nothing AndAlso Command.RequestorMachine.ToUpperInvariant = cSyncCommon.ServerLogAgent.ComServerNameUpper) Then
          Command.PermissionsGranted = &H503F
          GoTo PermissionsDone
        End If
      End If

      ' Group strings marked with a leading "*" are passed through
      ' SPICrypto.Symmetric.TranslateFrom before permissions are computed from them.
      If Command.RequesterGroups.StartsWith("*") Then
        Command.RequesterGroups = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Command.RequesterGroups, 0)
      End If
      Command.PermissionsGranted = cProgress.PermissionsGranted(Command.RequestorGroups)

PermissionsDone:
      ' Each command has its own Try, so an exception becomes that command's ExData and the loop
      ' continues with the next command.
      Try
        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          SPICommonSource.cSPI.cSPILog.InsertMsg("ExecuteCommands: " & Command.ToString, True, True)
        End If

        Select Case Command.CommandType
          Case SPIFileIOShared.CommandRequest.CommandTypes.eCancelPackage
            ' A refused command leaves the Select with ExData set. The completion is still sent,
            ' so the requester sees the refusal.
            If (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanCancelSyncsB) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to cancel Job Package. ", True, True)
              'The following message is separate from other Messages to allow translators to reuse the translation.
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4717), SyncObjTypeName) & SPICommonSource.SPI_Msg(4718), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If
            If cProgress.WaitingForPreview Then
              cProgress.WaitingForPreview = False
            End If
            ' Journals are checkpointed before the cancel takes effect, passing whether the run is
            ' currently suspending.
            cSyncWatch.CheckpointChangeJournals(cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eSuspending)

            CanceledBy = Command.RequestorUserId
            CanceledFrom = Command.RequestorMachine

            CancelComment = Command.CommandText
            CancelFlags = Command.Flags

            ' A RelationId or ScheduleId of 0 means cancel everything and terminates the run. A
            ' different or idle relation is ignored with a Debug-level ExData. Only a match with
            ' the current job pauses immediately.
            If Command.RelationId = 0 OrElse Command.ScheduleId = 0 Then
              cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
            ElseIf CurJobItem Is Nothing OrElse CurJobItem.RelationId <> Command.RelationId Then
              SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Ignoring request to cancel RelationId={0} because that Job is not busy. ", Command.RelationId), True, True)
              Command.ExData = New SPIExceptionData(1010, _
                SPICommonSource.SPI_Msg(4719) & SPICommonSource.SPI_Msg(4718), _
                SPIBase.EventSeverity.Debug, SPIBase.EventCategory.CategorySPIJobNotActive)
            Else
              cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eiPauseImmediate
            End If

          Case SPIFileIOShared.CommandRequest.CommandTypes.eGetEffectiveRights
            Using SecGrantor As New SyncObjSecurityLib.SyncObjSecurity(SPICommonSource.cSPI, cSPIW, cSyncCommon)
              Dim RequestorGroupsStr As String = SecGrantor.GetUserGroups
              Dim EndWaitTime As Date = Date.UtcNow.AddSeconds(30)
              ' Polls every 250 ms, so about 120 checks in the 30-second window. It also stops
              ' once SyncStatus reaches eiPauseImmediate.
              Do 'Wait until required information is available or 30 seconds.  Since this is synchronous with ComService call, ComService call will timeout if delay is increased.
                If Date.UtcNow >= EndWaitTime OrElse cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.eiPauseImmediate Then
                  'Do not make call as service may be stopping and COM call will take some time to expire.
                  Command.PermissionsGranted = SPIEnums.PermissionGrantedFlags.eRequestTimedOut
                  Exit Do
                End If

                ' Interlocked.Add with 0 is an atomic read of the counter set by the rights
                ' initialization.
                If Threading.Interlocked.Add(g_EffectiveRightsReady, 0) > 0 Then
                  Exit Do
                Else
                  Threading.Thread.Sleep(250)
                End If
              Loop

              Command.PermissionsGranted = SecGrantor.EffectiveRights(DesktopFolderId, cSyncCommon.ScheduleId, 0, cSyncCommon.cSyncDBAccess.Tables.Security, SecurityInherited, RequestorGroupsStr)
            End Using

          Case SPIFileIOShared.CommandRequest.CommandTypes.eReScanSubFolder
            If (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to rescan files. ", True, True)
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4720), SyncObjTypeName) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If

            ' Runs for every initialized job. A job is acted on only while the run is not
            ' terminating and the relation test below holds.
            For Each Job As JobItem In JobSet.InitializedJobs
              If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eixTerminate Then
                ' AndAlso binds tighter than OrElse, so this reads RelationId = 0 OrElse (ids
                ' match AndAlso status below eiPauseImmediate). An all-jobs request queues work
                ' for every initialized job, even while paused; a targeted request needs both the
                ' id match and an unpaused status.
                If (Command.RelationId = 0 OrElse Job.RelationId = Command.RelationId AndAlso cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eiPauseImmediate) Then
                  Dim ProcessTime As Date = ProcessTime_RootScan
                  Dim SubFolder As String = Command.CommandText
                  Dim FileName As String

                  ' An empty CommandText is turned into "\" with FileName "*", the pair that
                  ' selects the full rescan below. A text such as "\docs\a.txt" is split into its
                  ' file name "a.txt" and its directory part.
                  If Len(SubFolder) = 0 Then SubFolder = "\"

                  If SubFolder.EndsWith("\") Then
                    FileName = "*"
                  Else
                    FileName = SPICommonSource.cSPI.SPI_GetFileFromPath(SubFolder)
                    SubFolder = SPICommonSource.cSPI.SPI_GetDirFromPath(SubFolder, True)
                  End If

                  ' ValidateSubfolder throws for characters not allowed in a file name. That
                  ' exception ends this command with ExData describing it.
                  SubFolder = ValidateSubfolder(SubFolder)

                  If SubFolder = "\" AndAlso FileName = "*" Then
                    'This is a request to do a time consuming full re-scan of the Job.
                    ScanManager.GenerateNeededFullScan(Job, SureSyncEnums.ScanReasons.UserRequest)
                  Else
                    With Job
                      Dim DirectoryToScan As String = SubFolder
                      Dim flags As SureSyncEnums.QueuedScan_Flags = 0
                      ' A wildcard name scans the whole directory and sets TreatAsWildcard. A
                      ' plain name scans only that path.
                      If FileName.EndsWith("*") Then
                        DirectoryToScan &= "\"
                        flags = flags Or SureSyncEnums.QueuedScan_Flags.TreatAsWildcard
                      Else
                        DirectoryToScan &= FileName
                      End If

                      Dim ActionsRow As NodeItem = Nothing
                      ' ActionsRow is filled by reference, and its FolderId becomes the folder id
                      ' of the queued scan.
                      .GetFileActionFromPath(DirectoryToScan, FileName.EndsWith("*"), ActionsRow)

                      ScanManager.QueueScanRequest(.RelationId, DirectoryToScan, ActionsRow.FolderId, Date.UtcNow, _
                                                   SureSyncEnums.ScanReasons.UserRequest, Guid.Empty, flags, 0, 0)
                    End With
                  End If
                End If
              End If
            Next

          ' Unlike the sub-folder rescan, this one walks JobSet by index, holding LockJobList, and
          ' sets each chosen folder's NextBackupThin to DBDateZero. It also collects a summary of
          ' the scheduled rescans for ExData.
          Case SPIFileIOShared.CommandRequest.CommandTypes.eReScanBackup
            If (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to rescan files. ", True, True)
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4720), SyncObjTypeName) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If

            Dim ValidCount As Integer = 0
            Dim sbScheduledScans As New System.Text.StringBuilder

            Using SPILockWait As New SPIMutexWait(JobSet.LockJobList)
              For I As Integer = 1 To JobSet.Count
                ' Indexes run from 1 to Count. A missing entry is logged and skipped.
                Dim Job As JobItem = JobSet.Item(I, False)
                If Job Is Nothing Then
                  If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("No Job item found a index {0}", I), True, True)
                  Continue For
                ElseIf Not Job.Initialized Then
                  ' An uninitialized job ends the whole Select at once. The Using block still
                  ' releases LockJobList, but later jobs are not processed and the summary below
                  ' is skipped.
                  Command.ExData = New SPIExceptionData(1010, _
                    String.Format("Job {0} has not finished initializing.  Try your request later. ", Job.Name), _
                    SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPIJobNotReady)
                  Exit Select
                ElseIf (Job.Roots.m_BackupRoots.Count = 0) Then
                  ' This warning is recorded, but the loop continues, and the summary below
                  ' replaces ExData only while it is Nothing, so this warning survives.
                  Command.ExData = New SPIExceptionData(1010, _
                    String.Format("Job {0} does not appear to use backup root paths. Rescan processing was skipped for this Job. ", Job.Name) & _
                    " If the job does use backup roots, make sure the job is active and retry your request.", _
                    SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPIJobNotReady)
                  Continue For
                Else
                  ' The ThinBackups helper is created on first use for each job and kept on
                  ' Job.Roots afterwards.
                  If Job.Roots.clsThinBackups Is Nothing Then
                    Job.Roots.clsThinBackups = New ThinBackups(Job.Roots, Job)
                  End If
                  If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eixTerminate Then
                    ' Same precedence as in the sub-folder rescan: RelationId 0 selects every job
                    ' regardless of pause, while a targeted request also needs a status below
                    ' eiPauseImmediate.
                    If (Command.RelationId = 0 OrElse Job.RelationId = Command.RelationId AndAlso
                        cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eiPauseImmediate) Then
                      Dim SubDirectory As String = Command.FileName
                      If Len(SubDirectory) = 0 Then SubDirectory = "\"
                      Dim BackupNode As NodeItem = Job.RootNode
                      If SubDirectory <> "\" Then
                        ' Walks down from the root node one path part at a time, creating any
                        ' missing node. "\a\b" visits "a" and then "b", and empty parts from
                        ' doubled or trailing backslashes are dropped.
                        Dim PathParts() As String = SubDirectory.Split(New Char() {"\"c},
                                                                   StringSplitOptions.RemoveEmptyEntries)
                        For Each PathPart As String In PathParts
                          Dim SubNode As NodeItem = BackupNode.FindSubNode(PathPart)
                          If SubNode Is Nothing Then
                            BackupNode = BackupNode.AddSubfolderFromName(PathPart, False)
                          Else
                            BackupNode = SubNode
                          End If
                        Next
                      End If

                      BackupNode.NextBackupThin = SPIBase.DBDateZero
                      sbScheduledScans.AppendFormat("Backup folder re-scan scheduled for Job {0}, Node={1}" & vbCrLf, _
                                                    Job.Name, BackupNode.FolderName)
                      ValidCount += 1

                      'Since we are forcing rescan to happen now, we can trigger the backup thin thread
                      'knowing that all folders with NextBackupThin <> DBDateZero will be checked ASAP.
                      Job.Roots.clsThinBackups.WakeBackupThread()
                    End If
                  End If
                End If
              Next
            End Using

            ' ValidCount counts folders actually scheduled. None gives a warning, while a
            ' non-empty summary is returned as a Success result unless an earlier warning already
            ' filled ExData.
            If ValidCount = 0 Then
              Command.ExData = New SPIExceptionData(1010, _
                "No jobs were available for processing. Make sure desired Jobs are running and resubmit the command.", _
                SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPIJobNotReady)
            ElseIf sbScheduledScans.Length > 0 AndAlso Command.ExData Is Nothing Then
              Command.ExData = New SPIExceptionData(0, String.Format("Scheduled re-scans:" & vbCrLf & "{0}", sbScheduledScans), _
                SPIBase.EventSeverity.Success, SPIBase.EventCategory.CategorySPIReScanScheduled)
            End If

          Case SPIFileIOShared.CommandRequest.CommandTypes.eAlterTrace
            If (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to alter tracing. ", True, True)
              'The following message is separate from other Messages to allow translators to reuse the translation.
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4722), SyncObjTypeName) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If
            ProcessTraceRequest(CommandWrapItem.Command)

          ' Runs without any permission check.
          Case SPIFileIOShared.CommandRequest.CommandTypes.eGetAlertStats
            cSyncCommon.cAlertMessage.GetAlertStatistics(cSyncCommon.ScheduleId, cSyncCommon.SchedLastStarted)

          Case SPIFileIOShared.CommandRequest.CommandTypes.eBrowseFolders
            ' Browsing requires both the matching ProgramType and the browse permission. Failing
            ' either gives the same refusal.
            If Command.ProgramType <> SPIBase.MELRADEXProgramIds.SureSyncFiles OrElse _
              (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to browse folders. ", True, True)
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4723), SyncObjTypeName) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If
            ProcessBrowseRequest(CommandWrapItem.Command)

          Case SPIFileIOShared.CommandRequest.CommandTypes.eBrowseArchives
            If Command.ProgramType <> SPIBase.MELRADEXProgramIds.SureSyncFiles OrElse _
               (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to query archive versions. ", True, True)
              Command.ExData = New SPIExceptionData(1010, String.Format(SPICommonSource.SPI_Msg(4724), SyncObjTypeName) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            End If
            ProcessVersionsRequest(CommandWrapItem.Command)

          Case SPIFileIOShared.CommandRequest.CommandTypes.eReleaseLock
            ' With lock control off, the request completes with no action and no error.
            If g_LockingController Is Nothing Then
              Exit Select
            ElseIf (Command.PermissionsGranted And SPIEnums.PermissionGrantedFlags.eCanBrowseFolders) = 0 Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("User lacks permissions to release locks. ", True, True)
              Command.ExData = New SPIExceptionData(1010, SPICommonSource.SPI_Msg(6133) & SPICommonSource.SPI_Msg(4721), _
                SPIBase.EventSeverity.Information, SPIBase.EventCategory.CategorySPIPermissionDenied)
              Exit Select
            Else
              g_LockingController.ReleaseLockById(Command.LockId)
            End If

          ' Nothing is done here for these types. The effect of eStartSync in PreviewThenRun mode
          ' is applied earlier, when ServiceSet_StatusCommand queues it.
          Case SPIFileIOShared.CommandRequest.CommandTypes.eStartSync, SPIFileIOShared.CommandRequest.CommandTypes.eStatusRequest

          Case Else
            ' Caught by the handler below, so an unknown type reaches the requester as ExData
            ' instead of stopping the loop.
            Throw New ApplicationException("Unexpected command received. ")
        End Select

      Catch ex As Exception
        Command.ExData = New SPIExceptionData(ex)
      End Try

      'Send the response asynchronously back to the Communication Service.
      Try
        ' The completion is always sent, even after a refusal or an exception. A failure to send
        ' is logged and does not stop the loop.
        CommandWrapItem.ComServiceItem.StatusSendCommandCompletion(CommandWrapItem.Command)
      Catch ex As Exception
        SPICommonSource.SPI_AssertErrAttach(ex)
      End Try
    End While
  End Sub

  ''' <summary>
  ''' Applies a trace request to the shared log settings. The journal-IO bit and, separately, either
  ''' the lock-driver bit or the journal-job bit adjust ServiceSet. The result is copied to the
  ''' local log's DetailLevel, and the trace bit starts, stops or rolls the trace log.
  ''' </summary>
  Private Sub ProcessTraceRequest(ByVal Command As SPIFileIOShared.CommandRequest)
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ProcessTraceRequest")
      Dim Req As SPIFileIOShared.RequestTrace = Command.RequestTrace

      If (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eJournalIO) <> 0 Then
        If Req.RequestType <> SPIFileIOShared.RequestTrace.RequestTypes.eStop Then
          ' Requested detail bits are added with Or on any request other than a stop. A stop never
          ' removes bits from LogDetailLevel; it only sets the trace mode.
          ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or Req.LogDetailLevel
        End If
        ServiceSet.TraceIOJob = Req.RequestType
      End If

      ' ElseIf makes the lock-driver and journal-job requests exclusive: if both bits are set,
      ' only lock-driver tracing is switched on.
      If (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eLockDriver) <> 0 Then
        ServiceSet.TraceLockDriver = True
      ElseIf (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eJournalJob) <> 0 Then
        If Req.RequestType <> SPIFileIOShared.RequestTrace.RequestTypes.eStop Then
          ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or Req.LogDetailLevel
        End If
        ServiceSet.TraceJrnlJob = Req.RequestType
      End If

      ' Copied after both blocks, so the local log follows whatever ServiceSet now holds.
      SPICommonSource.cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel

      If (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eTrace) <> 0 Then
        If Req.RequestType = SPIFileIOShared.RequestTrace.RequestTypes.eStart Then
          SPICommonSource.cSPI.cSPILog.LogStart(True, True, 0)
          If (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eLogMemory) <> 0 Then
            SPICommonSource.cSPI.cSPILog.MemoryStatsStart()
          End If
        ElseIf Req.RequestType = SPIFileIOShared.RequestTrace.RequestTypes.eStartIOThread Then
          ' Same as a plain start, except that LogStart receives 1000 in place of 0.
          SPICommonSource.cSPI.cSPILog.LogStart(True, True, 1000)
          If (Req.LogDetailLevel And SPIFileIOShared.LogTraceItems.eLogMemory) <> 0 Then
            SPICommonSource.cSPI.cSPILog.MemoryStatsStart()
          End If
        ElseIf Req.RequestType = SPIFileIOShared.RequestTrace.RequestTypes.eStop Then
          SPICommonSource.cSPI.cSPILog.LogStop()
          SPICommonSource.cSPI.cSPILog.MemoryStatsStop()
        ElseIf Req.RequestType = SPIFileIOShared.RequestTrace.RequestTypes.eCheckpoint Then
          ' A checkpoint restarts the log only when it is open, so the trace continues in a fresh
          ' log. A closed log is left closed.
          If SPICommonSource.cSPI.cSPILog.LogIsOpen Then
            SPICommonSource.cSPI.cSPILog.LogStop()
            SPICommonSource.cSPI.cSPILog.LogStart(True, True, 0)
          End If
        End If
      End If
    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      Throw
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Selects the requested job and folder as the current context, then returns the folder contents
  ''' in Command.FileVerisons. Because CurJobItem is reassigned, JobSet.RelationIdList is reset to
  ''' that job outside stand-alone runs.
  ''' </summary>
  Private Sub ProcessBrowseRequest(ByVal Command As SPIFileIOShared.CommandRequest)
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ProcessBrowseRequest")

      If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(Command.ToString, True, True)

      CurJobItem = JobSet.JobItemForRelationId(Command.RelationId)
      ' If no job matches the relation, CurJobItem is Nothing here and the exception is rethrown
      ' to ExecuteCommands, which turns it into ExData.
      CurJobItem.InitSubfolder(Command.FileName, False)
      cProgress.StartInitTask(String.Format(SPICommonSource.SPI_Msg(4725), CurJobItem.SubDir), False, True)

      Command.FileVerisons = CurJobItem.CurrentNodeItem.BrowseFolderContents(Command).ToArray

    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      Throw
    Finally
      ' Unless the command carries eDispose, the current node is released and the progress text
      ' reset, on both success and failure.
      If (Command.Flags And SPIFileIOShared.CommandRequest.CommandFlags.eDispose) = 0 Then
        cProgress.StartInitTask(SPICommonSource.SPI_Msg(4726), True, True)
        CurJobItem.CurrentNodeItem = Nothing
      End If

      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Same flow as ProcessBrowseRequest, but the folder comes from the directory part of FileName. A
  ''' name with no backslash uses the job root ("").
  ''' </summary>
  Private Sub ProcessVersionsRequest(ByVal Command As SPIFileIOShared.CommandRequest)
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ProcessVersionsRequest")

      If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(Command.ToString, True, True)

      CurJobItem = JobSet.JobItemForRelationId(Command.RelationId)

      If Command.FileName.Contains("\") Then
        CurJobItem.InitSubfolder(SPICommonSource.cSPI.SPI_GetDirFromPath(Command.FileName, True), False)
      Else
        CurJobItem.InitSubfolder("", False)
      End If

      cProgress.StartInitTask(String.Format("Loading archive versions for Job={0}, Path={1}", CurJobItem.Name, Command.FileName), False, True)

      Command.FileVerisons = CurJobItem.CurrentNodeItem.BrowseFolderContents(Command).ToArray

    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      Throw
    Finally
      If (Command.Flags And SPIFileIOShared.CommandRequest.CommandFlags.eDispose) = 0 Then
        cProgress.StartInitTask(SPICommonSource.SPI_Msg(4726), True, True)
        CurJobItem.CurrentNodeItem = Nothing
      End If

      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Deletes the FileActions and FileHistory records of ActnFileActionsRow, but refuses when some
  ''' root path is offline (unless Force) or when the file is in use. A folder whose deletion is not
  ''' allowed counts as done when no root still holds a history row for it. Returns True when done
  ''' or nothing was needed, False otherwise.
  ''' </summary>
  Friend Function DeleteDBHistory(ByVal AllowFolderDelete As Boolean, Optional Force As Boolean = False) As Boolean
    DeleteDBHistory = False
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".DeleteDBHistory")

      ' Taken inside the Try so that every Return below passes through the Finally, which releases
      ' the mutex.
      g_LockFileTables.WaitOne()
      If ActnFileActionsRow Is Nothing Then
        Return True
      End If

      ' For example, with three roots of which two are valid, 2 <> 3 and history is kept unless
      ' Force is True.
      If CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.RootPathDictionary.Count _
      And Not Force Then
        SPICommonSource.cSPI.cSPILog.InsertMsg("Cannot delete history for file because not all root paths are active. ", True, True)
        Return False
      ElseIf cQueueMgr.FileInUse(CurJobItem.CurrentNodeItem.NodeItemId, ActnFileActionsRow.FileName) Then
        SPICommonSource.cSPI.cSPILog.InsertMsg("A VSS copy must be active and source has been deleted. " & _
          "History will not be deleted. ", True, True)
        Return False
      ElseIf ActnFileActionsRow.IsFolder AndAlso Not AllowFolderDelete Then
        'The folder is not actually deleted but the no need to process more folders 
        ' if the folder deletion propagated.
        If (From p In CurJobItem.Roots.RootPathDictionary.Values _
          Where p.RootFileHist.FileHistoryRow IsNot Nothing Select True).FirstOrDefault = False Then
          Return True
        End If
      End If

      If SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Deleting FileActions and FileHistory for FileId={0:n0}, {1}", _
                                                ActnFileActionsRow.FileId, CurJobItem.SubDir & ActnFileActionsRow.FileName), True, True)
      End If

      ' VerifyHistory takes g_LockFileTables again while this method holds it, and it may reload
      ' ActnFileActionsRow as Nothing, hence the check that follows.
      VerifyHistory()
      If ActnFileActionsRow IsNot Nothing Then
        DeleteDBHistoryRecords(ActnFileActionsRow, False, CurJobItem)
        ' A folder whose deletion is not allowed keeps its FileActions row; only its history is
        ' deleted.
        If AllowFolderDelete OrElse Not ActnFileActionsRow.IsFolder Then
          ActnFileActionsRow = Nothing
        End If
      End If

      'Kludge to make sure that FileHistoryRow is cleared for the parent row.
      For Each RPItem As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
        RPItem.RootFileHist.FileHistoryRow = Nothing
      Next
      Return True
    Catch ex As Exception
      AssertDebugNotify(ex)
      Return False
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
      g_LockFileTables.ReleaseMutex()
    End Try

  End Function

  ''' <summary>
  ''' Reloads the cached rows for ActnFileName in g_ActiveNode, but only when asked through
  ''' g_NeedHistoryVerify and both inputs are present. It clears ActnFileActionsRow and every root's
  ''' FileHistoryRow, reads the FileActions row, then attaches each FileHistory row to the root
  ''' whose RootPathId it names.
  ''' </summary>
  Friend Sub VerifyHistory()
    Dim EnterId As Integer

    If g_NeedHistoryVerify AndAlso (Len(ActnFileName) <> 0) AndAlso
      g_ActiveNode IsNot Nothing Then
      Try
        EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".VerifyHistory")

        g_LockFileTables.WaitOne()

        ' Cleared before the query, so a failed or empty lookup leaves no stale row from the
        ' previous file.
        ActnFileActionsRow = Nothing
        For Each RPItem As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
          RPItem.RootFileHist.FileHistoryRow = Nothing
        Next

        ' The rows are read with AsNoTracking and are detached from any context. Code that later
        ' changes them attaches them again, as FlushHistoryRecords and DeleteDBHistoryRecords do.
        Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
          ' Upper-cased with the invariant culture, matching how FindOrCreateFileActionsRow builds
          ' FileNameKey.
          Dim ActnFileNameKey As String = ActnFileName.ToUpperInvariant
          ActnFileActionsRow = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                                  Return (From a In dbContext.FileActions.AsNoTracking()
                                                                                                 Where a.RelationId = CurJobItem.RelationId AndAlso a.ParentFileId = g_ActiveNode.FolderId _
                                                                                                 AndAlso a.FileNameKey = ActnFileNameKey Select a).FirstOrDefault()
                                                                                End Function,
                                                                                "ActnFileActionsRow")
          ' Exit Sub leaves through the Using and the Finally, so the context is disposed and the
          ' mutex released.
          If ActnFileActionsRow Is Nothing Then Exit Sub

          Dim HistRows As List(Of SyncSQLDBLib.FileHistory) = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                                                                 Return (From h In dbContext.FileHistories.AsNoTracking()
                                                                                                                                Where h.RelationId = CurJobItem.RelationId And h.FileId = ActnFileActionsRow.FileId Select h).ToList
                                                                                                               End Function, "HistRows")
          For Each FHRow As SyncSQLDBLib.FileHistory In HistRows
            ' Item throws if a history row names a RootPathId that the job has no root for. The
            ' Catch logs and rethrows.
            CurJobItem.Roots.RootPathDictionary.Item(FHRow.RootPathId).RootFileHist.FileHistoryRow = FHRow
          Next
        End Using

      Catch ex As Exception
        SPICommonSource.SPI_AssertErrAttach(ex)
        Throw
      Finally
        SPICommonSource.cSPI.SPIExit(EnterId)
        g_LockFileTables.ReleaseMutex()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Applies the deferred InvalidateRequested flags, which ProcessMonitorEvent sets when a service
  ''' returns an exception. Only the current job's roots are handled.
  ''' </summary>
  Friend Sub CheckForInvalidPaths()
    For Each RPItem As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
      If RPItem.InvalidateRequested Then CurJobItem.InvalidatePath(RPItem, True)
    Next
  End Sub

  ''' <summary>
  ''' Merges the event into one SPIException: without one, a new exception is built from the
  ''' description; with one, the higher severity is kept, the category is filled only when it is 0,
  ''' and a non-empty description is appended as a message. The result is logged under the current
  ''' relation id.
  ''' </summary>
  Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As SPIBase.EventSeverity, ByVal EventCategory As SPIBase.EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal SPIException As SPIException) Handles ServerSet.ServerSet_LogEvent
    '       Currently no event filtering.
    If SPIException Is Nothing Then
      SPIException = New SPIException(SPICommonSource.cSPI, SPIException, 0, EventDesc, EventSeverity, EventCategory)
    Else
      If SPIException.EventSeverity < EventSeverity Then
        SPIException.EventSeverity = EventSeverity
      End If
      If SPIException.EventCategory = 0 Then
        SPIException.EventCategory = EventCategory
      End If
      If Len(EventDesc) > 0 Then
        SPIException.AddMessage(EventDesc)
      End If
    End If

    cSyncCommon.LogEvent(SPIException, AgentName, FileName, ForceEntry, , , g_CurRelationId,,,, FileName)
  End Sub

  ''' <summary>
  ''' Routes to cSyncCommon.DebugNotify once cSyncCommon exists. Before that, as when Main fails
  ''' early, only the exception goes to SPI_AssertNotify and the other arguments are dropped.
  ''' </summary>
  Friend Sub AssertDebugNotify(Optional ByVal Exception As Exception = Nothing, Optional ByVal OptMsg As String = "", _
   Optional ByVal AgentName As String = "", Optional ByVal FileName As String = "", _
   Optional ByVal CallErrAttach As Boolean = True, _
    Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.OkOnly)

    If cSyncCommon Is Nothing Then
      SPICommonSource.SPI_AssertNotify(Exception)
    Else
      cSyncCommon.DebugNotify(OptMsg, OptIcon, CallErrAttach, AgentName, FileName, Exception)
    End If
  End Sub
  Private Sub cSyncCommon_EventLogged(EventSeverity As SPIBase.EventSeverity, ByVal EventCategory As SPIBase.EventCategory, ByVal CallingProgram As String) Handles cSyncCommon.EventLogged
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".cSyncCommon_EventLogged")
      ' Each logged event is counted by severity in the progress object, once it exists.
      If cProgress IsNot Nothing Then
        cProgress.IncrementErrors(EventSeverity)
      End If
    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub cSyncCommon_JobFailed(Sender As SyncCommonLib.SyncCommon, ByVal Severity As SPIBase.EventSeverity) Handles cSyncCommon.JobFailed
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".cSyncCommon_JobFailed")
      'Cancel the job and code will eventually Exit().
      If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eiPauseImmediate Then
        If cSyncWatch Is Nothing Then
          cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
        Else
          cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.eixTerminate)
        End If
      End If
    Catch ex As Exception
      SPICommonSource.cSPI.SPI_ErrAttach(0, "", Exception:=ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

#Region " Connection Management "
  Private Sub ServiceSet_ConnectionEstablished(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem) Handles ServiceSet.ConnectionEstablished
    Dim EnterId As Integer

    ' Connection events can arrive before start-up has created JobSet and cSyncWatch. They are
    ' ignored until then.
    If JobSet Is Nothing OrElse cSyncWatch Is Nothing Then
      Return
    End If

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_ConnectionEstablished")
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("The connection established to {0}. ", ServiceItem.DisplayTraceName), True, True)

      Dim PendingLockRefresh As Boolean = False
      For Each Job As JobItem In JobSet.InitializedJobs
        For Each RPItem As RootPathItem In Job.Roots.RootPathDictionary.Values
          With RPItem
            ' Only roots that are invalid and belong to the reconnected service are retried, and
            ' their retry time is moved to now so the retry runs at once.
            If Not .IsValid AndAlso .ComService Is ServiceItem Then
              PendingLockRefresh = True  'Lost paths can change lock ownership.
              .NextPathRetryTime = Date.UtcNow  'Force immediate retry when connection is re-established.
              cSyncWatch.TriggerPathRetry(RPItem)
            End If

          End With
        Next
      Next

      ' Under g_LockCommandQueue, the recovery is marked and, when lock control is on, the service
      ' is asked for a full lock list and the controller is signaled.
      If PendingLockRefresh Then
        SyncLock g_LockCommandQueue
          g_PathRecovered = True

          If g_LockingController IsNot Nothing Then
            ServiceItem.NeedFullLockList = True
            g_LockingController.PendingLocksChanged.Set()
          End If
        End SyncLock
      End If

    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub ServiceSet_ConnectionLost(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, ByVal exSPI As SPIException, ByVal ServiceName As String) Handles ServiceSet.ConnectionLost
    Dim EnterId As Integer

    ' Nothing is done while the program terminates or before JobSet exists.
    If TerminateProg OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram Then Return
    If JobSet Is Nothing Then Return

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_ConnectionLost")
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then
        If exSPI IsNot Nothing Then
          SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Connection loss detected by {0} on {1}. ", ServiceName, ServiceItem.DisplayTraceName) & ControlChars.NewLine & exSPI.ToString, True, True)
        Else
          SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Connection loss detected by {0} on {1}. ", ServiceName, ServiceItem.DisplayTraceName), True, True)
        End If
      End If
      g_PathLostOnCurrentJournalItem = True
      ' Only the first loss of the local service is stamped, so the ten-minute limit in
      ' IsJobCanceling counts from the first loss, not the latest.
      If g_LastLocalAgentConnectionLoss = SPIBase.DBDateZero AndAlso ServiceItem Is ServiceSet.LocalServiceItem Then
        'Track time elapsed since connection to local agent was lost.
        g_LastLocalAgentConnectionLoss = Date.UtcNow
      End If
      ' The loss of the local service's Status connection alone does not invalidate paths. Any
      ' other service, or another connection of the local one, flags the roots it serves and
      ' cancels its active requests.
      If Not ServiceName.EndsWith(ServiceSet.clsSPIComConfig.ServiceName_StatusService) OrElse ServiceItem IsNot ServiceSet.LocalServiceItem Then
        For Each job As JobItem In JobSet.InitializedJobs
          For Each RPItem As RootPathItem In job.Roots.RootPathDictionary.Values
            If RPItem.ComService Is ServiceItem Then
              ' The flag only marks the root; the existing note explains when it is acted on.
              RPItem.InvalidateForConnectionLoss = True
              'Do not invalidate path immediately.  Wait until RenameNew item is to be queued for the 
              'path.  The rename new item has both old and new path. 
              'RenameNew events that are queued for other paths remain unchanged.
            End If
          Next
        Next
        cQueueMgr.CancelActiveRequests(ServiceItem)
        ' Wakes the journal queue so the cancelled requests are noticed at once.
        cQueueMgr.JrnlWorkQueued.Set()
      End If

    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub ServiceSet_ConnectionRecovered(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, ByVal ServiceName As String) Handles ServiceSet.ConnectionRecovered
    Dim EnterId As Integer

    If JobSet Is Nothing OrElse cSyncWatch Is Nothing Then
      Return
    End If

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_ConnectionRecovered")
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("The connection to {0} for the service {1} was signaled as recovered. ", ServiceItem.DisplayTraceName, ServiceName), True, True)
      For Each job As JobItem In JobSet.InitializedJobs
        ' A recovered journal connection matters only for jobs, and then only for roots, that use
        ' the change journal. Others are skipped.
        If ServiceName = ServiceSet.clsSPIComConfig.ServiceName_JrnlService AndAlso Not job.UseChangeJournal Then
          Continue For
        End If
        For Each RPItem As RootPathItem In job.Roots.RootPathDictionary.Values
          With RPItem
            If .ComService Is ServiceItem Then
              If ServiceName = ServiceSet.clsSPIComConfig.ServiceName_JrnlService AndAlso Not .UseChangeJournal Then
                Continue For
              End If
              .NextPathRetryTime = Date.UtcNow 'New retry queued for retry now.
              ' The root is marked invalid so that the queued retry rechecks it before use.
              RPItem.IsValid = False 'If job is active, invalidate Rootpath when item is queued.

              cSyncWatch.TriggerPathRetry(RPItem)  'A new path retry will be queued for processing by top of loop

            End If
          End With
        Next
      Next
      ' Same lock refresh as after a new connection, but done whether or not any root was retried.
      SyncLock g_LockCommandQueue
        g_PathRecovered = True
        If g_LockingController IsNot Nothing Then
          'Lost paths can change ownership of locks.  Please update the lock list at the next interval.

          ServiceItem.NeedFullLockList = True
          g_LockingController.PendingLocksChanged.Set()
        End If
      End SyncLock
    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub ServiceSet_DelayFileCopiesChanged(ByVal ComService As SPIComServiceSetLib.ComServiceItem) Handles ServiceSet.DelayFileCopiesChanged
    Dim AnyDelayed As Boolean

    ' g_DelayFileCopies is the Or across all services. Turning one on sets it at once; turning one
    ' off clears it only when no service still delays. With services A and B both delaying, A
    ' clearing leaves it True until B also clears.
    If ComService.DelayFileCopies <> g_DelayFileCopies Then
      If ComService.DelayFileCopies Then
        g_DelayFileCopies = True
      Else
        'Determine if a file copy delay is still needed.
        For Each SvcItem As SPIComServiceSetLib.ComServiceItem In ServiceSet.Values
          If SvcItem.DelayFileCopies Then
            AnyDelayed = True
            Exit For
          End If
        Next
        If Not AnyDelayed Then g_DelayFileCopies = False
      End If
      'Trigger driver to send next block if restarted.
      cQueueMgr.TestDelayedRequestQueue = True
      ' Only after a real change is the queue manager told to recheck its delayed requests and
      ' woken.
      cQueueMgr.CompletedRequestReady.Set()
    End If
  End Sub
#End Region

  Private Sub ServiceSet_LockListFromService(LockList As SPIFileIOShared.LockList) Handles ServiceSet.LockListFromService
    ' Lock lists are dropped while terminating or when lock control is off.
    If TerminateProg OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram OrElse g_LockingController Is Nothing _
    OrElse cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.eixTerminate Then
      'Assert: This should be handled more carefully so that things work better during termination.
      'We do not want the lock control process to terminate the service before the lock control process
      'can serve it.
      Return
    End If

    g_LockingController.LockListFromService(LockList)
  End Sub

  ''' <summary>
  ''' Handles a batch of journal events from one service. It rejects batches for another JobId or an
  ''' unknown service, queues each event through ProcessMonitorEvent while holding LockJrnlQueues,
  ''' then decides through SendMoreEvents whether the service should send another batch, marking the
  ''' service's roots for a later read when it should not.
  ''' </summary>
  Private Sub ServiceSet_MonitorEvents(ByVal ResponseMon As SPIFileIOShared.ResponseMonitorEvents, ByRef SendMoreEvents As Boolean) Handles ServiceSet.MonitorEvents
    Dim EnterId As Integer
    Dim ServiceName As String = ""
    ' False from the start, so any early Return or exception tells the service to stop sending.
    SendMoreEvents = False
    Dim JrnlCount As Integer
    Dim AllowMoreEvents As Boolean
    Dim ServiceItem As SPIComServiceSetLib.ComServiceItem
    Dim OldestItemTime As Date
    Dim AllJournalsFlushed As Boolean

    If TerminateProg OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram Then Return

    Try
      ' Log lines are buffered while the batch is handled. The Finally puts BufferedLinesMax back
      ' to 0.
      SPICommonSource.cSPI.cSPILog.BufferedLinesMax = 30
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_MonitorEvents")
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(ResponseMon.ToString(False), True, True)

      ' A batch for another JobId is logged and thrown as an SPIException, which the first Catch
      ' reports. No event from it is processed.
      If ResponseMon.JobId <> ServiceSet.JobId Then
        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          Dim sbEvents As New System.Text.StringBuilder(4096)
          sbEvents.AppendFormat(SPICommonSource.SPI_Msg(6668), ResponseMon.JobId)
          sbEvents.Append(vbCrLf)
          If ResponseMon.Events IsNot Nothing Then
            For Each MonEvent As SPIFileIOShared.MonitorEvent In ResponseMon.Events
              sbEvents.AppendLine(MonEvent.ToString)
            Next
          End If
          SPICommonSource.cSPI.cSPILog.InsertMsg(sbEvents.ToString, True, True)
        End If
        Throw New SPIException(SPICommonSource.cSPI, String.Format("Message received for an obsolete JobId={0}", ResponseMon.JobId), 0)
      End If

      AllowMoreEvents = True
      With ResponseMon
        If Not ServiceSet.ContainsKey(.ComServiceId) Then
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            Dim sbEvents As New System.Text.StringBuilder(4096)
            sbEvents.AppendFormat("Failed to find ComServiceId={0}", .ComServiceId.ToString)
            sbEvents.Append(vbCrLf)
            For Each MonEvent As SPIFileIOShared.MonitorEvent In ResponseMon.Events
              sbEvents.AppendLine(MonEvent.ToString)
            Next
            SPICommonSource.cSPI.cSPILog.InsertMsg(sbEvents.ToString, True, True)
          End If
          If SyncObjType = SPIEnums.SyncObjectTypes.StandAlone Then
            Throw New SPIException(SPICommonSource.cSPI, String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString), 0)
          Else
            Throw New SPIException(SPICommonSource.cSPI, String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString), 0)
          End If
        End If

        ServiceItem = ServiceSet(.ComServiceId)
        ServiceItem.JrnlNumItemsReturned = .NumRecsReturned
        ' Records skipped = read minus returned: 100 read with 80 returned gives 20.
        ServiceItem.JrnlNumItemsSkipped = .NumRecsRead - .NumRecsReturned
        ServiceName = ServiceItem.DisplayName(False)

        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Events received from {0}, ActiveInterval={1}", ServiceName, cSyncWatch.ActiveInterval), True, True)
        End If

        If .Events IsNot Nothing Then
          Using SPILockWait As New SPIMutexWait(cQueueMgr.LockJrnlQueues)
            For Each MonEvent As SPIFileIOShared.MonitorEvent In .Events
              ' Termination mid-batch returns at once, leaving the rest of the batch unprocessed.
              ' The Using still releases LockJrnlQueues and the Finally still runs.
              If cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.eixTerminate Then Return
              ProcessMonitorEvent(MonEvent, ServiceItem, AllowMoreEvents)
            Next
          End Using
        End If
      End With

      ' Returns the queue size and fills OldestItemTime by reference, both used in the decision
      ' below.
      JrnlCount = cQueueMgr.JrnlWorkQueueCount(OldestItemTime)

      If SyncObjType <> SPIEnums.SyncObjectTypes.StandAlone Then
        Dim AllStopReached As Boolean = True
        ' AllJournalsFlushed can become True only while a journal flush is running. Otherwise it
        ' stays False.
        If cSyncWatch.FlushingChangeJournal Then
          AllJournalsFlushed = True
        End If
        For Each Job As JobItem In JobSet.InitializedJobs
          ' Only the current job's roots on this service are checked. If it has none,
          ' AllStopReached stays True and no more events are requested.
          If Job Is CurJobItem Then
            With Job
              For Each RPItem As RootPathItem In .Roots.RootPathDictionary.Values
                With RPItem
                  If .ComService Is ServiceItem Then
                    ' While flushing, a root that has reached its stop USN is marked flushed and
                    ' the main loop is woken.
                    If Not .Volume.StopJrnlUSNReached Then
                      AllStopReached = False
                    ElseIf cSyncWatch.FlushingChangeJournal Then
                      .Volume.JournalFlushed = True
                      cSyncWatch.SignalWorkIsReady()
                    End If
                    If Not .Volume.JournalFlushed Then
                      AllJournalsFlushed = False
                    End If
                  End If
                End With
              Next
            End With
          End If
        Next
        ' Asks for more only when fewer than 500 items are queued or the oldest is still in the
        ' future, some journal is neither flushed nor at its stop, and a monitor interval is
        ' active. For example, 120 queued items with one root short of its stop gives True, while
        ' 600 queued items whose oldest time has passed gives False.
        SendMoreEvents = (JrnlCount < 500 OrElse OldestItemTime > Date.UtcNow) AndAlso (Not AllJournalsFlushed AndAlso Not AllStopReached) AndAlso cSyncWatch.ActiveInterval IsNot Nothing
      Else
        ' Stand-alone runs look only at the queue size and the active interval.
        SendMoreEvents = JrnlCount < 500 AndAlso cSyncWatch.ActiveInterval IsNot Nothing
      End If

      ' ProcessMonitorEvent can veto further batches through AllowMoreEvents, for example after a
      ' scan request or an exception.
      If Not AllowMoreEvents OrElse cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate OrElse cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminated Then
        SendMoreEvents = False
      End If

      ' When no more events are requested, every root on this service, in all initialized jobs, is
      ' marked to have its journal read again later.
      If Not SendMoreEvents Then
        For Each Job As JobItem In JobSet.InitializedJobs
          If Job.Roots IsNot Nothing Then
            For Each RPItem As RootPathItem In Job.Roots.RootPathDictionary.Values
              If RPItem.ComService Is ServiceItem Then
                RPItem.Volume.NeedJournalRead = True
              End If
            Next
          End If
        Next
      End If

    Catch exSPI As SPIException
      SPICommonSource.SPI_AssertNotify(exSPI)
    Catch ex As Exception
      ' Exceptions other than SPIException are also recorded as an internal-error event.
      SPICommonSource.SPI_AssertErrAttach(ex)
      cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.CategorySPIInternalError, "Unexpected error in MonitorEvents. ")
    Finally
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("ServiceName={0}, SendMoreEvents={1}, JrnlCount={2:n0}", ServiceName, SendMoreEvents, JrnlCount), True, True)
      End If
      SPICommonSource.cSPI.SPIExit(EnterId)
      SPICommonSource.cSPI.cSPILog.BufferedLinesMax = 0
    End Try
  End Sub

  Private Sub ServiceSet_QueryJournal(ByVal ResponseQuery As SPIFileIOShared.ResponseQueryJournal) Handles ServiceSet.QueryJournal
    If SPICommonSource.cSPI.cSPILog.LogIsActive Then
      SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("ServiceSet_QueryJournal RequestId={0}", ResponseQuery.RequestId), True, True)
    End If

    Dim RequestItem As JrnlRequestItem = Nothing
    ' The response is stored before the event is set, so the waiting thread finds it when it
    ' wakes. A reply whose waiter has already left is only logged.
    SyncLock m_LockStartRequests
      If m_StartedRequests.TryGetValue(ResponseQuery.RequestId, RequestItem) Then
        RequestItem.ResponseQuery = ResponseQuery
        RequestItem.CompletionEvent.Set()
        Return
      End If
      SPICommonSource.cSPI.cSPILog.InsertMsg("*** Matching RequestId was not found. ", True, True)
      SPICommonSource.cSPI.cSPILog.InsertMsg(ResponseQuery.ToString, True, True)
    End SyncLock
  End Sub

  Private Sub ServiceSet_Response(ByVal ResponseReq As SPIFileIOShared.ResponseToRequest) Handles ServiceSet.Response
    If SPICommonSource.cSPI.cSPILog.LogIsActive Then
      SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("ServiceSet_Response RequestId={0}", ResponseReq.RequestId), True, True)
    End If

    Dim RequestItem As JrnlRequestItem = Nothing
    SyncLock m_LockStartRequests
      If m_StartedRequests.TryGetValue(ResponseReq.RequestId, RequestItem) Then
        RequestItem.ResponseReq = ResponseReq
        RequestItem.CompletionEvent.Set()
        Return
      End If
      SPICommonSource.cSPI.cSPILog.InsertMsg("*** Matching RequestId was not found. ", True, True)
      SPICommonSource.cSPI.cSPILog.InsertMsg(ResponseReq.ToString, True, True)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Runs on the service event thread. It queues the command under g_LockCommandQueue and wakes the
  ''' main loop, which runs it in ExecuteCommands. The start-sync and cancel-all cases also act at
  ''' once, because the main thread may be busy.
  ''' </summary>
  Private Sub ServiceSet_StatusCommand(ByVal CommandRequest As SPIFileIOShared.CommandRequest, ByVal ComServiceId As Guid) Handles ServiceSet.StatusCommand
    Dim EnterId As Integer
    ' Static, so it keeps the time of the last cancel-all across calls.
    Static LastCancelAllTime As Date = SPIBase.DBDateZero

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_StatusCommand")
      SyncLock g_LockCommandQueue
        ' In PreviewThenRun mode, a start request ends the preview wait at once and activates the
        ' run, unless it is already pausing or terminating.
        If CommandRequest.CommandType = SPIFileIOShared.CommandRequest.CommandTypes.eStartSync AndAlso SyncRunMode = SureSyncEnums.SyncRunModes.PreviewThenRun Then
          If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.eiPauseImmediate Then
            cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eActive
          End If
          cProgress.WaitingForPreview = False
        End If

        Dim CommandWrapItem As New CommandWrapper
        CommandWrapItem.ComServiceItem = ServiceSet(ComServiceId)
        CommandWrapItem.Command = CommandRequest
        m_CommandQueue.Enqueue(CommandWrapItem)

        ' A cancel-all releases waiting journal requests on a background task. If an earlier
        ' cancel-all is more than 15 seconds old, the run is forced down: it exits the process
        ' when termination was already requested, otherwise it requests termination. A repeat
        ' after 20 seconds escalates; one after 10 seconds does not, but restarts the clock.
        If CommandRequest.CommandType = SPIFileIOShared.CommandRequest.CommandTypes.eCancelPackage AndAlso CommandRequest.RelationId = 0 Then
          Task.Factory.StartNew(Sub() AbortJournalRequests())
          If LastCancelAllTime > SPIBase.DBDateZero AndAlso Date.UtcNow > LastCancelAllTime.AddSeconds(15) Then
            If SPICommonSource.cSPI.MELRADEX_TerminateProgram Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("Forcing termination. ", True, True)
              SPICommonSource.cSPI.cSPILog.FlushBufferedLinesAllThreads()
              Environment.Exit(0)
            Else
              SPICommonSource.cSPI.cSPILog.InsertMsg("Prior cancel was unresponsive. Forcing termination. ", True, True)
              SPICommonSource.cSPI.cSPILog.DumpWrapTrace(False)
              cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate
              SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
            End If
          End If
          LastCancelAllTime = Date.UtcNow
        End If
      End SyncLock

      ' Wakes the main loop so the queued command is picked up.
      cSyncWatch.SignalWorkIsReady()
    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Only records entry and exit for tracing; the change itself is not used.
  ''' </summary>
  Private Sub ServiceSet_StatusObjectChange(ByVal ObjectChange As SPIFileIOShared.ObjectChange, ByVal ComServiceId As Guid) Handles ServiceSet.StatusObjectChange
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & ".ServiceSet_StatusObjectChange")
    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub ServiceSet_StatusPublisherRequest(ByVal StatusNeedChangeInfo As SPIFileIOShared.PublisherRequest) Handles ServiceSet.StatusPublisherRequest
    ' Only requests for the local service are passed on to the progress publisher.
    If StatusNeedChangeInfo.ComServiceId = ServiceSet.LocalServiceItem.ComServerGuid AndAlso cProgress IsNot Nothing Then
      cProgress.StatusPublisherRequest(StatusNeedChangeInfo)
    End If
  End Sub

  ''' <summary>
  ''' Turns one journal event into queued work or a reason to ignore it. It records the read
  ''' position, applies scan requests and service errors, skips offline roots, filtered events,
  ''' stops, checkpoints and temp-folder events, works out when to process the event, takes locks
  ''' for renames, and queues a journal work item or a scan. The Finally logs ignored events and
  ''' advances the processed USN.
  ''' </summary>
  Private Sub ProcessMonitorEvent(ByVal MonEvent As SPIFileIOShared.MonitorEvent, ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, ByRef AllowMoreEvents As Boolean)
    Dim EnterId As Integer
    Dim EventTime As Date
    Dim IsFolderRename As Boolean
    Dim MergedRename As Boolean
    Dim TraceMsg As String = ""
    Dim IgnoreReason As String = ""
    ' When True, the Finally reports the event's USN as processed even though nothing was queued.
    Dim MarkComplete As Boolean = False
    Dim Job As JobItem = Nothing
    Dim RPItem As RootPathItem = Nothing
    ' Static, so it is set once, on the first call, to one second before that moment. Events
    ' stamped earlier come from before the process started and are queued at their own time
    ' without the usual delay.
    Static StartTime As Date = Date.UtcNow.AddSeconds(-1)

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
      With MonEvent
        Job = JobSet.JobItemForRelationId(.RelationId)
        If Job Is Nothing Then
          ' Each early Return sets IgnoreReason, so the Finally logs why the event was dropped.
          IgnoreReason = SPICommonSource.SPI_Msg(6669)
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then TraceMsg = .ToString
          Return
        End If

        If Not Job.Roots.RootPathsByRootIndex.TryGetValue(.RootIndex, RPItem) Then
          IgnoreReason = "Root Path was not found. "
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then TraceMsg = .ToString
          Return
        End If

        If RPItem.Volume Is Nothing Then
          IgnoreReason = "Job is partially disposed. "
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then TraceMsg = .ToString
          Return
        End If

        ' The read position advances even for events that are later ignored, so they are not read
        ' again.
        If .NextUSN <> 0 Then
          RPItem.Volume.NextUSNtoRead = .NextUSN
        End If

        Dim QueueTime As Date
        Dim TaskRequest As SPIFileIOShared.FileTaskRequest

        ' A scan-request event is not queued as work. It stops further batches, marks the journal
        ' for a later read and, unless the journal is unwanted, starts a full scan on a background
        ' task. Any flag value not listed maps to JournalLost.
        If (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.ScanRequestMask) <> 0 Then
          IgnoreReason = "Scan triggered. "
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then TraceMsg = .ToString
          Dim ScanReason As SureSyncEnums.ScanReasons
          Select Case .Flags And SPIFileIOShared.MonitorEvent.EventFlags.ScanRequestMask
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanArchiveVersionsChanged : ScanReason = SureSyncEnums.ScanReasons.ArchiveVersionsChanged
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanJournalUnwanted : ScanReason = SureSyncEnums.ScanReasons.JournalUnwanted
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanEventFilterLost : ScanReason = SureSyncEnums.ScanReasons.EventFilterLost
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanJournalWrapped : ScanReason = SureSyncEnums.ScanReasons.JournalWrapped
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanBackupThin : ScanReason = SureSyncEnums.ScanReasons.BackupThin
            Case SPIFileIOShared.MonitorEvent.EventFlags.ScanJournalMissing : ScanReason = SureSyncEnums.ScanReasons.JournalEventMissing
            Case Else : ScanReason = SureSyncEnums.ScanReasons.JournalLost
          End Select
          AllowMoreEvents = False
          RPItem.Volume.NeedJournalRead = True
          If ScanReason <> SureSyncEnums.ScanReasons.JournalUnwanted Then
            ' Copied to locals so the task lambda captures these values rather than the loop
            ' state.
            Dim ScanJob As JobItem = Job
            Dim JobScanReason As SureSyncEnums.ScanReasons = ScanReason
            Task.Factory.StartNew(Sub() ScanManager.GenerateNeededFullScan(ScanJob, JobScanReason))
          End If
          Return
        End If

        If .SPIEx IsNot Nothing Then
          IgnoreReason = "Exception Returned. "
          ' The root is only flagged here; CheckForInvalidPaths invalidates it later. The
          ' service's exception is logged with the root's details.
          RPItem.InvalidateRequested = True
          .SPIEx.CreateSPIException(SPICommonSource.cSPI)
          Try
            cSyncCommon.LogEvent(.SPIEx.CreateSPIException(SPICommonSource.cSPI), RPItem.ComServiceName, RPItem.Path, False, 0, 0, Job.RelationId, Guid.Empty, RPItem.RootPathId, 0, RPItem(False), MFTEnums.AlertFilter_FilterTypes.RootPath)
          Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
          End Try
          Return
        End If

        If RPItem.InvalidateRequested OrElse Not RPItem.IsValid Then
          IgnoreReason = "Root Path is offline. "
          Return
        End If

        If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg("Processing: " & .ToString, True, True)

        ' The service's file time becomes a UTC Date. For a remote service, ServerTimeDiff is
        ' subtracted and written back to the event: with a difference of +2 minutes, an event
        ' stamped 10:05 becomes 10:03.
        EventTime = Date.FromFileTimeUtc(SPICommonSource.cSPI.ValidFileTime(.EventTimestamp))
        If ServiceItem.ServerTimeDiff.Ticks <> 0 AndAlso EventTime > SPIBase.DBDateZero Then
          EventTime -= ServiceItem.ServerTimeDiff
          .EventTimestamp = EventTime.ToFileTimeUtc
        End If
        RPItem.Volume.LastJournalEventTime = EventTime

        ' Names starting with "*" are queued at ProcessTime_RootScan, so they are already due.
        If .FileName.StartsWith("*") Then
          QueueTime = ProcessTime_RootScan
        Else
          ' The delay comes from the job priority and is at least 1 second. It is raised to 30
          ' seconds when the reason code has &H100 set and &H80000000 clear: a priority delay of 5
          ' seconds becomes 30 for such an event.
          Dim EventDelay As Double = JobSet.PriorityDefs.EventDelay(PriorityIdx)
          If EventDelay < 1 Then EventDelay = 1
          If (.USN_ReasonCode And &H80000000) = 0 AndAlso (.USN_ReasonCode And &H100) <> 0 AndAlso EventDelay < 30 Then
            EventDelay = 30
          End If
          ' Set when attribute bit &H10 and either reason bit of &H3000 are present.
          If (.FileAttributes And &H10) <> 0 AndAlso (.USN_ReasonCode And &H3000) <> 0 Then
            IsFolderRename = True
          End If

          ' Events from before start-up are due at their own time. FileClosed events are due 5
          ' seconds later, and the file is marked closed with the lock controller. All others are
          ' due after EventDelay: an event at 10:00:00 with a 5-second delay is due at 10:00:05.
          If EventTime < StartTime Then
            QueueTime = EventTime
          ElseIf (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.FileClosed) <> 0 Then
            QueueTime = EventTime.AddSeconds(5)
            g_LockingController.MarkFileAsClosed(Job.RelationId, .Subfolder & .FileName)
          Else
            QueueTime = EventTime.AddSeconds(EventDelay)
          End If

          ' For jobs without a multi-way rule, or jobs that keep history, times are rounded to
          ' whole minutes. A past time loses its seconds (10:00:47 becomes 10:00), and a past
          ' folder rename instead gets ProcessTime_OldFolderRename. A time at least three minutes
          ' ahead gains a minute before its seconds are dropped: with now at 10:00:00, 10:04:30
          ' becomes 10:05.
          If Not Job.HasMultiWayRule OrElse Job.SavesHistory Then
            If QueueTime < Date.UtcNow Then
              QueueTime = CDate(QueueTime.ToString("yyyy/MM/dd HH:mm"))
              If IsFolderRename Then
                QueueTime = ProcessTime_OldFolderRename
              End If
            Else
              Dim MaxDelayTime As Date = Date.UtcNow.AddMinutes(3)
              If QueueTime >= MaxDelayTime AndAlso Not IsFolderRename Then
                QueueTime = CDate(QueueTime.AddMinutes(1).ToString("yyyy/MM/dd HH:mm"))
              End If
            End If
          End If
        End If

        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          TraceMsg = String.Format("Root={0}{1}, QueueTime.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}, JobName={3}", ServiceItem.DisplayName(True), RPItem.Path, QueueTime.ToLocalTime, Job.Name) & vbCrLf & .ToString
        End If

        ' While idle or suspending, the purge time is set one second earlier than the event.
        If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eIdle OrElse cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eSuspending Then
          EventTime -= TimeSpan.FromSeconds(1)
        End If
        ' PurgeSelfGenFilters later passes this time to DiscardObsoleteEventFilters for the root.
        RPItem.SelfGenFilterPurgeTime = EventTime

        ' The event filter is consulted only when actually running, not during the initial scan or
        ' preview modes, and not for a &H100 event on a directory in a job that keeps history. A
        ' match means the event belongs to a busy file; the stop-USN test is repeated here because
        ' this Return skips the later one.
        If SyncRunMode <> SureSyncEnums.SyncRunModes.InitialScan AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.PreviewOnly AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.PreviewThenRun Then
          If (.USN_ReasonCode And &H100) = 0 OrElse (.FileIOAttributes And System.IO.FileAttributes.Directory) = 0 OrElse Not Job.SavesHistory Then
            If cQueueMgr.SearchEventFilter(Job.RelIndex, .RootIndex, .Subfolder & .FileName, EventTime, .USN_ReasonCode) Then
              If cSyncWatch.FlushingChangeJournal Then
                IgnoreReason = "Event for busy file while flushing journal. "
              Else
                IgnoreReason = "Event for busy file. "
              End If
              MarkComplete = True
              If (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.StopUSN) <> 0 OrElse .USN >= RPItem.Volume.StopJournalUSN Then
                RPItem.Volume.StopJrnlUSNReached = True
                IgnoreReason &= "USN Stop position encountered. "
                cSyncWatch.SignalWorkIsReady()
              End If
              Return
            End If
          End If
        End If

        If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminate OrElse cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.eixTerminated Then
          IgnoreReason = String.Format("{0} has finished. ", SyncObjTypeName)
          Return
        End If

        ' The stop is reached when the service marks the event or its USN reaches the volume's
        ' StopJournalUSN. Either way the event completes without being queued, and the main loop
        ' is woken.
        If (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.StopUSN) <> 0 OrElse .USN >= RPItem.Volume.StopJournalUSN Then
          RPItem.Volume.StopJrnlUSNReached = True
          IgnoreReason = "USN Stop position encountered. "
          MarkComplete = True
          cSyncWatch.SignalWorkIsReady()
          Return
        End If

        If (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.Checkpoint) <> 0 Then
          IgnoreReason = "USN Checkpoint entry. "
          MarkComplete = True
          cSyncWatch.SignalWorkIsReady()
          Return
        End If

        ' Events inside the temporary folder used by the queue manager complete without being
        ' queued.
        If .Subfolder.EndsWith(cQueueMgr.SureSyncTempFolder & "\") Then
          IgnoreReason = "Event for temporary folder. "
          MarkComplete = True
          cSyncWatch.SignalWorkIsReady()
          Return
        End If

        ' When the rule filters by relative date, by date bounds narrower than the wide fixed
        ' defaults, or by file size, the rule index is cleared from the event.
        If .RuleIndex <> 0 Then
          Dim Rule As RuleItem = Job.Rules.FindRuleForRuleNumber(.RuleIndex)
          If Rule.DateRelative OrElse Rule.DateLow > (#2/1/1900#).ToFileTimeUtc OrElse Rule.DateHigh < (#12/1/2099#).ToFileTimeUtc OrElse Rule.FilterFileSize <> 0 Then
            MonEvent.RuleIndex = 0
          End If
          Rule = Nothing
        End If

        ' For events carrying &H100, which the log calls a newly created file, the file's lock is
        ' released and the FileClosed flag is cleared, so the work item below is not treated as a
        ' close.
        If (.USN_ReasonCode And &H100) <> 0 AndAlso g_LockingController IsNot Nothing Then
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Releasing lock for newly created file. "), True, True)
          End If
          g_LockingController.LockRelease(Job.RelationId, .Subfolder & .FileName, True)
          .Flags = .Flags And Not SPIFileIOShared.MonitorEvent.EventFlags.FileClosed
        End If

        Dim ScanFlags As SPIFileIOShared.FileTaskRequest.RequestFlags = CType(.Flags And SPIFileIOShared.MonitorEvent.EventFlags.ScanRequestMask, SPIFileIOShared.FileTaskRequest.RequestFlags)
        TaskRequest = cSyncWatch.CreateJrnlWorkItem(Job, RPItem.RootPathId, .Subfolder, .FileName, (.FileAttributes And &H10) <> 0, QueueTime, EventTime, .USN_ReasonCode, Nothing, _
                                                    .FRN, .NextUSN, Guid.NewGuid, (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.FileClosed) <> 0, .RuleIndex, ScanFlags)
        TaskRequest.QueuePriority = 50

        ' Events with a file reference number, or close events, become journal work items. Any
        ' other event gets a scan of its location instead, or is dropped while a journal flush
        ' runs.
        If .FRN.FRN1 <> 0 OrElse .FRN.FRN2 <> 0 OrElse (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.FileClosed) <> 0 Then
          ' A lock is taken only for events with &H2000 set and &H1000 and &H100 clear, and only
          ' when lock control is on and the request does not already hold one. A folder already
          ' locked, or given a new folder lock, is marked LockHeld; a file is marked only when
          ' CreateFileLock returns True.
          If (.USN_ReasonCode And &H2000) <> 0 AndAlso (.USN_ReasonCode And &H1000) = 0 AndAlso (.USN_ReasonCode And &H100) = 0 _
             AndAlso g_LockingController IsNot Nothing AndAlso (TaskRequest.Flags And SPIFileIOShared.FileTaskRequest.RequestFlags.LockHeld) = 0 Then
            If TaskRequest.IsFolder Then
              If g_LockingController.IsFileLocked(Job.RelationId, .Subfolder & .FileName) Then
                TaskRequest.Flags = TaskRequest.Flags Or SPIFileIOShared.FileTaskRequest.RequestFlags.LockHeld
              Else
                g_LockingController.CreateFolderLock(.RelationId, (.Subfolder & .FileName).ToUpperInvariant, ServiceItem.ComServerNameUpper, .RootIndex, ServiceItem)
                TaskRequest.Flags = TaskRequest.Flags Or SPIFileIOShared.FileTaskRequest.RequestFlags.LockHeld
              End If
            ElseIf g_LockingController.CreateFileLock(.RelationId, (.Subfolder & .FileName).ToUpperInvariant, ServiceItem.ComServerNameUpper, .RootIndex, (.FileAttributes And &H10) <> 0, ServiceItem) Then
              TaskRequest.Flags = TaskRequest.Flags Or SPIFileIOShared.FileTaskRequest.RequestFlags.LockHeld
            End If
          End If

          ' True means a new item was queued. False means it merged into a pending rename or
          ' duplicated a queued item, and MergedRename tells which.
          If cQueueMgr.QueueJrnlWork(TaskRequest, MergedRename, False) Then
            If (.USN_ReasonCode And &H2000) <> 0 AndAlso SPICommonSource.cSPI.cSPILog.LogIsActive Then
              SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Rename new did not merge with old. TriggerPathIdx={0:n0}", TaskRequest.TriggerPathIdx), True, True)
            End If
            cSyncWatch.NewJournalItemAdded(TaskRequest.WhenToProcess)
            Return
          End If

          If MergedRename Then
            IgnoreReason = "Merged Rename New into Rename Old. "
          Else
            IgnoreReason = "Duplicate event. "
            ' For a duplicate, a lock taken for this event is released again, except on close
            ' events.
            If (TaskRequest.Flags And SPIFileIOShared.FileTaskRequest.RequestFlags.LockHeld) <> 0 AndAlso (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.FileClosed) = 0 Then
              g_LockingController.LockRelease(Job.RelationId, .Subfolder & .FileName, True)
            End If
          End If
          ' Called for merged and duplicate events as well, passing the work item's WhenToProcess.
          cSyncWatch.NewJournalItemAdded(TaskRequest.WhenToProcess)
          TaskRequest = Nothing
          MarkComplete = True
        Else
          If cSyncWatch.FlushingChangeJournal Then
            ' While flushing, events without a reference number are dropped. A close event,
            ' though, is not marked complete, so its USN is not reported as processed.
            If (.Flags And SPIFileIOShared.MonitorEvent.EventFlags.FileClosed) <> 0 Then
              IgnoreReason = "Lock close event while Flushing Journal. "
            Else
              IgnoreReason = "Event without FRN while Flushing Journal. "
              MarkComplete = True
            End If
            TaskRequest = Nothing
          Else
            ScanManager.CreateScanFromFileTaskRequest(TaskRequest, SureSyncEnums.ScanReasons.JournalEventMissing, Nothing)
          End If
        End If
      End With

    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      ' Any failure stops further batches from the service and is written to the event log with a
      ' message.
      AllowMoreEvents = False
      cSPIW.SPI_LogEvent(SPICommonSource.SPI_Msg(6670) & vbCrLf & SPIException.SPI_ExceptionMessage(ex), EventLogEntryType.Error, 0)
      IgnoreReason &= "Exception thrown. "
    Finally
      If Len(IgnoreReason) > 0 Then
        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          SPICommonSource.cSPI.cSPILog.InsertMsg("-->Ignoring Event. " & IgnoreReason & vbCrLf & TraceMsg, True, True)
        End If
        ' Skipped during the initial scan, when the event has no next USN, or when no root was
        ' found. A found root implies a found job, so Job.RelIndex is available here. Stop and
        ' checkpoint events also wake the main loop.
        If MarkComplete AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.InitialScan AndAlso MonEvent.NextUSN <> 0 AndAlso RPItem IsNot Nothing Then
          RPItem.Volume.USNProcessingComplete(Job.RelIndex, MonEvent.NextUSN, EventTime)
          If (MonEvent.Flags And SPIFileIOShared.MonitorEvent.EventFlags.StopUSN) <> 0 OrElse (MonEvent.Flags And SPIFileIOShared.MonitorEvent.EventFlags.Checkpoint) <> 0 Then
            cSyncWatch.SignalWorkIsReady()
          End If
        End If
      ElseIf SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg("--->Queuing " & TraceMsg, True, True)
      End If
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Sends a monitor request and blocks for its reply. The request is registered before it is sent,
  ''' so a fast reply still finds its waiter. After five minutes (300000 ms) without one, the
  ''' connection is dropped and an SPIException is thrown. The registration is always removed and
  ''' disposed.
  ''' </summary>
  Friend Function JrnlMonRequest(ByVal ComService As SPIComServiceSetLib.ComServiceItem, ByVal MonRequest As SPIFileIOShared.RequestMonitor) As SPIFileIOShared.ResponseToRequest
    Dim Response As SPIFileIOShared.ResponseToRequest
    Dim RequestItem As JrnlRequestItem = Nothing
    Response = Nothing

    Try
      MonRequest.ComServiceId = ComService.ComServerGuid
      RequestItem = New JrnlRequestItem(MonRequest.RequestId)
      SyncLock m_LockStartRequests
        m_StartedRequests.Add(MonRequest.RequestId, RequestItem)
      End SyncLock

      ComService.JrnlQueueMonRequest(MonRequest)

      If Not RequestItem.CompletionEvent.WaitOne(300000) Then
        ComService.JrnlDropConnection()
        Throw New SPIException(SPICommonSource.cSPI, Nothing, 0, "No response received from the BravaDor Communication Service. " & _
          String.Format("{0} RequestType={1}, Root Path={2}", ComService.DisplayName(False), MonRequest.RequestType, MonRequest.RootPath), _
          SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPICommunicationError, "")
      End If

      ' Nothing when the wait was ended by AbortJournalRequests rather than by a reply.
      Response = RequestItem.ResponseReq
      If Response IsNot Nothing AndAlso SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg(Response.ToString, True, True)
      End If
    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      Throw
    Finally
      If RequestItem IsNot Nothing Then
        SyncLock m_LockStartRequests
          m_StartedRequests.Remove(MonRequest.RequestId)
        End SyncLock
        RequestItem.Dispose()
        RequestItem = Nothing
      End If
    End Try

    Return Response
  End Function

  ''' <summary>
  ''' Builds a query for one volume and waits up to five minutes for the reply. Unlike
  ''' JrnlMonRequest, it does not throw: a timeout, a missing reply or any exception returns a
  ''' response whose ExData holds the error, creating an empty response when none arrived.
  ''' </summary>
  Friend Function JrnlQueryJournal(ByVal ComService As SPIComServiceSetLib.ComServiceItem, ByVal VolumeLetter As String, ByVal ReturnAgeOldest As Boolean) As SPIFileIOShared.ResponseQueryJournal
    Dim Response As SPIFileIOShared.ResponseQueryJournal
    Dim RequestItem As JrnlRequestItem = Nothing
    Dim QueryRequest As New SPIFileIOShared.RequestMonitor
    Response = Nothing

    Try
      With QueryRequest
        .RequestId = Guid.NewGuid
        .ComServiceId = ComService.ComServerGuid
        .Flags = SPIFileIOShared.RequestMonitor.RequestFlags.None
        If ReturnAgeOldest Then
          .Flags = .Flags Or SPIFileIOShared.RequestMonitor.RequestFlags.ReturnAgeOldest
        End If
        .JobDisplayId = ServiceSet.JobDisplayId
        .JobId = ServiceSet.JobId
        ' A query names only the volume in RootPath. Relation, root index, rules and USN range are
        ' all left empty.
        .RelationId = 0
        .RequestType = SPIFileIOShared.RequestMonitor.RequestTypes.eQueryJournal
        .RootIndex = 0
        .RootPath = VolumeLetter
        .Rules = Nothing
        .StartUSN = 0
        .StopUSN = 0
      End With

      RequestItem = New JrnlRequestItem(QueryRequest.RequestId)
      SyncLock m_LockStartRequests
        m_StartedRequests.Add(QueryRequest.RequestId, RequestItem)
      End SyncLock

      ComService.JrnlQueueQueryJournal(QueryRequest)

      ' A wait that ended without a stored reply, as after AbortJournalRequests, is treated like a
      ' timeout.
      If Not RequestItem.CompletionEvent.WaitOne(300000) OrElse RequestItem.ResponseQuery Is Nothing Then
        ComService.JrnlDropConnection()
        Throw New SPIException(SPICommonSource.cSPI, Nothing, 0, "No response was received from the BravaDor Communication Service for a Change Journal request. ", _
          SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPICommunicationError, "")
      End If

      Response = RequestItem.ResponseQuery
    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      If Response Is Nothing Then
        Response = New SPIFileIOShared.ResponseQueryJournal
      End If
      Response.ExData = New SPIExceptionData(ex)
    Finally
      If RequestItem IsNot Nothing Then
        SyncLock m_LockStartRequests
          m_StartedRequests.Remove(QueryRequest.RequestId)
        End SyncLock
        RequestItem.Dispose()
        RequestItem = Nothing
      End If
      If SPICommonSource.cSPI.cSPILog.LogIsActive AndAlso Response IsNot Nothing Then
        SPICommonSource.cSPI.cSPILog.InsertMsg(Response.ToString, True, True)
      End If
    End Try

    Return Response
  End Function

  ''' <summary>
  ''' Runs on a background task started by a cancel-all. After 5 seconds it sets the completion
  ''' event of every registered request, so waiting threads wake with no response and the waiting
  ''' methods handle the missing reply.
  ''' </summary>
  Private Sub AbortJournalRequests()
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
      Threading.Thread.Sleep(5000)
      SyncLock m_LockStartRequests
        For Each RequestItem As JrnlRequestItem In m_StartedRequests.Values
          RequestItem.CompletionEvent.Set()
        Next
      End SyncLock
    Catch ex As Exception
      SPICommonSource.SPI_AssertNotify(ex)
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  Private Sub cSyncLicense_GettingServerInfo(ByVal ServerName As String) Handles cSyncLicense.GettingServerInfo
    cProgress.StartInitTask(String.Format(SPICommonSource.SPI_Msg(4727), ServerName), False, True)
  End Sub

  ''' <summary>
  ''' Checks at most every 30 seconds. A collection runs only when managed memory exceeds the
  ''' threshold, which starts at 20971520 bytes (20 MB) and is then reset to the post-collection
  ''' size plus 20 MB: 35 MB before and 12 MB after moves it to 32 MB. The large object heap is
  ''' compacted during that one collection.
  ''' </summary>
  Friend Function GarbageCollect() As Boolean
    Static NextCollectTime As Date = Date.UtcNow
    Static MemoryThreshold As Long = 20971520 '20 MB
    Dim Collected As Boolean

    Collected = False
    If Date.UtcNow > NextCollectTime Then
      Dim MemoryBefore As Long = GC.GetTotalMemory(False)
      If MemoryBefore > MemoryThreshold Then
        System.Runtime.GCSettings.LargeObjectHeapCompactionMode = System.Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
        GC.Collect()
        Collected = True
        Dim MemoryAfter As Long = GC.GetTotalMemory(True)
        MemoryThreshold = MemoryAfter + 20971520
        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
          SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("---- Garbage collected {0:n0}K, Total Managed Memory= {1:n0}K", (MemoryAfter - MemoryBefore) \ 1024, MemoryAfter \ 1024), True, True)
        End If
      End If
      ' The next check is scheduled whether or not a collection ran.
      NextCollectTime = Date.UtcNow.AddSeconds(30)
    End If

    Return Collected
  End Function

  ''' <summary>
  ''' For each root of every initialized job, discards event filters older than the root's
  ''' SelfGenFilterPurgeTime, which ProcessMonitorEvent sets.
  ''' </summary>
  Friend Sub PurgeSelfGenFilters(Optional ByVal ForceScan As Boolean = False)
    For Each job As JobItem In JobSet.InitializedJobs
      With job
        Dim RootSet As RootPathSet = .Roots
        For Each RPItem As RootPathItem In RootSet.RootPathDictionary.Values
          cQueueMgr.DiscardObsoleteEventFilters(RPItem.SelfGenFilterPurgeTime, .RelIndex, RPItem.RootIndex, ForceScan)
        Next
      End With
    Next
  End Sub

  ''' <summary>
  ''' Equal names, ignoring case, give just the server name: "SRV1" with "srv1" gives "SRV1", while
  ''' "SRV1" with "ALIAS" gives "SRV1{ALIAS}".
  ''' </summary>
  Friend Function AgentDisplayName(ByVal ServerName As String, ByVal AccessName As String) As String

    If ServerName.Equals(AccessName, StringComparison.InvariantCultureIgnoreCase) Then
      Return ServerName
    Else
      Return ServerName & "{" & AccessName & "}"
    End If
  End Function

  ''' <summary>
  ''' Normalizes a relative folder: empty becomes "\". Otherwise it is trimmed, passed through
  ''' SPI_BackslashAtEnd and given a leading backslash. The result is checked against file-name
  ''' characters after each "\" is replaced by "-", because the backslash is itself in
  ''' GetInvalidFileNameChars; "a:b" throws because of the colon.
  ''' </summary>
  Private Function ValidateSubfolder(ByVal Subfolder As String) As String
    Dim InvalidFileNameChars As Char()

    If Len(Subfolder) = 0 Then
      ValidateSubfolder = "\"
    Else
      ValidateSubfolder = SPICommonSource.cSPI.SPI_BackslashAtEnd(Trim(Subfolder), "\")
      If Not ValidateSubfolder.StartsWith("\") Then
        ValidateSubfolder = "\" & ValidateSubfolder
      End If

      InvalidFileNameChars = System.IO.Path.GetInvalidFileNameChars()
      If Replace(ValidateSubfolder, "\", "-").IndexOfAny(InvalidFileNameChars) >= 0 Then
        Throw New SPIException(SPICommonSource.cSPI, , , SPICommonSource.SPI_Msg(6671) & "Subfolder=" & ValidateSubfolder, SPIBase.EventSeverity.Warning, SPIBase.EventCategory.CategorySPIArgument)
      End If
    End If
  End Function

  Friend Sub SendConfigToAgent(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, ByVal ServerItem As SPIServerItem)

    ' For the combo product category, only the local service receives the configuration; otherwise
    ' every service does. With no server names there is nothing to send, and a failed merge is
    ' only logged.
    If SPICommonSource.cSPI.ProductCategory <> SPIBase.ProductCategories.eSureSyncProCombo OrElse ServiceItem Is ServiceSet.LocalServiceItem Then
      If g_ServerNameList.Count > 0 Then
        Dim SrvrCfg As String = ServiceSet.clsSPIComConfig.CloneDBtoXML(ServerItem.AgentReg1S, ServerItem.AgentReg2S, g_ServerNameList)

        Try
          ServiceItem.StatusMergeConfig(SrvrCfg, "", 0)
        Catch ex As Exception
          SPICommonSource.cSPI.SPI_ErrAttach(0, "", Exception:=ex)
        End Try
      End If
    End If
  End Sub
  ''' <summary>
  ''' Handles error number and description from Win API calls.
  ''' </summary>
  ''' <param name="Number"></param>
  ''' <param name="DescPrefix"></param>
  ''' <param name="DescSuffix"></param>
  ''' <remarks>Do not put these methods in SPI common module to avoid version conflicts due to overwrites of included files.</remarks>
  Public Sub SPI_ApiRaise(ByVal Number As Integer, _
      Optional ByVal DescPrefix As String = "", _
      Optional ByVal DescSuffix As String = "", _
      Optional ByVal ForceError As Boolean = True)

    ' Keeps the low 16 bits of the magnitude: -5 gives 5, and 70000 gives 4464. Number 0 becomes
    ' -1 here only so the decode call has a value, and 65536 reduces to 0 and is treated like 0.
    Dim ErrNumber As Integer = If(Number <> 0, Math.Abs(Number) And 65535, -1)
    Dim Source As String = SPIBaseW.DecodeAPIError(ErrNumber)

    ' A zero code raises the generic error 1005 when ForceError is True, and otherwise returns
    ' without raising. A real API code is stored negated, so 5 is raised as -5.
    If Number = 0 OrElse ErrNumber = 0 Then
      If ForceError Then
        ErrNumber = 1005 '"Unknown error.")
      Else
        Exit Sub
      End If
    Else
      ErrNumber = -ErrNumber
    End If


    ' Len is used as a Boolean here: any non-empty prefix or suffix is joined to the decoded text
    ' with one space, and the result is trimmed.
    If Len(DescPrefix) Then
      Source = Trim(DescPrefix & " " & Source)
    End If
    If Len(DescSuffix) Then
      Source = Trim(Source & " " & DescSuffix)
    End If
    If Len(Source) = 0 Then
      Source = "Unknown error."
    End If

    If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Raising error #{0}: {1}", CStr(ErrNumber), Source), True, True)

    Throw New SPIException(SPICommonSource.cSPI, Source, ErrNumber)

  End Sub

  ''' <summary>
  ''' Attaches the exception, then, for an SPIException, replaces the given Severity with one
  ''' derived from its EventSeverity: above Warning becomes Error, below Information becomes
  ''' Information. Other exceptions keep the Severity passed in. It then calls the counting overload
  ''' without attaching again.
  ''' </summary>
  Public Sub DebugNotify(ByVal ex As Exception, _
          Optional ByVal OptMsg As String = "", _
          Optional ByVal Severity As System.Diagnostics.EventLogEntryType = EventLogEntryType.Error)

    SPICommonSource.cSPI.SPI_ErrAttach(, OptMsg, Exception:=ex)

    'Verify that severity is correct.
    If (TypeOf ex Is SPIException) Then
      Select Case DirectCast(ex, SPIException).EventSeverity
        Case Is > SPIBase.EventSeverity.Warning : Severity = EventLogEntryType.Error
        Case SPIBase.EventSeverity.Warning : Severity = EventLogEntryType.Warning
        Case SPIBase.EventSeverity.Information : Severity = EventLogEntryType.Information
        Case Is < SPIBase.EventSeverity.Information : Severity = EventLogEntryType.Information
      End Select
    End If

    DebugNotify("", Severity, False)
  End Sub
  ''' <summary>
  ''' Common notification code that handles error tracing, log event recording and termination of program.q 
  ''' </summary>
  ''' <param name="OptMsg"></param>
  ''' <param name="Severity"></param>
  ''' <remarks>Coding of message box status is defaulted to be the same as the Severity code 
  ''' which is:  True = information message box, false = critical.</remarks>
  Public Sub DebugNotify(Optional ByVal OptMsg As String = "", _
        Optional ByVal Severity As System.Diagnostics.EventLogEntryType = EventLogEntryType.Error, _
        Optional CallErrAttach As Boolean = True)

    Dim SPIMessage As String = ""
    If CallErrAttach Then
      SPICommonSource.cSPI.SPI_ErrAttach(, OptMsg)
    Else
      SPIMessage = OptMsg
    End If

    Dim ex As SPIException

    Select Case Severity
      Case EventLogEntryType.Information
        SPICommonSource.cSPI.SPI_ErrClear()

      Case EventLogEntryType.Error
        SPICommonSource.cSPI.MELRADEX_ErrorCountCritical += 1
        If SPICommonSource.cSPI.MELRADEX_ErrorCountCritical >= SPICommonSource.cSPI.MELRADEX_ErrorCountMaxCritical Then
          SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
        End If

      Case EventLogEntryType.Warning
        SPICommonSource.cSPI.MELRADEX_ErrorCountWarnings += 1
        If SPICommonSource.cSPI.MELRADEX_ErrorCountWarnings >= SPICommonSource.cSPI.MELRADEX_ErrorCountMaxWarnings Then
          SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
        End If

      Case Else 'Assume this is a bug.  Set to catastrophic error.
        Severity = EventLogEntryType.Error  'Force error.
        SPICommonSource.cSPI.MELRADEX_ErrorCountCritical += 1
        If SPICommonSource.cSPI.MELRADEX_ErrorCountCritical >= SPICommonSource.cSPI.MELRADEX_ErrorCountMaxCritical Then
          SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
        End If
    End Select

    If Severity = EventLogEntryType.FailureAudit Then
      If Not SPICommonSource.SPI_MsgEnabled Then
        SPIMessage &= "An internal application error has occurred. " & Environment.NewLine & Environment.NewLine
        Dim SPIMessageTitle As String = SPICommonSource.cSPI.ProductName & " " & SPICommonSource.cSPI.ProductVersion &
                                          " Application Error: " & SPICommonSource.cSPI.MELRADEX_ProgramName
      Else
        SPIMessage &= SPICommonSource.SPI_Msg(3955) & Environment.NewLine & Environment.NewLine
        Dim SPIMessageTitle As String = SPICommonSource.cSPI.ProductName & " " & SPICommonSource.cSPI.ProductVersion &
                                        " " & SPICommonSource.SPI_Msg(3676) & SPICommonSource.cSPI.MELRADEX_ProgramName
      End If
    End If
    ' A positive number is shown as is. A negative one, the form SPI_ApiRaise uses, is shown
    ' positive in decimal and hex with its decoded text: -5 appears as "5 0x5" followed by the
    ' description.
    If SPICommonSource.cSPI.MELRADEXErr_Number <> 0 Then
      If SPICommonSource.cSPI.MELRADEXErr_Number > 0 Then
        SPIMessage &= "Error Number: " & SPICommonSource.cSPI.MELRADEXErr_Number.ToString & System.Environment.NewLine
      ElseIf SPICommonSource.cSPI.MELRADEXErr_Number < 0 Then
        SPIMessage &= String.Format("Error Number: {0} 0x{0:x} {1}", -SPICommonSource.cSPI.MELRADEXErr_Number, SPIBaseW.DecodeAPIError(-SPICommonSource.cSPI.MELRADEXErr_Number)) & System.Environment.NewLine
      End If
    End If
    If Len(SPICommonSource.cSPI.MELRADEXErr_Description) Then
      SPIMessage &= SPICommonSource.cSPI.MELRADEXErr_Description & System.Environment.NewLine & System.Environment.NewLine
    End If

    If Len(SPICommonSource.cSPI.MELRADEXErr_Source) Then
      SPIMessage &= "Error StackTrace: " & SPICommonSource.cSPI.MELRADEXErr_Source & System.Environment.NewLine
    End If


    ' The clone is taken first because cSyncCommon.DebugNotify clears MELRADEX_ThreadException.
    ' The clone is then put back, so the exception survives the reset.
    ex = SPICommonSource.cSPI.MELRADEX_ThreadException.Clone() 'This prevents parts of the exception from being overwritten.
    cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, False, "", "", Nothing) 'Clear MELRADEX_ThreadException and SyncCommon.m_ThreadException
    SPICommonSource.cSPI.MELRADEX_ThreadException = ex

    If Not SPICommonSource.cSPI.cSPILog.LogIsOpen Then
      SPICommonSource.cSPI.cSPILog.DumpWrapTrace(False)
    End If
  End Sub

  ''' <summary>
  ''' Maps a scan reason to the event category to log. It is not an exact inverse of
  ''' ScanReasonFromEventCategory: FolderModified maps to CategorySPIScanNeeded, which maps back to
  ''' ScheduledScan, and unlisted reasons also give CategorySPIScanNeeded.
  ''' </summary>
  Public Function EventCategoryFromScanReason(ByVal ScanReason As SureSyncEnums.ScanReasons) As SPIBase.EventCategory
    Select Case ScanReason
      Case SureSyncEnums.ScanReasons.RootPathRecovered : Return SPIBase.EventCategory.CategorySPIRootPathRecovered
      Case SureSyncEnums.ScanReasons.SecurityChanged : Return SPIBase.EventCategory.CategorySPISecurityError
      Case SureSyncEnums.ScanReasons.LockConflict : Return SPIBase.EventCategory.CategorySPILockError
      Case SureSyncEnums.ScanReasons.JournalLost : Return SPIBase.EventCategory.CategorySPIChangeJournalAborted
      Case SureSyncEnums.ScanReasons.NewJob : Return SPIBase.EventCategory.CategorySPINewJob
      Case SureSyncEnums.ScanReasons.FolderMissing : Return SPIBase.EventCategory.CategorySPIFolderMissing
      Case SureSyncEnums.ScanReasons.ScheduledScan : Return SPIBase.EventCategory.CategorySPIScanNeeded
      Case SureSyncEnums.ScanReasons.BackupFailed : Return SPIBase.EventCategory.CategorySPIBackupFailure
      Case SureSyncEnums.ScanReasons.VersionsDeleted : Return SPIBase.EventCategory.CategorySPIFileCleanup
      Case SureSyncEnums.ScanReasons.JournalEventMissing : Return SPIBase.EventCategory.CategorySPIJournalEventMissing
      Case SureSyncEnums.ScanReasons.FolderSkippedDueToError : Return SPIBase.EventCategory.CategorySPIAccessOrCopyError
      Case SureSyncEnums.ScanReasons.UserRequest : Return SPIBase.EventCategory.CategorySPIReScanStarted
      Case SureSyncEnums.ScanReasons.FolderModified : Return SPIBase.EventCategory.CategorySPIScanNeeded
      Case Else : Return SPIBase.EventCategory.CategorySPIScanNeeded
    End Select
  End Function
  ''' <summary>
  ''' Unlisted categories map to ScanForCopies. CategorySPIFolderError yields FolderModified,
  ''' although FolderModified itself is logged under CategorySPIScanNeeded.
  ''' </summary>
  Public Function ScanReasonFromEventCategory(ByVal EventCategory As SPIBase.EventCategory) As SureSyncEnums.ScanReasons
    Select Case EventCategory
      Case SPIBase.EventCategory.CategorySPIRootPathRecovered : Return SureSyncEnums.ScanReasons.RootPathRecovered
      Case SPIBase.EventCategory.CategorySPISecurityError : Return SureSyncEnums.ScanReasons.SecurityChanged
      Case SPIBase.EventCategory.CategorySPILockError : Return SureSyncEnums.ScanReasons.LockConflict
      Case SPIBase.EventCategory.CategorySPIChangeJournalAborted : Return SureSyncEnums.ScanReasons.JournalLost
      Case SPIBase.EventCategory.CategorySPINewJob : Return SureSyncEnums.ScanReasons.NewJob
      Case SPIBase.EventCategory.CategorySPIFolderMissing : Return SureSyncEnums.ScanReasons.FolderMissing
      Case SPIBase.EventCategory.CategorySPIScanNeeded : Return SureSyncEnums.ScanReasons.ScheduledScan
      Case SPIBase.EventCategory.CategorySPIBackupFailure : Return SureSyncEnums.ScanReasons.BackupFailed
      Case SPIBase.EventCategory.CategorySPIFileCleanup : Return SureSyncEnums.ScanReasons.VersionsDeleted
      Case SPIBase.EventCategory.CategorySPIJournalEventMissing : Return SureSyncEnums.ScanReasons.JournalEventMissing
      Case SPIBase.EventCategory.CategorySPIAccessOrCopyError : Return SureSyncEnums.ScanReasons.FolderSkippedDueToError
      Case SPIBase.EventCategory.CategorySPIReScanStarted : Return SureSyncEnums.ScanReasons.UserRequest
      Case SPIBase.EventCategory.CategorySPIFolderError : Return SureSyncEnums.ScanReasons.FolderModified
      Case Else : Return SureSyncEnums.ScanReasons.ScanForCopies
    End Select
  End Function
  ''' <summary>
  ''' Each scan reason maps to one EventQueued flag, except FolderModified, which sets both
  ''' FolderModified and RescanSourceFolder. Unlisted reasons map to RescanSourceFolder, the same
  ''' flag ScanForCopies uses.
  ''' </summary>
  Public Function RequestFlagsFromScanReason(ByVal ScanReason As SureSyncEnums.ScanReasons) As SPIFileIOShared.FileTaskRequest.RequestFlags
    Select Case ScanReason
      Case SureSyncEnums.ScanReasons.VersionsDeleted : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanGroupArchiveVersion
      Case SureSyncEnums.ScanReasons.BackupThin : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanThinBackups
      Case SureSyncEnums.ScanReasons.FolderEvent : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderModified
      Case SureSyncEnums.ScanReasons.FolderModified : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderModified Or SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanSourceFolder
      Case SureSyncEnums.ScanReasons.ArchiveThin : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanArchiveThin
      Case SureSyncEnums.ScanReasons.ArchiveVersionsChanged : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ArchiveVersionsChanged
      Case SureSyncEnums.ScanReasons.ScheduledScan : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ScheduledScan
      Case SureSyncEnums.ScanReasons.RootPathRecovered : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RootPathRecovered
      Case SureSyncEnums.ScanReasons.MakeFullSyncCopy : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_MakeFullSyncCopy
      Case SureSyncEnums.ScanReasons.JournalEventMissing : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalMissing
      Case SureSyncEnums.ScanReasons.ActiveWatchCycle : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ActiveWatchCycle
      Case SureSyncEnums.ScanReasons.EventFilterLost : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_EventFilterLost
      Case SureSyncEnums.ScanReasons.JournalWrapped : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalWrapped
      Case SureSyncEnums.ScanReasons.JournalLost : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalLost
      Case SureSyncEnums.ScanReasons.JournalUnwanted : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalUnwanted
      Case SureSyncEnums.ScanReasons.FolderMissing : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderMissing
      Case SureSyncEnums.ScanReasons.NewJob : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_NewJob
      Case SureSyncEnums.ScanReasons.FolderSkippedDueToError : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderSkipped
      Case SureSyncEnums.ScanReasons.UserRequest : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_UserRequest
      Case SureSyncEnums.ScanReasons.SecurityChanged : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_SecurityChanged
      Case SureSyncEnums.ScanReasons.ScanForCopies : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanSourceFolder
      Case SureSyncEnums.ScanReasons.BackupFailed : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_BackupFailed
      Case SureSyncEnums.ScanReasons.ActionQueued : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_DependentAction
      Case SureSyncEnums.ScanReasons.LockConflict : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_LockConflict
      Case SureSyncEnums.ScanReasons.NewSourceRoot : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_NewSourceRoot
      Case Else : Return SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanSourceFolder
    End Select

  End Function
  Public Function ScanReasonFromRequestFlags(ByVal RequestFlags As SPIFileIOShared.FileTaskRequest.RequestFlags) As SureSyncEnums.ScanReasons

    ' Masked to the EventQueued bits first, so other request flags on the item do not prevent a
    ' match below.
    RequestFlags = RequestFlags And SPIFileIOShared.FileTaskRequest.RequestFlags.AnyEventQueuedMask

    Select Case RequestFlags
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanGroupArchiveVersion : Return SureSyncEnums.ScanReasons.VersionsDeleted
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanThinBackups : Return SureSyncEnums.ScanReasons.BackupThin
      ' Not a round trip: ArchiveVersionsChanged becomes this flag but comes back as
      ' VersionsDeleted. The two-bit FolderModified combination is matched as a unit, and any
      ' other combination falls to ScanForCopies.
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ArchiveVersionsChanged : Return SureSyncEnums.ScanReasons.VersionsDeleted
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderModified : Return SureSyncEnums.ScanReasons.FolderEvent
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderModified Or SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanSourceFolder : Return SureSyncEnums.ScanReasons.FolderModified
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanArchiveThin : Return SureSyncEnums.ScanReasons.ArchiveThin
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ScheduledScan : Return SureSyncEnums.ScanReasons.ScheduledScan
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RootPathRecovered : Return SureSyncEnums.ScanReasons.RootPathRecovered
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_MakeFullSyncCopy : Return SureSyncEnums.ScanReasons.MakeFullSyncCopy
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalMissing : Return SureSyncEnums.ScanReasons.JournalEventMissing
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_ActiveWatchCycle : Return SureSyncEnums.ScanReasons.ActiveWatchCycle
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_EventFilterLost : Return SureSyncEnums.ScanReasons.EventFilterLost
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalWrapped : Return SureSyncEnums.ScanReasons.JournalWrapped
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalLost : Return SureSyncEnums.ScanReasons.JournalLost
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_JournalUnwanted : Return SureSyncEnums.ScanReasons.JournalUnwanted
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderMissing : Return SureSyncEnums.ScanReasons.FolderMissing
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_NewJob : Return SureSyncEnums.ScanReasons.NewJob
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_FolderSkipped : Return SureSyncEnums.ScanReasons.FolderSkippedDueToError
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_UserRequest : Return SureSyncEnums.ScanReasons.UserRequest
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_SecurityChanged : Return SureSyncEnums.ScanReasons.SecurityChanged
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_RescanSourceFolder : Return SureSyncEnums.ScanReasons.ScanForCopies
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_BackupFailed : Return SureSyncEnums.ScanReasons.BackupFailed
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_DependentAction : Return SureSyncEnums.ScanReasons.ActionQueued
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_LockConflict : Return SureSyncEnums.ScanReasons.LockConflict
      Case SPIFileIOShared.FileTaskRequest.RequestFlags.EventQueued_NewSourceRoot : Return SureSyncEnums.ScanReasons.NewSourceRoot
      Case Else : Return SureSyncEnums.ScanReasons.ScanForCopies
    End Select

  End Function

  ''' <summary>
  ''' Total of rows waiting in all four buffers. FlushHistoryRecords returns at once when it is
  ''' zero.
  ''' </summary>
  Friend Function NumPendingHistoryUpdates() As Integer
    Return g_NewFileActionsToWrite.Count + g_UpdatedFileActionsToWrite.Count + g_NewFileHistoryToWrite.Count + g_UpdatedFileHistoryToWrite.Count
  End Function

  ''' <summary>
  ''' Writes the buffers in two separate contexts, holding g_LockFileTables: first the FileActions
  ''' rows, added or attached as modified, then saved and cleared; then the FileHistory rows. The
  ''' new ones are first checked against the database, and any key already stored is moved to the
  ''' update buffer. If a save throws, the buffers for that step are not cleared.
  ''' </summary>
  Friend Sub FlushHistoryRecords()
    If NumPendingHistoryUpdates() = 0 Then Exit Sub

    Using SPILockWait As New SPIMutexWait(g_LockFileTables)
      Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        If g_NewFileActionsToWrite.Count > 0 Then
          dbContext.FileActions.AddRange(g_NewFileActionsToWrite.Values)
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            Dim sbLog As New System.Text.StringBuilder(4096)
            For Each FARow As SyncSQLDBLib.FileAction In g_NewFileActionsToWrite.Values
              sbLog.AppendFormat("Adding FileAction for RelationId={0:n0}, FileId={1:n0}", FARow.RelationId, FARow.FileId)
              sbLog.AppendFormat(Environment.NewLine)
            Next
            SPICommonSource.cSPI.cSPILog.InsertMsg(sbLog.ToString, True, True)
          End If
        End If

        If g_UpdatedFileActionsToWrite.Count > 0 Then
          For Each FARow As SyncSQLDBLib.FileAction In g_UpdatedFileActionsToWrite.Values
            ' Rows in the update buffer are detached, so each is attached and marked Modified,
            ' which makes the save write the whole row.
            dbContext.FileActions.Attach(FARow)
            dbContext.Entry(FARow).State = System.Data.Entity.EntityState.Modified
          Next
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            Dim sbLog As New System.Text.StringBuilder(4096)
            For Each FARow As SyncSQLDBLib.FileAction In g_UpdatedFileActionsToWrite.Values
              sbLog.AppendFormat("Updating FileAction for RelationId={0:n0}, FileId={1:n0}, FileName={2}", FARow.RelationId, FARow.FileId, FARow.FileName)
              sbLog.AppendFormat(Environment.NewLine)
            Next
            SPICommonSource.cSPI.cSPILog.InsertMsg(sbLog.ToString, True, True)
          End If
        End If

        cSyncDBAccess.SaveChanges(dbContext)
      End Using
      g_NewFileActionsToWrite.Clear()
      g_UpdatedFileActionsToWrite.Clear()

      Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        If g_NewFileHistoryToWrite.Count > 0 Then
          ' A row that was not read (a job keeping no history reads none) may be in the database
          ' already, written by an earlier run: such rows are updated, the others added.
          Dim RelIds As List(Of Integer) = (From h In g_NewFileHistoryToWrite.Values Select h.RelationId Distinct).ToList
          ' The query matches all pairs of the listed relation and file ids, so it can return keys
          ' that are not pending. TryGetValue keeps only keys that are really in the new buffer.
          ' For example, a pending new key (RelationId 1, FileId 9, RootPathId 2) found stored is
          ' moved to the update buffer and saved as Modified.
          Dim FileIds As List(Of Long) = (From h In g_NewFileHistoryToWrite.Values Select h.FileId Distinct).ToList
          Dim Stored = (From h In dbContext.FileHistories.AsNoTracking
                        Where RelIds.Contains(h.RelationId) AndAlso FileIds.Contains(h.FileId)
                        Select h.RelationId, h.FileId, h.RootPathId).ToList
          For Each StoredKey As SyncSQLDBLib.FileHistory.FileHistoryKey In From k In Stored Select New SyncSQLDBLib.FileHistory.FileHistoryKey With {.RelationId = k.RelationId, .FileId = k.FileId, .RootPathId = k.RootPathId}
            Dim FHRow As SyncSQLDBLib.FileHistory = Nothing
            If g_NewFileHistoryToWrite.TryGetValue(StoredKey, FHRow) Then
              g_NewFileHistoryToWrite.Remove(StoredKey)
              g_UpdatedFileHistoryToWrite(StoredKey) = FHRow
            End If
          Next
          dbContext.FileHistories.AddRange(g_NewFileHistoryToWrite.Values)
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            Dim sbLog As New System.Text.StringBuilder(4096)
            For Each FHRow As SyncSQLDBLib.FileHistory In g_NewFileHistoryToWrite.Values
              sbLog.AppendFormat("Adding FileHistory for RelationId={0:n0}, FileId={1:n0}, RootPathId={2}", FHRow.RelationId, FHRow.FileId, FHRow.RootPathId)
              sbLog.AppendFormat(Environment.NewLine)
            Next
            SPICommonSource.cSPI.cSPILog.InsertMsg(sbLog.ToString, True, True)
          End If
        End If

        If g_UpdatedFileHistoryToWrite.Count > 0 Then
          For Each FHRow As SyncSQLDBLib.FileHistory In g_UpdatedFileHistoryToWrite.Values
            dbContext.FileHistories.Attach(FHRow)
            dbContext.Entry(FHRow).State = System.Data.Entity.EntityState.Modified
          Next
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            Dim sbLog As New System.Text.StringBuilder(4096)
            For Each FHRow As SyncSQLDBLib.FileHistory In g_UpdatedFileHistoryToWrite.Values
              sbLog.AppendFormat("Updating FileHistory for RelationId={0:n0}, FileId={1:n0}, RootPathId={2}", FHRow.RelationId, FHRow.FileId, FHRow.RootPathId)
              sbLog.AppendFormat(Environment.NewLine)
            Next
            SPICommonSource.cSPI.cSPILog.InsertMsg(sbLog.ToString, True, True)
          End If
        End If

        cSyncDBAccess.SaveChanges(dbContext)
      End Using
      g_NewFileHistoryToWrite.Clear()
      g_UpdatedFileHistoryToWrite.Clear()
    End Using

    ' Runs after the lock is released. The call goes out at most every 10 seconds, whatever the
    ' flush rate.
    If Date.UtcNow > m_NextLogSaveTime Then
      cSyncCommon.LogEvent(Nothing, Nothing, "", Nothing, "", False, "", False, 0, 0, -1, True, True, Nothing, Nothing, 0, "", Nothing)
      m_NextLogSaveTime = Date.UtcNow.AddSeconds(10)
    End If
  End Sub

  ''' <summary>
  ''' Returns the FileActions row for a name under a parent in the job, looking in the pending-new
  ''' buffer, then the pending-update buffer, then the database. If none is found, it creates a row
  ''' with a new FileId and queues it for adding. A row found in a buffer causes a flush before it
  ''' is returned, and a new folder row is flushed at once.
  ''' </summary>
  Friend Function FindOrCreateFileActionsRow(ByVal FileName As String, ByVal ParentFolderId As Long?, ByVal IsFolder As Boolean, ByVal JobItem As JobItem) As SyncSQLDBLib.FileAction
    Dim ActionsRow As SyncSQLDBLib.FileAction = Nothing
    ' Upper-cased with the invariant culture, the same key form VerifyHistory and the database
    ' lookup use.
    Dim FileNameKey As String = FileName.ToUpperInvariant

    Using SPILockWait As New SPIMutexWait(g_LockFileTables)
      ActionsRow = (From a In g_NewFileActionsToWrite.Values
                    Where a.RelationId = JobItem.RelationId AndAlso (a.ParentFileId Is Nothing AndAlso ParentFolderId Is Nothing) OrElse
                          (a.ParentFileId IsNot Nothing AndAlso ParentFolderId IsNot Nothing) AndAlso a.ParentFileId = ParentFolderId AndAlso a.FileNameKey = FileNameKey
                    Select a).FirstOrDefault
      If ActionsRow IsNot Nothing Then
        ' The flush takes g_LockFileTables again while this method still holds it.
        FlushHistoryRecords()
        Return ActionsRow
      End If

      ActionsRow = (From a In g_UpdatedFileActionsToWrite.Values
                    Where a.RelationId = JobItem.RelationId AndAlso (a.ParentFileId Is Nothing AndAlso ParentFolderId Is Nothing) OrElse
                          (a.ParentFileId IsNot Nothing AndAlso ParentFolderId IsNot Nothing) AndAlso a.ParentFileId = ParentFolderId AndAlso a.FileNameKey = FileNameKey
                    Select a).FirstOrDefault
      If ActionsRow IsNot Nothing Then
        FlushHistoryRecords()
        Return ActionsRow
      End If

      Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        ActionsRow = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                        Return (From fs In dbContext.FileActions.AsNoTracking()
                                                                                Where fs.RelationId = JobItem.RelationId AndAlso (fs.ParentFileId Is Nothing AndAlso ParentFolderId Is Nothing) OrElse
                                                                                      (fs.ParentFileId IsNot Nothing AndAlso ParentFolderId IsNot Nothing) AndAlso fs.ParentFileId = ParentFolderId AndAlso fs.FileNameKey = FileNameKey
                                                                                Select fs).FirstOrDefault()
                                                                      End Function, "ActionsRow")
        If ActionsRow Is Nothing Then
          ' FileIds come from GetNewFileId, so they are taken before the row is written.
          Dim NewFileId As Long = GetNewFileId()
          ActionsRow = New SyncSQLDBLib.FileAction With {.FileId = NewFileId, .FileName = FileName, .FileNameKey = FileNameKey, .Flags = 0, _
                                                         .IsFolder = IsFolder, .Method = 0, .NextArchiveThin = Nothing, .NextBackupThin = Nothing, _
                                                         .ParentFileId = ParentFolderId, .RelationId = JobItem.RelationId, .RuleNumber = 0, .SaveHistory = False}
          If IsFolder Then
            ' Folder rows get the extra flag bits 4 and &H80000000 on top of the zero default.
            ActionsRow.Flags = ActionsRow.Flags Or 4 Or &H80000000
          End If
          If SPICommonSource.cSPI.cSPILog.LogIsActive Then
            SPICommonSource.cSPI.cSPILog.InsertMsg("Adding: " & ActionsRow.ToString, True, True)
          End If
          ' Add on the dictionary throws if the key is already present.
          g_NewFileActionsToWrite.Add(ActionsRow.FileActionKeyValue, ActionsRow)
          If IsFolder Then
            FlushHistoryRecords()
          End If
        ElseIf SPICommonSource.cSPI.cSPILog.LogIsActive Then
          SPICommonSource.cSPI.cSPILog.InsertMsg("Found: " & ActionsRow.ToString, True, True)
        End If
      End Using
    End Using

    Return ActionsRow
  End Function

  ''' <summary>
  ''' Delegates allocation to ControlNumIncrement under the counter name "FileId", passing
  ''' MaxPendingLogMsgs and the two module range fields.
  ''' </summary>
  Friend Function GetNewFileId() As Long
    Return cSyncDBAccess.ControlNumIncrement("FileId", MaxPendingLogMsgs, False, m_FileIdLastAllocated, m_FileIdEndOfRange)
  End Function

  ''' <summary>
  ''' Deletes the database records of one FileActions row. Pending history for the file is dropped
  ''' and the remaining buffers flushed first. A folder whose deletion is allowed loses its whole
  ''' subtree and its node; a file loses its FileActions row and all its FileHistory rows; a folder
  ''' whose deletion is not allowed loses only its history rows.
  ''' </summary>
  Friend Sub DeleteDBHistoryRecords(ByVal FileActionsRow As SyncSQLDBLib.FileAction, ByVal AllowFolderDelete As Boolean, ByVal JobItem As JobItem)
    Dim EnterId As Integer

    Try
      EnterId = SPICommonSource.cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
      ' The item's history rows still waiting to be written are dropped rather than written just
      ' before they are deleted (written as new, they would meet the rows an earlier run left).
      Using SPILockWait As New SPIMutexWait(g_LockFileTables)
        For Each Pending As Dictionary(Of SyncSQLDBLib.FileHistory.FileHistoryKey, SyncSQLDBLib.FileHistory) In {g_NewFileHistoryToWrite, g_UpdatedFileHistoryToWrite}
          For Each PendingKey As SyncSQLDBLib.FileHistory.FileHistoryKey In (From kv In Pending
                                                                      Where kv.Value.RelationId = FileActionsRow.RelationId AndAlso kv.Value.FileId = FileActionsRow.FileId
                                                                      Select kv.Key).ToList
            Pending.Remove(PendingKey)
          Next
        Next
      End Using
      FlushHistoryRecords()

      Using SPILockWait As New SPIMutexWait(g_LockFileTables)
        Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
          ' Set so that the next VerifyHistory reloads the cached rows instead of using deleted
          ' ones.
          g_NeedHistoryVerify = True
          If FileActionsRow.IsFolder Then
            If AllowFolderDelete Then
              ' Children are removed first, and SaveChanges commits the tracked removals before
              ' the folder's own row is deleted by SQL.
              DeleteChildFolderHistory(FileActionsRow.RelationId, FileActionsRow.FileId, dbContext)
              cSyncDBAccess.SaveChanges(dbContext)
            End If
          End If

          If Not FileActionsRow.IsFolder OrElse AllowFolderDelete Then
            If SPICommonSource.cSPI.cSPILog.LogIsActive Then
              SPICommonSource.cSPI.cSPILog.InsertMsg("Deleting: " & FileActionsRow.ToString, True, True)
            End If
            If FileActionsRow.IsFolder Then
              ' Pending context changes are saved first, then the folder row is deleted by SQL and
              ' its node and subnodes are removed from the job's tree.
              cSyncDBAccess.SaveChanges(dbContext)
              cSyncDBAccess.ExecuteSqlCommand(dbContext, "Delete FileActions Where RelationId=@P0 and FileId=@P1 ", New Object() {FileActionsRow.RelationId, FileActionsRow.FileId})
              JobItem.RemoveFolderNodeAndSubnodes(FileActionsRow.FileId)
            Else
              ' The row is detached, so it is attached and marked Deleted before the save.
              dbContext.FileActions.Attach(FileActionsRow)
              dbContext.Entry(FileActionsRow).State = System.Data.Entity.EntityState.Deleted
              cSyncDBAccess.SaveChanges(dbContext)
              ' and the file's history rows with it (nothing in the database removes them with it)
              cSyncDBAccess.ExecuteSqlCommand(dbContext, "Delete FileHistory Where RelationId=@P0 and FileId=@P1 ", New Object() {FileActionsRow.RelationId, FileActionsRow.FileId})
            End If
          Else
            If SPICommonSource.cSPI.cSPILog.LogIsActive Then
              SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Deleting FileHistory records for FileId={0:n0}", FileActionsRow.FileId), True, True)
            End If
            cSyncDBAccess.ExecuteSqlCommand(dbContext, "Delete FileHistory Where RelationId=@P0 and FileId=@P1 ", New Object() {FileActionsRow.RelationId, FileActionsRow.FileId})
          End If
        End Using
      End Using
    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex)
      Throw
    Finally
      SPICommonSource.cSPI.SPIExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Depth-first removal: each sub-folder's contents go before the sub-folder, whose row is then
  ''' deleted by SQL after SaveChanges commits the removals so far. Files are only marked removed in
  ''' the tracked context and are committed by the caller's next SaveChanges.
  ''' </summary>
  Friend Sub DeleteChildFolderHistory(ByVal RelationId As Integer, ByVal FolderId As Long, ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities)
    ' This query tracks its rows, unlike the AsNoTracking reads elsewhere, so Remove can mark each
    ' file row for deletion.
    Dim ItemsInFolder As List(Of SyncSQLDBLib.FileAction) = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                                                                 Return (From r In EntitiesContext.FileActions
                                                                                                                         Where r.RelationId = RelationId AndAlso r.ParentFileId = FolderId
                                                                                                                         Select r).ToList
                                                                                                               End Function, "ItemsInFolder")
    For Each FARow As SyncSQLDBLib.FileAction In ItemsInFolder
      If FARow.IsFolder Then
        DeleteChildFolderHistory(RelationId, FARow.FileId, EntitiesContext)
      End If
      If SPICommonSource.cSPI.cSPILog.LogIsActive Then
        SPICommonSource.cSPI.cSPILog.InsertMsg("Deleting: " & FARow.ToString, True, True)
      End If
      If FARow.IsFolder Then
        cSyncDBAccess.SaveChanges(EntitiesContext)
        cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete FileActions Where RelationId=@P0 and FileId=@P1 ", New Object() {FARow.RelationId, FARow.FileId})
      Else
        EntitiesContext.FileActions.Remove(FARow)
      End If
    Next
  End Sub

  Private Sub cSyncDBAccess_PendingDeleteCountChanged(ByVal NewCount As Long) Handles cSyncDBAccess.PendingDeleteCountChanged
    If SPICommonSource.cSPI.cSPILog.LogIsActive Then
      SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("cSyncDBAccess_PendingDeleteCountChanged PendingDeleteCount={0:n0}", NewCount), True, True)
    End If
    ' The PendingDeletes bit is added with Or, holding the status object's lock, so change bits
    ' set by other threads are kept.
    SyncLock cProgress.CurrentStatus
      cProgress.CurrentStatus.StatusChange = cProgress.CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.PendingDeletes
    End SyncLock
  End Sub
End Module
End Namespace

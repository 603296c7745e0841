' Keeps the job's table of file and folder locks, keyed by relation and upper-cased path, and
' passes every lock and release on to the agent services. LockListFromService merges lock lists
' sent by an agent into the table. LockRelease, ReleaseLockById, ReleaseAnyRenameLocks,
' CreateFileLock and CreateFolderLock change the table locally. Each of them may append LockStatus
' entries to the agents' PendingLockStatus queues while holding m_LockLockedFiles, and then sets
' PendingLocksChanged. A background thread started by the constructor wakes on that event, and
' SendLockLists drains each queue into one or more LockList messages, or sends a full snapshot
' when an agent needs one. GetLockStatus and DisplayAllLocks give read-only views, and
' m_LockListChanged tells GetLockStatus whether a new list has to be built.
Imports System.Text
Imports SyncCommonLib.GlobalCommonData
Imports SPIFileIOShared
Imports SPIComServiceSetLib
Imports System.Threading
Imports SPIStdEnumLib
Imports SyncQMgrLib
Imports SPIStdBaseLib

Namespace SyncFilesRoot
Friend Class LockingController

    Implements IDisposable

    Private Const ModuleName As String = "LockingController"

    ''' <summary>
    ''' One held lock as this process knows it. ServiceItem is the agent that owns the lock, and
    ''' only that agent's lock lists can release the lock or change its close state in
    ''' LockListFromService. FileCloseReceived marks a lock whose file is no longer open;
    ''' IsFileLocked and LockRelease read it.
    ''' </summary>
    Private Class LockedFile
        ''' <summary>
        ''' Index into JobSet, not the RelationId itself. The RelationId is looked up from this
        ''' index each time a LockStatus or the PathKey is built.
        ''' </summary>
        Friend RelationIndex As Integer
        ''' <summary>
        ''' Root of the lock. GetLockStatus reports the folder as is when this is 0, and prefixes
        ''' that root's path for any other value.
        ''' </summary>
        Friend LockedRootIndex As Integer
        ''' <summary>
        ''' SubFolder and FileName are joined with no separator added, both in PathKey and in the
        ''' keys LockListFromService builds from Folder &amp; FileName. Any separator between them
        ''' must therefore already be part of SubFolder.
        ''' </summary>
        Friend SubFolder As String
        Friend FileName As String
        ''' <summary>
        ''' Locks created by CreateFileLock and CreateFolderLock use "System". Releases built here
        ''' send an empty owner instead.
        ''' </summary>
        Friend LockOwner As String
        ''' <summary>
        ''' Upper-cased name of the computer whose service holds the lock. LockListFromService
        ''' compares it with the sender's ComServerNameUpper to move ownership. Every LockStatus
        ''' built here carries it as LockingServiceSID.
        ''' </summary>
        Friend LockingServiceComputerUpper As String
        Friend ServiceItem As ComServiceItem
        ''' <summary>
        ''' Users this lock refuses. It stays Nothing until a lock list brings some names, and after
        ''' that LockListFromService only adds to it and never removes any. GetLockStatus without
        ''' AllLocks reports only locks where this is non-empty.
        ''' </summary>
        Friend BlockedUsers As String()
        ''' <summary>
        ''' Start of the lock, sent as LockStartTime in every status. Locks made here use UtcNow;
        ''' locks learned from an agent take the agent's value.
        ''' </summary>
        Friend WhenLocked As DateTime
        Private _Flags As SPIFileIOShared.LockStatus.LockStatus_Flags
        Friend Property Flags As SPIFileIOShared.LockStatus.LockStatus_Flags
            Get
                Return _Flags
            End Get
            Set(ByVal value As SPIFileIOShared.LockStatus.LockStatus_Flags)
                _Flags = value
            End Set
        End Property
        Private _FileCloseReceived As Boolean
        Friend Property FileCloseReceived As Boolean
            Get
                Return _FileCloseReceived
            End Get
            Set(ByVal value As Boolean)
                ' Only a real change is stored and logged, so setting the same value again leaves
                ' no log line.
                If Not value = _FileCloseReceived Then
                    _FileCloseReceived = value
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                        String.Format("LockId={0}, FileCloseReceived={1}", _
                        LockId, _FileCloseReceived), True, True)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Each new lock gets a fresh id here. Locks learned from an agent overwrite it with the
        ''' agent's id, so one lock keeps one id across all services. SendLockLists collapses queued
        ''' statuses by this id, and ReleaseLockById finds locks by it.
        ''' </summary>
        Friend LockId As Guid = Guid.NewGuid()
        ''' <summary>
        ''' UTC time of the last lock list that mentioned this lock. GetLockStatus reports it as
        ''' NextLockTestTime.
        ''' </summary>
        Friend LastUpdateTime As DateTime
        Private _PathKey As String

        Friend ReadOnly Property PathKey() As String
            Get
                ' Built on first read from RelationIndex, SubFolder and FileName and then cached.
                ' Those fields must be set before any read, and later edits to them are not
                ' reflected. The result has the same form as the dictionary keys: RelationId 7
                ' with SubFolder "Docs\" and FileName "a.txt" gives "7|DOCS\A.TXT".
                If _PathKey Is Nothing Then _PathKey = JobSet(RelationIndex, False).RelationId.ToString & "|" & (SubFolder & FileName).ToUpperInvariant()
                Return _PathKey
            End Get
        End Property

        ''' <summary>
        ''' Multi-line dump for the log. Every line starts with Indent spaces, and lines after the
        ''' first are indented four more. It reads ServiceItem.ComServerName, so ServiceItem must be
        ''' set.
        ''' </summary>
        Public Overloads Function ToString(ByVal Indent As Integer) As String
            Dim sb As New System.Text.StringBuilder(2048)
            Dim IndentStr As String = ""
            If Indent > 0 Then IndentStr = New String(" "c, Indent)
            With sb
                .AppendFormat(IndentStr & "LockedFile PathKey={0}", PathKey)
                .Append(vbCrLf)
                .AppendFormat(IndentStr & _
                    "    RelationIndex={0}, LockedRootIndex={1}, SubFolder={2}, FileName={3}", _
                    RelationIndex, LockedRootIndex, SubFolder, FileName)
                .Append(vbCrLf)
                .AppendFormat(IndentStr & _
                    "    LockOwner={0}, ComServerName={1}, BlockedUsers={2}, LockingServiceComputerUpper={3}", _
                    LockOwner, ServiceItem.ComServerName, SPIBase.DisplayArray(BlockedUsers, True), LockingServiceComputerUpper)
                .Append(vbCrLf)
                .AppendFormat(IndentStr & _
                    "    WhenLocked={0}, FileCloseReceived={1}, LockId={2}, LastUpdateTime={3:yyyy-MM-dd HH:mm:ss}", _
                    WhenLocked, FileCloseReceived, LockId.ToString, LastUpdateTime)
                Return .ToString
            End With
        End Function

        Public Overrides Function ToString() As String
            Return ToString(0)
        End Function

    End Class

    ''' <summary>
    ''' All current locks, keyed by RelationId, a bar and the upper-cased relative path, e.g.
    ''' "7|DOCS\A.TXT". Keys are built upper-case and are also compared ignoring case. Every read
    ''' and write happens inside SyncLock m_LockLockedFiles.
    ''' </summary>
    Private m_LockedFiles As New Dictionary(Of String, LockedFile)(256, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Guards m_LockedFiles and m_LockListChanged. Within this class it also guards the agents'
    ''' PendingLockStatus lists, which are appended to and swapped out here only while this lock is
    ''' held.
    ''' </summary>
    Private m_LockLockedFiles As Object = New Object
    ''' <summary>
    ''' Set by LockRelease, ReleaseAnyRenameLocks, LockListFromService and ReleaseLockById when they
    ''' change the table. GetLockStatus clears it when it builds a new list.
    ''' </summary>
    Private m_LockListChanged As Boolean

    Friend ReadOnly Property NumActiveLocks() As Integer
        Get
            ' The count is read under the table lock so it matches a consistent table.
            SyncLock m_LockLockedFiles
                Return m_LockedFiles.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Releases the lock on one relation path when its file has been closed or when ForceRelease is
    ''' set. A lock whose file is open again is kept and only logged. The release goes to every
    ''' agent, the owning agent included, as a LockStatus with an empty ComputerName and LockOwner
    ''' and the Closed flag. Errors are reported and rethrown.
    ''' </summary>
    Friend Sub LockRelease( _
        ByVal RelationId As Integer, _
        ByVal Subpath As String, _
        ByVal ForceRelease As Boolean)

        Dim SPIEnterExit As Integer
        Try

            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".LockRelease", SPIBase.EnterExitTraceLevels.Normal)

            ' The agent list is read before the table lock is taken, and the queueing below walks
            ' this list.
            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList

            Dim PendingLockStatus As New List(Of LockStatus)
            Dim LockNum As Integer
            Dim FoundLockToRelease As Boolean
            Dim FoundLockedFile As Boolean
            Dim NeedToNotifyJrnlServices As Boolean
            SyncLock m_LockLockedFiles
                ' Same key form as m_LockedFiles, so callers may pass the subpath in any case:
                ' RelationId 7 and "docs\a.txt" give "7|DOCS\A.TXT".
                Dim LockKey As String = RelationId & _
                    "|" & Subpath.ToUpperInvariant
                Dim LockedFile As LockedFile = Nothing
                If m_LockedFiles.TryGetValue(LockKey, LockedFile) Then
                    FoundLockedFile = True
                    If cSPI.cSPILog.LogIsActive Then _
                        cSPI.cSPILog.InsertMsg(LockedFile.ToString, True, True)
                    ' A lock whose close has not been seen is kept unless ForceRelease is set, so
                    ' a file reopened before the release arrives stays locked.
                    If LockedFile.FileCloseReceived OrElse ForceRelease Then
                        m_LockListChanged = True
                        FoundLockToRelease = True
                        Dim PendingLock As New LockStatus
                        With PendingLock
                            ' An empty ComputerName marks the status as a release. When
                            ' SendLockLists builds a full list it keeps these entries, and they
                            ' replace earlier entries with the same LockId.
                            .ComputerName = ""
                            .FileName = LockedFile.FileName
                            ' Closed and NotifyJrnlServices are added to the lock's own flags, so
                            ' receivers still see IsFolder, DoingRename and the other bits.
                            .Flags = LockedFile.Flags Or _
                                LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                                LockStatus.LockStatus_Flags.Closed
                            .Folder = LockedFile.SubFolder
                            .JobKey = ServiceSet.JobKey
                            .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                            .LockId = LockedFile.LockId
                            .LockOwner = ""
                            .LockStartTime = LockedFile.WhenLocked
                            .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                            .RootIndex = LockedFile.LockedRootIndex
                            PendingLockStatus.Add(PendingLock)
                            m_LockedFiles.Remove(LockKey)
                            If cSPI.cSPILog.LogIsActive Then _
                                cSPI.cSPILog.InsertMsg("Lock released: " & PendingLock.ToString, True, True)
                        End With
                    End If
                End If
                ' Statuses are queued to every agent while the table lock is still held.
                ' SendLockLists takes the same lock to swap queues, so it cannot run between the
                ' removal and the queueing.
                For Each CS As ComServiceItem In _
                        ComServers
                    For Each L As LockStatus In _
                            PendingLockStatus
                        CS.PendingLockStatus.Add(L)
                        NeedToNotifyJrnlServices = True
                    Next
                Next
                LockNum = m_LockedFiles.Count
            End SyncLock

            ' Wakes the worker thread only when something was queued.
            If NeedToNotifyJrnlServices Then PendingLocksChanged.Set()

            ' Three outcomes are logged: released, kept because the file is open again, or no lock
            ' found for the key.
            If cSPI.cSPILog.LogIsActive Then
                If FoundLockToRelease Then
                    cSPI.cSPILog.InsertMsg(String.Format( _
                        "Lock queued for release for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", _
                        RelationId, Subpath, LockNum), True, True)
                ElseIf FoundLockedFile Then
                    cSPI.cSPILog.InsertMsg(String.Format( _
                        "Lock was not released because it was re-locked for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", _
                        RelationId, Subpath, LockNum), True, True)
                Else
                    cSPI.cSPILog.InsertMsg(String.Format( _
                        "Failed to release lock because it was not found for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", _
                        RelationId, Subpath, LockNum), True, True)
                End If
            End If

        Catch ex As Exception
            ' Reported and then rethrown, so the caller sees the failure.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(SPIEnterExit)

        End Try

    End Sub


    ''' <summary>
    ''' Releases every lock on the given root that carries DoingRename, such as the locks made by
    ''' CreateFileLock, and queues a Closed release for each one to all agents. Errors are reported
    ''' but not rethrown, so the caller carries on.
    ''' </summary>
    Friend Sub ReleaseAnyRenameLocks( _
            ByVal RootIndex As Integer)

        Dim SPIEnterExit As Integer
        Try

            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".ReleaseAnyRenameLocks", SPIBase.EnterExitTraceLevels.Normal)

            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList

            Dim PendingLockStatus As New List(Of LockStatus)
            Dim LockNum As Integer
            Dim NeedToNotifyJrnlServices As Boolean
            SyncLock m_LockLockedFiles
                ' The keys are copied into a list first, so entries can be removed from the
                ' dictionary during the loop.
                Dim ListOfLocks As New List(Of String)(m_LockedFiles.Keys)
                For Each LockKey As String In _
                        ListOfLocks
                    Dim LockedFile As LockedFile = m_LockedFiles(LockKey)
                    ' The flag test is bitwise, and any nonzero result counts as true.
                    If LockedFile.Flags And LockStatus.LockStatus_Flags.DoingRename Then
                        If LockedFile.LockedRootIndex = RootIndex Then
                            Dim PendingLock As New LockStatus
                            With PendingLock
                                .ComputerName = ""
                                .FileName = LockedFile.FileName
                                .Flags = LockedFile.Flags Or _
                                    LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                                    LockStatus.LockStatus_Flags.Closed
                                .Folder = LockedFile.SubFolder
                                .JobKey = ServiceSet.JobKey
                                .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                                .LockId = LockedFile.LockId
                                .LockOwner = ""
                                .LockStartTime = LockedFile.WhenLocked
                                .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                                .RootIndex = LockedFile.LockedRootIndex
                                PendingLockStatus.Add(PendingLock)
                                ' Removed by PathKey rather than by the loop key; both use the
                                ' RelationId|UPPERPATH form.
                                m_LockedFiles.Remove(LockedFile.PathKey)
                                m_LockListChanged = True
                                If cSPI.cSPILog.LogIsActive Then _
                                    cSPI.cSPILog.InsertMsg("Lock released: " & PendingLock.ToString, True, True)
                            End With
                        End If
                    End If
                Next
                For Each CS As ComServiceItem In _
                        ComServers
                    For Each L As LockStatus In _
                            PendingLockStatus
                        CS.PendingLockStatus.Add(L)
                        NeedToNotifyJrnlServices = True
                    Next
                Next
                LockNum = m_LockedFiles.Count
            End SyncLock

            If NeedToNotifyJrnlServices Then PendingLocksChanged.Set()

            ' The first count is the number of locks released by this call; the second is what is
            ' left in the table.
            If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg(String.Format( _
                    "{0:n0} Locks released, NumLockedFiles={1:n0}", _
                    PendingLockStatus.Count, LockNum), True, True)

        Catch ex As Exception
            ' Reported without rethrow.
            SPI_AssertNotify(ex, "", "")

        Finally
            cSPI.SPIExit(SPIEnterExit)

        End Try

    End Sub


    ''' <summary>
    ''' Text dump of the whole table for diagnostics. It is taken under the lock, so it shows one
    ''' consistent state: a header with the count and the changed flag, then each key followed by
    ''' that lock's ToString.
    ''' </summary>
    Friend Function DisplayAllLocks() As String
        Dim sb As New StringBuilder(4096)
        SyncLock m_LockLockedFiles
            sb.AppendFormat("m_LockedFiles.Count={0:n0}, m_LockListChanged={1}", _
                m_LockedFiles.Count, m_LockListChanged)
            For Each LockedFile As KeyValuePair(Of String, LockedFile) In _
                    m_LockedFiles
                sb.Append(vbCrLf)
                sb.Append("Key=")
                sb.Append(LockedFile.Key)
                sb.Append(vbCrLf)
                sb.Append(LockedFile.Value.ToString)
            Next
        End SyncLock
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Returns the current lock count. When the table changed since the last build, or RefreshList
    ''' is set, LockList also gets a new dictionary keyed by LockId; otherwise LockList comes back
    ''' Nothing. Building the list clears m_LockListChanged, so after a change only the first caller
    ''' sees it unless later callers pass RefreshList. With AllLocks False, only locks that block at
    ''' least one user are included.
    ''' </summary>
    Friend Function GetLockStatus( _
        ByRef LockList As Dictionary(Of Guid, LockStatus), _
        ByVal AllLocks As Boolean, _
        ByVal RefreshList As Boolean) As Integer

        SyncLock m_LockLockedFiles
            GetLockStatus = m_LockedFiles.Count

            If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg(String.Format( _
                    "GetLockStatus AllLocks={0}, RefreshList={1}, m_LockedFiles.Count={2:n0}", _
                    AllLocks, RefreshList, m_LockedFiles.Count), True, True)

            ' With no change and no refresh asked, Nothing tells the caller its earlier list still
            ' holds, while the count is still returned.
            If Not m_LockListChanged AndAlso Not RefreshList Then
                LockList = Nothing
                Exit Function
            End If
            m_LockListChanged = False
            LockList = New Dictionary(Of Guid, LockStatus)
            For Each LockedFile As LockedFile In m_LockedFiles.Values
                If AllLocks OrElse _
                        (LockedFile.BlockedUsers IsNot Nothing AndAlso _
                        LockedFile.BlockedUsers.Length > 0) Then
                    Dim NewLock As New LockStatus
                    With NewLock
                        If LockedFile.BlockedUsers Is Nothing Then
                            .BlockedUsers = Nothing
                        Else
                            ' A clone is handed out, so the caller cannot change the array stored
                            ' in the table.
                            .BlockedUsers = DirectCast(LockedFile.BlockedUsers.Clone, String())
                        End If
                        .ComputerName = LockedFile.ServiceItem.DisplayName(False)
                        .FileName = LockedFile.FileName
                        ' Root index 0 leaves the folder relative. Any other index puts the root's
                        ' path in front, so the caller sees a full folder path.
                        If LockedFile.LockedRootIndex = 0 Then
                            .Folder = LockedFile.SubFolder
                        Else
                            .Folder = RootPathItem.s_RootPathFromRootIndex(LockedFile.LockedRootIndex).Path & _
                                LockedFile.SubFolder
                        End If
                        .JobKey = ServiceSet.JobKey
                        .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                        .LockId = LockedFile.LockId
                        .LockOwner = LockedFile.LockOwner
                        .LockStartTime = LockedFile.WhenLocked
                        ' Carries the last time an agent mentioned this lock.
                        .NextLockTestTime = LockedFile.LastUpdateTime
                        ' NotifyJrnlServices is used only to pass statuses between services, so it
                        ' is removed from what callers see.
                        .Flags = LockedFile.Flags And Not LockStatus.LockStatus_Flags.NotifyJrnlServices
                        .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                        .RootIndex = LockedFile.LockedRootIndex
                        ' An entry that already exists for this LockId is overwritten rather than
                        ' raising a duplicate-key error.
                        If LockList.ContainsKey(.LockId) Then
                            LockList(.LockId) = NewLock
                        Else
                            LockList.Add(.LockId, NewLock)
                        End If
                    End With
                End If
            Next
        End SyncLock

    End Function

    ''' <summary>
    ''' Merges one lock list sent by an agent into the table and works out what the other agents and
    ''' the journal need to hear. The sender must belong to this job and be known in ServiceSet.
    ''' Either failure throws inside the Try, and the Catch reports it and logs a critical event
    ''' instead of rethrowing. Releases and ownership changes are forwarded to every agent except
    ''' the sender. Closes seen from older agents become delayed CLOSE journal work, and released
    ''' paths have their delayed scans let go on a background task.
    ''' </summary>
    Friend Sub LockListFromService( _
        ByVal LockList As SPIFileIOShared.LockList)

        Dim SPIEnterExit As Integer
        Try

            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".LockListFromService", SPIBase.EnterExitTraceLevels.Normal)

            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList

            Dim FileCloseLockStatus As New List(Of LockStatus)
            Dim PendingLockStatus As New List(Of LockStatus)
            Dim LocksChangedByFileOwner As New List(Of LockStatus)
            Dim NeedToNotifyJrnlServices As Boolean
            Dim LockNum As Integer

            If LockList.JobKey <> ServiceSet.JobKey Then
                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg( _
                        String.Format("Events received for incorrect JobKey={0}", LockList.JobKey) & _
                        vbCrLf & LockList.ToString, True, True)
                Throw New SPIException(cSPI, _
                    String.Format("Events received for incorrect JobKey={0}", LockList.JobKey), 0)
            End If

            Dim cLockList As SPIFileIOShared.LockList = LockList

            Dim CS As ComServiceItem = Nothing
            ' ServiceSet is looked up as a Dictionary keyed by service Guid to find the sending
            ' agent object. The later identity checks (Is CS) depend on this object.
            If Not DirectCast(ServiceSet, Dictionary(Of Guid, ComServiceItem)).TryGetValue(cLockList.ComServiceId, CS) Then
                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg( _
                        String.Format("Failed to find ComServiceId={0}", cLockList.ComServiceId.ToString) & _
                        vbCrLf & LockList.ToString, True, True)
                Throw New SPIException(cSPI, _
                    String.Format("Failed to find ComServiceId={0}", cLockList.ComServiceId.ToString), 0)
            End If

            If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg( _
                    String.Format("Lock list received from: {0}", CS.DisplayTraceName) & _
                    vbCrLf & LockList.ToString, True, True)

            SyncLock m_LockLockedFiles

                ' The sender asks for a full list. It is marked, and the worker is woken so
                ' SendLockLists sends it a full snapshot.
                If cLockList.Flags And SPIFileIOShared.LockList.LockList_Flags.NeedFullLockList Then
                    CS.NeedFullLockList = True
                    NeedToNotifyJrnlServices = True
                End If

                ' The sender is starting over with a complete list, so every lock it owns is
                ' dropped first and a release is queued for each one. Locks that the list names
                ' again are added back below as new entries.
                If cLockList.Flags And SPIFileIOShared.LockList.LockList_Flags.NewFullLockList Then
                    Dim I As Integer
                    ' Walks positions from last to first, and removes the key found at the same
                    ' position as the value just read.
                    For I = m_LockedFiles.Count - 1 To 0 Step -1
                        Dim LockedFile As LockedFile = _
                            m_LockedFiles.Values(I)
                        If LockedFile.ServiceItem Is CS Then 'remove all locks from this service
                            m_LockListChanged = True
                            Dim PendingLock As New LockStatus
                            With PendingLock
                                .ComputerName = ""
                                .LockOwner = ""
                                .FileName = LockedFile.FileName
                                .Flags = LockedFile.Flags Or _
                                    LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                                    LockStatus.LockStatus_Flags.Closed
                                .Folder = LockedFile.SubFolder
                                .JobKey = ServiceSet.JobKey
                                .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                                .LockId = LockedFile.LockId
                                .LockStartTime = LockedFile.WhenLocked
                                .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                                .RootIndex = LockedFile.LockedRootIndex
                                PendingLockStatus.Add(PendingLock)
                                m_LockedFiles.Remove(m_LockedFiles.Keys(I))
                            End With
                        End If
                    Next
                End If

                ' Each incoming status is either a lock, with a non-empty ComputerName, or a
                ' release, with an empty one.
                For Each NewLock As LockStatus In _
                        cLockList.Locks
                    Dim LockChangedByOwnerSID As Boolean = False
                    Dim NewLockUnlocked As Boolean = False
                    Dim LockKey As String = NewLock.RelationId & _
                        "|" & (NewLock.Folder & NewLock.FileName).ToUpperInvariant
                    Dim LockedFile As LockedFile = Nothing
                    ' An unknown lock is skipped if it is a release, was created by an agent, or
                    ' blocks users while naming a computer other than the sender. Otherwise it is
                    ' added as a new lock owned by the sender, with its close not yet received.
                    If Not m_LockedFiles.TryGetValue(LockKey, LockedFile) Then
                        If Len(NewLock.ComputerName) = 0 OrElse _
                                NewLock.Flags And LockStatus.LockStatus_Flags.CreatedByAgent OrElse _
                                (NewLock.BlockedUsers IsNot Nothing AndAlso _
                                NewLock.BlockedUsers.Length > 0 AndAlso _
                                Not NewLock.ComputerName.ToUpperInvariant = CS.ComServerNameUpper) Then
                            Continue For
                        End If
                        NewLockUnlocked = True
                        LockedFile = New LockedFile
                        With LockedFile
                            .BlockedUsers = Nothing
                            .FileCloseReceived = False
                            .FileName = NewLock.FileName
                            .Flags = NewLock.Flags
                            .LockedRootIndex = NewLock.RootIndex
                            .LockId = NewLock.LockId
                            .LockingServiceComputerUpper = NewLock.LockingServiceSID
                            .LockOwner = NewLock.LockOwner
                            ' The agent's RelationId is turned back into the local relation index.
                            .RelationIndex = JobSet.RelIndexFromRelationId(NewLock.RelationId)
                            .SubFolder = NewLock.Folder
                            .ServiceItem = CS
                            .WhenLocked = NewLock.LockStartTime
                        End With
                        ' A new lock always counts as a change, so the other agents hear of it.
                        LockChangedByOwnerSID = True
                        m_LockedFiles.Add(LockKey, LockedFile)
                    End If
                    With LockedFile
                        ' Blocked users are merged as a union: new names are appended and none are
                        ' removed. Stored {A} with incoming {A,B} gives {A,B} and marks a change;
                        ' incoming {A} alone changes nothing.
                        If NewLock.BlockedUsers IsNot Nothing Then
                            If .BlockedUsers Is Nothing Then
                                .BlockedUsers = NewLock.BlockedUsers
                                LockChangedByOwnerSID = True
                            Else
                                For Each User As String In NewLock.BlockedUsers
                                    If Not .BlockedUsers.Contains(User) Then
                                        ' ReDim Preserve grows the array by one slot for each new
                                        ' user.
                                        ReDim Preserve .BlockedUsers(UBound(.BlockedUsers) + 1)
                                        .BlockedUsers(UBound(.BlockedUsers)) = User
                                        LockChangedByOwnerSID = True
                                    End If
                                Next
                            End If
                        End If
                        ' A different locking computer, owner or root counts as an ownership
                        ' change.
                        If Not .LockingServiceComputerUpper = NewLock.LockingServiceSID OrElse _
                                Not .LockOwner = NewLock.LockOwner OrElse _
                                Not .LockedRootIndex = NewLock.RootIndex Then
                            LockChangedByOwnerSID = True
                            If cSPI.cSPILog.LogIsActive Then _
                                cSPI.cSPILog.InsertMsg(String.Format( _
                                    "Updating LockId={0}, Old LockingServiceComputerUpper={1}, LockedRootIndex={2}", _
                                    .LockId, .LockingServiceComputerUpper, .LockedRootIndex), True, True)
                            ' When the stored locking computer is the sender itself, the sender
                            ' becomes ServiceItem and its start time is used. This comparison runs
                            ' before LockingServiceComputerUpper is overwritten just below.
                            If .LockingServiceComputerUpper = CS.ComServerNameUpper Then
                                .ServiceItem = CS
                                .WhenLocked = NewLock.LockStartTime
                            End If
                        End If
                        .LockingServiceComputerUpper = NewLock.LockingServiceSID
                        ' The merged blocked-user list is written back into the incoming status,
                        ' so what is forwarded to the other agents carries the union.
                        NewLock.BlockedUsers = .BlockedUsers
                        .LockOwner = NewLock.LockOwner
                        ' Marks the lock as seen now. GetLockStatus reports this time as
                        ' NextLockTestTime.
                        .LastUpdateTime = DateTime.UtcNow
                        If cSPI.cSPILog.LogIsActive Then _
                            cSPI.cSPILog.InsertMsg(String.Format( _
                                "LockId={0}, NewLock={1}, NeedToNotifyJrnlServices={2}, FromLockOwner={3}", _
                                .LockId, NewLockUnlocked, LockChangedByOwnerSID, .ServiceItem Is CS), True, True)
                        ' Only the owning agent can release the lock or change its close state.
                        ' Lists from other agents only update the shared fields above.
                        If .ServiceItem Is CS Then
                            ' A release from the owner removes the entry. LockedFile still refers
                            ' to the removed object for the steps below.
                            If Len(NewLock.ComputerName) = 0 Then
                                m_LockedFiles.Remove(LockKey)
                                LockChangedByOwnerSID = True
                            End If
                            ' Agent-created or disk-installed statuses count as closed. The first
                            ' time a lock is marked closed, its status is kept for a CLOSE journal
                            ' item, unless a rename is in progress or the root's agent is at or
                            ' above the version threshold.
                            If NewLock.Flags And LockStatus.LockStatus_Flags.CreatedByAgent OrElse _
                                    (NewLock.Flags And LockStatus.LockStatus_Flags.InstalledByDisk) Then
                                If Not .FileCloseReceived Then
                                    .FileCloseReceived = True
                                    Dim AgentVer As Integer = _
                                        cSPI.BytesToInt(New Byte() {8, 0, 14, 5})
                                    If RootPathItem.s_RootPathFromRootIndex(NewLock.RootIndex).ComService.AgentVersion < AgentVer AndAlso _
                                            (NewLock.Flags And LockStatus.LockStatus_Flags.DoingRename) = 0 Then
                                        FileCloseLockStatus.Add(NewLock)
                                    End If
                                End If
                            Else
                                ' Any other status from the owner means the file is open. A lock
                                ' that had been marked closed is open again, and IsFileLocked
                                ' returns True for it.
                                .FileCloseReceived = False
                            End If
                            ' Releases from the owner go to the pending list. That list is
                            ' forwarded to the other agents and later used to let go of delayed
                            ' scans.
                            If Len(NewLock.ComputerName) = 0 Then
                                PendingLockStatus.Add(NewLock)
                                m_LockListChanged = True
                            End If
                        End If
                        ' A release from the owner also sets LockChangedByOwnerSID, so the same
                        ' status can be queued twice for one agent. SendLockLists keeps one entry
                        ' per LockId.
                        If LockChangedByOwnerSID Then
                            LocksChangedByFileOwner.Add(NewLock)
                            m_LockListChanged = True
                        End If
                    End With
                Next
                LockNum = m_LockedFiles.Count
                ' The sender is skipped because it is the source of these statuses.
                For Each OtherCS As ComServiceItem In
                        ComServers
                    If OtherCS IsNot CS Then
                        For Each L As LockStatus In
                                PendingLockStatus
                            OtherCS.PendingLockStatus.Add(L)
                            NeedToNotifyJrnlServices = True
                        Next
                        For Each L As LockStatus In _
                                LocksChangedByFileOwner
                            OtherCS.PendingLockStatus.Add(L)
                            NeedToNotifyJrnlServices = True
                        Next
                    End If
                Next
            End SyncLock
            cLockList = Nothing

            If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg(String.Format( _
                    "{0:n0} files locked. ", LockNum), True, True)

            If NeedToNotifyJrnlServices Then PendingLocksChanged.Set()

            ' Close work is delayed by the event delay for PriorityIdx, with a minimum of one
            ' second. A configured 0.5 becomes 1.0, so the items are due one second from now.
            Dim EventDelaySeconds As Double = _
                JobSet.PriorityDefs.EventDelay(PriorityIdx)
            If EventDelaySeconds < 1.0 Then EventDelaySeconds = 1.0
            Dim DelayTime As DateTime = DateTime.UtcNow.AddSeconds(EventDelaySeconds)
            ' One CLOSE journal item is queued for each status collected above, with zero FRN
            ' values and queue priority 40.
            For Each F As LockStatus In _
                    FileCloseLockStatus
                Dim RootPath As RootPathItem = _
                    RootPathItem.s_RootPathFromRootIndex(F.RootIndex)
                Dim JrnlWork As FileTaskRequest = _
                    cSyncWatch.CreateJrnlWorkItem( _
                    JobSet.JobItemForRelationId(F.RelationId), _
                    RootPath.RootPathId, _
                    F.Folder, F.FileName, _
                    (F.Flags And LockStatus.LockStatus_Flags.IsFolder) <> 0, _
                    DelayTime, DateTime.UtcNow, _
                    SPIEnums.USN_ReasonCodes.CLOSE, _
                    0, _
                    New SPIFileIOShared.FRN With {.FRN1 = 0, .FRN2 = 0}, 0, _
                    Guid.NewGuid, _
                    True, F.RuleIndex, FileTaskRequest.RequestFlags.None)
                JrnlWork.QueuePriority = 40
                Dim IsDupWork As Boolean
                cQueueMgr.QueueJrnlWork(JrnlWork, IsDupWork, False)
            Next

            ' Delayed scans for released paths are let go on a thread-pool task, so this call does
            ' not wait for them. The path passed is Folder and FileName, upper-cased.
            Task.Factory.StartNew(Sub()
                                      For Each lock As LockStatus In _
                                              PendingLockStatus
                                          ScanManager.ReleaseDelayedScan(JobSet.JobItemForRelationId(lock.RelationId), (lock.Folder & lock.FileName).ToUpperInvariant)
                                      Next
                                  End Sub)

        Catch ex As Exception
            ' Errors here, including a wrong JobKey or an unknown sender, are reported and logged
            ' as a critical event and then swallowed.
            SPI_AssertErrAttach(ex, "", "")
            cSyncCommon.LogEvent(SPIBase.EventSeverity.CriticalError, _
                SPIBase.EventCategory.InternalError, _
                "Unexpected error in LockListFromService", Nothing, "", False, "", False, 0, _
                0, -1, False, True, Nothing, Nothing, 0, "", _
                MFTEnums.AlertFilter_FilterTypes.All)

        Finally
            ' Always signals the watcher, even after an error, so any work queued above gets
            ' picked up.
            cSyncWatch.SignalWorkIsReady()
            cSPI.SPIExit(SPIEnterExit)

        End Try

    End Sub

    ''' <summary>
    ''' Force-releases the lock with the given LockId at a user's request. Returns Nothing on
    ''' success, or warning data with code 1010 when no lock has that id. The release carries
    ''' IsForceRelease and Closed and is queued to every agent. A CLOSE journal item due now is also
    ''' queued for the path.
    ''' </summary>
    Friend Function ReleaseLockById(ByVal LockId As Guid) As SPIExceptionData

        Dim RetVal As SPIExceptionData = Nothing

        Dim SPIEnterExit As Integer
        Try

            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".ReleaseLockById", SPIBase.EnterExitTraceLevels.Normal)

            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList

            Dim PendingLock As LockStatus
            SyncLock m_LockLockedFiles
                Dim LockedFile As LockedFile = Nothing
                ' Linear search over all locks, because the table is keyed by path and not by id.
                LockedFile = _
                    (From l As LockedFile In m_LockedFiles.Values _
                    Where l.LockId = LockId).FirstOrDefault
                If LockedFile Is Nothing Then
                    RetVal = New SPIExceptionData( _
                        1010, _
                        SPI_Msg(6137), _
                        SPIBase.EventSeverity.Warning, _
                        SPIBase.EventCategory.UserRequestErr)
                    ' Exit Try leaves both the SyncLock and the Try, so nothing is queued and the
                    ' warning data is returned.
                    Exit Try
                End If
                ' Removed by PathKey, which has the same RelationId|UPPERPATH form as the
                ' dictionary keys.
                m_LockedFiles.Remove(LockedFile.PathKey)
                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg("Lock released: " & LockedFile.ToString, True, True)

                PendingLock = New LockStatus
                With PendingLock
                    .ComputerName = ""
                    .FileName = LockedFile.FileName
                    .Flags = LockedFile.Flags Or _
                        LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                        LockStatus.LockStatus_Flags.IsForceRelease Or _
                        LockStatus.LockStatus_Flags.Closed
                    .Folder = LockedFile.SubFolder
                    .JobKey = ServiceSet.JobKey
                    .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                    .LockId = LockedFile.LockId
                    .LockOwner = ""
                    .LockStartTime = LockedFile.WhenLocked
                    .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                    .RootIndex = LockedFile.LockedRootIndex
                    For Each CS As ComServiceItem In _
                            ComServers
                        CS.PendingLockStatus.Add(PendingLock)
                    Next
                    m_LockListChanged = True
                End With
            End SyncLock

            ' The journal item is built outside the table lock from the status just made, and it
            ' is due immediately rather than after an event delay.
            With PendingLock
                Dim JrnlWork As FileTaskRequest = _
                    cSyncWatch.CreateJrnlWorkItem( _
                    JobSet.JobItemForRelationId(.RelationId), _
                    RootPathItem.s_RootPathFromRootIndex(.RootIndex).RootPathId, _
                    .Folder, .FileName, _
                    (.Flags And LockStatus.LockStatus_Flags.IsFolder) <> 0, _
                    DateTime.UtcNow, DateTime.UtcNow, _
                    SPIEnums.USN_ReasonCodes.CLOSE, _
                    0, _
                    New SPIFileIOShared.FRN With {.FRN1 = 0, .FRN2 = 0}, 0, _
                    Guid.NewGuid, _
                    False, .RuleIndex, FileTaskRequest.RequestFlags.None)
                JrnlWork.QueuePriority = 40
                Dim IsDupWork As Boolean
                cQueueMgr.QueueJrnlWork(JrnlWork, IsDupWork, False)
            End With

            ' Wakes the worker, which then sends the force release to each agent.
            PendingLocksChanged.Set()

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cSPI.SPIExit(SPIEnterExit)

        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' True only when a lock exists for the path and its close has not been received. Locks made by
    ''' CreateFileLock or CreateFolderLock start out closed, so they give False here. Subpath is
    ''' upper-cased to build the key.
    ''' </summary>
    Friend Function IsFileLocked(ByVal RelationId As Integer, ByVal Subpath As String) As Boolean
        SyncLock m_LockLockedFiles
            Dim LockKey As String = RelationId & _
                "|" & Subpath.ToUpperInvariant
            Dim LockedFile As LockedFile = Nothing
            If Not m_LockedFiles.TryGetValue(LockKey, LockedFile) Then Return False
            Return Not LockedFile.FileCloseReceived
        End SyncLock
    End Function


    ''' <summary>
    ''' Records that the file was closed. A later LockRelease without ForceRelease will then release
    ''' the lock, and IsFileLocked returns False. An unknown path is ignored.
    ''' </summary>
    Friend Sub MarkFileAsClosed( _
        ByVal RelationId As Integer, _
        ByVal Subpath As String)

        SyncLock m_LockLockedFiles
            Dim LockKey As String = RelationId & _
                "|" & Subpath.ToUpperInvariant
            Dim LockedFile As LockedFile = Nothing
            If m_LockedFiles.TryGetValue(LockKey, LockedFile) Then
                LockedFile.FileCloseReceived = True
            End If
        End SyncLock

    End Sub


    ''' <summary>
    ''' Adds a folder lock owned by this process unless one already exists for the key. SubpathUpper
    ''' is used as given, so it must already be upper-case. Without a ServiceItem, the locking
    ''' computer, root and owning agent come from the lock on the parent folder, and the call fails
    ''' if there is no such lock. Returns True only once the lock is added and queued to every
    ''' agent; an existing lock, a missing parent or an error all return False.
    ''' </summary>
    Friend Function CreateFolderLock( _
        ByVal RelationId As Integer, _
        ByVal SubpathUpper As String, _
            Optional ByVal LockingServiceComputerUpper As String = Nothing, _
            Optional ByVal RootIndex As Integer = 0, _
            Optional ByVal ServiceItem As ComServiceItem = Nothing _
            ) As Boolean

        Dim RetVal As Boolean = False
        Dim SPIEnterExit As Integer
        Try
            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".CreateFolderLock", SPIBase.EnterExitTraceLevels.Normal)
            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList
            SyncLock m_LockLockedFiles
                Dim LockKey As String = RelationId & _
                    "|" & SubpathUpper
                If m_LockedFiles.ContainsKey(LockKey) Then
                    If cSPI.cSPILog.LogIsActive Then _
                        cSPI.cSPILog.InsertMsg(String.Format( _
                        "Lock already exists for LockKey={0}", _
                        LockKey), True, True)
                    Exit Try
                End If
                If ServiceItem Is Nothing Then
                    ' The parent key is the directory part of the full key, so it keeps the
                    ' RelationId and bar in front.
                    Dim ParentFolderKey As String = _
                        cSPI.SPI_GetDirFromPath(LockKey, False)
                    Dim ParentFolderLock As LockedFile = Nothing
                    If Not m_LockedFiles.TryGetValue(ParentFolderKey, ParentFolderLock) Then
                        If cSPI.cSPILog.LogIsActive Then _
                            cSPI.cSPILog.InsertMsg(String.Format( _
                            "Lock for ParentFolderKey={0} was not found.", _
                            ParentFolderKey), True, True)
                        Exit Try
                    End If
                    LockingServiceComputerUpper = ParentFolderLock.LockingServiceComputerUpper
                    RootIndex = ParentFolderLock.LockedRootIndex
                    ServiceItem = ParentFolderLock.ServiceItem
                End If
                Dim NewLock As New LockedFile
                With NewLock
                    .BlockedUsers = Nothing
                    ' Starts out closed, so IsFileLocked gives False and LockRelease releases it
                    ' without ForceRelease.
                    .FileCloseReceived = True
                    .FileName = cSPI.SPI_GetFileFromPath(SubpathUpper)
                    ' No DoingRename flag is set here, so ReleaseAnyRenameLocks leaves folder
                    ' locks alone.
                    .Flags = LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                        LockStatus.LockStatus_Flags.InstalledByDisk Or _
                        LockStatus.LockStatus_Flags.CreatedByAgent Or _
                        LockStatus.LockStatus_Flags.IsFolder
                    .LockedRootIndex = RootIndex
                    .LockId = Guid.NewGuid()
                    .LockingServiceComputerUpper = LockingServiceComputerUpper
                    .LockOwner = "System"
                    .RelationIndex = JobSet.RelIndexFromRelationId(RelationId)
                    .SubFolder = cSPI.SPI_GetDirFromPath(SubpathUpper, True)
                    .ServiceItem = ServiceItem
                    .WhenLocked = DateTime.UtcNow
                End With
                m_LockedFiles.Add(LockKey, NewLock)
                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg( _
                    "Added folder lock: " & Environment.NewLine & NewLock.ToString, _
                    True, True)
                ' A non-empty ComputerName makes this a lock rather than a release when
                ' SendLockLists and the agents handle it.
                Dim SvcLock As New LockStatus
                With SvcLock
                    .ComputerName = NewLock.LockingServiceComputerUpper
                    .FileName = NewLock.FileName
                    .Flags = NewLock.Flags
                    .Folder = NewLock.SubFolder
                    .JobKey = ServiceSet.JobKey
                    .LockingServiceSID = NewLock.LockingServiceComputerUpper
                    .LockId = NewLock.LockId
                    .LockOwner = NewLock.LockOwner
                    .LockStartTime = NewLock.WhenLocked
                    .RelationId = JobSet(NewLock.RelationIndex, False).RelationId
                    .RootIndex = NewLock.LockedRootIndex
                End With
                For Each CS As ComServiceItem In _
                        ComServers
                    CS.PendingLockStatus.Add(SvcLock)
                Next
            End SyncLock
            PendingLocksChanged.Set()
            RetVal = True
        Catch ex As Exception
            ' Errors are reported without rethrow and leave RetVal False.
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPIExit(SPIEnterExit)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Adds a rename lock for a path, owned by the given agent, unless a lock already exists for
    ''' the key; IsFolder adds the IsFolder flag. Like CreateFolderLock, it starts out closed, uses
    ''' SubpathUpper as given, and queues the new lock to every agent. It returns True only when the
    ''' lock was added.
    ''' </summary>
    Friend Function CreateFileLock( _
            ByVal RelationId As Integer, _
        ByVal SubpathUpper As String, _
        ByVal LockingServiceComputerUpper As String, _
        ByVal RootIndex As Integer, _
        ByVal IsFolder As Boolean, _
        ByVal ServiceItem As ComServiceItem _
        ) As Boolean

        Dim RetVal As Boolean = False
        Dim SPIEnterExit As Integer
        Try
            SPIEnterExit = _
                cSPI.SPIEnter(ModuleName & ".CreateFileLock", SPIBase.EnterExitTraceLevels.Normal)
            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList
            SyncLock m_LockLockedFiles
                Dim LockKey As String = RelationId & _
                    "|" & SubpathUpper
                If m_LockedFiles.ContainsKey(LockKey) Then
                    If cSPI.cSPILog.LogIsActive Then _
                        cSPI.cSPILog.InsertMsg(String.Format( _
                        "Lock already exists for LockKey={0}", _
                        LockKey), True, True)
                    Exit Try
                End If
                Dim NewLock As New LockedFile
                With NewLock
                    .BlockedUsers = Nothing
                    .FileCloseReceived = True
                    .FileName = cSPI.SPI_GetFileFromPath(SubpathUpper)
                    ' DoingRename ties this lock to ReleaseAnyRenameLocks, which releases it by
                    ' root index. ExcludeMove and the other bits reach the agents through
                    ' SvcLock.Flags.
                    .Flags = .Flags Or _
                        LockStatus.LockStatus_Flags.ExcludeMove Or _
                        LockStatus.LockStatus_Flags.NotifyJrnlServices Or _
                        LockStatus.LockStatus_Flags.CreatedByAgent Or _
                        LockStatus.LockStatus_Flags.InstalledByDisk Or _
                        LockStatus.LockStatus_Flags.DoingRename
                    If IsFolder Then .Flags = .Flags Or LockStatus.LockStatus_Flags.IsFolder
                    .LockedRootIndex = RootIndex
                    .LockId = Guid.NewGuid()
                    .LockingServiceComputerUpper = LockingServiceComputerUpper
                    .LockOwner = "System"
                    .RelationIndex = JobSet.RelIndexFromRelationId(RelationId)
                    .SubFolder = cSPI.SPI_GetDirFromPath(SubpathUpper, True)
                    .ServiceItem = ServiceItem
                    .WhenLocked = DateTime.UtcNow
                End With
                m_LockedFiles.Add(LockKey, NewLock)
                If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg( _
                    "Added lock: " & Environment.NewLine & NewLock.ToString, True, True)
                Dim SvcLock As New LockStatus
                With SvcLock
                    .ComputerName = NewLock.LockingServiceComputerUpper
                    .FileName = NewLock.FileName
                    .Flags = NewLock.Flags
                    .Folder = NewLock.SubFolder
                    .JobKey = ServiceSet.JobKey
                    .LockingServiceSID = NewLock.LockingServiceComputerUpper
                    .LockId = NewLock.LockId
                    .LockOwner = NewLock.LockOwner
                    .LockStartTime = NewLock.WhenLocked
                    .RelationId = JobSet(NewLock.RelationIndex, False).RelationId
                    .RootIndex = NewLock.LockedRootIndex
                End With
                For Each CS As ComServiceItem In _
                        ComServers
                    CS.PendingLockStatus.Add(SvcLock)
                Next
            End SyncLock
            PendingLocksChanged.Set()
            RetVal = True
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPIExit(SPIEnterExit)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Drains each connected agent's pending queue into LockList messages. An agent that is not
    ''' connected only gets NeedFullLockList set, so it receives a full snapshot once it is back.
    ''' The queue is taken and replaced under the table lock, and the sending runs outside the lock
    ''' in chunks. Any send failure marks the agent for a full list on the next pass.
    ''' </summary>
    Private Sub SendLockLists()
        Dim SPIEnterExit As Integer
        Try

            SPIEnterExit = _
               cSPI.SPIEnter(ModuleName & ".SendLockLists", SPIBase.EnterExitTraceLevels.Normal)

            If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg(String.Format( _
                    "NumActiveLocks={0:n0}", NumActiveLocks), True, True)

            Dim ComServers As List(Of ComServiceItem) = ServiceSet.CloneAgentList
            ' Reset before the queues are read. A Set that arrives during sending leaves the event
            ' signalled, so the worker runs another pass.
            PendingLocksChanged.Reset()
            For Each C As ComServiceItem In _
                    ComServers
                If Not C.JrnlConnected Then
                    C.NeedFullLockList = True
                    Continue For
                End If
                Dim SendingLockList As LockList = Nothing
                SyncLock Me.m_LockLockedFiles
                    If C.PendingLockStatus.Count > 0 OrElse C.NeedFullLockList Then
                        SendingLockList = New LockList()
                        With SendingLockList
                            .RequestId = Guid.NewGuid
                            .ComServiceId = C.ComServerGuid
                            .Flags = 0
                            ' For a full list, queued lock entries are dropped because the
                            ' snapshot below restates them. Queued releases, with an empty
                            ' ComputerName, stay ahead of the snapshot.
                            If C.NeedFullLockList Then
                                .Flags = .Flags Or LockList.LockList_Flags.NewFullLockList
                                For I As Integer = C.PendingLockStatus.Count - 1 To 0 Step -1
                                    If Len(C.PendingLockStatus(I).ComputerName) > 0 Then
                                        C.PendingLockStatus.RemoveAt(I)
                                    End If
                                Next
                                ' Snapshot of every held lock, with NotifyJrnlServices added and a
                                ' test time two seconds ahead.
                                For Each LockedFile As LockedFile In _
                                        m_LockedFiles.Values
                                    Dim PendingLock As New LockStatus
                                    With PendingLock
                                        .BlockedUsers = LockedFile.BlockedUsers
                                        .ComputerName = LockedFile.ServiceItem.DisplayName(False)
                                        .FileName = LockedFile.FileName
                                        .Flags = LockedFile.Flags Or LockStatus.LockStatus_Flags.NotifyJrnlServices
                                        .Folder = LockedFile.SubFolder
                                        .JobKey = ServiceSet.JobKey
                                        .LockingServiceSID = LockedFile.LockingServiceComputerUpper
                                        .LockId = LockedFile.LockId
                                        .LockOwner = LockedFile.LockOwner
                                        .LockStartTime = LockedFile.WhenLocked
                                        .NextLockTestTime = DateTime.UtcNow.AddSeconds(2)
                                        .RelationId = JobSet(LockedFile.RelationIndex, False).RelationId
                                        .RootIndex = LockedFile.LockedRootIndex
                                        C.PendingLockStatus.Add(PendingLock)
                                    End With
                                Next
                            Else
                                'Remove all but last lock status for each LockId
                                Dim ListOfLocksByLockId As New Dictionary(Of Guid, LockStatus)
                                For Each cLock As LockStatus In _
                                        C.PendingLockStatus
                                    Dim Lock As LockStatus = Nothing
                                    If ListOfLocksByLockId.TryGetValue(cLock.LockId, Lock) Then
                                        ' A release that follows a queued entry for the same
                                        ' LockId replaces it, so only the release is sent. Any
                                        ' other later entry also replaces the earlier one.
                                        If Len(cLock.ComputerName) = 0 Then
                                            If cSPI.cSPILog.LogIsActive Then _
                                                cSPI.cSPILog.InsertMsg( _
                                                    String.Format("Discarding lock/release Locks to send for {0}: ", C.ComServerName) & _
                                                        Environment.NewLine & _
                                                        Lock.ToString & Environment.NewLine & _
                                                        cLock.ToString, _
                                                    True, True)
                                            ListOfLocksByLockId(cLock.LockId) = cLock
                                        Else
                                            If cSPI.cSPILog.LogIsActive Then _
                                                cSPI.cSPILog.InsertMsg( _
                                                    String.Format("Replacing lock to send for {0}: ", C.ComServerName) & _
                                                        Environment.NewLine & _
                                                        Lock.ToString & Environment.NewLine & _
                                                        "With: " & cLock.ToString, _
                                                    True, True)
                                            ListOfLocksByLockId(cLock.LockId) = cLock
                                        End If
                                    Else
                                        ListOfLocksByLockId.Add(cLock.LockId, cLock)
                                    End If
                                Next
                                If ListOfLocksByLockId.Count = 0 Then
                                    Continue For
                                ElseIf ListOfLocksByLockId.Count <> C.PendingLockStatus.Count Then
                                    C.PendingLockStatus = New List(Of LockStatus)(ListOfLocksByLockId.Values)
                                End If
                            End If
                            .JobKey = ServiceSet.JobKey
                            .Locks = C.PendingLockStatus
                            ' The agent gets a fresh queue, so statuses queued after this point go
                            ' out on the next pass.
                            C.PendingLockStatus = New List(Of LockStatus)
                        End With
                    End If
                End SyncLock
                If SendingLockList IsNot Nothing Then
                    Try
                        Dim CopySendLockList As New SPIFileIOShared.LockList
                        With CopySendLockList
                            .RequestId = Guid.NewGuid
                            .ComServiceId = SendingLockList.ComServiceId
                            .Flags = SendingLockList.Flags
                            .JobKey = SendingLockList.JobKey
                            Dim TotalNumber As Integer = SendingLockList.Locks.Count
                            ' Loops while locks remain. The NewFullLockList flag on the copy
                            ' forces at least one send, so an empty full list still reaches the
                            ' agent. The flag is cleared after the first chunk, so later chunks
                            ' add to the list instead of replacing it.
                            Do While SendingLockList.Locks.Count > 0 OrElse _
                                    CBool(.Flags And LockList.LockList_Flags.NewFullLockList)
                                ' Each chunk is capped by a limit of half of DefaultMaxBuffSize
                                ' less 2048. With a size of 65,536 that is (65,536 - 2,048) >> 1 =
                                ' 31,744.
                                SendingLockList.MoveLockStatus( _
                                    CopySendLockList, _
                                    (ServiceSet.clsSPIComConfig.DefaultMaxBuffSize - 2048) >> 1)
                                C.JrnlSendLockList(CopySendLockList)
                                If cSPI.cSPILog.LogIsActive Then _
                                    cSPI.cSPILog.InsertMsg( _
                                        CopySendLockList.ToString & Environment.NewLine & _
                                        String.Format("{0:n0} of {1:n0} locks sent to {2}. " & _
                                            "{3:n0} locks remaining to be sent.", _
                                        CopySendLockList.Locks.Count, _
                                        TotalNumber, _
                                        C.DisplayTraceName, _
                                        SendingLockList.Locks.Count), _
                                        True, True)
                                CopySendLockList.Flags = CopySendLockList.Flags And Not LockList.LockList_Flags.NewFullLockList
                                ' A chunk has gone out, so the agent no longer needs a full list.
                                C.NeedFullLockList = False
                            Loop
                        End With
                    Catch ex As Exception
                        ' Any failure sets NeedFullLockList, so the next pass sends this agent a
                        ' full snapshot instead of the rest of these chunks.
                        C.NeedFullLockList = True
                    End Try
                End If
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(SPIEnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Signalled by every method that queues statuses. It is a manual-reset event, so it stays set
    ''' until SendLockLists resets it.
    ''' </summary>
    Friend PendingLocksChanged As New ManualResetEvent(False)
    Private m_Thread As Thread = Nothing

    ''' <summary>
    ''' Runs for the life of the program. It waits for PendingLocksChanged, sends all queued
    ''' statuses, and stops once either termination flag is set. An error ends the loop and is
    ''' reported.
    ''' </summary>
    Private Sub WorkerThread()

        Dim SPIEnterExit As Integer
        Try
            ' Names the thread only if it has no name yet.
            If Len(Thread.CurrentThread.Name) = 0 Then m_Thread.Name = "LockController"
            SPIEnterExit = _
               cSPI.SPIEnter(ModuleName & ".WorkerThread", SPIBase.EnterExitTraceLevels.Normal)
            Do While Not TerminateProg AndAlso _
                        Not cSPI.MELRADEX_TerminateProgram
                PendingLocksChanged.WaitOne()
                ' Checked again after waking, so a shutdown signalled through the event sends
                ' nothing.
                If TerminateProg OrElse _
                        cSPI.MELRADEX_TerminateProgram Then _
                    Exit Do
                SendLockLists()
            Loop
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPIExit(SPIEnterExit)
        End Try

    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Waits up to ten seconds for the worker thread to end; on timeout it logs and dumps the
        ' trace buffer. The thread leaves its loop only after a termination flag is set and it
        ' wakes from PendingLocksChanged.
        If Not Me.disposedValue Then
            If disposing Then
                Dim SPIEnterExit As Integer
                Try
                    SPIEnterExit = _
                       cSPI.SPIEnter(ModuleName & ".Dispose", SPIBase.EnterExitTraceLevels.Normal)
                    If m_Thread.Join(TimeSpan.FromSeconds(10)) = False Then
                        cSPI.cSPILog.InsertMsg( _
                            "Worker thread failed to terminate. ", _
                            True, True)
                        cSPI.cSPILog.DumpWrapTrace(False)
                    End If
                Catch ex As Exception
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.SPIExit(SPIEnterExit)
                End Try
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Starts the worker thread as the object is built. IsBackground stops the thread from holding
    ''' the process open at exit.
    ''' </summary>
    Public Sub New()
        Dim SPIEnterExit As Integer
        Try
            SPIEnterExit = _
               cSPI.SPIEnter(ModuleName & ".New", SPIBase.EnterExitTraceLevels.Normal)
            m_Thread = New Thread(AddressOf WorkerThread)
            m_Thread.IsBackground = True
            m_Thread.Start()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(SPIEnterExit)
        End Try
    End Sub

End Class
End Namespace

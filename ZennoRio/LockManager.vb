Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared

' The service's table of the files that the jobs hold locked, filled from the jobs' lock lists.
''' <summary>
''' One per process. Keeps, per job, the locks that the job's lock-list blocks report: a
''' NewFullLockList block replaces the job's locks, a Closed entry removes its lock, any other
''' entry adds or replaces the lock with its LockId.
''' </summary>
Friend Class LockManager
    Implements IDisposable

    Private Const ModuleName As String = "LockManager"
    Private Shared _LockManagerInstance As LockManager
    Private Shared ReadOnly m_LockInstance As New Object

    Friend Shared ReadOnly Property LockManagerInstance As LockManager
        Get
            SyncLock m_LockInstance
                If _LockManagerInstance Is Nothing Then _LockManagerInstance = New LockManager
                Return _LockManagerInstance
            End SyncLock
        End Get
    End Property

    ''' <summary>key: JobKey; value: the job's locks by LockId.</summary>
    Private ReadOnly m_JobLocks As New Dictionary(Of Guid, Dictionary(Of Guid, LockStatus))
    ''' <summary>Jobs whose lock driver activity is traced (Guid.Empty: the service's own trace).</summary>
    Private ReadOnly m_DriverTraceJobs As New HashSet(Of Guid)

    ''' <summary>
    ''' Enables a privilege of the process token (e.g. SeBackupPrivilege). False when Windows
    ''' refuses it or is not there to ask.
    ''' </summary>
    Friend Shared Function EnablePrivilege(PrivilegeName As String) As Boolean
        Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
        Const TOKEN_QUERY As Integer = &H8
        Const SE_PRIVILEGE_ENABLED As Integer = &H2
        Try
            Dim Token As SafeAccessTokenHandle = Nothing
            If Not PelneVex.WinAPIs.OpenProcessToken(Process.GetCurrentProcess.Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, Token) Then Return False
            Using Token
                Dim Privilege As New PelneVex.WinAPIs.TOKEN_PRIVILEGES_ONE With {.PrivilegeCount = 1, .Attributes = SE_PRIVILEGE_ENABLED}
                If Not PelneVex.WinAPIs.LookupPrivilegeValue(Nothing, PrivilegeName, Privilege.Luid) Then Return False
                ' AdjustTokenPrivileges succeeds without assigning a privilege the account lacks
                ' (ERROR_NOT_ALL_ASSIGNED = 1300).
                Return PelneVex.WinAPIs.AdjustTokenPrivileges(Token, False, Privilege, 0, IntPtr.Zero, IntPtr.Zero) AndAlso
                       Marshal.GetLastWin32Error() = 0
            End Using
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function

    Friend Sub ProcessLockListFromJob(JobLockList As LockList, JobKey As Guid)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessLockListFromJob", -2)
            SyncLock m_JobLocks
                Dim Locks As Dictionary(Of Guid, LockStatus) = Nothing
                If Not m_JobLocks.TryGetValue(JobKey, Locks) Then
                    Locks = New Dictionary(Of Guid, LockStatus)
                    m_JobLocks.Add(JobKey, Locks)
                End If
                If (JobLockList.Flags And LockList.LockList_Flags.NewFullLockList) <> 0 Then Locks.Clear()
                If JobLockList.Locks IsNot Nothing Then
                    For Each Lock As LockStatus In JobLockList.Locks
                        If (Lock.Flags And LockStatus.LockStatus_Flags.Closed) <> 0 Then
                            Locks.Remove(Lock.LockId)
                        Else
                            Locks(Lock.LockId) = Lock
                        End If
                    Next
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobKey={0} holds {1:n0} locks after BlockNumber={2:n0}", JobKey, Locks.Count, JobLockList.BlockNumber), True, True)
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Friend Function LocksHeld(JobKey As Guid) As Integer
        SyncLock m_JobLocks
            Dim Locks As Dictionary(Of Guid, LockStatus) = Nothing
            Return If(m_JobLocks.TryGetValue(JobKey, Locks), Locks.Count, 0)
        End SyncLock
    End Function

    ''' <summary>Forgets the locks of a job that went away.</summary>
    Friend Sub RemoveJob(JobKey As Guid)
        SyncLock m_JobLocks
            m_JobLocks.Remove(JobKey)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The file-IO service is about to write the destination file: every job's lock on that path
    ''' (folder and name, upper case) is dropped.
    ''' </summary>
    Friend Sub ReleaseDestinationFileLock(FullPathUpper As String)
        SyncLock m_JobLocks
            For Each Locks As Dictionary(Of Guid, LockStatus) In m_JobLocks.Values
                For Each Lock As LockStatus In Locks.Values.ToList
                    If (Lock.Folder & Lock.FileName).ToUpperInvariant = FullPathUpper Then
                        Locks.Remove(Lock.LockId)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Released lock on " & FullPathUpper, True, True)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    Friend Sub StartDriverTraceForJob(Job As Job)
        SyncLock m_DriverTraceJobs
            m_DriverTraceJobs.Add(If(Job Is Nothing, Guid.Empty, Job.JobKey))
        End SyncLock
    End Sub

    Friend Sub StopDriverTraceForJob(JobKey As Guid)
        SyncLock m_DriverTraceJobs
            m_DriverTraceJobs.Remove(JobKey)
        End SyncLock
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        SyncLock m_JobLocks
            m_JobLocks.Clear()
        End SyncLock
        SyncLock m_LockInstance
            If _LockManagerInstance Is Me Then _LockManagerInstance = Nothing
        End SyncLock
    End Sub
End Class

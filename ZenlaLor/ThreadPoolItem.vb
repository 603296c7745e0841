Imports System.IO.MemoryMappedFiles
Imports System.Threading

Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.FileTaskRequest
Imports MELRADEXLicenseLib4


Friend Class ThreadPoolItem
    Protected Property m_FileTask As FileTask
    Protected Property m_JobId As Guid
    Protected Property m_Thread As System.Threading.Thread
    Protected Property m_InBackgroundIOMode As Boolean 'Sorry, calling SetThreadPriority can be expensive
    Protected Property m_LastTaskPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal
    Protected m_WaitForWork As New Threading.ManualResetEvent(False) 'Track when the thread has a task to work
    Protected m_IdleExpiration As DateTime 'If not in use, track when we can stop wasting this thread and let it terminate
    Protected m_Terminate As Boolean 'Set to true when we want this thread to just close down

    Private m_CurrentUserIdentity As System.Security.Principal.WindowsIdentity = Nothing 'An object identifying a user
    Private m_CurrentImpersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing 'The impersonation context returned by WindowsIdentity.Impersonate
    Private m_CurrentLogonHandle As IntPtr = IntPtr.Zero
    Private Property m_EnabledPrivileges As New Dictionary(Of String, TokenPrivileges)(StringComparer.OrdinalIgnoreCase)

    Private Property m_JobState As JobStateItem
    Private Property RequestQueue As New Queue(Of FileTask)

    Private Shared ModuleName As String = "ThreadPoolItem"
    Private Shared s_NextIdleExpire As DateTime = #8/15/2089# 'We will cruise the thread pool every 20 seconds or so

#Region "Thread pool management"
    Friend Shared Sub StartTask(ByVal JobId As Guid, ByVal FileTask As FileTask)

        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            Dim PoolItem As ThreadPoolItem = Nothing

            SyncLock FileTask.JobState.IdleThreadPool
                If FileTask.JobState.IdleThreadPool.Count > 0 Then
                    PoolItem = FileTask.JobState.IdleThreadPool.Last.Value
                    FileTask.JobState.IdleThreadPool.RemoveLast()
                    PoolItem.m_FileTask = FileTask
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Idle thread re-used. ManagedThreadId={PoolItem.m_Thread.ManagedThreadId}, TaskId={FileTask.TaskId.ToString}, IdleThreadPool.Count={FileTask.JobState.IdleThreadPool.Count:n0}", True, True)
                Else
                    PoolItem = New ThreadPoolItem With {.m_JobId = JobId, .m_FileTask = FileTask, .m_JobState = FileTask.JobState}
                    PoolItem.m_Thread = New System.Threading.Thread(AddressOf PoolItem.ThreadWork)
                    PoolItem.m_Thread.IsBackground = True
                    PoolItem.m_Thread.Start()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"New thread created. ManagedThreadId={PoolItem.m_Thread.ManagedThreadId}, TaskId={FileTask.TaskId.ToString}, IdleThreadPool.Count={FileTask.JobState.IdleThreadPool.Count:n0}", True, True)
                End If
            End SyncLock
            PoolItem.m_WaitForWork.Set()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Friend Shared Sub ReleaseJobIdThreads(ByVal JobState As JobStateItem)
        Dim RoutineId As Integer
        Dim PoolItem As ThreadPoolItem
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            SyncLock JobState.IdleThreadPool
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Releasing {JobState.IdleThreadPool.Count:n0} Threads for JobId={JobState.JobId}", True, True)
                Do While JobState.IdleThreadPool.Count > 0
                    PoolItem = JobState.IdleThreadPool.First.Value
                    JobState.IdleThreadPool.RemoveFirst()
                    PoolItem.m_Terminate = True
                    PoolItem.m_WaitForWork.Set()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Released ManagedThreadId={PoolItem.m_Thread.ManagedThreadId:n0}", True, True)
                Loop
                JobState.IdleThreadPool.Clear()
            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Friend Shared Sub ReleaseIdleThreads(ByVal JobList As List(Of JobStateItem))
        If Date.UtcNow < s_NextIdleExpire Then Exit Sub

        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReleaseIdleThreads", -2)
            s_NextIdleExpire = #8/15/2089# 'We will cruise the thread pool every 20 seconds or so

            For Each JobState As JobStateItem In JobList
                If Not JobState.HasUNCConnections Then
                    SyncLock JobState.IdleThreadPool
                        Dim PoolItem As ThreadPoolItem
                        Dim poolNode As LinkedListNode(Of ThreadPoolItem)
                        poolNode = JobState.IdleThreadPool.First
                        Do While poolNode IsNot Nothing
                            PoolItem = poolNode.Value
                            With PoolItem
                                If Date.UtcNow >= .m_IdleExpiration Then
                                    JobState.IdleThreadPool.Remove(poolNode)
                                    poolNode = JobState.IdleThreadPool.First
                                    .m_Terminate = True
                                    .m_WaitForWork.Set()
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Released ManagedThreadId={PoolItem.m_Thread.ManagedThreadId}, IdleThreadPool.Count={JobState.IdleThreadPool.Count:n0}, JobKey={JobState.JobKey}", True, True)
                                Else
                                    If .m_IdleExpiration < s_NextIdleExpire Then s_NextIdleExpire = .m_IdleExpiration
                                    poolNode = poolNode.Next
                                End If
                            End With
                        Loop
                    End SyncLock
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub ThreadWork()
        If Len(Thread.CurrentThread.Name) = 0 Then Thread.CurrentThread.Name = "FileTask"

        Dim RoutineId As Integer

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ThreadWork", -2)

            Do While m_Terminate = False
                m_WaitForWork.WaitOne()
                If m_Terminate Then Exit Do
                m_WaitForWork.Reset()

                'We have a request, let's process....
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                cMELRADEX.LogTaskId = m_FileTask.CurrentFileTaskRequest.JobDisplayId
                cMELRADEX.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax

                cMELRADEX.cMELRADEXLog.InsertMsg($"Preparing to process request with TaskId={m_FileTask.TaskId.ToString}", True, True)

                'Here's the trick to feed different accounts the right rights as we impersonate.
                'JobState.DesiredPrivileges is cumulative and setup as needed for each server observed.
                'MyPrivilege is a thread specific list of the privileges to set before processing any files.
                'Before each file access command, we will check if the file server has been observed
                'We could just set all needed privileges once at the begining of each thread task,
                'but who knows how many privileges may be needed. Also, a user's privileges may be
                'changed over time. Doing it this way requires one less query most times and has the advantage
                'of making sure we have the latest privileges assigned before each file access.
                Dim MyPrivileges As New Dictionary(Of String, TokenPrivileges)(StringComparer.OrdinalIgnoreCase)
                SyncLock m_JobState.DesiredPrivileges
                    For Each kv In m_JobState.DesiredPrivileges
                        MyPrivileges.Add(kv.Key, kv.Value)
                    Next
                End SyncLock

                'This may need to adjust impersonation based on the task we are trying to process
                If Not (m_FileTask.CurrentFileTaskRequest.FileAction = ActionRequests.ConnectPath OrElse m_FileTask.CurrentFileTaskRequest.FileAction = ActionRequests.DisconnectPath) Then
                    If SetImpersonation(m_FileTask.CurrentFileTaskRequest.AgentReg1, m_FileTask.CurrentFileTaskRequest.AgentReg2, m_FileTask.CurrentFileTaskRequest) = False Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Error setting Impersonation:{m_FileTask.CurrentFileTaskRequest.ex.ToString}", True, True)
                    End If
                    If m_FileTask.CurrentFileTaskRequest.ex Is Nothing Then
                        If (m_FileTask.CurrentFileTaskRequest.FileActnFlags And ActionFlags.ForceConnection) <> 0 Then
                            'The caller requests that we force connection to the paths specified in this request. This duplicates connection by path but is safer.
                            m_FileTask.CurrentFileTaskRequest.ex = FileIOService.cFileIOService.ConnectToPathsForJobId(m_JobState.JobId)
                        End If
                        If m_FileTask.CurrentFileTaskRequest.ex Is Nothing Then
                            For Each kv In MyPrivileges
                                SetPrivileges(kv.Value, kv.Key)
                            Next
                        End If
                    End If
                End If

                'Apply the requested thread priority when it changes
                If m_FileTask.CurrentFileTaskRequest.ThreadPriority <> m_LastTaskPriority Then
                    m_LastTaskPriority = m_FileTask.CurrentFileTaskRequest.ThreadPriority
                    Thread.CurrentThread.Priority = m_LastTaskPriority
                End If

                'BG_IO - Set the background processing mode 
                If cMELRADEX.MELRADEX_IsVista AndAlso System.Environment.ProcessorCount > 1 Then
                    If m_InBackgroundIOMode Then
                        If m_FileTask.CurrentFileTaskRequest.ThreadPriority > Threading.ThreadPriority.Normal Then
                            m_InBackgroundIOMode = False
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SetThreadPriority for THREAD_MODE_BACKGROUND_END", True, True)
                            If FileIOService.SetThreadPriority(WinAPIs.GetCurrentThread, FileIOService.SetThreadPriorities.THREAD_MODE_BACKGROUND_END) = False Then
                                Dim errAPI As WinAPIs.APIErrors = System.Runtime.InteropServices.Marshal.GetLastWin32Error
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SetThreadPriority Error={errAPI} 0x{errAPI:x} {DorleTra.MELRADEXCommon.DecodeAPIError(errAPI)}", True, True)
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Successfully called SetThreadPriority", True, True)
                            End If
                        End If
                    Else
                        If m_FileTask.CurrentFileTaskRequest.ThreadPriority <= Threading.ThreadPriority.Normal Then
                            m_InBackgroundIOMode = True
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SetThreadPriority for THREAD_MODE_BACKGROUND_BEGIN", True, True)
                            If FileIOService.SetThreadPriority(WinAPIs.GetCurrentThread, FileIOService.SetThreadPriorities.THREAD_MODE_BACKGROUND_BEGIN) = False Then
                                Dim errAPI As WinAPIs.APIErrors = System.Runtime.InteropServices.Marshal.GetLastWin32Error
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SetThreadPriority Error={errAPI} 0x{errAPI:x} {DorleTra.MELRADEXCommon.DecodeAPIError(errAPI)}", True, True)
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Successfully called SetThreadPriority", True, True)
                            End If
                        End If
                    End If
                End If


                m_FileTask.ThreadPoolClass = Me 'Load the current thread pool instance
                m_FileTask.ProcessRequest()
                m_FileTask.Dispose() 'Do not add this class object back to Task. It gets rebuilt when the task process is invoked.
                m_FileTask = Nothing 'We need to set all references to nothing so the GC can collect all objects and whatever other memory might have been tied up with every processing iteration
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                cMELRADEX.LogTaskId = FileIOService.ServiceLogTaskId

                'Ok, done, can we add back to the idle pool?
                SyncLock m_JobState.IdleThreadPool

                    If m_Terminate Then Exit Do

                    If RequestQueue.Count > 0 Then
                        m_FileTask = RequestQueue.Dequeue
                        m_WaitForWork.Set() 'We already have more work to do
                        Continue Do
                    End If

                    m_IdleExpiration = Date.UtcNow.AddSeconds(20)
                    If m_IdleExpiration < s_NextIdleExpire Then s_NextIdleExpire = m_IdleExpiration

                    m_JobState.IdleThreadPool.AddLast(Me)
                End SyncLock
            Loop

            'The thread is done, no more tasks to process....
            FileIOService.cFileIOService.ReleaseThreadConnections(m_JobState) 'release any net use FTP resources that are loaded globally

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            Try
                If m_CurrentImpersonationContext IsNot Nothing Then
                    m_CurrentImpersonationContext.Undo()
                    m_CurrentImpersonationContext.Dispose()
                    m_CurrentImpersonationContext = Nothing
                End If
                m_CurrentUserIdentity = Nothing
                If m_CurrentLogonHandle <> IntPtr.Zero Then
                    WinAPIs.CloseHandle(m_CurrentLogonHandle)
                    m_CurrentLogonHandle = IntPtr.Zero
                End If
                'Fields set on creation:
                m_FileTask = Nothing 'We need to set these to nothing there is an object gleaned from a pool 
                m_JobState = Nothing
                If m_WaitForWork IsNot Nothing Then
                    m_WaitForWork.Dispose()
                    m_WaitForWork = Nothing
                End If
                If m_EnabledPrivileges IsNot Nothing Then
                    m_EnabledPrivileges.Clear()
                    m_EnabledPrivileges = Nothing
                End If

                cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                cMELRADEX.ThreadRelease()

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try
        End Try
    End Sub

    Friend Shared Sub TerminateAllThreads(ByVal JobList As List(Of JobStateItem))
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TerminateAllThreads", -2)

            For Each JobState As JobStateItem In JobList
                SyncLock JobState.IdleThreadPool
                    Dim PoolItem As ThreadPoolItem
                    Dim poolNode As LinkedListNode(Of ThreadPoolItem)
                    poolNode = JobState.IdleThreadPool.First
                    Do While poolNode IsNot Nothing
                        PoolItem = poolNode.Value
                        With PoolItem
                            JobState.IdleThreadPool.Remove(poolNode)
                            poolNode = JobState.IdleThreadPool.First
                            .m_Terminate = True
                            .m_WaitForWork.Set()
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Released ManagedThreadId={PoolItem.m_Thread.ManagedThreadId}, IdleThreadPool.Count={JobState.IdleThreadPool.Count:n0}, JobKey={JobState.JobKey}", True, True)
                        End With
                    Loop
                End SyncLock
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub
#End Region

#Region "Thread Instance Security/Privilege management"
    Friend Function SetPrivileges(ByVal DesiredPrivileges As TokenPrivileges, ByVal ServerName As String) As Boolean
        SetPrivileges = False 'assume the worst
        Dim RoutineId As Integer
        Try
            If Len(ServerName) = 0 Then ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetPrivileges", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Server={ServerName}, DesiredPrivileges={DesiredPrivileges.ToString()}", True, True)
            If Not m_EnabledPrivileges.ContainsKey(ServerName) Then m_EnabledPrivileges.Add(ServerName, 0)

            If (DesiredPrivileges And m_EnabledPrivileges(ServerName)) = DesiredPrivileges Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Desired privileges already set.", True, True)
                Return True 'If already set then don't throw a wobbly
            End If

            Dim DbgOld As TokenPrivileges = DesiredPrivileges 'save the initial request
            Dim ServerInfo As New MELRADEXServerInfo
            If Not ServerInfo.EnablePrivileges(DesiredPrivileges, ServerName) Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Error enabling privileges.", True, True)
                Return False
            End If
            m_EnabledPrivileges(ServerName) = CType(m_EnabledPrivileges(ServerName) Or DesiredPrivileges, TokenPrivileges)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Thread is now enabled for: " & m_EnabledPrivileges(ServerName).ToString, True, True)

            'I have some concern about this bit. Why would I set a job's privileges based on one thread?
            'Two thoughts. First, this is done when a new task request is encountered so as to make the assertion we have covered what the request may entail.
            'And second, these are threadsafe but thread specific. Since the job is completed by the thread pool, we want to track the entirety for the job 
            '    and I believe there may be some efficeiency in reducing calls to these routines.
            SyncLock m_JobState.DesiredPrivileges
                'DesiredPrivileges contains what we got so far..... keep it all
                If m_JobState.DesiredPrivileges.ContainsKey(ServerName) Then
                    m_JobState.DesiredPrivileges(ServerName) = CType(DesiredPrivileges Or m_JobState.DesiredPrivileges(ServerName), TokenPrivileges)
                Else
                    m_JobState.DesiredPrivileges.Add(ServerName, DesiredPrivileges)
                End If
            End SyncLock
            If DbgOld = DesiredPrivileges Then
                SetPrivileges = True
            Else
                cMELRADEX.cMELRADEXLog.InsertMsg($"Error enabling privileges. Only enabled={DesiredPrivileges.ToString}", True, True)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    Friend Function ResetPrivileges(ByVal ServerName As String) As Boolean
        'Remove the server listed in our privilege dictionary. Fail (return False) only if we cannot set the new state.
        ResetPrivileges = False
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ResetPrivileges", -2)
            Dim OldState As TokenPrivileges = Nothing
            If m_EnabledPrivileges.TryGetValue(ServerName, OldState) = False Then Exit Function
            Dim DesiredState As TokenPrivileges = OldState 'copy current settings
            m_EnabledPrivileges.Remove(ServerName)
            ResetPrivileges = SetPrivileges(DesiredState, ServerName)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    Private Function SetImpersonation(ByVal Reg1 As String, ByVal Reg2 As String, ByVal TaskRequest As FileTaskRequest) As Boolean
        Dim RoutineId As Integer
        Dim logonHandle As IntPtr
        Dim cc As String = ""
        Dim PW As String = ""
        Dim newId As System.Security.Principal.WindowsIdentity = Nothing

        SetImpersonation = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetImpersonation", -2)

            If m_JobState IsNot Nothing AndAlso m_JobState.UseWindowsCredential Then
                newId = m_JobState.WinId 'Try to get the job object identity
                Reg1 = ""
                Reg2 = ""
                If newId Is Nothing Then
                    TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to access the Windows logon credential for the current user.", EventSeverity.Error, EventCategory.Security, "")
                    Exit Try
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg("Using Windows credential", True, True)
                cc = newId.Name

            Else 'Not using a Windows credential, look up data from the job state or Request object.....
                'Until we match the job key and the encoded keys passed then ignore the old id and give me a new one!
                If m_JobState IsNot Nothing AndAlso Len(m_JobState.Reg1Reg2) > 0 Then
                    If Reg1 & Reg2 = m_JobState.Reg1Reg2 Then
                        newId = m_JobState.WinId 'Subsequent requests from the same job state 
                        cMELRADEX.cMELRADEXLog.InsertMsg("Using credential from job for matched encryption", True, True)
                        cc = newId.Name
                        GoTo SkipForKnownCredentials
                    End If
                End If

                If Not String.IsNullOrEmpty(Reg1) Then cc = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Reg1), MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.SKEQRate.Slow)

                If Not String.IsNullOrEmpty(Reg2) Then PW = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Reg2), MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.SKEQRate.Superfast)

                If String.IsNullOrEmpty(cc) OrElse String.IsNullOrEmpty(PW) Then
                    If m_JobState Is Nothing OrElse m_JobState.WinId Is Nothing Then
                        TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5000), EventSeverity.Warning, EventCategory.Security, "")
                        Exit Try
                    Else
                        newId = m_JobState.WinId 'Last resort, use the job object identity
                        cMELRADEX.cMELRADEXLog.InsertMsg("Using job credential. No credential passed with request.", True, True)
                    End If
                End If
            End If

SkipForKnownCredentials:
            If newId Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("New credential needed for request.", True, True)
                If m_CurrentUserIdentity IsNot Nothing AndAlso String.Compare(m_CurrentUserIdentity.Name, cc, True) = 0 Then
                    'The passed user is the same as the thread already has set this context
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Continuing to execute as id={m_CurrentUserIdentity.Name}", True, True)
                    SetImpersonation = True
                    If m_JobState IsNot Nothing Then
                        m_JobState.WinId = m_CurrentUserIdentity
                        m_JobState.Reg1Reg2 = Reg1 & Reg2
                    End If
                    Exit Try 'keeps current impersonation
                End If

                Dim UserName As String
                Dim UserDomain As String
                Dim bReturn As Boolean
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Will impersonate id={cc}, Current={If(m_CurrentUserIdentity Is Nothing, "(not set)", m_CurrentUserIdentity.Name)}", True, True)
                Dim ndx As Integer = InStr(cc, "\")
                If ndx = 0 Then
                    ndx = InStr(cc, "@") 'If we have an @ Microsoft soooort of says we are a UPN
                    If ndx = 0 Then
                        UserName = cc
                        UserDomain = "."
                    Else
                        UserName = cc
                        UserDomain = ""
                    End If
                Else
                    UserName = Mid(cc, ndx + 1)
                    UserDomain = Left(cc, ndx - 1)
                End If
                'The following returns different identities depending on the original attempted
                Dim iType As WinAPIs.LogonType = WinAPIs.LogonType.LOGON32_LOGON_BATCH
                bReturn = False
                Do
                    If Not WinAPIs.LogonUser(UserName, UserDomain, PW, iType, WinAPIs.LogonProvider.LOGON32_PROVIDER_DEFAULT, logonHandle) Then
                        Dim LastErr As Integer
                        logonHandle = IntPtr.Zero
                        LastErr = Runtime.InteropServices.Marshal.GetLastWin32Error
                        cMELRADEX.MELRADEX_ErrAttach(0, $"Login of user {UserDomain}\{UserName} failed. ", True, False, LastErr, False, 0, 0, Nothing, "")
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Attempted LogonType={iType}", True, True)
                        If LastErr = 1385 OrElse LastErr = 1787 Then 'Must try an escalation order
                            If iType = WinAPIs.LogonType.LOGON32_LOGON_NETWORK Then
                                'Sorry, auth provided failed
                                TaskRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, cMELRADEX.MELRADEXErr_LastException, 0, "", EventSeverity.Warning, EventCategory.Security, "")
                                Exit Try 'SetImpersonation is False....
                            End If
                            If iType = WinAPIs.LogonType.LOGON32_LOGON_BATCH Then
                                iType = WinAPIs.LogonType.LOGON32_LOGON_SERVICE
                                Continue Do 'retry
                            End If
                            If iType = WinAPIs.LogonType.LOGON32_LOGON_SERVICE Then
                                iType = WinAPIs.LogonType.LOGON32_LOGON_INTERACTIVE
                                Continue Do 'retry
                            End If
                            iType = WinAPIs.LogonType.LOGON32_LOGON_NETWORK
                            Continue Do 'retry
                        Else
                            TaskRequest.ex = New MELRADEXException(cMELRADEX, cMELRADEX.MELRADEXErr_LastException, 0, "", EventSeverity.Warning, EventCategory.Security, "")
                            Exit Try
                        End If
                    End If
                    bReturn = True
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Logon success for {UserDomain}\{UserName} using type {iType}.", True, True)
                Loop Until bReturn

                'Close the current credential if there is one
                If m_CurrentImpersonationContext IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Dropping previous impersonation", True, True)
                    m_EnabledPrivileges.Clear()
                    m_CurrentImpersonationContext.Undo()
                    m_CurrentImpersonationContext.Dispose()
                    m_CurrentImpersonationContext = Nothing
                    m_CurrentUserIdentity = Nothing
                    If m_CurrentLogonHandle <> IntPtr.Zero Then
                        WinAPIs.CloseHandle(m_CurrentLogonHandle)
                        m_CurrentLogonHandle = IntPtr.Zero
                    End If
                End If

                'Now get a new user identity object
                m_CurrentLogonHandle = logonHandle
                newId = New System.Security.Principal.WindowsIdentity(m_CurrentLogonHandle)
                If newId.IsAnonymous OrElse newId.IsGuest OrElse newId.IsSystem Then
                    TaskRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, $"'{cc}' is not a valid account name. " &
                            "The account you specify must be a normal user account. You cannot specify a system account. ", EventSeverity.Warning, EventCategory.Security, "")
                    Exit Try
                End If
                'Successfully logged on the user account
                If m_JobState IsNot Nothing Then
                    m_JobState.WinId = newId
                    m_JobState.Reg1Reg2 = Reg1 & Reg2
                End If

            Else
                'The new user identity object is set
                If m_CurrentUserIdentity IsNot Nothing AndAlso String.Compare(m_CurrentUserIdentity.Name, newId.Name, True) = 0 Then
                    'The passed user is the same as the thread already has set this context
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Continuing to execute as id={newId.Name}", True, True)
                    SetImpersonation = True
                    Exit Try 'keeps current impersonation
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Will impersonate id={cc}, Current={If(m_CurrentUserIdentity Is Nothing, "(not set)", m_CurrentUserIdentity.Name)}", True, True)

                'Close the current credential if there is one
                If m_CurrentImpersonationContext IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Dropping previous impersonation", True, True)
                    m_EnabledPrivileges.Clear()
                    m_CurrentImpersonationContext.Undo()
                    m_CurrentImpersonationContext.Dispose()
                    m_CurrentImpersonationContext = Nothing
                    m_CurrentUserIdentity = Nothing
                    If m_CurrentLogonHandle <> IntPtr.Zero Then
                        WinAPIs.CloseHandle(m_CurrentLogonHandle)
                        m_CurrentLogonHandle = IntPtr.Zero
                    End If
                End If
            End If

            ' Set the impersonation context that was returned by WindowsIdentity.Impersonate
            m_CurrentUserIdentity = newId
            m_CurrentImpersonationContext = m_CurrentUserIdentity.Impersonate
            If m_JobState IsNot Nothing Then
                m_JobState.WinId = m_CurrentUserIdentity
                m_JobState.Reg1Reg2 = Reg1 & Reg2
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Thread now running as {System.Security.Principal.WindowsIdentity.GetCurrent.Name}", True, True)
            SetImpersonation = True

        Catch ex As Exception
            TaskRequest.ex = New MELRADEXException(cMELRADEX, True, ex, 0, "Failed the authenticate request. ", EventSeverity.Warning, EventCategory.Network, "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function
#End Region

    Friend Function CreateMemoryMappedFile(ByVal size As Long, ByVal id As String) As MemoryMappedFile
        Dim RoutineId As Integer
        Dim mmf As MemoryMappedFile = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CreateMemoryMappedFile", -2)
            If m_CurrentImpersonationContext IsNot Nothing Then m_CurrentImpersonationContext.Undo()
            mmf =
            MemoryMappedFile.CreateNew(id, size, MemoryMappedFileAccess.ReadWrite,
                    MemoryMappedFileOptions.DelayAllocatePages, Nothing, System.IO.HandleInheritability.Inheritable)
            If m_CurrentImpersonationContext IsNot Nothing Then m_CurrentImpersonationContext = m_CurrentUserIdentity.Impersonate()

        Catch ex As Exception
            ' The thread goes back to its job's identity also when the mapping could not be made.
            If m_CurrentImpersonationContext IsNot Nothing Then m_CurrentImpersonationContext = m_CurrentUserIdentity.Impersonate()
            MELRADEX_AssertErrAttach(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return mmf
    End Function
End Class

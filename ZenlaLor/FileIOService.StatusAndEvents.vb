' Reports this file-IO service's state to remote requesters, enables Windows token privileges, and
' handles connection and copy-block events raised by the service set. The events either queue a
' request or pass it to the FileTask in m_FileTaskPool that it names. m_FileTaskPool is shared
' state guarded by LockFileTaskPool, m_CopyBlockTasksForRemotes is locked on itself, and
' m_JobStates is locked on itself while the status report walks it. Each method pushes a routine
' handle on entry and pops it in its Finally block. The event handlers also save
' cMELRADEX.LogTaskId on entry and restore it on exit, so their log tagging does not leak into the
' caller's context.
#Region "Directives"
Option Explicit On
Option Strict On
#End Region ' Directives

#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Threading
Imports Microsoft.SqlServer

Imports Rebex.IO

Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXCommonSource.cMELRADEX
Imports PelneVex.WinAPIs

Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
#End Region ' Imports

Partial Public Class FileIOService
	Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.IFileIOService
    Implements MELRADEXFileIOShared.IUdpFileIOService

#Region "Delcarations"
	''' <summary>
	''' Only the count of this dictionary is used here, as one figure in the status report.
	''' </summary>
	Private m_BrowseItems As Dictionary(Of Guid, BrowseItem)
    ''' <summary>
    ''' Priority queue of received requests; here only its Count appears in the status text.
    ''' </summary>
    Private m_ReceivedRequestQueue As DorleTra.PriorityQueue(Of FileTaskRequest)


    ''' <summary>
    ''' Returned unchanged to requesters as IOServiceStatus.ServiceStartTime.
    ''' </summary>
    Private m_ServiceStartTime As DateTime

    ''' <summary>
    ''' Keyed by the origin file task id, as TerminateCopyBlockTask shows, and locked on the
    ''' dictionary itself wherever it is read or changed here.
    ''' </summary>
    Private m_CopyBlockTasksForRemotes As Dictionary(Of Guid, CopyBlockTask)

#End Region ' Delcarations

#Region "Public Methods"
	''' <summary>
	''' The basic status fields are filled before the program-type checks. A CopySwarm request on a
	''' non-CopySwarm product, or any CloudCopy request, therefore still gets a status, but with an
	''' empty StatusMessage and no job reference update. Exceptions are reported and swallowed, so
	''' the caller always receives the object, possibly only partly filled.
	''' </summary>
	Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus
		Dim nMELRADEXHandle As Integer
		cMELRADEX.LogTaskId = ServiceLogTaskId
		Dim ServiceStatus As New IOServiceStatus()
		Dim PType = CType(ProgramType, MELRADEXProgramIds)
		Try
			nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetServiceStatus", -2)

			' Housekeeping first
			Dim SourceMachine As String = ""
			Dim SessionId As String = ""
			Dim SourceId As Guid
            ' SourceId, SessionId and SourceMachine are used only in the log line that follows.
            ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}",
                    SourceMachine, SourceId, SessionId), True, True)
            End If

			With ServiceStatus
                .CurrentUTCTime = DateTime.UtcNow
                .DBDateZero = New DateTime(1900, 1, 1)
                .RDCVersion = MELRADEXServerInfo.RDCVersion(.MinimumRDCVersion)
                .OSVersionString = Environment.OSVersion.Version.ToString()
				.ServiceStartTime = m_ServiceStartTime
				.ServiceVersionString = MELRADEX_AssemblyFileVersion()
                ' Both values come from the file version of the executing assembly. For a file
                ' version of 7.3.x.y, ServiceVersion is 7 and ServiceRelease is 3.
                .ServiceVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart
				.ServiceRelease = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart
                ' Flags start from zero so that each feature bit below is ORed in only when its
                ' condition holds.
                .SystemFeatureFlags = CType(0, IOServiceStatus.SystemFeatures)
                If IsLockingDriverPresent() Then
                    .SystemFeatureFlags = .SystemFeatureFlags Or IOServiceStatus.SystemFeatures.LockingDriver
                End If
                ' Reported as out of slots once the active count reaches the limit, for example 8
                ' active copies with a maximum of 8.
                If NumActiveFileCopies >= MaxActiveFileCopies Then
                    .SystemFeatureFlags = .SystemFeatureFlags Or IOServiceStatus.SystemFeatures.OutOfCopySlots
                End If
				' BaseUtcOffset ignores daylight saving, so a zone at UTC-5 reports -300 all year
				' round.
				.TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)
				' Only remote connections with a measured latency above zero are included. Each is
				' keyed by its upper-case server name, with the latency stored as a Single.
				.ConnectionsLatency = (From c In ServiceSet.Values
									  Where Not c.OnLocalMachine _
									  AndAlso c.Latency > 0
									  Select c
									 ).ToDictionary(Function(x) x.ComServerNameUpper, Function(y) CSng(y.Latency))
                ' An empty map is sent as Nothing, so a receiver sees either Nothing or at least
                ' one entry.
                If (.ConnectionsLatency.Count = 0) Then
                    .ConnectionsLatency = Nothing
                End If

                .StatusMessage = ""
            End With

			' Exit Try skips the job report, but the Finally block still logs the status and pops
			' the routine handle.
			If PType = MELRADEXProgramIds.MELRADEXProgramIdCopySwarm _
				AndAlso cMELRADEX.ProductCategory <> ProductCategories.MELRADEXCopySwarm Then
				' Dont respond to MELRADEX FileCopy
				Exit Try
			End If
			If PType = MELRADEXProgramIds.MELRADEXProgramIdCloudCopy Then
				' Dont respond to MELRADEX FileCopy
				Exit Try
			End If

			Dim RequesterJob As JobStateItem = Nothing

			Dim Status As New Text.StringBuilder(2048)
			' Every job is written into the text, not only the requester's. The requester's job,
			' when found, has LastJobReference refreshed and is remembered in RequesterJob, which
			' later enables the detailed listings.
			SyncLock m_JobStates
                Status.AppendFormat("JobStates.Count={0:n0}, RequesterMachine={1}", m_JobStates.Count, RequestorMachine)
                For Each Item In m_JobStates.Values
                    If Item.JobId = JobId Then
                        ' Dont respond to MELRADEX FileCopy
                        If (PType <> MELRADEXProgramIds.MELRADEXProgramIdCopySwarm _
                            OrElse cMELRADEX.ProductCategory = ProductCategories.MELRADEXCopySwarm) _
                            AndAlso PType <> MELRADEXProgramIds.MELRADEXProgramIdCloudCopy Then
                            Item.LastJobReference = Date.UtcNow
                            RequesterJob = Item
                        End If
                    End If

					Status.AppendLine()
					Status.AppendLine()
					Status.AppendFormat("JobDisplayId={0}, JobId={1}, MaxDataBlocksize={2:n0}, MaxNetLoad={3}%" & Environment.NewLine &
										"    PeakBandwidth={4:n0}K/Sec, LastJobReference.ToLocalTime={5:yyyy-MM-dd HH:mm:ss}, NumActiveFileIOClasses={6:n0}", _
										Item.JobDisplayId, Item.JobId.ToString, Item.MaxDataBlocksize, Item.MaxNetLoad, Item.PeakBandwidth, _
										Item.LastJobReference.ToLocalTime, Item.NumActiveFileIOClasses)
                    ' The busy actions are copied into a new list first, so the loop walks a
                    ' snapshot rather than the live collection.
                    Dim BusyFileActionsCopy As New List(Of String)(Item.BusyCopyActions.Values)
                    For Each FileAction In BusyFileActionsCopy
                        Status.AppendLine()
                        Status.Append(FileAction)
                    Next FileAction
                Next Item
            End SyncLock
            Status.AppendLine()
            Status.AppendFormat("NumActiveFileCopies={0:n0}, MaxActiveFileCopies={1:n0}", NumActiveFileCopies, MaxActiveFileCopies)
            Status.AppendFormat(", m_ReceivedRequestQueue.Count={0:n0}", m_ReceivedRequestQueue.Count())
            Status.AppendFormat(", m_RequestsToReturnPool.Count={0:n0}", m_RequestsToReturnPool.Count())
            Status.AppendFormat(", m_BrowseItems.Count={0:n0}", m_BrowseItems.Count)

            ' StatusMessage is captured at this point. The pool, copy-block and trace-class text
            ' appended after it goes only to the debug log below and never reaches the requester.
            ServiceStatus.StatusMessage = Status.ToString()

            ' The detailed per-item listing needs debug mode, or a matched requester job together
            ' with the FileIOService bit set in the log detail level.
            SyncLock LockFileTaskPool
				' A non-empty pool gets one extra blank line before its count to separate it from
				' the text above.
				If m_FileTaskPool.Count > 0 Then
					Status.AppendLine()
                End If
                Status.AppendLine()
                Status.AppendFormat("m_FileTaskPool.Count={0:n0}", m_FileTaskPool.Count)
                If cMELRADEX.DebugMode _
                    OrElse (RequesterJob IsNot Nothing _
                     AndAlso (cMELRADEXLog.DetailLevel And MsgDetailLevels.MsgDetail_FileIOService) <> 0) _
                        Then
                    For Each Item In m_FileTaskPool.Values
                        Status.AppendLine()
                        Status.Append(Item.ToString())
                    Next Item
                End If
            End SyncLock

            ' Locked on the dictionary itself, the same lock TerminateCopyBlockTask takes before
            ' removing entries.
            SyncLock m_CopyBlockTasksForRemotes
				If m_CopyBlockTasksForRemotes.Count > 0 Then
					Status.AppendLine()
                End If

                Status.AppendLine()
                Status.AppendFormat("m_CopyBlockTasksForRemotes.Count={0:n0}", m_CopyBlockTasksForRemotes.Count)
                If cMELRADEX.DebugMode _
                    OrElse (RequesterJob IsNot Nothing _
                     AndAlso (cMELRADEXLog.DetailLevel And MsgDetailLevels.MsgDetail_FileIOService) <> 0) _
                        Then
                    For Each Item In m_CopyBlockTasksForRemotes.Values
                        Status.AppendLine()
                        Status.Append(Item.ToString())
                    Next Item
                End If
            End SyncLock

            If cMELRADEX.DebugMode _
                OrElse (RequesterJob IsNot Nothing _
                 AndAlso (cMELRADEXLog.DetailLevel And MsgDetailLevels.MsgDetail_FileIOService) <> 0) _
                    Then
                Status.AppendLine()
                Status.AppendLine()
                Status.Append(FileIOItem.TraceClassList())
            End If

            ' The full report, including the text added after StatusMessage was captured, is
            ' logged only under the same detail condition.
            If cMELRADEX.DebugMode _
                OrElse (RequesterJob IsNot Nothing _
                 AndAlso (cMELRADEXLog.DetailLevel And MsgDetailLevels.MsgDetail_FileIOService) <> 0) _
                    Then
                If cMELRADEXLog.LogIsActive Then
                    cMELRADEXLog.InsertMsg(Status.ToString(), True, True)
                End If
            End If

        Catch ex As Exception
            ' The exception is reported but not rethrown, so the caller still gets whatever was
            ' filled in before the failure.
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            ' Runs on every path, including the early exits, and logs the requester's program type
            ' and job id with the returned status.
            If cMELRADEXLog.LogIsActive Then
                cMELRADEXLog.InsertMsg(String.Format("Requester ProgramType={0}, RequesterJobId={1}",
                                                PType.ToString(), JobId.ToString()) &
                                  Environment.NewLine() &
                                  ServiceStatus.ToString(),
                                  True, True
                                )
            End If
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
        End Try

        Return ServiceStatus
    End Function

#End Region

#Region "Private Routines"
    ''' <summary>
    ''' The Static locals cache the answer for this instance, so the registry is read at most once.
    ''' The answer is True only when the named service key exists under HKLM.
    ''' </summary>
    Private Function IsLockingDriverPresent() As Boolean
        Static DriverChecked As Boolean
        Static DriverPresent As Boolean
        If DriverChecked Then Return DriverPresent
        ' The flag is set before the lookup, so a lookup that throws is not retried and the cached
        ' answer stays False.
        DriverChecked = True
        Dim nMELRADEXHandle As Integer
        Try
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".IsLockingDriverPresent", -2)

            Dim RegView As Microsoft.Win32.RegistryKey

            ' The key is opened read-only and only its existence matters, so it is disposed as
            ' soon as it is found.
            RegView = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SPIMFltr", False)
            If RegView IsNot Nothing Then
                DriverPresent = True
                RegView.Dispose()
                RegView = Nothing
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            ' Assigning to the function name in Finally sets the return value even when the Catch
            ' block ran.
            IsLockingDriverPresent = DriverPresent
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
        End Try
    End Function

    ''' <summary>
    ''' Enables one named privilege on the current thread's token, falling back to the process token
    ''' when the thread has none. Returns True only when AdjustTokenPrivileges leaves no last error.
    ''' Earlier Win32 failures are logged and give False, while unexpected exceptions are reported
    ''' and rethrown. Whichever token was opened is closed in Finally.
    ''' </summary>
    Friend Function EnablePrivilege(PrivilegeName As String, ServerName As String) As Boolean
        Dim nMELRADEXHandle As Integer
        Dim ThreadToken As IntPtr = IntPtr.Zero
        Dim tp As TOKEN_PRIVILEGES
        Dim LastEnabled As Boolean = False

        Try
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnablePrivilege", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Enabling privilege {0} on {1}",
                                                     PrivilegeName, ServerName), True, True)
            End If

            Dim LastError As Integer
            ' Passing True for OpenAsSelf makes the access check use the process's security
            ' context rather than the thread's impersonation context.
            If Not OpenThreadToken(GetCurrentThread(),
                                   TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES,
                                   True,
                                   ThreadToken
                                  ) Then

                LastError = Marshal.GetLastWin32Error()
                ' ERROR_NO_TOKEN only means the thread is not impersonating, which is the normal
                ' case, so only other errors abort.
                If LastError <> ERROR_NO_TOKEN Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OpentThreadToken error=0x{0:x} {1}",
                                                            LastError,
                                                            DecodeAPIError(LastError)
                                                            ),
                                               True, True
                                              )
                    End If
                    Exit Try
                End If
                'No thread token so open process token instead.
                If Not OpenProcessToken(System.Diagnostics.Process.GetCurrentProcess.Handle,
                                        TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES,
                                        ThreadToken
                                       ) Then
                    LastError = Marshal.GetLastWin32Error()
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OpenProcessToken error=0x{0:x} {1}",
                                                            LastError,
                                                            DecodeAPIError(LastError)
                                                            ),
                                               True, True
                                              )
                    End If
                    Exit Try
                End If
            End If

            'Get the LUID for the privilege
            If Not LookupPrivilegeValue(ServerName, PrivilegeName,
                                        tp.TheLuid
                                       ) Then
                LastError = Marshal.GetLastWin32Error()

                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("LookupPrivilegeValue error={0:x} {1}",
                                                        LastError,
                                                        DecodeAPIError(LastError)
                                                        ),
                                           True, True
                                          )
                End If
                Exit Try

            End If
            ' The structure carries exactly one LUID with its attributes, set here to enable the
            ' privilege.
            tp.PrivilegeCount = 1
            tp.Attributes = SE_PRIVILEGE_ENABLED

            ' AdjustTokenPrivileges can report success while setting ERROR_NOT_ALL_ASSIGNED when
            ' the token lacks the privilege. Clearing the last error first makes the check below
            ' catch that case, and the call's return value is not used.
            SetLastError(0)

            ' Enable the privilege
            AdjustTokenPrivileges(ThreadToken,
                                  False,
                                  tp,
                                  0,
                                  IntPtr.Zero,
                                  IntPtr.Zero
                                 )
            LastError = Marshal.GetLastWin32Error()
            If LastError <> 0 Then

                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AdjustTokenPrivileges error=0x{0:x} {1}",
                                                        LastError,
                                                        DecodeAPIError(LastError)
                                                        ),
                                           True, True
                                          )
                End If
                Exit Try

            End If
            LastEnabled = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' Unlike the Win32 failures above, which return False, unexpected exceptions propagate
            ' to the caller after being reported.
            Throw
        Finally
            ' Closed on every path, including the early exits and the rethrow, once a token was
            ' opened.
            If ThreadToken <> IntPtr.Zero Then
                CloseHandle(ThreadToken)
            End If
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
        End Try

        Return LastEnabled

    End Function
#End Region

#Region "ComServiceSet Event Handlers"
    ''' <summary>
    ''' Records the connection's network limit with the throttle under the server's upper-case name.
    ''' Logging is tagged with the service task id for the duration of the call, and the caller's
    ''' task id is restored afterward.
    ''' </summary>
    Private Sub m_ServiceSet_ConnectionEstablished(ServiceItem As ComServiceItem)
        Dim nMELRADEXHandle As Integer
        Dim CurLogTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_ServiceSet_ConnectionEstablished", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                ' LimitPercentOfNet is a fraction, so 0.25 is logged as 25%.
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection established to '{0}'. LimitPercentOfNet={1:n0}%",
                                                     ServiceItem.DisplayTraceName,
                                                     ServiceItem.LimitPercentOfNet * 100
                                      ), True, True)
            End If
            MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.SaveConnectionInfo(ServiceItem.ComServerNameUpper,
                               0, ServiceItem.LimitPercentOfNet)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
            cMELRADEX.LogTaskId = CurLogTaskId
        End Try
    End Sub
    ''' <summary>
    ''' Logs the connection exception when one is supplied. It then starts one long-running task per
    ''' FileIOItem in the pool, passing the lost ServiceItem and the exception to
    ''' EndCopyDueToServiceSetLoss.
    ''' </summary>
    Private Sub m_ServiceSet_ConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)
        Dim nMELRADEXHandle As Integer
        Dim CurLogTaskId As String = cMELRADEX.LogTaskId

		Try
			cMELRADEX.LogTaskId = ServiceLogTaskId
			nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_ServiceSet_ConnectionLost", -2)

			If exMELRADEX IsNot Nothing Then
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} {1}: ", ServiceItem.ComServerName, ServiceName) _
								  & Environment.NewLine _
								  & exMELRADEX.ToString(),
								  True, True
								 )
				End If
			End If

            ' Abort all active file transfers so that each FileIO item
            ' ends its copy due to the loss of the service set connection.
			SyncLock LockFileTaskPool
				' The lock is held only while the tasks are started; the handler does not wait for
				' any of them to finish.
				For Each FileIOItem In m_FileTaskPool.Values
					Task.Factory.StartNew(Async Sub()
                                              Await FileIOItem.EndCopyDueToServiceSetLoss(ServiceItem, exMELRADEX)
                                          End Sub,
										  TaskCreationOptions.LongRunning
										 )
				Next FileIOItem
			End SyncLock
		Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
            cMELRADEX.LogTaskId = CurLogTaskId
        End Try
    End Sub
    ''' <summary>
    ''' RequestBytesFromSource requests are handled here. A forwarded one is turned back into its
    ''' original action, flagged CopyBlockError and queued for return, and any other one goes to the
    ''' received queue. Every other action must name a pooled FileTask that is still working on the
    ''' same parent request; it is then handed to ProcessCopyBlockEvent on a separate task so the
    ''' event returns quickly.
    ''' </summary>
    Private Sub ServiceSet_CopyBlockEvent(Request As FileTaskRequest)
        Dim nMELRADEXHandle As Integer
        Dim CurLogTaskId As String = cMELRADEX.LogTaskId

        Try
            ' Log lines for this event are tagged with the job's display id instead of the service
            ' id.
            cMELRADEX.LogTaskId = Request.JobDisplayId
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_CopyBlockEvent", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg("CopyBlockEvent received: " & Environment.NewLine &
                                        Request.ToString(),
                                       True, True
                                     )
            End If

            If Request.FileAction = FileTaskRequest.ActionRequests.RequestBytesFromSource Then
                If (Request.Flags And FileTaskRequest.RequestFlags.RequestForwarded) <> 0 Then
                    ' Restoring ForwardedFileAction and adding CopyBlockError lets the returned
                    ' request carry its original action together with the failure mark.
                    Request.FileAction = Request.ForwardedFileAction
                    Request.Flags = Request.Flags Or FileTaskRequest.RequestFlags.CopyBlockError
                    Dim ReturnItem = New RequestToReturn
                    ReturnItem.Request = Request
                    QueueRequestForReturn(ReturnItem)
                Else
                    '   Queue the request for delivery to the corresponding FileIOItem
                    QueueReceivedRequest(Request)
                End If
                Exit Try
            End If

            ' All other request actions we send to the appropriate DestinationTask
            Dim DestFileTask As FileTask = Nothing
            ' The lookup and the check of CurrentFileTaskRequest are done under LockFileTaskPool,
            ' the same lock the other pool accesses in this class use.
            SyncLock LockFileTaskPool
                If Not m_FileTaskPool.TryGetValue(Request.DestinationFileTaskId, DestFileTask) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent ignored. Could not locate target FileTask {0}",
                                                             Request.OriginFileTaskId), True, True)
                    End If
                    Exit Try
                End If
                If DestFileTask.CurrentFileTaskRequest Is Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent {0} ignored. CurrentFileTaskRequest is nothing",
                                                             Request.OriginFileTaskId), True, True)
                    End If
                    Exit Try
                End If
            End SyncLock
            ' A top-level request has an empty ParentRequestId and stands as its own parent. If
            ' the task's current request has RequestId A and no parent, only incoming requests
            ' whose ParentRequestId is A are accepted.
            Dim parentRequestId = DestFileTask.CurrentFileTaskRequest.ParentRequestId
            If parentRequestId = Guid.Empty Then
                parentRequestId = DestFileTask.CurrentFileTaskRequest.RequestId
            End If

            If parentRequestId <> Request.ParentRequestId Then
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent ignored. Destination FileTask {0} not processing expected request.",
                                                            Request.DestinationFileTaskId), True, True)
                End If
                Exit Try
            End If


            '   Queue up request and allow the ComServiceSet event to return 
            Task.Factory.StartNew(Sub()
                                      Dim nnMELRADEXHandle As Integer
                                      Try
                                          nnMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_CopyBlockEvent Task")
                                          ProcessCopyBlockEvent(Request, DestFileTask)
                                      Catch ex As Exception
                                          MELRADEX_AssertNotify(ex, "", "")
                                      Finally
                                          cMELRADEX.MELRADEX_RoutinePop(nnMELRADEXHandle)
                                      End Try
                                  End Sub
                                 )
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
            ' Buffered log lines are flushed before the caller's task id is restored, so they keep
            ' this event's tag.
            cMELRADEX.cMELRADEXLog.FlushBufferedLines()
            cMELRADEX.LogTaskId = CurLogTaskId
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a worker task and sends the request to the matching FileTask method according to its
    ''' action. Pause, resume, error and resend requests are handled directly, and all other actions
    ''' are queued for the task to handle in its own order.
    ''' </summary>
    Private Sub ProcessCopyBlockEvent(Request As FileTaskRequest,
                                      DestFileTask As FileTask
                                     )
        Dim nMELRADEXHandle As Integer
        Dim CurLogTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = Request.JobDisplayId
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Processing CopyBlockEvent: " & Environment.NewLine &
                                        Request.ToString(),
                                       True, True
                                     )
            End If

            If Request.FileAction = FileTaskRequest.ActionRequests.PauseMigration _
                OrElse Request.FileAction = FileTaskRequest.ActionRequests.ResumeMigration Then
                ' Pause and resume share one handler, which reads the action from the request
                ' itself.
                DestFileTask.PauseOrResumeDestWriter(Request, False)
            ElseIf Request.FileAction = FileTaskRequest.ActionRequests.DestinationByteRequestError Then
                DestFileTask.CopyBlockErrorReturned(Request)
            ElseIf Request.FileAction = FileTaskRequest.ActionRequests.RequestForFileBlockResend Then
                ' SequenceNumber is converted with CInt, so a value outside the Integer range
                ' raises OverflowException, which the Catch reports. The third argument is True
                ' when the block type carries the RetransmitRequest bit.
                DestFileTask.ResendFileBlock(CInt(Request.Buffer.SequenceNumber), Request.ComServerNameUpper.ToUpperInvariant,
                                             (Request.Buffer.BlockType And FileBlockTypes.RetransmitRequest) <> 0)
            Else
				'   Queue the request to be serviced by the FileTask
				DestFileTask.EnqueInterTaskRequest(Request)
			End If
		Catch ex As Exception
			MELRADEX_AssertNotify(ex, "", "")
		Finally
			cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
			cMELRADEX.cMELRADEXLog.FlushBufferedLines()
			cMELRADEX.LogTaskId = CurLogTaskId
		End Try
    End Sub
#End Region ' ComServiceSet Event Handlers

#Region "Cass Internal Methods"
    ''' <summary>
    ''' Removes the copy-block task registered under the origin task id and then sets its CancelCopy
    ''' flag. An id that is not registered does nothing. The dictionary lock is held only for the
    ''' lookup and removal, and the flag is set after the lock is released.
    ''' </summary>
    Friend Sub TerminateCopyBlockTask(OriginTaskId As Guid)
        Dim nMELRADEXHandle As Integer
        Try
            nMELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TerminateCopyBlockTask", -2)

            Dim CopyBlockTask As CopyBlockTask = Nothing
            SyncLock m_CopyBlockTasksForRemotes
                If m_CopyBlockTasksForRemotes.TryGetValue(OriginTaskId, CopyBlockTask) Then
                    m_CopyBlockTasksForRemotes.Remove(OriginTaskId)
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removed CopyBlockTask for OriginFileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}", OriginTaskId, m_CopyBlockTasksForRemotes.Count), True, True)
                    End If
                End If
            End SyncLock

            '   Break out of the read write synch wait then kill the tasks
            If CopyBlockTask IsNot Nothing Then
                CopyBlockTask.CancelCopy = True
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMELRADEXHandle)
        End Try
    End Sub
#End Region ' Cass Internal Methods

End Class ' FileIOService

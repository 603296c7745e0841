Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports DorleTra
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared

''' <summary>
''' One instance serves every call, and calls may run at the same time on many threads without being
''' posted to a synchronization context. For that reason the job map, the volume map and the
''' callback map below each have their own lock.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Public Class MELRADEXFileJrnl
    Inherits AltaNix.MELRADEXServiceBase
    Implements IDisposable
    Implements MELRADEXFileIOShared.ISPIFileJrnl
#Region " Module Specific Properties "
    ''' <summary>
    ''' The constructor sets this to the instance being built, so it is Nothing until then. It
    ''' returns the same object as clsMELRADEXFileJrnl.
    ''' </summary>
    Friend Shared ReadOnly Property cFileJrnlService() As MELRADEXFileJrnl
        Get
            Return _cFileJrnlService
        End Get
    End Property
    Private Shared _cFileJrnlService As MELRADEXFileJrnl
    ''' <summary>
    ''' If true, the service configuration stated that it was ok to open the replica file
    ''' without using the file share. This is generally used for a Replica MFT where the
    ''' Journal and the Replica are both on the Source Server. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared OpenHandlesOnLockedReplicaFiles As Boolean
    ''' <summary>
    ''' Copied from the local computer configuration's ClientCreatesConnection only for the
    ''' NDS_Professional and AccessMFT product categories. For every other category it keeps its
    ''' default of False.
    ''' </summary>
    Friend Shared ServiceCreatesConnection As Boolean
    ''' <summary>
    ''' The service name, used as the log task id and as the log file prefix. For AccessMFT its
    ''' first three characters are replaced by "MFTE". Dispose, ExchangeLockLists and
    ''' GetServiceStatus set the task id back to this value before they log.
    ''' </summary>
    Friend Shared ServiceLogTaskId As String
#End Region

#Region " Class level variables "
    ''' <summary>
    ''' The key is the drive letter. It contains the active Jrnl Volumes.
    ''' </summary>
    ''' <remarks>
    ''' a journal volume is an entry into this collection. 
    ''' </remarks>
    Private m_Volumes As System.Collections.Generic.Dictionary(Of String, Volume) _
         = New System.Collections.Generic.Dictionary(Of String, Volume)(32, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Used to locks access to m_Volumes
    ''' </summary>
    ''' <remarks></remarks>
    Private m_LockJrnlVolumes As New MELRADEXMutexTraced("m_LockJrnlVolumes")

    ''' <summary>
    ''' Kept for two checks: the sender IP validation in QueueRequest and the per-machine
    ''' ClientCreatesConnection lookup in GetServiceStatus.
    ''' </summary>
    Private m_clsMELRADEXComConfig As MELRADEXComConfigLib.MELRADEXComConfig

    ''' <summary>
    ''' GetServiceStatus uses this to find or create the requesting machine's service item when it
    ''' saves a new callback.
    ''' </summary>
    Friend m_ServiceSet As MELRADEXComServiceSetLib.ComServiceSet

    Friend ReadOnly Property ServiceSet() As MELRADEXComServiceSetLib.ComServiceSet
        Get
            Return m_ServiceSet
        End Get
    End Property

    ''' <summary>
    ''' Captured in UTC when the instance is created. Every GetServiceStatus call reports it
    ''' unchanged as ServiceStartTime.
    ''' </summary>
    Private m_ServiceStartTime As Date = Date.UtcNow

    ''' <summary>
    ''' 'key is the JobKey 
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Jobs As Dictionary(Of Guid, Job) = New Dictionary(Of Guid, Job)
    ''' <summary>
    ''' Guards m_Jobs and m_JobsToDispose. Recursion is allowed, so a thread that already holds it
    ''' may take it again. Job.Dispose and Job.QueueRequest are always called after this lock is
    ''' released, so a job's own work never runs while the jobs lock is held.
    ''' </summary>
    Private m_LockJobs As New MELRADEXReaderWriterLockSlim("m_LockJobs", System.Threading.LockRecursionPolicy.SupportsRecursion)
    ''' <summary>
    ''' Jobs waiting to be disposed. Entries come from QueueJobDispose, and from QueueRequest when a
    ''' new JobId replaces the job held under the same JobKey. DiscardOldJobClasses empties the
    ''' queue.
    ''' </summary>
    Private m_JobsToDispose As Queue(Of Job) = New Queue(Of Job)
    ''' <summary>
    ''' Starts as the constructor's flags plus bits added from the computer configuration.
    ''' Service-wide trace requests in ExecuteRequest change it later. It is ORed into every job
    ''' trace request, and its UseIndividualJobLogFiles bit decides whether a new job gets its own
    ''' log file.
    ''' </summary>
    Private m_ServiceTraceFlags As LogDetailLevels
    ''' <summary>
    ''' True when the service trace runs in wrapping mode. New per-job logs then start with the wrap
    ''' argument 1000 instead of 0.
    ''' </summary>
    Private m_ServiceUsingWrapTrace As Boolean
    ''' <summary>
    ''' Saves the client connection so that we can callback in that socket.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_JrnlOpContexts As Dictionary(Of String, OperationContext) = New Dictionary(Of String, OperationContext)
#End Region

#Region " Class shared variable "
    ''' <summary>
    ''' Holds the same instance as _cFileJrnlService. The constructor assigns it just after hooking
    ''' up the bus delegates.
    ''' </summary>
    Private Shared m_clsMELRADEXFileJrnl As MELRADEXFileJrnl

    ''' <summary>
    ''' Public access to the single instance. It is Nothing until the constructor reaches its
    ''' assignment.
    ''' </summary>
    Public Shared ReadOnly Property clsMELRADEXFileJrnl() As MELRADEXFileJrnl
        Get
            Return m_clsMELRADEXFileJrnl
        End Get
    End Property
#End Region

#Region " New() and Dispose() "
    ''' <summary>
    ''' Configures logging from the arguments and the local computer configuration, points the
    ''' journal bus at this instance's methods, tries to enable the backup privilege, and then
    ''' starts the service for the ISPIFileJrnl contract. Any exception is attached and rethrown, so
    ''' the caller never gets a half-built service.
    ''' </summary>
    Public Sub New(ByVal ServiceTrace As RequestTrace.RequestTypes, _
                   ByVal ServiceTraceFlags As LogDetailLevels, _
                   ByVal clsMELRADEXComConfig As MELRADEXComConfigLib.MELRADEXComConfig, _
                   ByVal TraceMemory As Boolean, _
                   ByVal CallersMELRADEXCommon As MELRADEXCommon, _
                   ByVal clsServiceSet As MELRADEXComServiceSetLib.ComServiceSet)

        ' Stays 0 if an exception happens before the routine push, and that 0 is what the Finally
        ' pops.
        Dim RoutineId As Integer

        Try
            'Following are used in MELRADEX_RoutineNew and to reduce the time spent in Routine New, we set them first
            ModuleName = "MELRADEXFileJrnl"
            ' ModuleName and cMELRADEX are assigned first because every later step, including the
            ' routine push and the logging, goes through them.
            cMELRADEX = CallersMELRADEXCommon
            m_clsMELRADEX = cMELRADEX

            m_clsMELRADEXComConfig = clsMELRADEXComConfig
            m_ServiceSet = clsServiceSet
            ' The shared references are set before the service is started, so shared members that
            ' read cFileJrnlService find this instance.
            _cFileJrnlService = Me
            Dim ServiceName As String = clsMELRADEXComConfig.ServiceName_JrnlService
            If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.AccessMFT Then
                ' Keeps everything after the first three characters. For example, "ABCJrnl"
                ' becomes "MFTEJrnl". A name shorter than three characters would make Substring
                ' throw, and the Catch would rethrow it.
                ServiceName = "MFTE" & ServiceName.Substring(3)
            End If
            ServiceLogTaskId = ServiceName
            ' The local machine's configuration supplies the trace path, the TraceDriver and
            ' TraceJournal switches, ClientCreatesConnection and the ServiceConfigsFlags bits
            ' tested below.
            Dim ComputerConfig As MELRADEXComConfigLib.ComputerConfig = clsMELRADEXComConfig.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
            If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.NDS_Professional OrElse cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.AccessMFT Then
                ServiceCreatesConnection = ComputerConfig.ClientCreatesConnection
            End If

            cMELRADEX.LogTaskId = ServiceLogTaskId
            cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = ServiceLogTaskId
            ' The folder is filled only when none was set earlier, so a folder chosen before this
            ' point is kept.
            If Len(cMELRADEX.cMELRADEXLog.LogFolder) = 0 Then
                'This will generally get set in clsMELRADEXComConfig.New if necessary.
                cMELRADEX.cMELRADEXLog.LogFolder = ComputerConfig.TracePath
            End If
            ' Each configuration test below only adds bits to the caller's flags and never clears
            ' one. For example, EnhancedQA in ServiceConfigsFlags adds both Timing and LockFiles.
            m_ServiceTraceFlags = ServiceTraceFlags
            If (ComputerConfig.ServiceConfigsFlags And JrnlServiceConfig_Flags.UseIndividualJobLogFiles) <> 0 Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.UseIndividualJobLogFiles
            End If
            If ComputerConfig.TraceDriver Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.Driver
            End If
            ' This shared flag is only ever set to True here and is never reset, so it stays set
            ' for the rest of the process.
            If (ComputerConfig.ServiceConfigsFlags And JrnlServiceConfig_Flags.ReadLockedFilesWithoutFileShare) <> 0 Then
                OpenHandlesOnLockedReplicaFiles = True
            End If

            If (ComputerConfig.ServiceConfigsFlags And JrnlServiceConfig_Flags.EnhancedQA) <> 0 Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.Timing Or LogDetailLevels.LockFiles
            End If
            If cMELRADEX.DebugMode Then
                'Always trace debug builds.
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.Errors
            End If
            cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
            ' The trace mode is chosen in this order. An explicit TraceStart request comes first.
            ' Next is a configured journal trace without UseTraceWrap. Next is wrapping, from
            ' either the request or UseTraceWrap, which uses a third argument of 1000 and records
            ' wrap mode. Otherwise the log is stopped. If both TraceJournal and UseTraceWrap are
            ' configured, the wrapping branch wins.
            If ServiceTrace = RequestTrace.RequestTypes.TraceStart Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
            ElseIf ComputerConfig.TraceJournal AndAlso (ComputerConfig.ServiceConfigsFlags And JrnlServiceConfig_Flags.UseTraceWrap) = 0 Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
            ElseIf ServiceTrace = RequestTrace.RequestTypes.TraceStartWrapping OrElse (ComputerConfig.ServiceConfigsFlags And JrnlServiceConfig_Flags.UseTraceWrap) <> 0 Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                m_ServiceUsingWrapTrace = True
            Else
                cMELRADEX.cMELRADEXLog.LogStop()
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ZennoRio MELRADEX_AssemblyFileVersion={0}", MELRADEX_AssemblyFileVersion), True, True)
            End If
            ' A TraceMemory argument also sets the Memory bit in m_ServiceTraceFlags, so per-job
            ' logs created later start memory statistics as well.
            If TraceMemory OrElse (m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0 Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.Memory
                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
            End If

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)

            'If I routine push before doing the Trace, then the trace file name will contain the service file name. If the trace is not for a service
            'the file name will not contain the service name.
            cMELRADEX.TraceDLLVersion()

            'MELRADEXJrnlBus
            RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists = AddressOf ExchangeLockLists
            ' From here on the bus calls this instance through these delegates, along with
            ' ExchangeLockLists set just above. Bus traffic and endpoint calls therefore share the
            ' same code and the same job and volume maps. Releasing a destination file lock goes
            ' straight to the LockManager instance.
            RalveTec.MELRADEXJrnlBus.ptrExecuteRequest = AddressOf ExecuteRequest
            RalveTec.MELRADEXJrnlBus.ptrGetServiceStatus = AddressOf GetServiceStatus
            RalveTec.MELRADEXJrnlBus.ptrQueueRequest = AddressOf QueueRequest
            RalveTec.MELRADEXJrnlBus.ptrGetJournalOperationContext = AddressOf GetJrnlOperationContext
            RalveTec.MELRADEXJrnlBus.ptrReleaseDestinationFileLock = AddressOf LockManager.LockManagerInstance.ReleaseDestinationFileLock

            cMELRADEX.MELRADEX_ErrorCountMaxCritical = Int32.MaxValue
            cMELRADEX.MELRADEX_ErrorCountMaxWarnings = Int32.MaxValue

            ' Set before the privilege attempt and before StartService, so both shared references
            ' are ready when the service starts.
            m_clsMELRADEXFileJrnl = Me

            'Attempt to enable the SeBackupPrivilege so that the service
            'can assign clsLockList.BackupHandle 
            'This is not taking the place of the 'RunAs' SeBackupPrivilege processing in the Job
            'class as the service sometimes hands Locks to other Jobs. The imports windows user for that job
            'grants the SeBackupPrivilege when the job is started to guarantee that these backup FileStreams 
            'have opportunity to call .Seek which requires SeBackupPrivilege. 
            If Not LockManager.EnablePrivilege("SeBackupPrivilege") AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable SeBackupPrivilege", True, True)

            ' Runs only after the log, the bus delegates, the shared references and the backup
            ' privilege attempt are in place. The contract type ISPIFileJrnl is registered under
            ' the service name chosen above.
            MyBase.StartService(GetType(ISPIFileJrnl), ServiceName, clsMELRADEXComConfig, Nothing, 0, Nothing)

            ' When the computer configuration asks for it, driver tracing starts for no particular
            ' job (Nothing).
            If MyBase.ComputerConfig.TraceDriver Then
                LockManager.LockManagerInstance.StartDriverTraceForJob(Nothing)
            End If

        Catch ex As Exception
            ' The failure is attached and rethrown, and the Finally still pops whatever routine
            ' was pushed.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub


    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Stays 0 unless the routine push below runs. It is popped in the inner Finally.
        Dim RoutineId As Integer
        ' disposedValue turns a second call into a no-op. It is set to True at the end even when
        ' disposing is False or MELRADEXCommon is no longer initialized, and in those cases no
        ' cleanup runs.
        If Not Me.disposedValue Then
            If disposing Then
                'Thread(s) can still be running and calling into MELRADEXCommon, so it is best to dispose or destroy MELRADEXCommon last
                'If it this dispose is for the dll, then MELRADEXFileJrnlSvc will dispose this class.
                'If it this dispose is for the Service, then the main program will be setting LogTaskID to ServiceTaskId;
                'If MELRADEXCommon is no longer initialized we must not attempt to use it.
                If MELRADEXCommonSource.IsMELRADEXCommonInitialized Then
                    ' The caller's task id is saved and put back after cleanup, so service-level
                    ' shutdown messages do not leave the caller's id changed.
                    Dim Save_cMELRADEXLogTaskId As String = cMELRADEX.LogTaskId
                    Try
                        cMELRADEX.LogTaskId = ServiceLogTaskId
                        RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)

                        ' Shutdown order is: driver trace and lock manager first, then all jobs,
                        ' then queued disposals, then volumes, and finally the service host.
                        LockManager.LockManagerInstance.StopDriverTraceForJob(Guid.Empty)
                        LockManager.LockManagerInstance.Dispose()

                        ' Each pass removes one job under the write lock and disposes it after the
                        ' lock is released. The loop ends once m_Jobs is empty. Jobs already
                        ' removed from m_Jobs but still waiting in m_JobsToDispose are disposed by
                        ' the DiscardOldJobClasses call that follows.
                        Do
                            Dim Job As Job = Nothing
                            Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                                If m_Jobs.Count = 0 Then
                                    Exit Do
                                End If
                                Job = m_Jobs.Values(0)
                                m_Jobs.Remove(m_Jobs.Keys(0))
                            End Using
                            Job.Dispose()
                        Loop
                        DiscardOldJobClasses()

                        ' Every volume is disposed and the map is cleared while the volume mutex
                        ' is held, so the Volume property cannot add an entry in the meantime.
                        m_LockJrnlVolumes.WaitOne()
                        For Each JrnlVolume As Volume In m_Volumes.Values
                            JrnlVolume.Dispose()
                        Next
                        m_Volumes.Clear()
                        m_LockJrnlVolumes.ReleaseMutex()
                        ' ServiceHost.Abort closes the host at once instead of waiting for calls
                        ' in progress.
                        m_ServiceHost.Abort()

                    Catch ex As Exception
                        ' Errors during cleanup are reported, not rethrown, so Dispose always
                        ' reaches the Finally, restores the task id and marks the object disposed.
                        MELRADEX_AssertNotify(ex, "", "")
                    Finally
                        cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                        ' The log for the service task id, set at the start of cleanup, is closed
                        ' after the routine pop.
                        cMELRADEX.LogTaskIdClose()
                    End Try
                    cMELRADEX.LogTaskId = Save_cMELRADEXLogTaskId
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Private Volume Classes "
    ''' <summary>
    ''' If drive is a local drive, returns existing or new VolumeJrnl class.
    ''' </summary>
    ''' <param name="DriveLetter"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Friend ReadOnly Property Volume(ByVal DriveLetter As String) As Volume
        Get
            ' Returns the cached Volume for a drive letter and creates it the first time that
            ' letter is seen. Keys ignore case, so "c" and "C" share one entry.
            Dim JrnlVolume As Volume = Nothing
            Try
                ' The mutex is held across the lookup, the volume query and the add, so two
                ' callers asking for the same new drive cannot both create it. The Finally
                ' releases the mutex even when one of the throws below fires.
                m_LockJrnlVolumes.WaitOne()
                If m_Volumes.TryGetValue(DriveLetter, JrnlVolume) = False Then
                    ' Look up the file system used by the volume.
                    Dim volumeName As New Text.StringBuilder(260)
                    Dim fileSystemName As New Text.StringBuilder(260)
                    Dim serialNumber As Integer
                    Dim maxLen As Integer
                    Dim flags As PelneVex.WinAPIs.FileSystemFeature
                    ' The root path is built from the letter, so "D" becomes "D:\". Both name
                    ' buffers hold 260 characters.
                    If PelneVex.WinAPIs.GetVolumeInformation(DriveLetter & ":\", volumeName, 260, serialNumber, maxLen, flags, fileSystemName, 260) = False Then
                        Dim LastDosError As Int32 = Runtime.InteropServices.Marshal.GetLastWin32Error
                        ' The Win32 error is made negative before it goes into the exception. For
                        ' example, 5 becomes -5, while a value that is already negative is passed
                        ' as is.
                        Throw New DorleTra.MELRADEXException(cMELRADEX, Nothing, If(LastDosError < 0, LastDosError, -LastDosError), _
                                                             String.Format("GetVolumeInformation error on Server={0}, Volume={1}", _
                                                             MachineName.LocalMachine.DisplayName, _
                                                             DriveLetter & ":"), MELRADEXCommon.EventSeverity.Information)
                    End If
                    Dim FileSystemUsed As String = fileSystemName.ToString()
                    ' Only volumes reporting exactly "NTFS" or "ReFS" are journaled; the
                    ' comparison is case sensitive. On this throw, or on the failed query above,
                    ' nothing is cached, so the next call for that letter queries again.
                    If FileSystemUsed <> "NTFS" AndAlso FileSystemUsed <> "ReFS" Then
                        Throw New DorleTra.MELRADEXException(cMELRADEX, Nothing, , String.Format(MELRADEX_Msg(5831) & MELRADEX_Msg(4910), FileSystemUsed, MachineName.LocalMachine.DisplayName, DriveLetter & ":"), MELRADEXCommon.EventSeverity.Information)
                    End If
                    ' The volume is added only after both checks pass.
                    JrnlVolume = New Volume(DriveLetter)
                    m_Volumes.Add(DriveLetter, JrnlVolume)
                End If
            Finally
                m_LockJrnlVolumes.ReleaseMutex()
            End Try
            Return JrnlVolume
        End Get
    End Property
#End Region

#Region " Private Job Classes "

    ''' <summary>
    ''' Takes a monitoring request for a job and hands it to that job's queue, creating the Job the
    ''' first time its JobKey is seen. Errors are reported and returned as MELRADEXExceptionData.
    ''' Success, or a request that is deliberately ignored, returns Nothing.
    ''' </summary>
    Public Function QueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements MELRADEXFileIOShared.ISPIFileJrnl.QueueRequest
        Dim RoutineId As Integer
        Try
            ' Passed ByRef, so Request.JobDisplayId is normalized in place, and a Job created
            ' below gets the normalized id.
            SetLogTaskIdFromJobDisplayId(Request.JobDisplayId, Request.RequesterMachine)
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueueRequest", -2)

            ' An empty JobKey is refused before any lookup, because jobs are keyed by it.
            If Request.JobKey = Guid.Empty Then
                Throw New ApplicationException("Missing JobKey")
            End If

            ' Calls without a current OperationContext skip the channel and sender checks below.
            ' When IsSureSync7 is set, every call skips them.
            If OperationContext.Current IsNot Nothing AndAlso Not cMELRADEX.IsSureSync7 Then

                ' A channel that is neither Opened nor Opening cannot carry later callbacks, so
                ' the request is refused with an error in the Connecting category.
                If OperationContext.Current.Channel.State <> CommunicationState.Opened AndAlso _
                   OperationContext.Current.Channel.State <> CommunicationState.Opening Then

                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to process connect request. Callback channel is closed. ", MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.Connecting, "")
                End If


                Dim messageProperties As MessageProperties = OperationContext.Current.IncomingMessageProperties
                ' The sender is checked only when the remote endpoint property is present. Without
                ' it, no IP check is made.
                If messageProperties.Keys.Contains(RemoteEndpointMessageProperty.Name) Then
                    Dim EndPointProperty As RemoteEndpointMessageProperty = CType(messageProperties.Item(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
                    Dim IpAddress As String = EndPointProperty.Address
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueRequest from {0}:{1}", IpAddress, EndPointProperty.Port), True, True)

                    ' The SourceMachine header is uppercased. A missing header becomes an empty
                    ' string and is refused.
                    Dim HeaderMachine As String = If(MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceMachine"), "").ToUpperInvariant
                    If Len(HeaderMachine) = 0 Then
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Machine identification is missing. ", MELRADEXCommon.EventSeverity.Error_, MELRADEXCommon.EventCategory.None, "")
                    End If

                    ' The configuration checks IpAddress against HeaderMachine. Any exception from
                    ' this check ends the request through the Catch below.
                    m_clsMELRADEXComConfig.ValidateSendersIPAddress(HeaderMachine, IpAddress)
                End If
            End If

            ' GetSpecificFiles and RoleReversal carry no root path. Every other type needs one
            ' whose second character is a colon. For example, "C:\Data" passes, "\\srv\share"
            ' fails the colon test, and "C" fails the length test before Substring could throw.
            Select Case Request.RequestType
                Case RequestMonitor.RequestTypes.GetSpecificFiles, _
                    RequestMonitor.RequestTypes.RoleReversal
                    'no root path specified. 
                Case Else
                    If Len(Request.RootPath) < 2 Then
                        Throw New ApplicationException("Missing Root Path specification. ")
                    End If
                    If Request.RootPath.Substring(1, 1) <> ":" Then
                        Throw New ApplicationException("Root path does not specify a drive letter. ")
                    End If
            End Select

            ' A CurrentState request with StartEndMessages marks a client start. If the JobKey
            ' maps to a Job with a different JobId, that job is queued for disposal and removed,
            ' so the lookup below creates a fresh Job. If the JobId matches, the existing job is
            ' kept.
            If Request.RequestType = RequestMonitor.RequestTypes.CurrentState AndAlso _
               (Request.Flags And CurrentState_RequestorFlags.StartEndMessages) <> 0 Then
                'The client is starting. If we have an old instance of the job class, dispose it.
                Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                    Dim Job As Job = Nothing
                    If m_Jobs.TryGetValue(Request.JobKey, Job) Then
                        If Job.JobId <> Request.JobId Then
                            'replacing the existing job with a new instance
                            m_JobsToDispose.Enqueue(Job)
                            m_Jobs.Remove(Job.JobKey)
                        End If
                        Job = Nothing
                    End If
                End Using
            End If
            ' Disposes the replaced job, plus any jobs queued by QueueJobDispose, outside the
            ' write lock.
            DiscardOldJobClasses()
            Dim Job2 As Job = Nothing
            Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                ' A RoleReversal for an unknown job is logged and dropped. Exit Try releases the
                ' lock, pops the routine and returns Nothing.
                If m_Jobs.TryGetValue(Request.JobKey, Job2) = False Then
                    If Request.RequestType = RequestMonitor.RequestTypes.RoleReversal Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request because job does not exist. JobId={0}, RequestType={1}", Request.JobId, Request.RequestType.ToString), True, True)
                        Exit Try
                    End If
                    ' A new job is keyed by JobKey. When every job gets its own log file, the log
                    ' restarts with a prefix built from the current task id. "J42" gives "42
                    ' Jrnl", an id starting with "MFT" is used as is, and any other id gets "
                    ' Jrnl" appended. TraceWasExplicit records that this job was traced.
                    Job2 = New Job(Request.JobId, Request.JobKey, Request.ComServiceId, Request.JobDisplayId, Request.RequesterMachine)
                    m_Jobs.Add(Request.JobKey, Job2)
                    If (m_ServiceTraceFlags And LogDetailLevels.UseIndividualJobLogFiles) <> 0 Then
                        cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
                        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                        If cMELRADEX.LogTaskId.StartsWith("J") Then
                            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId.Substring(1) & " Jrnl"
                        ElseIf cMELRADEX.LogTaskId.StartsWith("MFT") Then
                            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId
                        Else
                            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId & " Jrnl"
                        End If
                        Job2.TraceWasExplicit = True
                        If m_ServiceUsingWrapTrace Then
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        Else
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        End If
                        If (m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0 Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal Version={0}", MELRADEX_AssemblyFileVersion()), True, True)
                    End If
                ElseIf (m_ServiceTraceFlags And LogDetailLevels.UseIndividualJobLogFiles) = 0 AndAlso _
                       Job2.TraceWasExplicit = False Then
                    'This job is not traced now, but it was traced at one time. so turn trace off
                    cMELRADEX.cMELRADEXLog.LogStop()
                End If
                ' A terminating job accepts no more requests. The check is made while the lock is
                ' still held, for new and existing jobs alike.
                If Job2.Terminate Then
                    'Some time after starting or canceling this job, we received a termination trace.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request because the job is terminating. JobId={0}, RequestType={1}", Job2.JobId, Request.RequestType.ToString), True, True)
                    Exit Try
                End If
            End Using
            ' The request is queued after m_LockJobs is released, so the job's own processing
            ' never holds the jobs lock.
            Job2.QueueRequest(Request)

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
            ' The exception is turned into data for the caller rather than passed on to the
            ' endpoint.
            Return New MELRADEXExceptionData(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Drains m_JobsToDispose one job per pass. Each job is dequeued and removed from m_Jobs under
    ''' the write lock, then disposed outside it. QueueRequest, ExecuteRequest and Dispose call
    ''' this, so queued jobs are disposed only when one of those runs.
    ''' </summary>
    Private Sub DiscardOldJobClasses()
        Do
            Dim Job As Job = Nothing
            Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                If m_JobsToDispose.Count = 0 Then
                    Exit Do
                End If
                Job = m_JobsToDispose.Dequeue
                ' QueueRequest has already removed a replaced job, but QueueJobDispose leaves the
                ' job in m_Jobs, so the removal for that case happens here. Removal is by JobKey.
                If m_Jobs.ContainsKey(Job.JobKey) Then
                    m_Jobs.Remove(Job.JobKey)
                End If
            End Using
            Job.Dispose()
            Job = Nothing
        Loop
    End Sub

    ''' <summary>
    ''' Only schedules disposal. Nothing is disposed until DiscardOldJobClasses next runs. A job
    ''' whose key is no longer in m_Jobs, or that is already waiting, is not queued again. Errors
    ''' are reported, not thrown.
    ''' </summary>
    Friend Sub QueueJobDispose(ByVal Job As Job)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueueJobDispose", -2)
            Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                If m_Jobs.ContainsKey(Job.JobKey) AndAlso Not m_JobsToDispose.Contains(Job) Then
                    m_JobsToDispose.Enqueue(Job)
                End If
            End Using
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub
#End Region

#Region " MELRADEXJrnlBus methods "

    ''' <summary>
    ''' Client calls this method to send a Query asking for a report of a Jrnl state.
    ''' </summary>
    ''' <param name="ResponseQuery"></param>
    ''' <remarks>
    ''' The sender generally uses a client call back interface and a new thread so that 
    ''' the sender is not delayed waiting for the receiver to respond.
    ''' </remarks>
    Public Sub QueryJournal(ByVal ResponseQuery As MELRADEXFileIOShared.ResponseQueryJournal) Implements MELRADEXFileIOShared.ISPIFileJrnl.QueryJournal
        ' The call returns as soon as the task is scheduled. The bus handles the query on a pool
        ' thread, and neither a result nor an exception from it reaches the caller.
        Threading.Tasks.Task.Factory.StartNew(Sub()
                                                  RalveTec.MELRADEXJrnlBus.QueryMonitor(ResponseQuery)
                                              End Sub)
    End Sub

    Public Function QueryJournalWithReply(ByVal ResponseQuery As MELRADEXFileIOShared.ResponseQueryJournal) As String Implements MELRADEXFileIOShared.ISPIFileJrnl.QueryJournalWithReply
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Client cals this method to send a response to a Monitor Request
    ''' </summary>
    ''' <param name="ResponseReq">Copy of Request.</param>
    ''' <remarks>
    ''' The sender generally uses a client call back interface and a new thread so that 
    ''' the sender is not delayed waiting for the receiver to respond.
    ''' 
    ''' Client calls this method to send data to the clients on the receivers sender threads
    ''' </remarks>
    Public Sub Response(ByVal ResponseReq As MELRADEXFileIOShared.ResponseToRequest) Implements MELRADEXFileIOShared.ISPIFileJrnl.Response
        ' Hands the response to the bus on a pool thread in the same way, so the sender returns
        ' without waiting for it to be processed.
        Threading.Tasks.Task.Factory.StartNew(Sub()
                                                  RalveTec.MELRADEXJrnlBus.Response(ResponseReq)
                                              End Sub)
    End Sub

    Public Function ResponseWithReply(ByVal ResponseReq As ResponseToRequest) As String Implements MELRADEXFileIOShared.ISPIFileJrnl.ResponseWithReply
        Throw New NotImplementedException
    End Function

    Public Sub LockList(ByVal LockList As MELRADEXFileIOShared.LockList) Implements MELRADEXFileIOShared.ISPIFileJrnl.LockList
        ' The lock list goes to the bus asynchronously. Unlike ExchangeLockLists, nothing here
        ' checks block order or job state before the bus sees it.
        Threading.Tasks.Task.Factory.StartNew(Sub()
                                                  RalveTec.MELRADEXJrnlBus.LockList(LockList)
                                              End Sub)
    End Sub

    Public Function LockListWithReply(ByVal LockList As MELRADEXFileIOShared.LockList) As String Implements ISPIFileJrnl.LockListWithReply
        Throw New NotImplementedException
    End Function


    ''' <summary>
    ''' Client sends requests to keep Jrnl synced with Source File System
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <remarks>
    ''' The sender generally uses a client call back interface and a new thread so that 
    ''' the sender is not delayed waiting for the receiver to respond.
    ''' </remarks>
    Public Function ExecuteRequest(ByVal Request As MELRADEXFileIOShared.RequestTrace) As MELRADEXExceptionData Implements MELRADEXFileIOShared.ISPIFileJrnl.ExecuteRequest
        ' Handles trace control. A request with a JobId goes to that job's trace queue. A request
        ' without one changes the service-wide trace. Errors come back as MELRADEXExceptionData
        ' with MELRADEX_Msg(4911) in front of the message. Success, or a request that is ignored,
        ' returns Nothing.
        Dim RoutineId As Integer
        Try
            ' The log file prefix. An empty JobDisplayId uses the service task id. "J42" gives "42
            ' Jrnl", an id starting with "MFT" is kept, and any other id gets " Jrnl" appended. It
            ' is computed from the id before SetLogTaskIdFromJobDisplayId normalizes it.
            Dim JobIdForTraceFile As String = ""
            If Len(Request.JobDisplayId) = 0 Then
                Request.JobDisplayId = ServiceLogTaskId
                cMELRADEX.LogTaskId = ServiceLogTaskId
                JobIdForTraceFile = ServiceLogTaskId
            Else
                If Request.JobDisplayId.StartsWith("J") Then
                    JobIdForTraceFile = Request.JobDisplayId.Substring(1) & " Jrnl"
                ElseIf Request.JobDisplayId.StartsWith("MFT") Then
                    JobIdForTraceFile = Request.JobDisplayId
                ElseIf Len(JobIdForTraceFile) = 0 Then
                    JobIdForTraceFile = Request.JobDisplayId & " Jrnl"
                End If
                ' This also rewrites Request.JobDisplayId, so a job created below gets the
                ' normalized id.
                SetLogTaskIdFromJobDisplayId(Request.JobDisplayId, Request.RequesterMachine)
            End If

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ExecuteRequest", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            ' Jobs waiting for disposal are cleared out before the job lookup, so a replaced job
            ' is not still in the map.
            DiscardOldJobClasses()

            With Request
                If .JobId <> Guid.Empty Then
                    Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                        Dim Job As Job = Nothing
                        ' The Job is created on its first trace request. With per-job log files
                        ' on, the log restarts under the job's prefix and title, using wrapping
                        ' when the service trace wraps.
                        If m_Jobs.TryGetValue(.JobKey, Job) = False Then
                            Job = New Job(.JobId, .JobKey, .ComServiceId, .JobDisplayId, .RequesterMachine)
                            m_Jobs.Add(.JobKey, Job)
                            If (m_ServiceTraceFlags And LogDetailLevels.UseIndividualJobLogFiles) <> 0 Then
                                cMELRADEX.cMELRADEXLog.Title = Request.TraceTitle
                                cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
                                cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = JobIdForTraceFile
                                Job.TraceWasExplicit = True
                                If m_ServiceUsingWrapTrace Then
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                                Else
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                                End If
                                If (m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0 Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal Version={0}", MELRADEX_AssemblyFileVersion()), True, True)
                            End If
                        End If
                        ' The service flags are merged into the job's request, so a job trace
                        ' never has fewer bits than the service trace. For example, service
                        ' LockFiles plus request Errors gives both.
                        .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags
                        ' When every job already has its own log file, a job's TraceStop is
                        ' dropped. Every other job request is queued to the job while the jobs
                        ' lock is held.
                        If (m_ServiceTraceFlags And LogDetailLevels.UseIndividualJobLogFiles) = 0 OrElse _
                            Request.RequestType <> RequestTrace.RequestTypes.TraceStop Then
                            Job.QueueTraceRequest(Request)
                        ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring trace stop because tracing journals for all jobs.", True, True)
                        End If
                    End Using
                    ' Job requests end here. The service-wide handling below applies only when
                    ' JobId is empty.
                    Exit Try
                ElseIf cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MirrorService AndAlso OperationContext.Current IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring service trace request that is not from the hub service. ", True, True)
                    Exit Try
                End If

                ' Start requests rewrite the service flags. Wrap mode follows the request type,
                ' and UseIndividualJobLogFiles follows the request's bit. The request's LockFiles
                ' bit turns LockDetail and LockFiles on or off together. The resulting flags are
                ' merged back into the request.
                If .RequestType = MELRADEXFileIOShared.RequestTrace.RequestTypes.TraceStart OrElse _
                    .RequestType = RequestTrace.RequestTypes.TraceStartWrapping Then
                    m_ServiceUsingWrapTrace = .RequestType = RequestTrace.RequestTypes.TraceStartWrapping
                    If (.LogDetailLevel And LogDetailLevels.UseIndividualJobLogFiles) <> 0 Then
                        m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.UseIndividualJobLogFiles
                    Else
                        m_ServiceTraceFlags = m_ServiceTraceFlags And Not LogDetailLevels.UseIndividualJobLogFiles
                    End If

                    If (.LogDetailLevel And LogDetailLevels.LockFiles) <> 0 Then
                        m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.LockDetail Or LogDetailLevels.LockFiles
                    Else
                        m_ServiceTraceFlags = m_ServiceTraceFlags And Not (LogDetailLevels.LockDetail Or LogDetailLevels.LockFiles)
                    End If

                    .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags

                ' A TraceStop while the log is active turns off per-job log files for jobs created
                ' afterwards. Jobs that already have one keep it.
                ElseIf .RequestType = MELRADEXFileIOShared.RequestTrace.RequestTypes.TraceStop AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_ServiceTraceFlags = m_ServiceTraceFlags And Not LogDetailLevels.UseIndividualJobLogFiles
                End If

                Select Case .RequestType
                    ' Starts a non-wrapping trace, possibly in a new folder. If the request has
                    ' the Driver bit, driver tracing also starts for no particular job.
                    Case RequestTrace.RequestTypes.TraceStart
                        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                        cMELRADEX.cMELRADEXLog.LogFileNamePrefix = JobIdForTraceFile
                        TraceSetNewTracePath(.TraceFolder)
                        cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        If ((.LogDetailLevel And LogDetailLevels.Memory) <> 0) OrElse _
                        ((m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start received from '{0}' on {1}. Journal Version={2}", .RequestorUserId, .RequestorMachine, MELRADEX_AssemblyFileVersion()), True, True)
                        End If
                        If (.LogDetailLevel And LogDetailLevels.Driver) <> 0 Then
                            LockManager.LockManagerInstance.StartDriverTraceForJob(Nothing)
                        End If
                    ' A wrapping start keeps the current folder and file prefix. Only the title,
                    ' detail level and memory statistics change.
                    Case RequestTrace.RequestTypes.TraceStartWrapping
                        cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        If ((.LogDetailLevel And LogDetailLevels.Memory) <> 0) OrElse _
                        ((m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start Wrap received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                        End If
                    ' Stops driver tracing when the Driver bit is set, then the log and memory
                    ' statistics. Finally it closes the task id if one is set.
                    Case RequestTrace.RequestTypes.TraceStop
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                        End If
                        If (.LogDetailLevel And LogDetailLevels.Driver) <> 0 Then
                            LockManager.LockManagerInstance.StopDriverTraceForJob(Guid.Empty)
                        End If
                        cMELRADEX.cMELRADEXLog.LogStop()
                        cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                        If Len(cMELRADEX.LogTaskId) > 0 Then cMELRADEX.LogTaskIdClose()

                    ' A split closes an open log, may move the folder, and reopens only if the log
                    ' was open before. A split while the log is closed only updates settings. The
                    ' title changes only when a new one is given.
                    Case RequestTrace.RequestTypes.TraceSplit
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                        End If
                        Dim LogIsOpen As Boolean = cMELRADEX.cMELRADEXLog.LogIsOpen
                        If LogIsOpen Then
                            cMELRADEX.cMELRADEXLog.LogStop()
                        End If
                        TraceSetNewTracePath(.TraceFolder)
                        If Len(.TraceTitle) > 0 Then
                            cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        End If
                        cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                        If ((.LogDetailLevel And LogDetailLevels.Memory) <> 0) OrElse _
                        ((m_ServiceTraceFlags And LogDetailLevels.Memory) <> 0) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        If LogIsOpen Then
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                            If Len(.RequestorUserId) > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                            End If
                        End If
                    ' Both write out the wrap buffer. The argument is True only for TraceEndDumps.
                    Case RequestTrace.RequestTypes.TraceDump, _
                            RequestTrace.RequestTypes.TraceEndDumps
                        TraceSetNewTracePath(.TraceFolder)
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.TraceEndDumps)
                    Case Else
                        ' Any other type throws here, and the Catch returns it to the caller as
                        ' data.
                        Throw New ApplicationException("Unrecognized Request Type=" & .RequestType)
                End Select
            End With


        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
            Dim retex As New MELRADEXExceptionData(ex)
            ' The message gets the 4911 text in front of it, and the exception is returned instead
            ' of rethrown.
            retex.Message = MELRADEX_Msg(4911) & retex.Message
            Return retex

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Moves the trace folder only when needed. Folder names are compared case-insensitively. For
    ''' example, with the log in "C:\Logs", "c:\logs" changes nothing, while "D:\T" stops the log
    ''' and then sets the new folder. An empty folder keeps the current one. While the log stays
    ''' open, the folder is left alone.
    ''' </summary>
    Private Sub TraceSetNewTracePath(ByVal TraceFolder As String)
        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False

        If Len(TraceFolder) > 0 AndAlso cMELRADEX.cMELRADEXLog.LogFolder.ToUpperInvariant <> TraceFolder.ToUpperInvariant Then
            cMELRADEX.cMELRADEXLog.LogStop()
        End If
        If cMELRADEX.cMELRADEXLog.LogIsOpen = False AndAlso Len(TraceFolder) > 0 Then
            cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
        End If
    End Sub
#End Region

#Region " MELRADEXJrnlBus Service Methods"
    ''' <summary>
    ''' Runs ExchangeLockLists synchronously and returns Nothing as the reply string in every case.
    ''' </summary>
    Public Function ExchangeLockListsWithReply(ByVal LockList As MELRADEXFileIOShared.LockList) As String Implements MELRADEXFileIOShared.ISPIFileJrnl.ExchangeLockListsWithReply
        Dim sReply As String = Nothing
        ExchangeLockLists(LockList)
        Return sReply
    End Function

    ''' <summary>
    ''' Receives a block of the job's lock list and passes the blocks to the lock manager in block number order.
    ''' </summary>
    ''' <param name="JobLockList"></param>
    ''' <remarks></remarks>
    Public Sub ExchangeLockLists(ByVal JobLockList As MELRADEXFileIOShared.LockList) Implements MELRADEXFileIOShared.ISPIFileJrnl.ExchangeLockLists
        Dim RoutineId As Integer
        Try
            ' The service task id is used until the job is found. After that, logging switches to
            ' the job's display id.
            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ExchangeLockLists", -2)

            ' A missing list or an empty JobKey is logged and ignored. Nothing goes back to the
            ' sender.
            If JobLockList Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Missing JobLockList, request ignored.", True, True)
                Return
            End If
            If JobLockList.JobKey = Guid.Empty Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Missing JobId, request ignored.", True, True)
                Return
            End If

            Dim Job As Job = Nothing
            ' Only the lookup is done under the jobs lock. The block itself is handled under
            ' SyncLock on the Job, so blocks for one job are handled one at a time while other
            ' jobs carry on.
            Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
                If m_Jobs.TryGetValue(JobLockList.JobKey, Job) = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request because job was not found. JobKey={0}", JobLockList.JobKey), True, True)
                    Return
                End If
            End Using
            cMELRADEX.LogTaskId = Job.JobDisplayId
            ' A terminating job drops the block without touching its sequence state.
            If Job.Terminate Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request because job is terminating. JobKey={0}", Job.JobKey), True, True)
                Return
            End If

            SyncLock Job
            ' A ClientVersion of 0 leaves the job's stored version unchanged.
            If JobLockList.ClientVersion <> 0 Then
                Job.ClientVersion = JobLockList.ClientVersion
            End If
            ' Block 0 with nothing queued starts a new sequence, so the expected number resets to
            ' 0. If blocks are still queued, block 0 is handled like any other number.
            If JobLockList.BlockNumber = 0 Then
                If Job.LockListQueue Is Nothing OrElse Job.LockListQueue.Count = 0 Then
                    Job.ExpectedLockListBlockNumber = 0
                End If
            End If

            ' A block in sequence goes straight to the lock manager. For example, if 3 is expected
            ' and block 5 arrives, it is queued. Block 4 is queued too. When block 3 arrives it is
            ' processed, and the loop below then drains 4 and 5, leaving 6 expected.
            If JobLockList.BlockNumber = Job.ExpectedLockListBlockNumber Then
                LockManager.LockManagerInstance.ProcessLockListFromJob(JobLockList, Job.JobKey)
                Job.ExpectedLockListBlockNumber += 1
            Else
                If Job.LockListQueue Is Nothing Then
                    Job.LockListQueue = New SortedList(Of Long, MELRADEXFileIOShared.LockList)
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("LockList out of sequence. Expecting BlockNumber={0:n0}", Job.ExpectedLockListBlockNumber) & Environment.NewLine & JobLockList.ToString, True, True)
                ' A block number already in the queue is discarded, keeping the first copy
                ' received.
                If Job.LockListQueue.ContainsKey(JobLockList.BlockNumber) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("The block received is a duplicate and will be discarded.", True, True)
                Else
                    Job.LockListQueue.Add(JobLockList.BlockNumber, JobLockList)
                End If
            End If

            If Job.LockListQueue IsNot Nothing Then
                ' The SortedList keeps its keys in ascending order, so Keys(0) is the smallest
                ' queued number. Draining continues only while that number equals the expected
                ' one.
                Do While Job.LockListQueue.Count > 0 AndAlso Job.LockListQueue.Keys(0) = Job.ExpectedLockListBlockNumber
                    LockManager.LockManagerInstance.ProcessLockListFromJob(Job.LockListQueue.Values(0), Job.JobKey)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("LockList queued from saved 'out of sequence' BlockNumber={0:n0}", Job.ExpectedLockListBlockNumber) & Environment.NewLine & Job.LockListQueue.Values(0).ToString, True, True)
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                    End If
                    Job.LockListQueue.Remove(Job.ExpectedLockListBlockNumber)
                    Job.ExpectedLockListBlockNumber += 1
                Loop
                ' When more than 10 blocks are queued, all of them are processed in ascending
                ' order despite any gaps, and the expected number jumps past the largest. For
                ' example, queued blocks 7 to 17 (11 blocks) are processed and 18 becomes
                ' expected.
                If Job.LockListQueue.Count > 10 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Too many LockList blocks out of sequence. Processing all queued LockList items. ", True, True)
                    For ix As Integer = 0 To Job.LockListQueue.Count - 1
                        LockManager.LockManagerInstance.ProcessLockListFromJob(Job.LockListQueue.Values(ix), Job.JobKey)
                    Next
                    Job.ExpectedLockListBlockNumber = Job.LockListQueue.Keys(Job.LockListQueue.Count - 1) + 1
                    Job.LockListQueue.Clear()
                End If
            End If
            End SyncLock

        Catch ex As Exception
            ' Errors are attached and passed to the debug notification but not rethrown, so the
            ' sender sees no fault.
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Client calls to find out if the Service is running and if so what version
    ''' number of MELRADEXFileIOShared
    ''' </summary>
    ''' <param name="JobId">Common to all processes. used for this name. so that all messages can be 
    ''' filtered for one job </param>
    ''' <param name="RequestorMachine">Monitor or Backup Server running the job</param>
    ''' <param name="ClientVersionString"></param>
    ''' <param name="ClientFlags"> 0 = Client for status requested </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetServiceStatus(ByVal JobId As Guid, _
                                     ByVal ProgramType As Integer, _
                                     ByVal RequestorMachine As String, _
                                     ByVal ClientVersionString As String, _
                                     ByVal ClientFlags As Int32) As JrnlServiceStatus Implements MELRADEXFileIOShared.ISPIFileJrnl.GetServiceStatus

        Dim RoutineId As Integer
        ' Set only when this call stores a new callback context. The Finally logs it.
        Dim NewCallbackSaved As Boolean = False

        ' Always returned, even after an early exit or an error. Its Flags carry the version
        ' verdict.
        Dim clsServiceStatus As New JrnlServiceStatus

        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetServiceStatus", -2)

            With clsServiceStatus
                .CurrentUTCTime = Date.UtcNow
                .DBDateZero = New Date(599266080000000000)
                .ServiceStartTime = m_ServiceStartTime
                .ServiceVersionString = MELRADEX_AssemblyFileVersion()
                ' The service version and release are the major and minor file version parts of
                ' the executing assembly.
                .ServiceVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileMajorPart
                .ServiceRelease = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileMinorPart
                ' BaseUtcOffset ignores daylight saving time, and the value is in minutes. For
                ' example, UTC-5 gives -300.
                .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)

                'If the caller is not sending version information then no version checking is done
                'If the client is older it must notify the customer to replace the client or backup software
                If ClientVersionString.Split("."c).Length <> 4 Then
                    .Flags = .Flags Or JrnlServiceStatus.JrnlStatus_Flags.InvalidClientVersion
                    Exit Try
                End If

                Dim ClientVersion() As Byte = cMELRADEX.ParseVersionString(ClientVersionString)
                Dim ClientVersionNumber As Integer = cMELRADEX.BytesToInt(ClientVersion)
                ' A client whose version number is below the one built from these four bytes is
                ' flagged invalid and gets nothing else.
                Dim ServiceVersionNumber As Integer = cMELRADEX.BytesToInt(New Byte() {8, 0, 1, 1})
                If ClientVersionNumber < ServiceVersionNumber Then
                    .Flags = .Flags Or JrnlServiceStatus.JrnlStatus_Flags.InvalidClientVersion
                    Exit Try
                End If

                'The client works with this Service. Save the client WCF call back interface so that Work Requests 
                'can be sent by the Service. We do this now so that we never have Jobs (which further processes Work Requests)
                'running without this save connection.
                Dim ClientNetworkCallbackContext As OperationContext = OperationContext.Current
                ' The context is kept only when the requesting machine's configuration has
                ' ClientCreatesConnection set. Otherwise nothing is saved or registered.
                If ClientNetworkCallbackContext IsNot Nothing AndAlso Not m_clsMELRADEXComConfig.FindOrCreateComputerConfig(RequestorMachine).ClientCreatesConnection Then
                    ClientNetworkCallbackContext = Nothing
                End If
                If ClientNetworkCallbackContext IsNot Nothing Then
                    SyncLock m_JrnlOpContexts
                        Dim clsSavedContext As OperationContext = Nothing
                        ' There is one context per machine, keyed by the uppercased name, which is
                        ' the same key GetJrnlOperationContext reads. A saved context is replaced
                        ' when the session differs or its callback channel is neither Opened nor
                        ' Opening. A live context with the same session is kept.
                        If m_JrnlOpContexts.TryGetValue(RequestorMachine.ToUpperInvariant, clsSavedContext) Then
                            If clsSavedContext.SessionId <> ClientNetworkCallbackContext.SessionId Then
                                'The CallbackChannel is Faulted. ReCreate it
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("OperationContext changed and old value is being removed.", True, True)
                                clsSavedContext = Nothing
                                m_JrnlOpContexts.Remove(RequestorMachine.ToUpperInvariant)
                            Else
                                Dim cico As ICommunicationObject = CType(clsSavedContext.GetCallbackChannel(Of ISPIFileJrnlCallback)(), ICommunicationObject)
                                If cico.State <> CommunicationState.Opened AndAlso cico.State <> CommunicationState.Opening Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Callback is not open and is being removed.", True, True)
                                    clsSavedContext = Nothing
                                    m_JrnlOpContexts.Remove(RequestorMachine.ToUpperInvariant)
                                End If
                            End If
                        End If
                        If clsSavedContext Is Nothing Then
                            m_JrnlOpContexts.Add(RequestorMachine.ToUpperInvariant, ClientNetworkCallbackContext)
                            NewCallbackSaved = True
                        End If
                    End SyncLock

                    ' Only a newly saved callback marks the agent connection as established. Calls
                    ' that reuse a live context skip this step.
                    If NewCallbackSaved Then
                        'This serviceQueueItem will be available to clsSPIjrnl.Response and other. So that
                        'when processing Jrnl requests the client service is inactive flags will be cleared.
                        Dim clsServiceItem As MELRADEXComServiceSetLib.ComServiceItem = ServiceSet.FindOrCreateServiceItem(RequestorMachine, "", PelneVex.MFTEnums.AgentConfig_Flags.Defaulted)
                        'This will clear the ServiceIsBusy and ServiceInactive flag so that the clients Response can be sent
                        ServiceSet.AgentConnectionEstablished(clsServiceItem)
                    End If
                End If

                'Job uses Client Callback interface so that it can send status during restore and backup
                Using ReadLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockJobs)
                    Dim Job As Job = Nothing
                    ' Looks up m_Jobs with the JobId argument under a read lock. When a job is
                    ' found, it saves its callback connection for the requesting machine.
                    If m_Jobs.TryGetValue(JobId, Job) Then
                        Job.SaveCallbackConnection(RequestorMachine)
                    End If
                End Using


                ' Statistics are gathered only on request. Volumes are read under the volume mutex
                ' and jobs under a read lock. Each list stays unset when its collection is empty.
                If (ClientFlags And JrnlServiceStatus.JrnlStatusRq_ClientFlags.ReturnStatistics) <> 0 Then
                    Try
                        m_LockJrnlVolumes.WaitOne()
                        If m_Volumes.Count > 0 Then
                            .Volumes = New System.Collections.Generic.List(Of MELRADEXFileIOShared.JrnlVolumeStatistics)
                            For Each Volume As Volume In m_Volumes.Values
                                .Volumes.Add(Volume.GetStatistics())
                            Next
                        End If
                    Catch ex As Exception
                        Throw
                    Finally
                        m_LockJrnlVolumes.ReleaseMutex()
                    End Try
                    Using ReadLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockJobs)
                        If m_Jobs.Count > 0 Then
                            .Jobs = New System.Collections.Generic.List(Of MELRADEXFileIOShared.JrnlJobStatistics)
                            For Each Job As Job In m_Jobs.Values
                                .Jobs.Add(Job.GetStatistics())
                            Next
                        End If
                    End Using
                End If

            End With

        Catch ex As Exception
            ' Exceptions are reported, not rethrown. The caller still receives clsServiceStatus as
            ' far as it was filled.
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            ' Request and response are logged in the Finally, so early exits for an invalid
            ' version and failures are logged as well.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Request: ProgramType={0}, RequestorMachine={1}, JobId={2}, ClientFlags={3}, NewCallbackSaved={4}",
                                   CType(ProgramType, MELRADEXCommon.MELRADEXProgramIds).ToString, RequestorMachine, JobId.ToString, CType(ClientFlags, JrnlServiceStatus.JrnlStatusRq_ClientFlags).ToString, NewCallbackSaved) & _
                      Environment.NewLine & "Response: " & clsServiceStatus.ToString, True, True)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return clsServiceStatus
    End Function

    ''' <summary>
    ''' Every current job gets the same exception object. The write lock keeps the job set from
    ''' changing during the loop.
    ''' </summary>
    Friend Sub PassLockExceptionToJobs(ByVal MELRADEXEx As MELRADEXException)
        Using WriteLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockJobs)
            For Each Job As Job In m_Jobs.Values
                Job.LockException = MELRADEXEx
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Since the Service can not send from the main WCF receive thread we give it another thread
    ''' The thread uses this context. For more info look at the calling procedures.
    ''' </summary>
    ''' <param name="MachineName">The Monitor or Backup calling this procedure </param>
    ''' <returns></returns>
    Public Function GetJrnlOperationContext(MachineName As String) As OperationContext
        ' Returns Nothing when no context has been saved for the machine. The uppercased key makes
        ' the lookup case-insensitive and matches how GetServiceStatus stores contexts.
        Dim cco As OperationContext = Nothing
        Try
            SyncLock (m_JrnlOpContexts)
                m_JrnlOpContexts.TryGetValue(MachineName.ToUpperInvariant, cco)
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        End Try
        Return cco
    End Function

    ''' <summary>
    ''' Called from a special instance of MELRADEXComConfig which monitors this comservice. 
    ''' </summary>
    ''' <param name="ResponseMon"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Usefull for testing a serviceas it emulates the way a Monitor may monitor the Service.
    ''' </remarks>
    Public Function MonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnl.MonitorEvents
        ' The bus result is returned unchanged, and it runs on the calling thread rather than on a
        ' task.
        Return RalveTec.MELRADEXJrnlBus.MonitorEvents(ResponseMon)
    End Function

#End Region

#Region " Service SetLockList "
    Public Sub SendMELRADEXSerialized(ByVal MELRADEXSerialized As MELRADEXSerialized) Implements ISPIFileJrnl.SendMELRADEXSerialized
        Throw New NotImplementedException
    End Sub

    Public Function SendMELRADEXSerializedWithReply(ByVal MELRADEXSerialized As MELRADEXSerialized) As MELRADEXExceptionData Implements ISPIFileJrnl.SendMELRADEXSerializedWithReply
        Throw New NotImplementedException
    End Function
#End Region

#Region " Service Utility Procedures "
    ''' <summary>
    ''' Normalizes a job display id and makes it the log task id. Ids that start with neither "MFT"
    ''' nor "J" get a "J", so "42" becomes "J42". In MFT mode, "-" plus the requester name goes in
    ''' after the first match of the local computer name. For example, with local SRV1 and requester
    ''' PC2, "MFTSRV1X" becomes "MFTSRV1-PC2X". Being ByRef, the change reaches the caller.
    ''' </summary>
    Private Sub SetLogTaskIdFromJobDisplayId(ByRef JobDisplayId As String, ByVal RequesterComputerName As String)
        If JobDisplayId.StartsWith("MFT") = False AndAlso JobDisplayId.StartsWith("J") = False Then
            JobDisplayId = "J" & JobDisplayId
        End If
        If cMELRADEX.IsMFT Then
            ' The search runs on an uppercased copy, so the case of the name inside the id does
            ' not matter. The cut point is taken from the name's length.
            Dim ix As Integer = JobDisplayId.ToUpperInvariant.IndexOf(MachineName.LocalMachine.ComputerNameUpper)
            If ix >= 0 Then
                JobDisplayId = JobDisplayId.Substring(0, ix + Len(MachineName.LocalMachine.ComputerNameUpper)) & _
                    "-" & RequesterComputerName & JobDisplayId.Substring(ix + Len(MachineName.LocalMachine.ComputerNameUpper))
            End If
        End If
        cMELRADEX.LogTaskId = JobDisplayId
    End Sub
#End Region


End Class

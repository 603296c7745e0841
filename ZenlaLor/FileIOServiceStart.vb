Imports System.Threading
Imports System.Runtime.InteropServices
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib

' The part of FileIOService that its callers reach (the agent's
' start in 007, the service's own files, FileTask, FileIOItem and ThreadPoolItem): the service
' object they reach through cFileIOService, its construction and the start of its host.
' Hosted as its own instance (StartService's ServiceHost(Me, ...)), as the journal and status services are.
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=System.ServiceModel.ConcurrencyMode.Multiple)>
Partial Public Class FileIOService
  ''' <summary>The running service of this process.</summary>
  Friend Shared cFileIOService As FileIOService

  ''' <summary>The service's name in its trace lines (a Const, as the service's Const routine names need it).</summary>
  Private Shadows Const ModuleName As String = "FileIOService"

  ''' <summary>The folder (under a path's root) that holds the service's temporary files.</summary>
  Friend Const SureSyncTempFolder As String = "\MELRADEX.tmp"

  Private m_NumActiveFileCopies As Integer

  ''' <summary>The copy actions running now (FileTask counts them up and down).</summary>
  Friend ReadOnly Property NumActiveFileCopies As Integer
    Get
      Return Volatile.Read(m_NumActiveFileCopies)
    End Get
  End Property

  Friend Sub NumActiveFileCopiesIncrement(Delta As Integer)
    Interlocked.Add(m_NumActiveFileCopies, Delta)
  End Sub

  ''' <summary>The disk-busy limit of this computer in percent (100: no limit).</summary>
  Friend Property MaxDiskBusyForMachine As Single = 100

  ''' <summary>The copy actions that may run at once (this computer's MaxFileCopies; where unset ours: 8).</summary>
  Friend Property MaxActiveFileCopies As Integer = DefaultMaxActiveFileCopies
  Private Const DefaultMaxActiveFileCopies As Integer = 8

  ''' <summary>
  ''' Applies this computer's configuration again (the agent changed it): the copies at once, the
  ''' disk-busy limit (10 to 100 percent, else none) and the set's share of the network.
  ''' </summary>
  Friend Sub RefreshAgentConfig()
    Dim Computer As ComputerConfig = m_ServiceSet.clsMELRADEXComConfig.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
    MaxActiveFileCopies = If(Computer.MaxFileCopies > 0, Computer.MaxFileCopies, DefaultMaxActiveFileCopies)
    MaxDiskBusyForMachine = If(Computer.MaxDiskBusy < 10 OrElse Computer.MaxDiskBusy > 100, 100, Computer.MaxDiskBusy)
    If Computer.SystemLimitPercentOfNet > 0 Then m_ServiceSet.SystemLimitPercentOfNet = Computer.SystemLimitPercentOfNet
    If cMELRADEX.cMELRADEXLog.LogIsActive Then
      cMELRADEX.cMELRADEXLog.InsertMsg($"RefreshAgentConfig MaxActiveFileCopies={MaxActiveFileCopies:n0}, MaxDiskBusyForMachine={MaxDiskBusyForMachine}, SystemLimitPercentOfNet={m_ServiceSet.SystemLimitPercentOfNet}", True, True)
    End If
    ' Free copy slots go to the copies that wait for one.
    If m_ReceivedRequestQueue IsNot Nothing Then QueueDelayedFileCopies()
  End Sub

  Friend ReadOnly Property ServiceSet As ComServiceSet
    Get
      Return m_ServiceSet
    End Get
  End Property

  ''' <summary>The VSS snapshots of this process (made on first use).</summary>
  Friend Shared ReadOnly Property cVssFunctions As MELRADEXVss
    Get
      If _cVSSFunctions Is Nothing Then _cVSSFunctions = New MELRADEXVss()
      Return _cVSSFunctions
    End Get
  End Property

  <DllImport("kernel32.dll", SetLastError:=True)>
  Friend Shared Function SetThreadPriority(hThread As IntPtr, nPriority As SetThreadPriorities) As Boolean
  End Function

  ''' <summary>
  ''' Starts the file-IO service as the agent does: logging as the trace settings ask, the
  ''' service's queues and worker threads, then its host on the configured bindings.
  ''' </summary>
  Public Sub New(ServiceTrace As RequestTrace.RequestTypes, ServiceTraceFlags As LogDetailLevels, TraceMemory As Boolean,
                 CallersMELRADEXCommon As MELRADEXCommon, clsServiceSet As ComServiceSet)
    Dim RoutineId As Integer
    Try
      MyBase.ModuleName = ModuleName
      cMELRADEX = CallersMELRADEXCommon
      m_clsMELRADEX = cMELRADEX
      m_ServiceSet = clsServiceSet
      cFileIOService = Me

      Dim ComConfig As MELRADEXComConfig = m_ServiceSet.clsMELRADEXComConfig
      ServiceLogTaskId = ComConfig.ServiceName_FileIOService
      Dim ComputerConfig As ComputerConfig = ComConfig.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
      cMELRADEX.LogTaskId = ServiceLogTaskId
      If Len(cMELRADEX.cMELRADEXLog.LogFolder) = 0 Then cMELRADEX.cMELRADEXLog.LogFolder = ComputerConfig.TracePath
      m_ServiceTraceFlags = ServiceTraceFlags
      cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
      If ServiceTrace = RequestTrace.RequestTypes.Forced Then
        cMELRADEX.cMELRADEXLog.LogStart()
      ElseIf ServiceTrace = RequestTrace.RequestTypes.ForcedLight Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
        m_ServiceUsingWrapTrace = True
      End If
      If TraceMemory Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")

      m_ServiceStartTime = DateTime.UtcNow
      LockFileTaskPool = New Object
      m_JobStates = New Dictionary(Of Guid, JobStateItem)
      m_JobIdsToReleaseUNCConnections = New HashSet(Of Guid)
      m_FileTaskPool = New Dictionary(Of Guid, FileTask)
      m_CopyBlockTasksForRemotes = New Dictionary(Of Guid, CopyBlockTask)
      m_BrowseItems = New Dictionary(Of Guid, BrowseItem)
      m_ReceivedRequestQueue = New DorleTra.PriorityQueue(Of FileTaskRequest)
      m_DelayedFileCopies = New Queue(Of FileTaskRequest)
      m_RequestsToReturnPool = New PriorityQueue(Of RequestToReturn)
      m_ReceviedRequestAvailable = New ManualResetEvent(False)
      m_RequestsAvailableForReturn = New ManualResetEvent(False)
      m_LockUNCPathConnections = New MELRADEXMutexTraced("LockUNCPathConnections")
      m_UNCPathConnections = New Dictionary(Of String, UNCPathConnection)(StringComparer.OrdinalIgnoreCase)
      m_DelayedCopyProgress = New Dictionary(Of String, List(Of FileActionStatus))(StringComparer.OrdinalIgnoreCase)
      m_LogicalDriveThrottles = New Dictionary(Of String, DiskThrottleInfo)(StringComparer.OrdinalIgnoreCase)

      RefreshAgentConfig()
      ' The set's connections and the requests that come back through it reach the service here.
      AddHandler m_ServiceSet.ConnectionEstablished, AddressOf m_ServiceSet_ConnectionEstablished
      AddHandler m_ServiceSet.ConnectionLost, AddressOf m_ServiceSet_ConnectionLost
      AddHandler m_ServiceSet.CopyBlockEvent, AddressOf ServiceSet_CopyBlockEvent
      RalveTec.SPIIOBus.ptrFileIOResponse = AddressOf m_ServiceSet.EnqueueFileIOResponse
      ' Requests and copy-block pings that another computer's service sends back through this
      ' program's connection to it (its callbacks) reach the service as if sent to it.
      RalveTec.SPIIOBus.ptrFileIORequestViaCallback = AddressOf FileIORequest
      RalveTec.SPIIOBus.ptrCallbackPingCopyBlockTask = AddressOf PingCopyBlockTask

      ' The worker threads start before the host, so requests are taken as soon as they arrive.
      m_ReceivedRequestThread = New Thread(AddressOf ReceiveRequestThread) With {.IsBackground = True}
      m_ReceivedRequestThread.Start()
      m_ReturnRequestThread = New Thread(AddressOf ReturnRequestThread) With {.IsBackground = True}
      m_ReturnRequestThread.Start()
      m_FileIOTimer = New Timers.Timer(30000) With {.AutoReset = True}
      m_FileIOTimer.Start()

      StartService(GetType(IFileIOService), ServiceLogTaskId, ComConfig, , , GetType(IUdpFileIOService))
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub
End Class

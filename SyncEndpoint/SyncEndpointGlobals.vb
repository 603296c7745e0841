Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Linq
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports SPIClientConfigLib
Imports DorleTra
Imports SPICommonSource
Imports SPIComConfigLib
Imports SPIComServiceSetLib
Imports SyviRel
Imports PelneVex
Imports SPIFileIOShared
Imports SPILicenseLib4
Imports GalbeTec
Imports SyncCommonLib
Imports SyncDBLib

''' <summary>
''' This contains all the constants and collections that are needed by the application
''' </summary>
Partial Friend Module SyncEndpointGlobals
    Private Const ModuleName As String = "SyncEndpointGlobals"

#Region "Sync DB global variables"
    'Sync Database variables
    Friend g_LockDBUpdates As New SPIMutexTraced("g_LockDBUpdates")
    Friend g_ClientConfig As SPIClientConfig
    Friend g_SyncEndpointWindow As SyncEndpointWindow
    Friend g_WPFThemes As WPFTheme
    Friend g_WarnConnectionChanges As Boolean
    Friend g_ConnectingToScheduler As Boolean

    Friend g_SchedConnectTask As Task  'Tentative task for reconnecting to scheduler

    Friend cSyncCommon As SyncCommon
    Friend cSyncDBAccess As SyncDBAccess
    Friend cAdoNet As SPIAdoNet

    Friend g_LocalDBGuid As Guid 'Local Database GUID
    Friend g_RemoteDBGuid As Guid 'Remote Database GUID

    ''' <summary>
    ''' This cannot be exposed as a property because of the way the control tables are processed
    ''' </summary>
    ''' <remarks></remarks>
    Friend g_SuppressConnectEventHandler As Boolean = False 'Suppress ConnectEventHandler when we are shutting down

    ''' <summary>
    ''' g_SuppressConnectEventHandler is accessed from the UI thread and other threads, so seralize the
    ''' access to it.
    ''' </summary>
    ''' <remarks></remarks>
    Private _SuppressConnectEventHandlerObj As New Object
    Friend Property SuppressConnectEventHandler As Boolean
        Get
            Return g_SuppressConnectEventHandler
        End Get
        Set(value As Boolean)
            SyncLock _SuppressConnectEventHandlerObj
                g_SuppressConnectEventHandler = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Determine if we are the the set to synchronize (Currently called the Endpoint)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _LPEnabled As Boolean?
    Friend Property g_SyncEndpointEnabled As Boolean
        Get
            ' The control value is read once and then cached; later reads never touch the
            ' database, so changes made by other processes are not seen.
            If _LPEnabled Is Nothing Then _LPEnabled = cSyncCommon.cSyncDBAccess.ControlValueGet("LPEnabled", True)
            Return _LPEnabled
        End Get
        Set(value As Boolean)
            ' The value is written only when it differs from the cache or was never loaded, so
            ' setting before any read always writes. The cache is updated before the write and
            ' restored to its previous value if the write throws.
            If Not _LPEnabled.HasValue OrElse value <> _LPEnabled.Value Then
                Dim PrevLPEnabled As Boolean? = _LPEnabled
                _LPEnabled = value
                Try
                    LockDBUpdates()
                    cSyncCommon.cSyncDBAccess.ControlValueSet("LPEnabled", value)
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MELRADEX_Control)
                Catch ex As Exception
                    _LPEnabled = PrevLPEnabled
                    SPI_AssertErrAttach(ex)
                Finally
                    ' The release sits in Finally, so the lock is freed even when the update
                    ' throws.
                    g_LockDBUpdates.ReleaseMutex()
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' This collection will hold all of the servers that we have the possibility to connect to
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property g_Servers As ObservableCollection(Of SchedulerServiceItem) = New ObservableCollection(Of SchedulerServiceItem)
    Friend Property g_MonitorJobs As ObservableCollection(Of MonitorJob) = New ObservableCollection(Of MonitorJob)

#Region "Service references"
    Friend WithEvents ServiceSet As ComServiceSet
#End Region

#End Region

    ''' <summary>
    ''' Used to serialize critical code sections
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property g_UtilityLock As Object = New Object

#Region "User identity"
    Public ReadOnly Property UserIdUppercase As String
        Get
            Static Result As String = (Environment.UserDomainName + "\" + Environment.UserName).ToUpperInvariant
            Return Result
        End Get
    End Property
#End Region

    ''' <summary>
    ''' This method will download the servers name list and save it locally.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadServersList()
        Dim RoutineId As Integer
        Dim NewList As List(Of SchedulerServiceItem)
        Dim SvrList As List(Of ServiceConfig)

        Try
            ' The value from RoutinePush goes back to RoutinePop in Finally, so the trace stack
            ' unwinds on every exit path, including the rethrow.
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".LoadServersList")
            ConnectToLocalStatusService(False)
            NewList = New List(Of SchedulerServiceItem)
            SvrList = ServiceSet.clsSPIComConfig.ServiceConfigList()
            Dim ss As ServiceConfig
            For Each ss In SvrList
                ' Only entries with the scheduler bit set in Flags become scheduler items; all others
                ' are skipped.
                If (ss.Flags And MFTEnums.Server_ServiceConfigsFlags.Flg_ScheduleSync) <> 0 Then
                    Dim newItem As SchedulerServiceItem
                    Dim bAdded As Boolean = False
                    SyncLock g_Servers
                        For Each item As SchedulerServiceItem In g_Servers
                            ' The name match ignores case by upper-casing the configured name.
                            ' Reusing the existing item keeps its connection state across reloads.
                            If item.ComService.ComServerNameUpper = ss.ComputerName.ToUpperInvariant Then
                                NewList.Add(item)
                                bAdded = True
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If Not bAdded Then
                        Dim comService As ComServiceItem = ServiceSet.FindOrCreateServiceItem(ss.ComputerName, "", MFTEnums.AgentConfig_Flags.Defaulted)
                        newItem = New SchedulerServiceItem(ss, comService)
                        NewList.Add(newItem)
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Adding Scheduler: " & newItem.ToString)
                        End If
                        ' The item is published at once, so it is visible while its subscribe task
                        ' runs. It is also in NewList, so the rebuild below keeps the same
                        ' instance.
                        SyncLock g_Servers
                            g_Servers.Add(newItem)
                        End SyncLock

                        'Connect to the servers, one at a time and start the connection on another Task. 
                        'This will try to prevent the problem on remote assistance where all of them get disconnection at almost
                        'the same time and disables remote assistance when a new record to be updated is detected. 
                        Task.Factory.StartNew(
                            Sub() SendSubscribeToScheduler(newItem, comService),
                            TaskCreationOptions.LongRunning)

                    End If
                End If
            Next
            ' Sort with no comparer uses SchedulerServiceItem's own ordering and throws if the
            ' type defines none.
            NewList.Sort()
            ' Clear and refill happen under one lock, so other lock holders never see a partial
            ' list. Servers no longer in the configuration are dropped here.
            SyncLock g_Servers
                g_Servers.Clear()
                For Each jobitem As SchedulerServiceItem In NewList
                    g_Servers.Add(jobitem)
                Next
            End SyncLock
            ' The configuration XML is written only when it reports changes, so an unchanged
            ' reload does not rewrite it.
            If ServiceSet.clsSPIComConfig.DBHasChanges Then
                ServiceSet.clsSPIComConfig.WriteXMLDatabase()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' The error is logged, then rethrown so the caller still sees the failure.
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub SendSubscribeToScheduler(SchedItem As SchedulerServiceItem, ComService As ComServiceItem)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SendSubscribeToScheduler")

            Dim ExSPI As SPIException = Nothing
            ' A connect failure is raised here so it takes the same SPIException path as a failed
            ' subscribe. If ExSPI is still Nothing, Throw raises NullReferenceException, which the
            ' general handler below catches.
            If Not SchedItem.ComService.StatusConnectToService(ExSPI) Then
                Throw ExSPI
            End If

            Dim request As New SubscribeRequest
            With request
                .RequestId = Guid.NewGuid
                .DBGuid = Guid.Empty
                ' Adding these flags matches Or only while they are distinct single bits; adding a
                ' flag that is already set would carry into another bit.
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.DetailsScheduler + SubscribeRequest.StatusDetailFlags.StatusClientDetails +
                        SubscribeRequest.StatusDetailFlags.StatusServersDetails
                ' The identity comparison adds agent details only for the local service item.
                If Object.ReferenceEquals(SchedItem.ComService, ServiceSet.LocalServiceItem) Then .DetailsNeeded = .DetailsNeeded Or SubscribeRequest.StatusDetailFlags.DetailsAgents
                .JobId = Guid.Empty
                .RequestorGroups = ""
            End With
            ' The tooltip is cleared first so an earlier error text does not survive a successful
            ' subscribe.
            SchedItem.ToolTipMessage = ""
            ComService.StatusSubscribe(request)
            SchedItem.Licensed = True
            SchedItem.ConfiguredOnServer = True
            ' RequestorGroups is read after the call and appended only when the call left it
            ' non-empty.
            If Len(request.RequestorGroups) > 0 Then SchedItem.ToolTipMessage &= vbNewLine & request.RequestorGroups
            ' The notice appears only when the item goes from not connected to connected, so
            ' repeated subscribes do not repeat it. The catch blocks clear the flag so the next
            ' success shows it again.
            If Not SchedItem.ReportedAsConnected Then
                SchedItem.ReportedAsConnected = True

                If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(
                        String.Format(SPI_Msg(6192), ComService.DisplayName()),
                        g_SyncEndpointWindow.PopUpDisplayTime,
                        SPI_Msg(5355),
                        ToolTipIcon.Info)
            End If

        Catch ex As SPIException
            SchedItem.ReportedAsConnected = False
            SchedItem.ToolTipMessage = SPIException.MELRADEX_ExceptionMessage(ex)
            If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(
                    String.Format(SPI_Msg(6193), ComService.DisplayName()),
                    g_SyncEndpointWindow.PopUpDisplayTime,
                    SPI_Msg(5714),
                    ToolTipIcon.Warning)
        Catch ex As Exception
            ' Only unexpected exceptions are logged; SPIException failures are reported only
            ' through the tooltip and notice.
            cSPI.SPI_ErrAttach(0, , , , , , , , ex)
            SchedItem.ReportedAsConnected = False
            SchedItem.ToolTipMessage = String.Format(SPI_Msg(6193), ComService.DisplayName()) & vbNewLine &
                    SPIException.MELRADEX_ExceptionMessage(ex)
            If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(
                    String.Format(SPI_Msg(6193), ComService.DisplayName()),
                    g_SyncEndpointWindow.PopUpDisplayTime,
                    SPI_Msg(5357),
                    ToolTipIcon.Warning)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    Private Sub ServiceSet_AgentDiscovered(ServiceItem As ComServiceItem) Handles ServiceSet.AgentDiscovered
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ServiceSet_AgentDiscovered")

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub ServiceSet_ConnectionEstablished(ServiceItem As ComServiceItem) Handles ServiceSet.ConnectionEstablished
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ServiceSet_ConnectionEstablished")
            ' Events that arrive during shutdown are ignored, so no work is queued against a
            ' closing window.
            If SyncEndpointWindow.ShutDown Then Return

            Task.Factory.StartNew(Sub()
                                      'If we connected to a scheduler, then we do not need to connect to  local status service, only to the scheduler remote status service
                                      If ServiceItem.HasScheduler Then
                                          'Connecting to scheduler is handle by another thread, so all we need is to subscribe to local stat service
                                      End If
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub ServiceSet_ConnectionLost(ServiceItem As ComServiceItem, exSPI As SPIException, ServiceName As String) Handles ServiceSet.ConnectionLost
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ServiceSet_ConnectionLost")
            If SyncEndpointWindow.ShutDown Then Return
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Connection lost to {0}, StatusClientState={1}", ServiceItem.DisplayTraceName, ServiceItem.StatusClientState) & vbNewLine & SPIException.MELRADEX_ExceptionMessage(exSPI))

            ' g_UtilityLock guards m_ActiveSchedulerAgent. Clearing it here stops requests from
            ' being routed to the lost service.
            SyncLock g_UtilityLock
                If Object.ReferenceEquals(ServiceItem, m_ActiveSchedulerAgent) Then
                    m_ActiveSchedulerAgent = Nothing
                End If
            End SyncLock

            ' The processing touches the window and the UI-bound list, so it runs directly on the
            ' dispatcher thread and is otherwise queued. BeginInvoke returns before that work has
            ' run.
            If Object.ReferenceEquals(Thread.CurrentThread, g_SyncEndpointWindow.Dispatcher.Thread) Then
                ProcessServiceSet_ConnectionLost(ServiceItem)
            Else
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() ProcessServiceSet_ConnectionLost(ServiceItem))
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' This routine processes the ServiceSet_Connectionllost event on the main UI thread.
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <remarks></remarks>
    Private Sub ProcessServiceSet_ConnectionLost(ServiceItem As ComServiceItem)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ProcessServiceSet_ConnectionLost")

            ' The tooltip and status are updated for each matching item. The loop stops after the
            ' first match that was reported connected, so at most one lost-connection notice is
            ' shown per event.
            For Each Scheduler As SchedulerServiceItem In g_Servers
                If Object.ReferenceEquals(Scheduler.ComService, ServiceItem) Then
                    If Scheduler.ComService.HasScheduler Then
                        Scheduler.ToolTipMessage = SPI_Msg(6194)
                    Else
                        Scheduler.ToolTipMessage = SPI_Msg(6185)
                    End If
                    Scheduler.ConnectionStatusChanged()
                    g_SyncEndpointWindow.SetAppStatusIcon()
                    If Scheduler.ReportedAsConnected Then
                        Scheduler.ReportedAsConnected = False
                        If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(
                                String.Format(SPI_Msg(5715), ServiceItem.DisplayName()),
                                g_SyncEndpointWindow.PopUpDisplayTime,
                                SPI_Msg(5716),
                                Forms.ToolTipIcon.Error)
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub ServiceSet_ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String) Handles ServiceSet.ConnectionRecovered
        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("ServiceSet_ConnectionRecovered AccessName={0}, ServiceName={1}", ServiceItem.AccessName, ServiceName))
    End Sub

    ''' <summary>
    ''' We need to keep track of the agent we are connected to. We use this variable to select the correct remote service. If you are connected
    ''' to a local published agent on the same machine we are running, then requests must be sent directly to the agent (Or Synchronization
    ''' processing will recurse.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ActiveSchedulerAgent As ComServiceItem

    ''' <summary>
    ''' Give the application a chance to process incoming objects.
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <remarks></remarks>
    Public Sub ProcessServiceSet(ServiceItem As ComServiceItem, OnlyIfNew As Boolean)
        Dim RoutineId As Integer

        'This list is used for protecting the ProcessServiceSet from the agent found event(s). When there is a sudden increase of the connectivity
        'this event handler will saturate the Registry with multiple connections that are being processed at the same time. This collection will
        'protect us from repeated ServiceItem attempt
        Static ServiceItemBeingProcessed As New List(Of ComServiceItem)
        ' The early Return sits outside Try on purpose, so a duplicate call leaves the running
        ' call's entry in the list; only the call that added the entry removes it in Finally.
        SyncLock ServiceItemBeingProcessed
            If ServiceItemBeingProcessed.Contains(ServiceItem) Then Return
            ServiceItemBeingProcessed.Add(ServiceItem)
        End SyncLock
        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ProcessServiceSet")

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("{0} AutoDiscovered={1}, ServiceConfigsFlags={2}", ServiceItem.DisplayName, ServiceItem.AutoDiscovered, ServiceItem.ComputerConfig.ServiceConfigsFlags))
            Dim ExSPI As SPIException = Nothing
            If Not ServiceItem.StatusConnectToService(ExSPI) Then Return
            If Not ServiceItem.HasScheduler Then
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Ignoring service={0} because it is not a Scheduler. ", ServiceItem.DisplayName))
                Return
            End If

            ' Only one scheduler connection is started at a time; while this flag is True, every
            ' later call returns here, even for a different scheduler.
            SyncLock g_UtilityLock
                If g_ConnectingToScheduler Then Return
                g_ConnectingToScheduler = True
            End SyncLock
            ' When queued with BeginInvoke, Finally removes the item from the guard list before
            ' ConnectToScheduler runs, so the guard covers only the connect check above, not the
            ' scheduler connection itself.
            If Object.ReferenceEquals(Thread.CurrentThread, g_SyncEndpointWindow.Dispatcher.Thread) Then
                ConnectToScheduler(ServiceItem, OnlyIfNew, True)
            Else
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() ConnectToScheduler(ServiceItem, OnlyIfNew, True))
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            SyncLock ServiceItemBeingProcessed
                ServiceItemBeingProcessed.Remove(ServiceItem)
            End SyncLock
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

End Module

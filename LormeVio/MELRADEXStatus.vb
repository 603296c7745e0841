Option Strict On
Option Explicit On
Option Infer Off

Imports MELRADEXFileIOShared
Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports System.ServiceModel.Description
Imports DorleTra.MELRADEXCommon
Imports RalveTec
Imports MELRADEXLicenseLib4

<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=System.ServiceModel.ConcurrencyMode.Multiple, [Namespace]:="http://vendor.example/MELRADEXStatus")>
Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.ISPIStatus
    Implements IDisposable

    Private m_ServiceLogTaskId As String

    Private m_WorkerThread As System.Threading.Thread
    Private m_NumActiveWorkers As Integer ' number of workers currently sending publishes to the subscribers.
    Private _m_NextSendToSubscribers As DateTime = New DateTime(599266080000000000)
    Private m_ServiceTraceFlags As PelneVex.MELRADEXEnums.LogDetailLevels
    Private m_clsMELRADEXComConfig As MELRADEXComConfigLib.MELRADEXComConfig
    Private m_ServiceSet As MELRADEXComServiceSetLib.ComServiceSet
    Private m_MultiSegmentSupported As Integer ' Maximum object size. One is sent across multiple segments.

    Private m_AllowSyncLockStatusUse As Boolean
    Private m_AvailSyncEndpointLicenses As Integer ' Number of licenses available for SureSync Endpoint.
    Private m_NeedClientLicenseExchange As Boolean ' setting this to true will mean to send another SendingFromServer.
    Private m_LocalDBGuid As Guid              ' Take on the DatabaseGuid that the H1.mdb matches with. We only publish this DB for SSMA.
    Private disposedValue As Boolean

    ''' <summary>
    ''' #1/1/1900# (its first value) means send on the next pass. StatusWorker then waits only
    ''' 15 ms, and the comparison with UtcNow is always true.
    ''' </summary>
    Private Property m_NextSendToSubscribers As DateTime
        Get
            Return _m_NextSendToSubscribers
        End Get
        Set(value As DateTime)
            If value <> _m_NextSendToSubscribers Then
                _m_NextSendToSubscribers = value
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_NextSendToSubscribers.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.FFF}", _m_NextSendToSubscribers.ToLocalTime), True, True)
                End If
            End If
        End Set
    End Property


#Region "Subscriber client logic for connecting with the server"

    Public Function Subscribe(Request As SubscribeRequest) As MELRADEXExceptionData Implements ISPIStatus.Subscribe
        Dim RoutineId As Integer = 0
        Dim subItem As Subscription = Nothing
        Dim Ex As MELRADEXExceptionData = Nothing
        Dim ClientExpiration As DateTime = t0

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId ' This tells if the service is connected and has already started the log task.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Subscribe")
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            End If

            If (Request.JobId = Guid.Empty AndAlso Len(Request.CommandText) > 0) Then
                Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
                    For Each subItem In m_Subscriptions.Values
                        With subItem
                            If Not (.PublisherCurrentStatus Is Nothing) AndAlso
               Not (.PublisherCurrentStatus.JobStatus Is Nothing) Then
                                Select Case .Request.SubscriberType
                                    Case MELRADEXProgramIds.FileProcessor_ActiveSyncServer, MELRADEXProgramIds.SyncSchedulerEnterprise, MELRADEXProgramIds.SyncSchedulerHub
                                        ' Use the Publisher's data and see if it matches the specified search. If so, then the JobID is filled in for upcoming
                                        ' processing that matches based on the JobID provided in the request.
                                        If ((Request.DetailsNeeded And PublishChangeFlags.DesktopFolderName) <> PublishChangeFlags.None) Then
                                            If .PublisherCurrentStatus.JobStatus.DesktopFolderName.ToUpperInvariant <> Request.CommandText.ToUpperInvariant Then Continue For
                                            Request.JobId = .PublisherCurrentStatus.JobId
                                            Exit For
                                        ElseIf .PublisherCurrentStatus.JobStatus.JobName.ToUpperInvariant = Request.CommandText.ToUpperInvariant Then
                                            Request.JobId = .PublisherCurrentStatus.JobId
                                            Exit For
                                        End If
                                End Select
                            End If
                        End With
                    Next
                End Using

            End If

            Using MELRADEXReaderWriterWait.CreateUpgradableReadLock(m_LockSubscriptionDictionary)

                ' See if this is a no longer running job that was offline when our subscribe request arrived. (Don't put this dropping logic into FindSubscription...)
                ' DropSubscription will make the calls to write this change to the database.
                subItem = FindSubscription(Request.RequestorJobId)

                If subItem Is Nothing Then

                    ' If we get a SubscriberTraceShutdown message and we don't have the subscription in this Service then ignore it.
                    If (Request.DetailsNeeded And PublishChangeFlags.SubscriberTraceShutdown) = PublishChangeFlags.None Then
                        subItem = New Subscription(Request.RequestorJobId)
                        With subItem
                            .Request = Request

                            .OpContext = OperationContext.Current()
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of MELRADEXFileIOShared.ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = DateTime.UtcNow
                            Select Case .Request.SubscriberType
                                Case MELRADEXProgramIds.FileProcessor_ActiveSyncServer, MELRADEXProgramIds.SyncSchedulerEnterprise, MELRADEXProgramIds.SyncSchedulerHub

                                    .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                            End Select
                        End With

                        AddSubscriptionToList(subItem, "Subscribe Request", False)
                    End If
                Else

                    If (Request.DetailsNeeded And PublishChangeFlags.SubscriberTraceShutdown) = PublishChangeFlags.SubscriberTraceShutdown Then
                        DropSubscription(Request.RequestorJobId, Request.SubscriberType)
                        subItem = Nothing ' don't fall through to request status refreshing for something that just exited.
                    Else
                        ' Special case: if there is a Trace Shutdown request, then drop the subscription entirely.
                        ' This implies that the subscriber disconnnected, but we returned data for their request before they actually unsubscribed.
                        With subItem
                            .Request = Request
                            .OpContext = OperationContext.Current()
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of MELRADEXFileIOShared.ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = DateTime.UtcNow
                        End With
                    End If
                End If

            End Using

            If (Request.DetailsNeeded And PublishChangeFlags.SubscriberTraceShutdown) = PublishChangeFlags.None Then
                If Not cMELRADEX.IsMFT Then
                    ClientExpiration = ClientLicenseCheck(subItem)
                End If

                If (Request.DetailsNeeded And (PublishChangeFlags.Status Or PublishChangeFlags.FileInfos Or PublishChangeFlags.ScheduleDriven)) <> PublishChangeFlags.None Then
                    If Request.JobId = Guid.Empty Then
                        For Each pubStatus As Subscription In SubscriptionDictionary.Values
                            Select Case pubStatus.Request.SubscriberType
                                Case MELRADEXProgramIds.FileProcessor_ActiveSyncServer, MELRADEXProgramIds.SyncSchedulerEnterprise, MELRADEXProgramIds.SyncSchedulerHub
                                    pubStatus.PublisherNeedsRefresh = True
                            End Select
                        Next
                    Else
                        Dim PubStatus As Subscription = FindSubscription(Request.JobId)
                        If Not PubStatus Is Nothing Then
                            PubStatus.PublisherNeedsRefresh = True
                        End If
                    End If
                End If
            End If

            If Request.SubscriberType = MELRADEXProgramIds.WebApp AndAlso ((Request.DetailsNeeded And PublishChangeFlags.SubscriberTraceShutdown) = PublishChangeFlags.None) Then
                ' We need to be sure to let the subscription tell the M_ServiceInstanceServer to send to the WebApp. 
                m_NeedClientLicenseExchange = True
            End If

            If ClientExpiration <> t0 Then
                If Request.SubscriberType = MELRADEXProgramIds.SSEndpoint Then
                    Ex = New MELRADEXExceptionData(0, String.Format("Your temporary SureSync Endpoint license expires on {0:d}. ", ClientExpiration), EventSeverity.NonFatalOverride)

                Else
                    Ex = New MELRADEXExceptionData(0, String.Format(MELRADEX_Msg(5869), ClientExpiration), EventSeverity.NonFatalOverride)
                End If
            End If
        Catch X As MELRADEXException
            cMELRADEX.MELRADEX_ErrAttach(0, , True, , , , , , X)
            Ex = New MELRADEXExceptionData(X)

        Catch X As Exception

            MELRADEX_AssertNotify(X)
            Ex = New MELRADEXExceptionData(X)
        Finally
            If Not Ex Is Nothing AndAlso Ex.EventSeverity >= EventSeverity.FatalSubordinate Then
                If Not subItem Is Nothing Then
                    DeleteSubscription(subItem.Request.RequestorJobId,
                                       "Subscription rejected. ")
                End If
            End If

            If m_NeedClientLicenseExchange Then
                m_NextSendToSubscribers = t0
                ' This sets the ManualResetEvent. This causes the Worker Thread to wake up and set the Semaphore. This wakens the appropriate sending thread.
                m_WorkPending.Set()
            Else
                If m_Subscriptions.Count > 0 Then
                    Dim NextStart As DateTime = DateTime.UtcNow.AddSeconds(1)
                    If NextStart < m_NextSendToSubscribers Then
                        m_NextSendToSubscribers = NextStart
                        ' This sets the ManualResetEvent. This causes the Worker Thread to wake up and set the Semaphore. This wakens the appropriate sending thread.
                        m_WorkPending.Set()
                    End If
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Ex
    End Function

    ''' <summary>
    ''' When there is a subscriber that is an Endpoint, access the remote client for an identify action.
    ''' </summary>
    ''' <returns>Any temporary expiration date</returns>
    Private Function ClientLicenseCheck(SubItem As Subscription) As DateTime
        ' NOTE: Only EyeOnFiles and SSE will return non-null for the returned expiration datetime.
        Dim CheckItem As Subscription = SubItem
        Dim TempLicenseExpiration As DateTime = t0

        If CheckItem.Request.SubscriberType = MELRADEXProgramIds.EyeOnFiles OrElse
                   CheckItem.Request.SubscriberType = MELRADEXProgramIds.SSEndpoint Then

            If (CheckItem.Request.DetailsNeeded And PublishChangeFlags.WhoAmI) <> PublishChangeFlags.None OrElse
                        (CheckItem.Request.SubscriberType <> MELRADEXProgramIds.SSEndpoint) Then

                ' This will set the flags when needed to say WhoAmI is needed in the PublishInfo to answer back a Configured device.

                Using MELRADEXReaderWriterWait.CreateReadLock(m_LockLicenseCheck)

                    ' Multiple connect threads can't check the same machine for a synch endpoint license.
                    SyncLock m_Lock_Activations
                        Dim SyncEndpointActivation As MELRADEXLicense.MELRADEX_ActiveMachine = Nothing
                        Dim ComputerName As String = CheckItem.Request.RequestorMachine.ToUpperInvariant
                        Select Case SubItem.Request.SubscriberType
                            Case MELRADEXProgramIds.EyeOnFiles
                                If m_AllowSyncLockStatusUse Then
                                    GoTo skipemit
                                End If
                                Throw New MELRADEXException(cMELRADEX, , ,
                        MELRADEX_Msg(5870) & MELRADEX_Msg(5871), EventSeverity.FatalSubordinate)

                            Case MELRADEXProgramIds.SSEndpoint
                                If m_SyncEndpointActivations.TryGetValue(ComputerName, SyncEndpointActivation) Then

                                Else
                                    ' Add this Device to our list and they will then be "checked out".
                                    If m_AvailSyncEndpointLicenses <= 0 Then
                                        m_NeedClientLicenseExchange = True

                                        If m_SyncEndpointActivations.Count = 0 Then
                                            Throw New MELRADEXException(cMELRADEX, , ,
              "No SureSync Endpoint licenses were found. Perhaps SyncScheduler is not running. ", EventSeverity.FatalSubordinate)

                                        Else
                                            Throw New MELRADEXException(cMELRADEX, , ,
                    "There are no more available SureSync Endpoint licenses. ", EventSeverity.FatalSubordinate)
                                        End If
                                    End If

                                    SyncEndpointActivation = New MELRADEXLicense.MELRADEX_ActiveMachine
                                    With SyncEndpointActivation
                                        .SID = CheckItem.Request.RequestorSID
                                        .ComputerName = CheckItem.Request.RequestorMachine
                                        .Expiration = DateTime.UtcNow.AddDays(15) ' Because we don't know what level of license they may actually have at this point, we assume it will be less than 15 days. 
                                        .IsLicensed = True
                                        .WorkstationCount = 1
                                        .Flags = MELRADEXLicense.Activations_Flags.Is_Temporary
                                    End With

                                    m_SyncEndpointActivations.Add(ComputerName, SyncEndpointActivation)
                                    m_NeedClientLicenseExchange = True
                                End If
                                With SyncEndpointActivation
                                    TempLicenseExpiration = .Expiration
                                    If .Expiration <> t0 AndAlso
             DateTime.UtcNow > .Expiration Then
                                        Dim Msg As String = String.Format("The temporary SureSync Endpoint license on this machine expired on {0:d}. ", .Expiration)
                                        If .FromTempLicense Then
                                            Msg &= MELRADEX_Msg(5875)
                                        End If
                                        m_NeedClientLicenseExchange = True
                                        Throw New MELRADEXException(cMELRADEX, , ,
               Msg, EventSeverity.FatalSubordinate)
                                    ElseIf Not .IsLicensed Then
                                        m_NeedClientLicenseExchange = True
                                        Throw New MELRADEXException(cMELRADEX, , ,
             "A valid SureSync Endpoint license is not available for this machine. The license might have expired or been deactivated. ", EventSeverity.FatalSubordinate)
                                    End If
                                End With
                        End Select
skipemit:
                    End SyncLock
                End Using
            End If
        End If

        Return TempLicenseExpiration
    End Function

    Public Function TraceRequest(Request As MELRADEXFileIOShared.RequestTrace) As DorleTra.MELRADEXExceptionData Implements ISPIStatus.TraceRequest
        Dim RoutineId As Integer
        Dim Ex As MELRADEXExceptionData = Nothing

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TraceRequest")

            With Request
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
                End If
                If cMELRADEX.ProductCategory = ProductCategories.SyncScheduler AndAlso
                   OperationContext.Current IsNot Nothing Then
                    ' Only take this if it comes from the hub service.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring TraceRequest that is not from the hub service. ", True, True)
                    End If
                ElseIf .JobId = Guid.Empty Then
                    Select Case .RequestType
                        Case RequestTrace.RequestTypes.TraceStart,
                                         RequestTrace.RequestTypes.TraceSplit

                            If ((.LogDetailLevel) And PelneVex.MELRADEXEnums.LogDetailLevels.MetadataStats) <> PelneVex.MELRADEXEnums.LogDetailLevels.None Then
                                ' Add this for priority trace info logging for FileProcessor service.
                                m_ServiceTraceFlags = m_ServiceTraceFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.ItemStatus Or
                                   PelneVex.MELRADEXEnums.LogDetailLevels.MetadataStats
                            Else
                                ' Remove this for priority trace info logging for FileProcessor service.
                                m_ServiceTraceFlags = m_ServiceTraceFlags And (Not (PelneVex.MELRADEXEnums.LogDetailLevels.ItemStatus Or
                                   PelneVex.MELRADEXEnums.LogDetailLevels.MetadataStats))
                            End If
                            .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags

                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                            If .RequestType = RequestTrace.RequestTypes.TraceSplit Then
                                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                            Else
                                cMELRADEX.cMELRADEXLog.LogStart(True, True)
                            End If
                            If ((.LogDetailLevel) And PelneVex.MELRADEXEnums.LogDetailLevels.MemoryStats) <> PelneVex.MELRADEXEnums.LogDetailLevels.None Then
                                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            End If
                            If Len(.RequestorUserId) > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                            End If

                        Case RequestTrace.RequestTypes.TraceStop
                            If Len(.RequestorUserId) > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                            End If

                            cMELRADEX.cMELRADEXLog.LogStop()
                            cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                            TraceSetNewTracePath(.TraceFolder)

                        Case RequestTrace.RequestTypes.TraceSplitNowOnly

                            If Len(.RequestorUserId) > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                            End If

                            Dim WasOpen As Boolean = cMELRADEX.cMELRADEXLog.LogIsOpen
                            If WasOpen Then
                                cMELRADEX.cMELRADEXLog.LogStop()
                            End If
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                            If (.LogDetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.MemoryStats) <> PelneVex.MELRADEXEnums.LogDetailLevels.None Then
                                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            End If
                            If WasOpen Then
                                cMELRADEX.cMELRADEXLog.LogStart(True, True)
                                If Len(.RequestorUserId) > 0 Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine), True, True)
                                End If

                            End If

                        Case RequestTrace.RequestTypes.TraceDump, RequestTrace.RequestTypes.TraceDumpPersist
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.TraceDumpPersist)

                        Case Else
                            Throw New ApplicationException("Unrecognized Request Type=" & .RequestType)
                    End Select
                End If
            End With

        Catch X As Exception
            MELRADEX_AssertNotify(X)
            Ex = New MELRADEXExceptionData(X)
            With Ex
                .Message = MELRADEX_Msg(4911) & .Message
            End With
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Ex
    End Function

    Private Sub TraceSetNewTracePath(TraceFolder As String)
        If Len(TraceFolder) > 0 Then
            If cMELRADEX.cMELRADEXLog.LogFolder <> TraceFolder Then
                If cMELRADEX.cMELRADEXLog.LogIsOpen() Then
                    cMELRADEX.cMELRADEXLog.LogStop()
                End If
                cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
            End If
        End If
    End Sub


#End Region


#Region "Publisher client logic for connecting with the server. "
    ''' <summary>
    ''' For the reading of updates to MELRADEXStatus.MDB for any subscriptions for this PublisherInfo.JobID.
    ''' Next, after the single Status line is updated, then the changes will be published.
    ''' The result will be a written altered status line with the Serialized PublisherInfo written into the Status record.
    ''' </summary>
    Public Function Publish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements ISPIStatus.Publish
        Dim RoutineId As Integer
        Dim Ex As MELRADEXExceptionData = Nothing
        Dim PubW As PubInfoWrapper

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Publish")
            With PublisherInfo

                ' In a hub system, clear these flags as only the hubs care about these and so that we don't forward this info.
                If cMELRADEX.IsMFT Then
                    .StatusChange = (.StatusChange And (Not PublisherInfo.StatusChangeFlags.JobStatistics))
                    .JobStatistics = Nothing
                Else
                    .StatusChange = (.StatusChange And (Not PublisherInfo.StatusChangeFlags.JobStatisticsL))
                    .JobStatisticsL = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatuses) <> PublisherInfo.StatusChangeFlags.None Then
                    ' give empty array to delete the list.
                    If .FileActionStatuses Is Nothing Then
                        .FileActionStatuses = {}
                    End If
                Else
                    .FileActionStatuses = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> PublisherInfo.StatusChangeFlags.None Then
                    ' give empty array to delete the list.
                    If .PendingActions Is Nothing Then
                        .PendingActions = {}
                    End If
                Else
                    .PendingActions = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> PublisherInfo.StatusChangeFlags.None Then
                    ' give empty array to delete the list.
                    If .QueuedForRetry Is Nothing Then
                        .QueuedForRetry = {}
                    End If
                Else
                    .QueuedForRetry = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.LockStatuses) <> PublisherInfo.StatusChangeFlags.None Then
                    ' give empty array to delete the list.
                    If .LockStatuses Is Nothing Then
                        .LockStatuses = {}
                    End If
                Else
                    .LockStatuses = Nothing
                End If
                If .ObjectChange IsNot Nothing Then
                    If .ObjectChangeList Is Nothing Then
                        .ObjectChangeList = New List(Of ObjectChange)
                    End If
                    .ObjectChangeList.Add(PublisherInfo.ObjectChange)
                    .ObjectChange = Nothing
                End If
                If (.Flags And PublisherInfo.PublisherFlags.NotActive) <> PublisherInfo.PublisherFlags.None AndAlso
               cMELRADEX.ProductCategory <> ProductCategories.SyncSchedulerJobServiceBusOffline Then
                    If .JobStatus IsNot Nothing Then
                        .JobStatus.JobCompletedTime = t0
                    End If
                End If
                If (.Flags And PublisherInfo.PublisherFlags.HubWriter) <> PublisherInfo.PublisherFlags.None Then
                    ' Then translate the remote ScheduleID and DBGuid values to the local values
                    SyncLock m_RemoteToLocalMapLock
                        If Not m_RemoteToLocalScheduleId.TryGetValue(.JobKey, .ScheduleId) Then
                            ' A) ABORT the publish.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring publish because we have no translation of the remote JobKet to the ScheduleId. ") & Environment.NewLine &
                   .ToString, True, True)
                            End If
                            Exit Try
                        End If
                    End SyncLock
                    If .ObjectChange IsNot Nothing Then
                        .ObjectChange.ScheduleId = .ScheduleId
                        .ObjectChange.DBGuid = m_LocalDBGuid
                    End If
                    If .ObjectChangeList IsNot Nothing Then
                        For Each objChange As ObjectChange In .ObjectChangeList
                            objChange.ScheduleId = .ScheduleId
                            objChange.DBGuid = m_LocalDBGuid
                        Next
                    End If
                    ' To insure that no bad value gets inserted from the remote system.
                    .DBConnectInfo = Nothing

                    ' Allow any change to update the database now.
                    .StatusChange = .StatusChange And (Not PublisherInfo.StatusChangeFlags.WhoAmI)
                    .DBGuid = m_LocalDBGuid
                    If .JobStatus IsNot Nothing Then
                        .JobStatus.ServerName = MachineName.LocalMachine.ComputerNameUpper
                        .JobStatus.ScheduleId = .ScheduleId
                        .JobStatus.DBGuid = m_LocalDBGuid
                    End If
                    .PublisherMachine = MachineName.LocalMachine.ComputerNameUpper

                    SyncLock m_RemoteToLocalMapLock
                        ' Better to have no valus instead of an invalid one actually, so just ignore a failed translation without comment here.
                        Dim TempExecId As Integer
                        If m_RemoteToLocalExecId.TryGetValue(.JobKey, TempExecId) Then
                            If .JobStatus IsNot Nothing Then
                                .JobStatus.ExecId = TempExecId
                            End If
                        End If
                    End SyncLock

                End If
            End With

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(PublisherInfo.ToString, True, True)
            End If

            PubW = New PubInfoWrapper
            With PubW
                .OpContext = OperationContext.Current
                .PublisherInfo = PublisherInfo
            End With
            UpdatePublisher(PubW)

        Catch X As Exception
            MELRADEX_AssertNotify(X)
            Ex = New MELRADEXExceptionData(X)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Ex
    End Function

#End Region

End Class

' Hosts the status service's command path. The constructor sets up logging from the local
' computer's configuration, points the MELRADEXStatusBus delegates at this instance's methods,
' starts a background thread on StatusWorker, and then starts the service. SendCommand and
' SendCommandCompletion both go through SendCommandOrResponse. That method picks a destination
' subscription, reassembles multi-segment commands under that subscription's write lock, queues
' the result on the subscription's Commands, makes sure the requestor has a subscription, and
' finally sets m_WorkPending. ActivateSubscription seeds a subscriber's mirrored copy of a
' publisher's status and hands a locked snapshot to UpdateStatusForSubscriber. RestartServices
' checks the caller and then shells the service updater on a separate task.
Imports System.ServiceModel.Description
Imports MELRADEXFileIOShared
Imports DorleTra
Imports PelneVex.MELRADEXEnums
Imports MELRADEXComServices
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceInterface
Imports System.IO
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXInterfaceLib
Imports RalveTec
Imports MsgFileLib
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports System.Reflection
Imports DorleTra.MELRADEXCommonClient
Imports MELRADEXLicenseLib4

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase
    Implements MELRADEXFileIOShared.ISPIStatus, IDisposable

    ''' <summary>
    ''' Captured in UTC once, when the instance is created, before the constructor body runs.
    ''' </summary>
    Dim m_ServiceStartTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Semaphore created with an initial and maximum count of 10, so at most ten holders can have a
    ''' slot at the same time.
    ''' </summary>
    Dim m_LimitSendWorkers As New Threading.Semaphore(10, 10)
    ''' <summary>
    ''' Recursive reader/writer lock, named for tracing. SendCommandOrResponse takes it around the
    ''' disposed-subscription check and around the requestor lookup-or-create. Recursion support
    ''' lets a thread that already holds it take it again without deadlocking.
    ''' </summary>
    Dim m_LockSubscriptionDictionary As New MELRADEXReaderWriterLockSlim("m_LockSubscriptionDictionary", Threading.LockRecursionPolicy.SupportsRecursion)
    ''' <summary>
    ''' Second ten-slot semaphore with the same limit as m_LimitSendWorkers.
    ''' </summary>
    Dim m_PublishWorkersSemaphore As New Threading.Semaphore(10, 10)
    ''' <summary>
    ''' FIFO queue of PubInfoWrapper items.
    ''' </summary>
    Dim m_PublishQueue As New Queue(Of PubInfoWrapper)
    ''' <summary>
    ''' Guid-keyed lookup of PubInfoWrapper items, alongside the FIFO queue above.
    ''' </summary>
    Dim m_PublishQueueByKey As New Dictionary(Of Guid, PubInfoWrapper)
    ''' <summary>
    ''' Manual-reset event that starts unsignaled. SendCommandOrResponse sets it after queuing a
    ''' command, and it stays set until something explicitly resets it.
    ''' </summary>
    Dim m_WorkPending As New Threading.ManualResetEvent(False)

    '===========================================================================
    ' Physical service session id to use per copy on this host
    '===========================================================================
    Dim m_ServiceBusSessionId As String = "ServiceBusIOSession"

    '************************************
    'Subscription Tracking
    '************************************
    Dim m_Subscriptions As New Dictionary(Of Guid, Subscription)

    '===========================================================================
    ' Class used to track activations in use
    '===========================================================================
    Dim m_Lock_Activations As Object = New Object

    ''' <summary>
    ''' Machine activations keyed by string; m_Lock_Activations is the lock object declared for
    ''' them.
    ''' </summary>
    Dim m_SyncEndpointActivations As New Dictionary(Of String, MELRADEX_ActiveMachine)

    ''' <summary>
    ''' Recursive reader/writer lock, named for tracing, declared for license checks.
    ''' </summary>
    Dim m_LockLicenseCheck As New MELRADEXReaderWriterLockSlim("m_LockLicenseCheck", Threading.LockRecursionPolicy.SupportsRecursion)

    ''' <summary>
    ''' WCF operation contexts keyed by string.
    ''' </summary>
    Private m_ServiceStatusOperationContexts As New Dictionary(Of String, System.ServiceModel.OperationContext)

    ''' <summary>
    ''' Maps remote schedule Guids to local integer ids.
    ''' </summary>
    Dim m_RemoteToLocalScheduleId As New Dictionary(Of Guid, Integer)
    ''' <summary>
    ''' Maps remote execution Guids to local integer ids.
    ''' </summary>
    Dim m_RemoteToLocalExecId As New Dictionary(Of Guid, Integer)

    ''' <summary>
    ''' Does nothing beyond a log line while the publisher has no current status. Otherwise the
    ''' publisher's entry is added only when its "ScheduleId|JobId" key is missing from
    ''' SubItem.PublisherStatus, so activating the same pair twice neither duplicates the entry nor
    ''' sends the snapshot again.
    ''' </summary>
    Private Sub ActivateSubscription(ByVal SubItem As Subscription, ByVal PubSub As Subscription)
        Dim Key As String

        '*******************************************
        'Subscription is new to the service and current mirrored status must be created
        'If current status is re-build if publisher is restaring
        '*******************************************
        If PubSub.PublisherCurrentStatus Is Nothing Then
            ' This branch is only logged; the subscriber gets its mirrored status on a later
            ' activation, once the publisher has reported.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ActivateSubscription PublisherCurrentStatus not yet set for JobId={0}", PubSub.Request.JobId), True, True)
            End If

        Else
            ' From here on, unqualified members refer to the subscriber, while PubSub is named
            ' explicitly.
            With SubItem
                '************************************
                'Publisher's current status
                '************************************
                If .PublisherStatus Is Nothing Then .PublisherStatus = New Dictionary(Of String, StatusPackage)
                ' For example, ScheduleId 12 and a JobId Guid g give the key "12|g". One publisher
                ' subscription can therefore own several entries, one per schedule/job pair.
                Key = CStr(PubSub.PublisherCurrentStatus.ScheduleId) & "|" & PubSub.PublisherCurrentStatus.JobId.ToString
                ' The new-entry block, including the push to the subscriber, runs only the first
                ' time this schedule/job pair is seen for this subscriber.
                If .PublisherStatus.ContainsKey(Key) = False Then
                    .ChangesPending = True
                    Dim NewStatus As New StatusPackage
                    With NewStatus
                        .RequestId = Guid.NewGuid
                        .ChangesPending = True
                        If PubSub.PublisherCurrentStatus IsNot Nothing Then .Flags = PubSub.PublisherCurrentStatus.Flags
                        ' The package is identified by the publisher subscription's Key rather
                        ' than by the status JobId, and its type comes from the publisher's own
                        ' subscribe request.
                        .JobId = PubSub.Key
                        .PublisherType = PubSub.Request.SubscriberType
                        .LastChangeDate = DateTime.UtcNow
                    End With
                    .PublisherStatus.Add(Key, NewStatus)

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ActivateSubscription Subscriber RequestorMachine={0}, RequestorJobId={1}, PubSub.Key={2}", .Request.RequestorMachine, .Request.RequestorJobId, PubSub.Key), True, True)

                    ' These defaults are what UpdateStatusForSubscriber receives when PubSub has
                    ' no SubscriptionLock: Nothing for the dictionaries and the clone, and
                    ' Guid.Empty for the job key.
                    Dim PubClientInfo As Dictionary(Of String, PublisherInfo) = Nothing
                    Dim PubJobInfo As PublisherInfo = Nothing
                    Dim PublishersJobKey As Guid = Guid.Empty
                    Dim PublisherLocks As Dictionary(Of Guid, LockStatus) = Nothing
                    If PubSub IsNot Nothing Then
                        If PubSub.SubscriptionLock IsNot Nothing Then
                            ' The read lock keeps the publisher's fields consistent with each
                            ' other while they are copied. Both dictionaries are copied into new
                            ' instances, so later changes to the publisher's collections don't
                            ' alter the copies; the values inside are shared with the originals.
                            Using MELRADEXReaderWriterWait.CreateReadLock(PubSub.SubscriptionLock)
                                If PubSub.EndpointClientStatus IsNot Nothing Then
                                    PubClientInfo = New Dictionary(Of String, PublisherInfo)(PubSub.EndpointClientStatus)
                                End If
                                PubJobInfo = PubSub.PublisherCurrentStatus.Clone
                                PublishersJobKey = PubSub.PublishersJobKey
                                If PubSub.PublisherLockStatus IsNot Nothing Then
                                    PublisherLocks = New Dictionary(Of Guid, LockStatus)(PubSub.PublisherLockStatus)
                                End If
                            End Using
                        End If
                    End If
                    ' Passes both the live current status and the clone taken under the lock, with
                    ' True as the fourth argument.
                    If PubSub.PublisherCurrentStatus IsNot Nothing Then
                        UpdateStatusForSubscriber(SubItem, PubSub, PubSub.PublisherCurrentStatus, True, PubClientInfo, PubJobInfo, PublishersJobKey, PublisherLocks)
                    End If
                End If
            End With

        End If
    End Sub


    ''' <summary>
    ''' Passes the request through unchanged, so an ordinary command keeps its own CommandType and
    ''' goes through the destination search in SendCommandOrResponse.
    ''' </summary>
    Public Function SendCommand(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommand
        Return SendCommandOrResponse(CommandRequest)
    End Function

    '================================================================
    ' Dispose 
    '================================================================
#Region " IDisposable Support "
    ' IDisposable

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stays 0 if the push never runs or throws; the existing Finally comment relies on this
        ' value.
        Dim RoutineId As Integer
        ' Cleanup happens only on the first call. disposedValue is set afterwards in every case,
        ' so a call with disposing False, or one made before common initialization, also marks the
        ' object disposed without aborting the host.
        If Not Me.disposedValue Then
            If disposing AndAlso IsMELRADEXCommonInitialized Then
                ' The caller's log task id is saved here and restored in Finally, so the dispose
                ' trace goes under the service's task id without changing the caller's context.
                Dim CurrentTaskId As String = cMELRADEX.LogTaskId
                Try
                    cMELRADEX.LogTaskId = m_ServiceLogTaskId
                    RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose")
                    m_ServiceHost.Abort() 'We're in a saved session, want to stop it, quick
                Catch ex As Exception
                    ' The failure is reported and swallowed, so Dispose never throws from this
                    ' block.
                    MELRADEX_AssertNotify(ex)
                Finally
                    ' Runs even when the push failed; RoutineId is then still 0.
                    cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                    cMELRADEX.LogTaskIdClose()
                    cMELRADEX.LogTaskId = CurrentTaskId
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: runs the managed cleanup and then stops the finalizer from running
    ''' it again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The order matters. Logging is configured before the routine push so the push is traced, the
    ''' delegates are connected before the worker thread starts, and StartService runs last. Any
    ''' failure is attached and rethrown, so the caller never gets a half-built instance.
    ''' </summary>
    Public Sub New(ByVal ServiceTrace As MELRADEXFileIOShared.RequestTrace.RequestTypes, ByVal ServiceTraceFlags As LogDetailLevels, ByVal TraceMemory As Boolean, ByVal clsMELRADEXComConfig As MELRADEXComConfig, ByVal CallersMELRADEXCommon As MELRADEXCommon, ByVal clsServiceSet As ComServiceSet)
        Dim RoutineId As Integer
        Try

            ModuleName = "MELRADEXStatus"

            cMELRADEX = CallersMELRADEXCommon
            m_clsMELRADEX = cMELRADEX
            m_clsMELRADEXComConfig = clsMELRADEXComConfig
            m_ServiceSet = clsServiceSet

            ' For Maestro, the first three characters of the status service name are replaced by
            ' "MFTE"; for example, "XYZStatus" becomes "MFTEStatus". Substring(3) throws if the
            ' name is shorter than three characters.
            Dim mLogTaskId As String = m_clsMELRADEXComConfig.ServiceName_StatusService
            If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.Maestro Then
                mLogTaskId = "MFTE" & mLogTaskId.Substring(3)
            End If
            m_ServiceLogTaskId = mLogTaskId

            ' Trace path and flags are read from the configuration for the local machine's
            ' computer name.
            Dim ComputerConfig As ComputerConfig = m_clsMELRADEXComConfig.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_ServiceLogTaskId
            ' A log folder that is already set is kept; the configured trace path only fills an
            ' empty one.
            If Len(cMELRADEX.cMELRADEXLog.LogFolder) = 0 Then cMELRADEX.cMELRADEXLog.LogFolder = ComputerConfig.TracePath

            m_ServiceTraceFlags = ServiceTraceFlags
            ' The TraceStatus service flag adds the ULMFS and service-IO detail bits on top of the
            ' flags passed in, and never removes any bits.
            If (ComputerConfig.ServiceConfigsFlags And MELRADEXComServicesEnums.ComConfigServiceConfigsFlags.TraceStatus) <> 0 Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.TraceULMFS Or LogDetailLevels.TraceServiceIO
            End If


            cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
            ' The first matching branch wins. For example, with no forced trace and TraceStatus
            ' True but TraceLite also set, the second test fails and the third starts the light
            ' log with the arguments (True, True, 1000). With nothing set, logging is stopped.
            If ServiceTrace = MELRADEXFileIOShared.RequestTrace.RequestTypes.Forced Then
                cMELRADEX.cMELRADEXLog.LogStart()
            ElseIf ComputerConfig.TraceStatus AndAlso (ComputerConfig.ServiceConfigsFlags And MELRADEXComServicesEnums.ComConfigServiceConfigsFlags.TraceLite) = 0 Then
                cMELRADEX.cMELRADEXLog.LogStart()
            ElseIf ServiceTrace = MELRADEXFileIOShared.RequestTrace.RequestTypes.ForcedLight OrElse (ComputerConfig.ServiceConfigsFlags And MELRADEXComServicesEnums.ComConfigServiceConfigsFlags.TraceLite) <> 0 Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
            Else
                cMELRADEX.cMELRADEXLog.LogStop()

            End If

            ' Memory tracing turns on if either the argument or the flag requests it, and the flag
            ' is then kept in m_ServiceTraceFlags.
            If TraceMemory OrElse (m_ServiceTraceFlags And LogDetailLevels.TraceMemory) <> 0 Then
                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.TraceMemory
                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
            End If

            ' The routine push comes after logging is configured. If anything before it
            ' throws, Finally pops with RoutineId still 0.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")

            cMELRADEX.TraceDLLVersion()

            '******************************
            ' When specifing VERSIONSTRING subfunction argument, use commas to delineate MMJJ values
            '******************************
            m_MultiSegmentSupported = cMELRADEX.BytesToInt({7, 2, 6, 0}) 'Multi Segment commands supported (IF INCOMING CLIENT.XML VERSION >= 7.02.06.00)

            '******************************
            ' Connect delegates to service
            '******************************
            MELRADEXStatusBus.ptrGetConfiguration = AddressOf GetConfiguration
            ' These assignments route calls arriving through MELRADEXStatusBus to this instance's
            ' methods. Both SendCommand and SendCommandOrResponse are exposed this way.
            MELRADEXStatusBus.ptrGetServiceStatus = AddressOf GetServiceStatus
            MELRADEXStatusBus.ptrPublish = AddressOf Publish
            MELRADEXStatusBus.ptrRestartService = AddressOf RestartServices

            MELRADEXStatusBus.ptrSendCommand = AddressOf SendCommand
            MELRADEXStatusBus.ptrSendCommandResponse = AddressOf SendCommandOrResponse
            MELRADEXStatusBus.ptrSubscribe = AddressOf Subscribe
            MELRADEXStatusBus.ptrTraceRequest = AddressOf TraceRequest
            MELRADEXStatusBus.ptrGetServiceOperationContext = AddressOf GetStatusOperationContext
            MELRADEXStatusBus.ptrMergeConfigCallback = AddressOf MergeConfig

            ' Allow errors and warnings to bypass message window. Instead post to log file. Note: If log is not active, then assertion will be emited
            cMELRADEX.MELRADEX_ErrorCountMaxCritical = Integer.MaxValue ' Max errors
            cMELRADEX.MELRADEX_ErrorCountMaxWarnings = Integer.MaxValue ' Max warnings

            ' The worker is a background thread, so it won't keep the process alive. It starts
            ' before StartService, so it is already running when the first request can arrive.
            m_WorkerThread = New Threading.Thread(AddressOf StatusWorker)
            m_WorkerThread.IsBackground = True
            m_WorkerThread.Start()

            StartService(GetType(ISPIStatus),
                         mLogTaskId, m_clsMELRADEXComConfig)

            ' Read-lock tracing on the subscription lock is turned on only once startup has
            ' succeeded.
            m_LockSubscriptionDictionary.TraceReadLocks = True

        Catch ex As Exception
            ' The exception is attached for logging and rethrown as is, and Finally still pops the
            ' routine.
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Changes the caller's request object in place. CompletionCallback makes SendCommandOrResponse
    ''' skip the MFT hub search and skip creating or refreshing the requestor's subscription.
    ''' </summary>
    Function SendCommandCompletion(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandCompletion
        CommandRequest.CommandType = MELRADEXFileIOShared.CommandRequest.CommandTypes.CompletionCallback
        Return SendCommandOrResponse(CommandRequest)
    End Function


    '================================================================================
    ' Accept command from originator or response from service should be sent to other party
    '================================================================================
    Private Function SendCommandOrResponse(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandOrResponse
        ' Returns Nothing on success, and also in the silent cases: a disposed destination, or a
        ' segment that is stored while the rest are awaited. Returns error data when no
        ' destination is found or an exception occurs.
        Dim Err As MELRADEXExceptionData = Nothing
        Dim RoutineId As Integer
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            Dim CurrSub As Subscription
            Dim DestinationSub As Subscription
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendCommandOrResponse")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(CommandRequest.ToString, True, True)


            '***************************************************
            ' Locate target for command request
            '***************************************************
            DestinationSub = Nothing
            ' On MFT, a non-callback command goes to whichever ServiceGUI or ServicePublisherMFT
            ' subscription, in dictionary enumeration order, first has a current status with a
            ' non-empty RuleSetId.
            If cMELRADEX.IsMFT AndAlso CommandRequest.CommandType <> MELRADEXFileIOShared.CommandRequest.CommandTypes.CompletionCallback Then
                '***************************************************
                ' For General Commands, validate something is subscribed
                '***************************************************
                For Each CurrSub In SubscriptionDictionary.Values
                    If CurrSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ServiceGUI OrElse CurrSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ServicePublisherMFT Then
                        If CurrSub.PublisherCurrentStatus IsNot Nothing AndAlso CurrSub.PublisherCurrentStatus.RuleSetId <> Guid.Empty Then
                            DestinationSub = CurrSub
                            Exit For
                        End If
                    End If
                Next
                If DestinationSub Is Nothing Then
                    Err = New MELRADEXExceptionData(0, "The Hub Service does not appear to be running. ", MELRADEXCommon.EventSeverity.Error, 0)
                    Exit Try
                End If

            Else
                '***************************************************
                ' For Job command, validate that the job ID is subscribed
                '   OR that some subscriber and publisher are subscribed
                '***************************************************
                Select Case CommandRequest.CommandType
                    ' For these job-level commands, any ClientGUI subscriber qualifies, as does a
                    ' hub-type subscriber with a rule set. The first match in enumeration order is
                    ' taken.
                    Case MELRADEXFileIOShared.CommandRequest.CommandTypes.CancelJob, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherContinue, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherReportStart, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherStart,
                         MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherStop, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestRuleCountsModify, MELRADEXFileIOShared.CommandRequest.CommandTypes.ScheduleJob, MELRADEXFileIOShared.CommandRequest.CommandTypes.CancelSchedule,
                         MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherJobComplete, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestRescanRequests, MELRADEXFileIOShared.CommandRequest.CommandTypes.RequestPublisherPause, MELRADEXFileIOShared.CommandRequest.CommandTypes.ModifySchedule
                        For Each CurrSub In SubscriptionDictionary.Values
                            If CurrSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ClientGUI OrElse ((CurrSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ServiceGUI OrElse CurrSub.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ServicePublisherMFT) AndAlso CurrSub.PublisherCurrentStatus IsNot Nothing AndAlso CurrSub.PublisherCurrentStatus.RuleSetId <> Guid.Empty) Then
                                DestinationSub = CurrSub
                                Exit For
                            End If
                        Next
                        If DestinationSub Is Nothing Then
                            Err = New MELRADEXExceptionData(0, MELRADEX_Msg(4933), MELRADEXCommon.EventSeverity.Error, 0)
                            Exit Try
                        End If
                    Case Else
                        ' Any other command type must target a subscription found by its JobId. A
                        ' miss returns message 4934 as an error.
                        DestinationSub = FindSubscription(CommandRequest.JobId)
                        If DestinationSub Is Nothing Then
                            Err = New MELRADEXExceptionData(0, MELRADEX_Msg(4934), MELRADEXCommon.EventSeverity.Error, 0)
                            Exit Try
                        End If
                End Select

            End If

            '***************************************************
            ' Identify if modification to waiting job is active 
            '***************************************************
            Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
                ' A subscription whose SubscriptionLock is Nothing is treated as disposed. The
                ' command is logged and dropped, and no error is returned.
                If DestinationSub.SubscriptionLock Is Nothing Then
                    '******************************************************
                    'Job has already completed. Abort modifications is should be ignored
                    '******************************************************
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format( _
                            "Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, SubscriberType={1}", _
                            DestinationSub.LastUpdateTime, DestinationSub.Request.SubscriberType) & _
                            Environment.NewLine & _
                            If(DestinationSub.PublisherCurrentStatus Is Nothing, "PublisherCurrentStatus=Nothing", String.Format( _
                                "PublisherType={0}, Flags={1}", DestinationSub.PublisherCurrentStatus.PublisherType, _
                                DestinationSub.PublisherCurrentStatus.Flags)), True, True)
                    Exit Try
                End If
            End Using

            '***************************************************
            ' Add command to outbound queue
            '***************************************************
            Using MELRADEXReaderWriterWait.CreateWriteLock(DestinationSub.SubscriptionLock)
                ' Everything below, from segment collection to queuing, happens under this
                ' subscription's own write lock, so concurrent segments for one RequestId are
                ' added one at a time.
                With DestinationSub
                    '*******************************************
                    ' See if this completes a multipart instruction
                    '*******************************************
                    Dim PartialCommands As SortedList(Of Short, CommandRequest) = Nothing
                    ' Worked example: a command sent as three segments, numbered 1, 2 and 3 with
                    ' NumberOfSegments 3. Segment 1 finds no entry and starts a list through the
                    ' ElseIf branch. Segment 2 raises the count to 2, which is less than 3, so it
                    ' exits. Segment 3 raises it to 3, which triggers the merge.
                    If .PartialCommands.TryGetValue(CommandRequest.RequestId, PartialCommands) Then
                        Dim NewSegment As Boolean = False
                        ' A reply without segment numbers is numbered by arrival, so a list that
                        ' already holds two entries gives this one number 3. For such replies, the
                        ' flag tested below decides completion: a reply arriving with LastSegment
                        ' set is stored and waits, and one arriving without it completes the set.
                        If CommandRequest.SegmentNumber = 0 Then
                            NewSegment = True
                            'Reply from publisher back to subscriber. Segment numbers do not apply
                            CommandRequest.SegmentNumber = CShort(PartialCommands.Count + 1)
                        End If
                        ' Add throws if that segment number is already in the list, so a repeated
                        ' segment ends in the outer Catch and returns error data.
                        PartialCommands.Add(CommandRequest.SegmentNumber, CommandRequest)
                        If (NewSegment AndAlso (CommandRequest.Flags And MELRADEXFileIOShared.CommandRequest.CommandFlags.LastSegment) = 0) OrElse (Not NewSegment AndAlso PartialCommands.Count >= CommandRequest.NumberOfSegments) Then
                            '*******************************************
                            ' Command is completed. Check all other aspect of properties prior to combining
                            '*******************************************
                            CommandRequest = PartialCommands(1)
                            ' Clearing LastSegment on the merged command stops it from being taken
                            ' for the start of a new multipart set when it is processed later.
                            CommandRequest.Flags = CommandRequest.Flags And (Not MELRADEXFileIOShared.CommandRequest.CommandFlags.LastSegment)
                            For SubPartialCount As Integer = 2 To PartialCommands.Count
                                If PartialCommands.Item(CShort(SubPartialCount)).StatusAlerts IsNot Nothing Then
                                    If CommandRequest.StatusAlerts Is Nothing Then CommandRequest.StatusAlerts = New List(Of MELRADEXFileIOShared.StatusAlert)
                                    CommandRequest.StatusAlerts.AddRange(PartialCommands.Item(CShort(SubPartialCount)).StatusAlerts)
                                End If
                                If PartialCommands.Item(CShort(SubPartialCount)).LogRecords IsNot Nothing Then
                                    ' LogRecords is an array, so the records are merged through a
                                    ' temporary list and written back in segment order.
                                    Dim tmpList As New List(Of MELRADEXFileIOShared.LogRecord)
                                    If CommandRequest.LogRecords IsNot Nothing Then
                                        tmpList.AddRange(CommandRequest.LogRecords)
                                    End If
                                    tmpList.AddRange(PartialCommands.Item(CShort(SubPartialCount)).LogRecords)
                                    CommandRequest.LogRecords = tmpList.ToArray
                                End If
                                ' CommandText is concatenated in ascending segment order.
                                CommandRequest.CommandText &= PartialCommands.Item(CShort(SubPartialCount)).CommandText

                            Next
                            ' Removing the entry lets the same RequestId start a fresh set later.
                            .PartialCommands.Remove(CommandRequest.RequestId)

                        Else
                            '******************************************
                            'Still more segments to come. Don't do anything until they are all collected and then process the request
                            '******************************************
                            Exit Try
                        End If
                    ElseIf (CommandRequest.Flags And MELRADEXFileIOShared.CommandRequest.CommandFlags.LastSegment) <> 0 OrElse CommandRequest.NumberOfSegments > 1 Then

                        PartialCommands = New SortedList(Of Short, CommandRequest)
                        .PartialCommands.Add(CommandRequest.RequestId, PartialCommands)
                        If CommandRequest.SegmentNumber = 0 Then CommandRequest.SegmentNumber = 1 'This should not occur. Covers bad or missing segment numbers
                        PartialCommands.Add(CommandRequest.SegmentNumber, CommandRequest)
                        Exit Try

                    End If

                    ' Only a whole command, whether unsegmented or merged, reaches the queue, and
                    ' queuing it marks the subscription as having pending changes.
                    .ChangesPending = True
                    .LastUpdateTime = DateTime.UtcNow
                    If .Commands Is Nothing Then .Commands = New Queue(Of CommandRequest)

                    .Commands.Enqueue(CommandRequest)

                End With
            End Using

            '************************************************
            ' Based on the originator's tale to the service, send the command
            ' If originator was a CB callback, don't create a new subscription
            '************************************************
            If CommandRequest.CommandType <> MELRADEXFileIOShared.CommandRequest.CommandTypes.CompletionCallback Then
                'Queue up Notification backs. 
                '   No need to worry if subscribers are not present, the get a copy of 'all' command traffic on activation. 
                '   In other cases, we don't need to find a source first.

                ' ****************************************************
                ' Now see if sending process has already subscribed
                ' ****************************************************
                Using MELRADEXReaderWriterWait.CreateUpgradableReadLock(m_LockSubscriptionDictionary)

                    ' DestinationSub is reused here for the requestor's own subscription, looked
                    ' up by RequestorJobId. The lookup and any add happen while the upgradable
                    ' read lock is held.
                    DestinationSub = FindSubscription(CommandRequest.RequestorJobId)
                    If DestinationSub Is Nothing Then
                        '**********************************************
                        ' Schedule not yet registered, pre-create sub to get on the same wavelength
                        '**********************************************
                        DestinationSub = New Subscription(CommandRequest.RequestorJobId)
                        With DestinationSub
                            .Request = New SubscribeRequest
                            .Request.RequestId = Guid.NewGuid
                            .Request.ComServiceId = CommandRequest.ComServiceId
                            .Request.DetailsNeeded = SubscribeRequest.StatusDetailFlags.MirrorPublishers
                            .Request.RequestorJobId = CommandRequest.RequestorJobId
                            .Request.RequestorMachine = CommandRequest.RequestorMachine
                            .Request.RequestorUserId = CommandRequest.RequestorUserId
                            .Request.SubscriberType = CommandRequest.ProgramType
                            .OpContext = OperationContext.Current
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = DateTime.UtcNow
                        End With
                        AddSubscriptionToList(DestinationSub, "Command", False)

                    End If
                End Using
                '**********************************************
                'Mark subscriber as if he made a request for updates
                '********************************************
                DestinationSub.Request.DetailsNeeded = DestinationSub.Request.DetailsNeeded Or SubscribeRequest.StatusDetailFlags.MirrorPublishers
                DestinationSub.ChangesPending = True
                DestinationSub.LastUpdateTime = DateTime.UtcNow
            End If

            '*************************************************
            ' Send notifications to subscribers
            '*************************************************
            m_NextSendToSubscribers = New DateTime(599266080000000000)
            m_WorkPending.Set()

        Catch ex As Exception
            ' Exceptions are turned into returned error data and never reach the caller as
            ' exceptions.
            MELRADEX_AssertNotify(ex)
            Err = New MELRADEXExceptionData(ex)
        Finally
            ' Only failures are logged here; successes and silent early exits leave no extra log
            ' line.
            If Err IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Error returned: " & Err.ToString, True, True)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Err
    End Function

    ''' <summary>
    ''' Validation happens only when an OperationContext exists. Then the channel must be open or
    ''' opening, and, if the remote endpoint is known, the header must carry a computer name whose
    ''' sender address passes ValidateSendersIPAddress. Calls without an OperationContext skip every
    ''' check.
    ''' </summary>
    Private Sub RestartServices()
        Dim RoutineId As Integer
        Dim JobId As Guid
        Dim ComputerName As String
        Dim ComputerSiteId As String
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RestartServices")

            'Get calling IP address. Only accept from self
            ComputerName = ""
            ComputerSiteId = ""
            ' Fills JobId, site id and computer name from the incoming message headers. The
            ' computer name stays empty if the header doesn't supply it.
            ExtractHeaderValues(JobId, ComputerSiteId, ComputerName)


            If OperationContext.Current IsNot Nothing Then
                If OperationContext.Current.Channel.State <> CommunicationState.Opened AndAlso
                    OperationContext.Current.Channel.State <> CommunicationState.Opening Then
                    Throw New MELRADEXException(cMELRADEX, Nothing, 0,
                                           "Unable to process connect request. Callback channel is closed. ", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.ServiceConnect)
                End If

                With OperationContext.Current.IncomingMessageProperties
                    ' Without a remote endpoint property, neither the computer-name check nor the
                    ' address check runs.
                    If .Keys.Contains(RemoteEndpointMessageProperty.Name) Then
                        Dim requestEndpoint As RemoteEndpointMessageProperty = CType(.Item(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
                        Dim SenderIPAddress As String = requestEndpoint.Address
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RestartServices from {0}:{1}", SenderIPAddress, requestEndpoint.Port), True, True)

                        If Len(ComputerName) = 0 Then
                            Throw New MELRADEXException(cMELRADEX, Nothing,
                                                   0,
                                                   "Machine identification is missing. ", MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ServiceValidation)

                        Else
                            m_clsMELRADEXComConfig.ValidateSendersIPAddress(ComputerName, SenderIPAddress)
                        End If
                    End If
                End With
            End If

            ' The task is started and not awaited, so RestartServices returns at once. Failures in
            ' RestartServicesAsync never reach the caller.
            System.Threading.Tasks.Task.Factory.StartNew(Sub() RestartServicesAsync())


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Waits two seconds, builds the updater command line, and launches it without waiting for it
    ''' to exit.
    ''' </summary>
    Private Sub RestartServicesAsync()
        Try
            Dim ServiceUpdatePath As String
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            cMELRADEX.MELRADEX_Sleep(2000)
            ' DebugMode is switched off while AppPath is read for the command line and is then
            ' turned back on. "/D" is added only in debug mode.
            If cMELRADEX.DebugMode Then
                cMELRADEX.DebugMode = False
                ServiceUpdatePath = """" & AppPath & "MELRADEXServiceUpdate.exe"" /D "
                cMELRADEX.DebugMode = True
            Else
                ServiceUpdatePath = """" & AppPath & "MELRADEXServiceUpdate.exe"" "
            End If
            ' The /N switch lists the services to restart, quoted and separated by semicolons.
            ' For example, the last branch gives "…MELRADEXServiceUpdate.exe"
            ' /N"SPIMFTService".
            If cMELRADEX.MELRADEX_ProductId = MELRADEXCommon.ProductIds.ClientService_SureSync OrElse cMELRADEX.MELRADEX_ProductId = MELRADEXCommon.ProductIds.ClientStandAlone_SureSync Then
                ServiceUpdatePath &= "/N""SureSyncScheduler7;MELRADEXComService7"" "
            ElseIf cMELRADEX.MELRADEX_ProductId = MELRADEXCommon.ProductIds.ClientService_SureSync_v8 OrElse cMELRADEX.MELRADEX_ProductId = MELRADEXCommon.ProductIds.ClientStandAlone_SureSync_v8 Then
                ServiceUpdatePath &= "/N""SureSyncScheduler8;MELRADEXComService8"" "
            ElseIf cMELRADEX.MELRADEXProgramId = MELRADEXCommon.MELRADEXProgramIds.ServicePublisherMFT Then
                ServiceUpdatePath &= "/N""SPIMFTEndpointService"" "
            Else
                ServiceUpdatePath &= "/N""SPIMFTService"" "
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Shell: " & ServiceUpdatePath, True, True)
            ' Shell is called with wait set to False, so the updater keeps running independently
            ' of this task.
            Shell(ServiceUpdatePath, AppWinStyle.MinimizedFocus, False)


        Catch ex As Exception
            ' Errors are attached to the log and not rethrown, because nothing observes this task.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, , , , , ex)
        End Try
    End Sub

End Class

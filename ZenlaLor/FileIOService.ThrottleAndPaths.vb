' Manages per-call credential setup, per-drive disk I/O throttling and UNC share connections for
' the file I/O service. SetCredentials reads the caller's identity from message headers (through
' ExtractHeaderValues), merges any database agent configuration and attaches an optional Windows
' identity to the job's state. DelayDiskIO is called around disk transfers: the first call for a
' drive registers a DiskThrottleInfo in m_LogicalDriveThrottles and starts
' InitializeDiskThrottling in the background, and later calls recompute a per-transfer delay every
' two seconds from performance counters. NeedDiskFlush reads the same per-drive figures.
' ConnectToPaths sends each eligible action path to ConnectToPath, which keeps one shared entry
' per UNC root in m_UNCPathConnections.
Imports System.IO
Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXComConfigLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXCrypto = MELRADEXLicenseLib4.MELRADEXCrypto
Imports PelneVex
Imports MELRADEXFileIOShared
Imports RalveTec

Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IFileIOService
    Implements IUdpFileIOService

    ''' <summary>
    ''' Per-drive throttle state, keyed by the upper-cased two-character drive such as "C:".
    ''' DelayDiskIO and NeedDiskFlush look entries up under SyncLock on this dictionary, and only
    ''' DelayDiskIO adds them.
    ''' </summary>
    Private m_LogicalDriveThrottles As Dictionary(Of String, DiskThrottleInfo)

    ''' <summary>
    ''' Session id that ExtractHeaderValues reports when a call arrives with no WCF
    ''' OperationContext.
    ''' </summary>
    Private m_ServiceBusSessionId As String

    ''' <summary>
    ''' Prepares the service for one job's calls and returns Nothing on success. On any exception it
    ''' returns exception data whose message starts with "SetCredentials request failed. ". Logging
    ''' changes made here (task id, log stop) persist after the call, but the buffered-line limit is
    ''' put back in Finally.
    ''' </summary>
    Public Overloads Function SetCredentials(Credentials As MELRADEXCredentials) _
        As MELRADEXExceptionData Implements IFileIOService.SetCredentials, IUdpFileIOService.SetCredentials

        Dim RoutineId As Integer
        Dim BufferedLinesMax As Integer
        Dim Result As MELRADEXExceptionData = Nothing
        Dim ClientSessionId As String
        Dim CallingMachineName As String
        Dim SourceId As Guid
        Dim JobState As JobStateItem
        Dim ServiceItem As ComServiceItem
        Dim Cred As MELRADEXCredential

        Try
            ' The log's buffered-line limit is saved here and replaced with the service-bus
            ' default for the length of the call; the Finally block restores the saved value.
            cMELRADEX.LogTaskId = Credentials.JobDisplayId
            BufferedLinesMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetCredentials", -2)
            CallingMachineName = ""
            ClientSessionId = ""
            ' Source id, session id and calling machine come back through ByRef arguments, and the
            ' returned service item belongs to the calling machine.
            ServiceItem = ExtractHeaderValues(SourceId, ClientSessionId, CallingMachineName)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"SourceMachine={CallingMachineName}, SourceId={SourceId}, SessionId={ClientSessionId}" & Environment.NewLine &
                    $"This File I/O AgentVersion={MELRADEX_AssemblyFileVersion()}" & Environment.NewLine &
                    Credentials.ToString, True, True)
            End If
            ServiceItem.Latency = Credentials.Latency

            ' ConnectionDB carries an XML-serialized agent configuration. It is merged into the
            ' service set under the calling machine's name, and an empty string skips the merge.
            If Len(Credentials.ConnectionDB) > 0 Then
                Dim AgentConfig As New DBAgentConfig()
                Using TextReader As New StringReader(Credentials.ConnectionDB)
                    AgentConfig.ReadXml(TextReader)
                End Using

                m_ServiceSet.clsMELRADEXComConfig.MergeConfiguration(AgentConfig, CallingMachineName)
            End If

            JobState = Nothing
            ' m_JobStates is shared across calls, so the lookup is done under a lock. An unknown
            ' JobId leaves JobState Nothing, and then all of the job-specific steps below are
            ' skipped.
            SyncLock m_JobStates
                m_JobStates.TryGetValue(Credentials.JobId, JobState)
            End SyncLock
            If JobState IsNot Nothing Then
                ' Logging stops for this job unless a trace was requested for it or the
                ' service-wide trace flags include ServiceLogging.
                If Not JobState.TraceRequestReceived AndAlso (m_ServiceTraceFlags And MELRADEXEnums.LogDetailLevels.ServiceLogging) = 0 Then
                    cMELRADEX.cMELRADEXLog.LogStop()
                End If

                ' The job is marked to use a Windows credential even when no usable identity is
                ' found. In that case WinId stays Nothing.
                If (Credentials.Flags And MELRADEXCredentials.CredentialFlags.UseWindowsCredentials) <> 0 Then
                    Dim RequesterIdentityName As String

                    RequesterIdentityName = "(not allowed)"
                    With JobState
                        .UseWindowsCredential = True
                        ' Replaces "(not allowed)" straight away, so the logged name is either
                        ' "(not available)" or the authenticated account name.
                        RequesterIdentityName = "(not available)"
                        Try
                            If ServiceSecurityContext.Current IsNot Nothing Then
                                .WinId = ServiceSecurityContext.Current.WindowsIdentity
                                If .WinId IsNot Nothing Then
                                    ' Anonymous, guest, system and unauthenticated identities are
                                    ' discarded, so WinId holds only an authenticated ordinary
                                    ' account or Nothing.
                                    If .WinId.IsAnonymous OrElse
                                       .WinId.IsGuest OrElse
                                       .WinId.IsSystem OrElse
                                       Not .WinId.IsAuthenticated Then
                                        .WinId = Nothing
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg("Invalid Windows account passed that will be ignored. ", True, True)
                                        End If
                                    Else
                                        RequesterIdentityName = .WinId.Name
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure while reading the security context is recorded but does
                            ' not fail SetCredentials; the job simply goes on without a Windows
                            ' identity.
                            .WinId = Nothing
                            cMELRADEX.MELRADEX_ErrAttach(0,
                                               "Error accessing Windows Identity. ",
                                               True, False, -1, False, MELRADEXCommon.EventSeverity.NoChange, Nothing, ex, "")
                        Finally
                            ' Runs on both paths, so the requester name is logged whether or not
                            ' reading the identity succeeded.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg($"RequestersIdentityName={RequesterIdentityName}", True, True)
                        End Try
                    End With
                End If

                If Credentials.Credentials IsNot Nothing Then
                    For Each Cred In Credentials.Credentials
                        If Cred.MachineNameUpper = MachineName.LocalMachine.ComputerNameUpper Then
                            Exit For
                        End If
                    Next Cred
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Result = New MELRADEXExceptionData(ex)
            With Result
                .Message = "SetCredentials request failed. " & .Message
            End With
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = BufferedLinesMax
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Runs on a background task started by DelayDiskIO and binds the "LogicalDisk" performance
    ''' counters for one drive to its DiskThrottleInfo. It ends by clearing Initializing, which lets
    ''' DelayDiskIO start measuring. If nothing matches, the counters stay unassigned.
    ''' </summary>
    Private Sub InitializeDiskThrottling(Drive As String,
                                         DiskThrottleInfo As DiskThrottleInfo)

        Dim RoutineId As Integer
        Dim CategoryName As String
        Dim PerfCounterCat As PerformanceCounterCategory
        Dim InstanceNames() As String
        Dim InstanceName As String
        Dim DiskThrottleInfoTemp As DiskThrottleInfo

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InitializeDiskThrottling", -2)
            CategoryName = "LogicalDisk"
            ' Reaching this point requires the LogicalDisk counter category to exist on the local
            ' machine; when it does not, no counters are created.
            If PerformanceCounterCategory.Exists(CategoryName, MachineName.LocalMachine.ComputerName) Then
                PerfCounterCat = New PerformanceCounterCategory(CategoryName)
                InstanceNames = PerfCounterCat.GetInstanceNames
                For Each InstanceName In InstanceNames
                    ' Drive instances look like "C:", so the second character must be a colon.
                    ' TrimEnd with an empty array trims whitespace, and the upper-cased name must
                    ' equal the Drive argument exactly.
                    If InstanceName.Substring(1, 1) = ":" AndAlso
                       InstanceName.TrimEnd({}).ToUpperInvariant = Drive Then
                        ' SyncLock below needs a reference type, so DiskThrottleInfoTemp names the
                        ' same object that DelayDiskIO holds in the dictionary.
                        DiskThrottleInfoTemp = DiskThrottleInfo
                        With DiskThrottleInfoTemp
                            .CounterName = InstanceName.Trim
                            .DesiredMsPerIO = 0
                            ' Appending the drive gives each drive its own mutex name, so
                            ' DelayDiskIO serializes waits per drive rather than across all
                            ' drives.
                            .LockDrive.MutexName &= Drive
                            .WMITransPerSec = New PerformanceCounter(CategoryName, "Disk Transfers/sec", InstanceName)
                            .WMISecsPerTransfer = New PerformanceCounter(CategoryName, "Avg. Disk sec/Transfer", InstanceName)
                            .WMIDiskBytesPerSecond = New PerformanceCounter(CategoryName, "Disk Bytes/sec", InstanceName)
                            .WMIDiskQueueLength = New PerformanceCounter(CategoryName, "Current Disk Queue Length", InstanceName)
                            ' Rate counters need two samples, so these first reads set a baseline
                            ' and the first NextValue in DelayDiskIO returns a real rate.
                            .WMITransPerSec.NextValue()
                            .WMISecsPerTransfer.NextValue()
                            .WMIDiskBytesPerSecond.NextValue()
                            .WMIDiskQueueLength.NextValue()
                            ' Setting IntervalStart to a non-zero time starts the first two-second
                            ' measuring interval in DelayDiskIO.
                            SyncLock DiskThrottleInfo
                                .IntervalStart = cMELRADEX.MELRADEX_TimerValue()
                            End SyncLock
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg($"WMI CategoryName={CategoryName}, InstanceName={InstanceName} initialized.", True, True)
                        End With
                        Exit For
                    End If
                Next InstanceName
            End If
            ' Reached on a normal exit even when no instance matched. An exception skips this
            ' line, so Initializing keeps its earlier value.
            DiskThrottleInfo.Initializing = False
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Throttles a disk transfer on Drive. Each call counts one transfer plus DataBytes toward the
    ''' current interval. When at least two seconds have passed, the call reads the drive counters
    ''' and sets DesiredMsPerIO, the minimum spacing between transfers. It then sleeps, under the
    ''' drive mutex, for whatever part of that spacing the transfer's own IODuration and the mutex
    ''' wait did not already use.
    ''' </summary>
    Friend Sub DelayDiskIO(Drive As String,
                           IODuration As Double,
                           DataBytes As Integer)
        ' Only a two-character "X:" form is throttled; UNC paths, empty strings and longer strings
        ' pass through with no delay.
        If Len(Drive) = 2 AndAlso Drive.EndsWith(":") Then
            Dim DiskThrottleInfo As DiskThrottleInfo
            Dim TransfersInInterval As Integer
            Dim DataBytesInInterval As Long
            Dim InitializationNeeded As Boolean
            Dim IntervalElapsed As Boolean
            Dim TimerTicks As Double
            Dim IntervalDuration As Double
            Dim TransfersPerSecond As Single
            Dim AgentTransfersPerSecond As Double

            DiskThrottleInfo = Nothing
            InitializationNeeded = False
            ' Lookup and add happen under one lock, so two callers cannot both create an entry for
            ' the same drive, and only the creator starts initialization.
            SyncLock m_LogicalDriveThrottles
                If Not m_LogicalDriveThrottles.TryGetValue(Drive.ToUpperInvariant, DiskThrottleInfo) Then
                    InitializationNeeded = True
                    DiskThrottleInfo = New DiskThrottleInfo
                    m_LogicalDriveThrottles.Add(Drive.ToUpperInvariant, DiskThrottleInfo)
                End If
            End SyncLock
            If InitializationNeeded Then
                Dim LocalDrive As String
                Dim LocalDiskThrottleInfo As DiskThrottleInfo

                LocalDiskThrottleInfo = DiskThrottleInfo
                LocalDrive = Drive

                ' Initialization runs without blocking this transfer. Until it clears
                ' Initializing, calls on this drive are counted nowhere and never delayed.
                Task.Factory.StartNew(
                    Sub()
                        InitializeDiskThrottling(LocalDrive, LocalDiskThrottleInfo)
                    End Sub)
            End If
            With DiskThrottleInfo
                If Not .Initializing Then
                    SyncLock DiskThrottleInfo
                        ' An IntervalStart of 0 means counters are not ready or a counter read
                        ' failed earlier. The call returns at once without counting.
                        If .IntervalStart = 0 Then
                            Exit Sub
                        End If
                        ' Counters are copied into locals while locked, so the calculation below
                        ' works on a consistent snapshot while other threads keep counting.
                        .TransfersInInterval += 1
                        TransfersInInterval = .TransfersInInterval
                        .DataBytesInInterval += DataBytes
                        DataBytesInInterval = .DataBytesInInterval

                        TimerTicks = cMELRADEX.MELRADEX_TimerValue()
                        IntervalDuration = TimerTicks - .IntervalStart
                        ' Example: IntervalStart 10,000 and TimerTicks 12,500 give
                        ' IntervalDuration 2,500, so this call recalculates and the counts start
                        ' again from zero.
                        If IntervalDuration >= 2000 Then
                            IntervalElapsed = True
                            .IntervalStart = TimerTicks
                            .TransfersInInterval = 0
                            .DataBytesInInterval = 0
                        End If
                    End SyncLock

                    If IntervalElapsed Then
                        Dim MaxTransfersPerSec As Single
                        Dim DiskBytesPerSecond As Single
                        Dim MaxDiskBusyForVolume As Single

                        MaxTransfersPerSec = .DesiredMsPerIO
                        ' A snapshot of the volume's busy limit; the lower machine-wide limit can
                        ' replace it below without changing the stored value.
                        MaxDiskBusyForVolume = .MaxDiskBusyForVolume

                        Try
                            .DiskQueueLength = .WMIDiskQueueLength.NextValue()
                            .AvgDiskSecsPerTransfer = .WMISecsPerTransfer.NextValue()
                            DiskBytesPerSecond = .WMIDiskBytesPerSecond.NextValue()
                            ' A static local is shared by every drive on this service instance. A
                            ' transfer time above one second clears the learned maximum rate, at
                            ' most once every five minutes, so the peak can be learned again.
                            Static EarliestMaxReset As DateTime = #1/1/1900#
                            If .AvgDiskSecsPerTransfer > 1 AndAlso
                               Date.UtcNow >= EarliestMaxReset Then
                                .MaxTransfersPerSec = 0
                                EarliestMaxReset = Date.UtcNow.AddMinutes(5)
                            End If
                            ' MaxTransfersPerSec keeps the highest rate seen from either the OS
                            ' counter or this agent's own count. Example: 300 transfers in 2,000
                            ' ms give AgentTransfersPerSecond = 300 * 1000 / 2000 = 150.
                            TransfersPerSecond = .WMITransPerSec.NextValue()
                            If TransfersPerSecond > .MaxTransfersPerSec Then
                                .MaxTransfersPerSec = TransfersPerSecond
                            End If
                            AgentTransfersPerSecond = (TransfersInInterval * 1000) / IntervalDuration
                            If AgentTransfersPerSecond > .MaxTransfersPerSec Then
                                .MaxTransfersPerSec = AgentTransfersPerSecond
                            End If

                            If Me.MaxDiskBusyForMachine < MaxDiskBusyForVolume Then
                                MaxDiskBusyForVolume = Me.MaxDiskBusyForMachine
                            End If
                            ' No delay is applied when the busy limit is 100, the interval was
                            ' stretched past five seconds by idle time, the queue holds two or
                            ' fewer requests, or the disk is doing five or fewer transfers per
                            ' second.
                            If MaxDiskBusyForVolume = 100 OrElse
                               IntervalDuration > 5000 OrElse
                               .DiskQueueLength <= 2 OrElse
                               TransfersPerSecond <= 5 Then
                                .DesiredMsPerIO = 0
                            Else
                                Dim DiskXfersPerSec As Double
                                ' Example: a peak of 200 transfers/s and a 40 percent limit allow
                                ' 80 transfers/s, so DesiredMsPerIO = 1000 / 80 = 12.5 ms.
                                DiskXfersPerSec = .MaxTransfersPerSec * MaxDiskBusyForVolume / 100.0
                                .DesiredMsPerIO = 1000.0 / DiskXfersPerSec
                            End If

                        Catch ex As Exception
                            cMELRADEX.MELRADEX_ErrAttach(0,
                                   "Unable to get performance counter value. ",
                                   True, False, -1, False, MELRADEXCommon.EventSeverity.NoChange, Nothing, ex, "")
                            ' Zeroing IntervalStart makes the early-return check stop all later
                            ' measuring and delaying on this drive.
                            .IntervalStart = 0
                            .DesiredMsPerIO = 0
                        End Try
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            If .DesiredMsPerIO > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg($"{Drive} DiskQueueLength={ .DiskQueueLength:n0}" &
                                    $", msPerTransfer={ .AvgDiskSecsPerTransfer * 1000:n1}" &
                                    $", DiskBytesPerSecond={DiskBytesPerSecond:n0}" &
                                    $", IntervalDuration={IntervalDuration:n2}" & Environment.NewLine &
                                    $"TransPerSecond={TransfersPerSecond:n1}" &
                                    $", AgentTransfersPerSecond={AgentTransfersPerSecond:n1}" &
                                    $", DataBytesInInterval={DataBytesInInterval:n0}" & Environment.NewLine &
                                    $"DesiredMsPerIO={ .DesiredMsPerIO:n3}" &
                                    $", MaxDiskBusy={MaxDiskBusyForVolume:n0}" &
                                    $", MaxTransfersPerSec={ .MaxTransfersPerSec:n1}" &
                                    $", TransfersInInterval={TransfersInInterval:n0}", True, True)
                            Else
                                cMELRADEX.cMELRADEXLog.InsertMsg($"{Drive} DiskQueueLength={ .DiskQueueLength:n0}" &
                                    $", msPerTransfer={ .AvgDiskSecsPerTransfer * 1000:n1}" &
                                    $", DiskBytesPerSecond={DiskBytesPerSecond:n0}" &
                                    $", IntervalDuration={IntervalDuration:n2}" & Environment.NewLine &
                                    $"TransPerSecond={TransfersPerSecond:n1}" &
                                    $", AgentTransfersPerSecond={AgentTransfersPerSecond:n1}" &
                                    $", DataBytesInInterval={DataBytesInInterval:n0}" & Environment.NewLine &
                                    $"No Delay, MaxTransfersPerSec={ .MaxTransfersPerSec:n1}" &
                                    $", TransfersInInterval={TransfersInInterval:n0}", True, True)
                            End If
                        End If
                    End If
                    ' Applies on every call once DesiredMsPerIO is positive, not only on calls
                    ' that recalculate.
                    If .DesiredMsPerIO > 0.0 Then
                        Dim CallTime As Double

                        CallTime = cMELRADEX.MELRADEX_TimerValue()

                        ' Waits are serialized per drive through the mutex named in
                        ' InitializeDiskThrottling, so concurrent transfers on one drive are
                        ' spaced out one after another.
                        Using New MELRADEXMutexWait(DiskThrottleInfo.LockDrive)
                            Dim ExtraDelay As Double
                            ' Time spent waiting for the mutex counts toward the spacing. Example:
                            ' DesiredMsPerIO 12.5, IODuration 3 and a 2 ms mutex wait leave Delay
                            ' = 12.5 - 5 = 7.5 ms.
                            ExtraDelay = IODuration + (cMELRADEX.MELRADEX_TimerValue - CallTime)
                            If .DesiredMsPerIO > IODuration Then
                                Dim Delay As Double
                                Delay = .DesiredMsPerIO - ExtraDelay
                                ' A single wait is capped at one second however large
                                ' DesiredMsPerIO grows.
                                If Delay > 1000 Then
                                    Delay = 1000
                                End If
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                        cMELRADEX.cMELRADEXLog.InsertMsg($"IODuration={ExtraDelay:n3}, additional wait={Delay:n3}", True, True)

                                MELRADEXCommon.SleepHighRes(Delay, False)
                            End If
                        End Using
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the drive's average seconds per transfer when the last counter readings show stress,
    ''' and 0 otherwise. It also returns 0 for a malformed drive or a drive DelayDiskIO has not yet
    ''' registered. It only reads values that DelayDiskIO last stored and never samples the counters
    ''' itself.
    ''' </summary>
    Friend Function NeedDiskFlush(Drive As String) As Single
        Dim DiskThrottleInfo As DiskThrottleInfo
        Dim FlushSeconds As Single

        FlushSeconds = 0
        If Len(Drive) = 2 AndAlso Drive.EndsWith(":") Then
            DiskThrottleInfo = Nothing
            SyncLock m_LogicalDriveThrottles
                If Not m_LogicalDriveThrottles.TryGetValue(Drive.ToUpperInvariant(), DiskThrottleInfo) Then
                    Exit Function
                End If
            End SyncLock

            ' Stress means a queue of six or more, more than 150 ms per transfer, or throttling
            ' spacing above 30 ms. Example: a queue of 7 with 0.02 s per transfer returns 0.02.
            If DiskThrottleInfo.DiskQueueLength >= 6 OrElse
               DiskThrottleInfo.AvgDiskSecsPerTransfer > 0.15 OrElse
               DiskThrottleInfo.DesiredMsPerIO > 30 Then

                FlushSeconds = DiskThrottleInfo.AvgDiskSecsPerTransfer
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"NeedDiskFlush {Drive} DiskQueueLength={DiskThrottleInfo.DiskQueueLength:n0}" &
                    $", MSPerTransfer={DiskThrottleInfo.AvgDiskSecsPerTransfer * 1000:n1}" &
                    $", MaxTransfersPerSec={DiskThrottleInfo.MaxTransfersPerSec:n0}", True, True)
                End If
            End If
        End If
        Return FlushSeconds
    End Function

    ''' <summary>
    ''' Fills the caller's identity from the incoming WCF message headers and returns the
    ''' ComServiceItem for the calling machine, creating that item if it does not exist.
    ''' </summary>
    Private Function ExtractHeaderValues(ByRef SourceId As Guid,
                                         ByRef SessionId As String,
                                         ByRef SourceMachine As String) _
        As ComServiceItem

        Dim ServiceItem As ComServiceItem

        ' With no WCF context the call is treated as local: the stored service-bus session id, the
        ' local machine name, Guid.Empty and the local service item are used.
        If OperationContext.Current Is Nothing Then
            SessionId = m_ServiceBusSessionId
            SourceMachine = MachineName.LocalMachine.ComputerNameUpper
            SourceId = Guid.Empty
            ServiceItem = Me.ServiceSet.LocalServiceItem
        Else
            SessionId = OperationContext.Current.SessionId
            ' A missing SourceMachine header becomes an empty string before upper-casing, and the
            ' length check below then falls back to the local computer name.
            SourceMachine = If(MELRADEXMsgHeader(Of String).ValueFromHeaders(
                OperationContext.Current.IncomingMessageHeaders, "SourceMachine"), "").ToUpperInvariant()
            SourceId = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders,
                                                              "SourceId")
            If Len(SourceMachine) = 0 Then
                SourceMachine = MachineName.LocalMachine.ComputerName
            End If
            ServiceItem = m_ServiceSet.FindOrCreateServiceItem(SourceMachine, "",
                                                               MFTEnums.AgentConfig_Flags.CloudServiceDisabled)
            ' When the header carries no SourceId, the service item derives one from the WCF
            ' session id.
            If SourceId = Guid.Empty Then
                SourceId = ServiceItem.SourceIdFromSessionId(SessionId)
            End If
        End If
        Return ServiceItem
    End Function

    ''' <summary>
    ''' Connects the credentials of each eligible action path in the request to that path's UNC
    ''' share. It returns True if at least one connection was attempted, whatever the outcome.
    ''' Failures are not thrown; they are recorded on the action path as ResultEx and ActionResult
    ''' Failed.
    ''' </summary>
    Private Function ConnectToPaths(Request As FileTaskRequest,
                                    JobState As JobStateItem) As Boolean

        Dim RoutineId As Integer
        Dim ResultName As String
        Dim ConnectionsAttempted As Boolean

        ' A request with no action paths attempts nothing and returns False.
        If Request.ActionPaths Is Nothing Then
            Return False
        End If

        ConnectionsAttempted = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToPaths", -2)
            ' Null entries are skipped. Only unprocessed, non-FTP paths addressed to the same
            ' server as the request are considered.
            For Each ActionPath In Request.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                With ActionPath
                    If .ActionResult = ActionPath.ActionResults.NotProcessed AndAlso
                       Not .IsFTP AndAlso
                       .ComServerNameUpper = Request.ComServerNameUpper Then

                        ' RootPath is preferred. When it is empty and the file name starts with a
                        ' backslash, a UNC file name supplies its share root instead.
                        ResultName = .RootPath
                        If String.IsNullOrEmpty(ResultName) AndAlso .FileName.StartsWith("\") Then
                            Dim PathInfo As New MELRADEXPathInfo(.FileName, False, False, 0, False, 0, "")
                            If PathInfo.IsUNC Then
                                ResultName = PathInfo.DriveOrShare(False)
                            End If
                        End If

                        ' Needs a user id and a root to connect to. SQL database paths are never
                        ' connected this way.
                        If Not String.IsNullOrEmpty(.PathUserId) AndAlso
                               Not String.IsNullOrEmpty(ResultName) AndAlso
                               Not .IsSQLDb Then

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Verifying connection for RequestId={Request.RequestId}, RootPath={ResultName}", True, True)
                            ConnectionsAttempted = True

                            ' Both the user id and the password go through ProcessValue before
                            ' ConnectToPath, which processes them again itself.
                            .ResultEx = ConnectToPath(ProcessValue(.PathUserId),
                                                      ProcessValue(.PathPassword),
                                                      ResultName, JobState)
                            If .ResultEx IsNot Nothing Then
                                .ActionResult = ActionPath.ActionResults.Failed
                            End If
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return ConnectionsAttempted
    End Function

    ''' <summary>
    ''' Registers a job against a UNC share root and returns Nothing on success or an exception
    ''' describing the failure. Credentials are compared only in their encrypted form. Every job
    ''' using the same root must present the same encrypted password, and the entry in
    ''' m_UNCPathConnections records the job ids sharing it.
    ''' </summary>
    Private Function ConnectToPath(Reg1 As String,
                                   Reg2 As String,
                                   RootPath As String,
                                   JobState As JobStateItem) _
        As MELRADEXException

        Dim RoutineId As Integer
        Dim ConnectionResult As MELRADEXException
        Dim UNCPathItem As UNCPathConnection

        ConnectionResult = Nothing
        ' Returns Nothing without doing anything when either credential is empty or RootPath is
        ' not a UNC path at least five characters long.
        If Len(Reg2) = 0 OrElse
           Len(Reg1) = 0 OrElse
           Len(RootPath) < 5 OrElse
           Not RootPath.StartsWith("\\") Then

            Return ConnectionResult
        End If

        UNCPathItem = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToPath", -2)
            Dim Reg1c As String
            Dim Reg2c As String
            Dim Reg1e As String
            Dim Reg2e As String
            Dim UncPathRoot As String

            Reg1c = cFileIOService.ProcessValue(Reg1)
            Reg2c = cFileIOService.ProcessValue(Reg2)
            Reg1 = MELRADEXCrypto.Symmetric.TranslateFrom(Reg1c, 1)
            Reg2 = MELRADEXCrypto.Symmetric.TranslateFrom(Reg2c, 2)
            ' If either value translates to an empty string, nothing is registered and Nothing is
            ' returned.
            If Len(Reg1) = 0 OrElse
               Len(Reg2) = 0 Then
            Else
                ' Each value is encrypted under its own key, so equal plain values give comparable
                ' Base64 strings across calls without keeping the plain text in the shared table.
                Using MELRADEXEncrypt As New MELRADEXCrypto.Symmetric(MELRADEXCrypto.Symmetric.Provider.RijndaelMSAzureKeyVault, True)
                    MELRADEXEncrypt.Key = New MELRADEXCrypto.Data("<base64-key-1>")
                    Reg1e = MELRADEXEncrypt.Encrypt(New MELRADEXCrypto.Data(Reg1)).ToBase64
                    MELRADEXEncrypt.Key = New MELRADEXCrypto.Data("<base64-key-2>")
                    Reg2e = MELRADEXEncrypt.Encrypt(New MELRADEXCrypto.Data(Reg2)).ToBase64
                End Using

                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Reg1e={Reg1e}", True, True)

                ' The path root serves as the key, so every path under one share shares an entry;
                ' upper-casing makes the key case-insensitive.
                UncPathRoot = IO.Path.GetPathRoot(RootPath).ToUpperInvariant()
                ' The mutex makes the lookup, the credential comparison and the add one step
                ' across threads.
                Using New MELRADEXMutexWait(m_LockUNCPathConnections)
                    If m_UNCPathConnections.TryGetValue(UncPathRoot, UNCPathItem) Then
                        ' Only the encrypted password is compared; a different user id with the
                        ' same password is accepted onto the existing entry.
                        If Reg2e <> UNCPathItem.Reg2e Then
                            ConnectionResult = New MELRADEXException(cMELRADEX, Nothing, 0,
                                                                "Unable to connect to the UNC share name because the credentials differ from other uses. ",
                                                                50, 123, "")
                            Exit Try
                        Else
                            ConnectionResult = UNCPathItem.ConnectionResult
                            ' JobIds is a set, so a job already registered is logged rather than
                            ' added a second time.
                            If UNCPathItem.JobIds.Add(JobState.JobId) Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Added JobId={JobState.JobId} to '{UncPathRoot}', JobKeys=({MELRADEXCommon.DisplayIEnumerable(UNCPathItem.JobIds, True)}), ThreadIds=({MELRADEXCommon.DisplayIEnumerable(UNCPathItem.ThreadIds, True)})", True, True)
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"JobId={JobState.JobId} is already connected to '{UncPathRoot}', JobKeys=({MELRADEXCommon.DisplayIEnumerable(UNCPathItem.JobIds, True)}), ThreadIds=({MELRADEXCommon.DisplayIEnumerable(UNCPathItem.ThreadIds, True)})", True, True)
                            End If
                            ' An entry with no stored error counts as already connected, so the
                            ' call returns Nothing here without touching the job state.
                            If UNCPathItem.ConnectionResult Is Nothing Then Exit Try
                        End If
                    Else
                        ' The first use of a root creates its entry with both encrypted values;
                        ' later callers are checked against these values.
                        UNCPathItem = New UNCPathConnection() With {
                            .PathKey = UncPathRoot,
                            .ConnectionResult = Nothing,
                            .Reg1e = Reg1e,
                            .Reg2e = Reg2e
                        }
                        m_UNCPathConnections.Add(UncPathRoot, UNCPathItem)
                        If UNCPathItem.JobIds.Add(JobState.JobId) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"UNC Connection={UNCPathItem.PathKey}, JobKeys={UNCPathItem.JobIds.Count:n0}, ThreadIds={UNCPathItem.ThreadIds.Count:n0}", True, True)
                        End If
                    End If
                    ' Clears any error stored on the entry and marks the job as owning UNC
                    ' connections.
                    UNCPathItem.ConnectionResult = Nothing

                    ConnectionResult = Nothing
                    JobState.HasUNCConnections = True
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Successfully connected to Path={UncPathRoot}", True, True)
                End Using
            End If
        Catch ex As Exception
            ' The error is also stored on the entry, so later calls for the same root see it until
            ' a success clears it.
            ConnectionResult = New MELRADEXException(cMELRADEX, ex, 0,
                                                "Unable to connect to the UNC share name. ",
                                                50, 123, "")
            If UNCPathItem IsNot Nothing Then _
                UNCPathItem.ConnectionResult = ConnectionResult
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return ConnectionResult
    End Function

End Class

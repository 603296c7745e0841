' Serves the status service's client polls and its callbacks to subscribers. GetServiceStatus
' answers a poll and flags clients whose version is too old. For viewer programs on machines
' configured to create their own connections, it stores the caller's OperationContext in
' m_ServiceStatusOperationContexts, keyed by upper-case machine name. GetStatusOperationContext
' reads that map under the same lock, and SendPkgsToDest can push status packages back over such a
' stored channel. A poll carrying ClientReady requests a license exchange and wakes the background
' worker through m_WorkPending.
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComConfigLib
Imports AltaNix.MELRADEXServiceBase
Imports MELRADEXComServiceSetLib.ComServiceSet
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.MELRADEXMsgHeader(Of String)
Imports MELRADEXFileIOShared.StatusServiceStatus
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports LormeVio.MELRADEXStatus

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase

#Region "ISPIStatus Implementation"

    ''' <summary>
    ''' Delivers one batch of status packages to a subscriber. With no OpContext it calls Callback
    ''' directly. Otherwise it binds an OperationContextScope to the stored channel, so the headers
    ''' set below travel with the outgoing callback message.
    ''' </summary>
    Private Sub SendPkgsToDest(
                Pkgs As List(Of StatusPackage), SubscriberType As MELRADEXProgramIds, SubscriberJobId As Guid, SubscriberUser As String,
                SubscriberMachine As String, SubscriberDetailsNeeded As SubscribeRequest.StatusDetailFlags, SubscriberComServiceId As Guid,
                ClientSupportsTwoWayCallbacks As Boolean, ClientSupportsMELRADEXSerialize As Boolean,
                Callback As ISPIStatusCallback, OpContext As OperationContext)

        Dim LocalRoutinePopLevel As Integer
        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            LocalRoutinePopLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendPkgsToDest", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(
                    String.Format("CallbackStatusPackages to SubscriberType={0}, JobId={1}" & Environment.NewLine &
                                  "SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}, Pkgs={5:n0}",
                                  SubscriberType.ToString, SubscriberJobId.ToString,
                                  SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString, Pkgs.Count), True, True)
                ' Each package is logged as its own entry after the summary line, so a large batch
                ' produces one log entry per package.
                For Each Pkg In Pkgs
                    cMELRADEX.cMELRADEXLog.InsertMsg(Pkg.ToString, True, True)
                Next
            End If

            Try
                If OpContext Is Nothing Then
                    Call Callback.CallbackStatusPackages(Pkgs.ToArray, SubscriberComServiceId)
                Else
                    Dim ClassSize = (From p In Pkgs
                                                   Select Size = p.ClassSize).Sum

                    ' Bind to the callback channel...
                    Using scope As New OperationContextScope(OpContext.Channel)

                        ' Fill in the message headers to include for each message.

                        MELRADEXMsgHeader(Of Guid).Current("JobId") = SubscriberJobId
                        ' Unqualified Current resolves through the imported MELRADEXMsgHeader(Of
                        ' String), so these are string headers, while the Guid and Integer headers
                        ' are named explicitly. The destination machine name is upper-cased, like
                        ' the source name.
                        Current("DestMachine") = SubscriberMachine.ToUpperInvariant
                        Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
                        MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
                        ' The client's capabilities pick one path, in order of preference:
                        ' ProtoBuf-wrapped StatusPackages through CallbackMELRADEXSerialized, then
                        ' the two-way reply callback, then the plain one-way callback. The
                        ' serialized path still sets Action to CallbackStatusPackages.
                        If ClientSupportsMELRADEXSerialize Then
                            Current("Action") = "CallbackStatusPackages"
                            Dim spispd As New StatusPackages With {
                                .ComServiceId = SubscriberComServiceId,
                                .Packages = Pkgs.ToArray}
                            Dim spism As New MELRADEXSerialized With {
                                .Method = MELRADEXSerialized.Methods.ProtoBuf,
                                .ObjectType = MELRADEXSerialized.ObjectTypes.StatusPackages}
                            spism.SerializeObjectWithProtoBuf(spispd)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(spism.ToString, True, True)
                            End If
                            ' The ClassSize header takes the size that spism reports after
                            ' serialization, so it must be set after SerializeObjectWithProtoBuf.
                            MELRADEXMsgHeader(Of Integer).Current("ClassSize") = spism.ClassSize
                            Call Callback.CallbackMELRADEXSerialized(spism)
                        ElseIf ClientSupportsTwoWayCallbacks Then
                            Current("Action") = "CallbackStatusPackagesWithReply"
                            Call Callback.CallbackStatusPackagesWithReply(Pkgs.ToArray, SubscriberComServiceId)
                        Else
                            Current("Action") = "CallbackStatusPackages"
                            Call Callback.CallbackStatusPackages(Pkgs.ToArray, SubscriberComServiceId)
                        End If ' If ClientSupportsMELRADEXSerialize


                    End Using
                End If ' If OpContext is nothing

            Catch ex As Exception
                ' Any delivery failure, including a broken channel, records the error and drops
                ' the subscription for this JobId and subscriber type rather than retrying.
                Call cMELRADEX.MELRADEX_ErrAttach(, , , , , , , , ex)
                Call DropSubscription(SubscriberJobId, SubscriberType)
            End Try

        Catch ex As Exception
            ' Reached only if logging, error attachment or the subscription drop itself throws.
            Call MELRADEX_AssertNotify(ex)
        Finally
            ' The Finally runs on every exit. It pops the routine trace level, releases one count
            ' on m_LimitSendWorkers and releases the cMELRADEX thread, so a failed send still
            ' frees its worker slot.
            Call cMELRADEX.MELRADEX_RoutinePop(LocalRoutinePopLevel)
            Call m_LimitSendWorkers.Release()
            Call cMELRADEX.ThreadRelease()
        End Try

    End Sub

    ''' <summary>
    ''' This call returns information about the service to the caller. The clientFlags contain data
    ''' about the client machine that the service uses to alter its behavior based on the client machines
    ''' end point.
    ''' </summary>
    Public Function GetServiceStatus(JobId As System.Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatus.GetServiceStatus

        Dim LocalRoutinePopLevel As Integer
        ' Created before the Try so that a reply is always returned, even when the Try fails
        ' partway.
        Dim result As New StatusServiceStatus

        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            LocalRoutinePopLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetServiceStatus", -2)

            ' The raw client flags are read as Status_Flags; only ClientReady is tested below.
            Dim requestFlags As Status_Flags = CType(ClientFlags, Status_Flags)

            With result

                ' These items change every call. '
                .CurrentUTCTime = DateTime.UtcNow

                ' These items should never change '
                .DBDateZero = #1/1/1900#

                ' The reply starts with no flags; ClientTooOld is the only flag this method adds.
                .Flags = Status_Flags.None

                ' These items it's ok to tack on each time. '
                .ServiceStartTime = m_ServiceStartTime
                .ServiceVersionString = MELRADEX_AssemblyFileVersion()
                .ServiceVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMajorPart
                .ServiceRelease = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMinorPart
                ' BaseUtcOffset is the zone's standard offset, so daylight saving is not
                ' reflected; a zone five hours behind UTC gives -300.
                .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)

                ' The client version must have exactly four dot-separated parts. "2.1.0" gives
                ' three and an empty string gives one, and either is reported as too old.
                Dim isClientCurrent() As String = ClientVersionString.Split(".")
                If isClientCurrent.Length <> 4 Then ' Could be a blank string, which is shorter.
                    .Flags = .Flags Or Status_Flags.ClientTooOld
                    ' Exit Try jumps to the Finally. A too-old client therefore gets no
                    ' subscription refresh, no JobRequestDelay, no stored callback context and no
                    ' license exchange, but still receives the reply with its time and version
                    ' fields.
                    Exit Try
                Else
                    Dim tClientVersion = cMELRADEX.ParseVersionString(ClientVersionString)
                    Dim myClientVersion As Integer = cMELRADEX.BytesToInt(tClientVersion)
                    ' The parsed client version and a fixed four-part target are each packed into
                    ' an Integer by BytesToInt and compared numerically; a lower client value is
                    ' flagged.
                    Dim myClientVersionTarget As Integer = cMELRADEX.BytesToInt({8, 0, 1, 1})
                    If myClientVersion < myClientVersionTarget Then
                        .Flags = .Flags Or Status_Flags.ClientTooOld
                        Exit Try
                    End If
                End If

                Dim JobRequestDelayMin As Integer = 3
                Dim JobRequestDelayMax As Integer = 8
                ' A known subscription for this JobId is refreshed, so each poll counts as
                ' activity; an unknown JobId is ignored.
                Dim s = FindSubscription(JobId)
                If s IsNot Nothing Then
                    s.LastUpdateTime = Date.UtcNow
                End If

                ' The client is told to wait a random delay drawn by GetRandomNumber from the
                ' range bounded by 3 and 8.
                .JobRequestDelay = cMELRADEX.GetRandomNumber(JobRequestDelayMin, JobRequestDelayMax)

            End With

            ' Capture the OperationContext for callbacks if needed.
            Dim opContext As OperationContext = OperationContext.Current
            ' Set only when a context is added below, so that the recovery signal can run after
            ' the lock is released.
            Dim NewOperationContextInstalled As Boolean = False

            If opContext IsNot Nothing Then
                ' The map is locked while it is read and changed; GetStatusOperationContext takes
                ' the same lock.
                SyncLock m_ServiceStatusOperationContexts
                    Dim oc As OperationContext = Nothing
                    If m_ServiceStatusOperationContexts.TryGetValue(RequestorMachine.ToUpperInvariant, oc) Then
                        ' We know about this machine already.
                        If opContext.SessionId <> oc.SessionId Then
                            ' Session has changed. Replace our connection with the new one.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("OperationContext changed. Removing old reference.", True, True)
                            End If

                            ' Clearing oc lets the new-connection branch below store the current
                            ' context in place of the old one.
                            oc = Nothing
                            m_ServiceStatusOperationContexts.Remove(RequestorMachine.ToUpperInvariant)
                        Else
                            ' How do I test for abandoned connections? State is opened until a msg fails.
                            Dim comm = CType(oc.GetCallbackChannel(Of ISPIStatusCallback), ICommunicationObject)
                            ' A stored channel that is neither opened nor opening is discarded.
                            ' opContext is cleared too, so this call stores nothing and a later
                            ' poll can install a fresh context.
                            If comm.State <> CommunicationState.Opened AndAlso comm.State <> CommunicationState.Opening Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Removing callback connection that is not open. ", True, True)
                                End If

                                opContext = Nothing
                                oc = Nothing
                                m_ServiceStatusOperationContexts.Remove(RequestorMachine.ToUpperInvariant)
                            End If
                        End If
                    End If


                    ' Reached on a first poll from this machine or after a session change. A live
                    ' entry with the same session is kept as is.
                    If (opContext IsNot Nothing) AndAlso (oc Is Nothing) Then
                        ' Is a new connection.
                        If ProgramType = MELRADEXProgramIds.EventLogViewer OrElse ProgramType = MELRADEXProgramIds.SOAPAnalyzer Then
                            ' If the computer tells us they can create callbacks...
                            Dim ccfg = m_clsMELRADEXComConfig.FindOrCreateComputerConfig(RequestorMachine)
                            ' Only the event log viewer and SOAP analyzer programs on machines
                            ' whose configuration sets ClientCreatesConnection get a stored
                            ' context.
                            If ccfg.ClientCreatesConnection Then
                                ' Save a reference for later callbacks to subscribers behind a firewall.
                                m_ServiceStatusOperationContexts.Add(RequestorMachine.ToUpperInvariant, opContext)
                                NewOperationContextInstalled = True
                            End If
                        End If ' Is one of our programs.
                    End If ' Is a new callback connection.
                End SyncLock
            End If

            ' Done outside the lock: a newly stored context tells the service set that the status
            ' service connection to that machine is back, if the machine is a known service.
            If NewOperationContextInstalled Then
                Dim svitm = m_ServiceSet.FindServiceByComputerName(RequestorMachine)
                If svitm IsNot Nothing Then
                    ' We know the client is there...
                    m_ServiceSet.SignalConnectionRecovered(svitm, m_ServiceSet.clsMELRADEXComConfig.ServiceName_StatusService)
                End If
            End If

            ' ClientReady asks for a license exchange. Setting m_NextSendToSubscribers to the same
            ' base date as DBDateZero makes the next send due at once, and m_WorkPending wakes the
            ' worker.
            If (requestFlags And Status_Flags.ClientReady) <> 0 Then
                ' Make the license request...
                m_NeedClientLicenseExchange = True

                ' Start the license exchange process right away.
                m_NextSendToSubscribers = #1/1/1900#
                Call m_WorkPending.Set()
            End If

        Catch ex As Exception
            Call MELRADEX_AssertNotify(ex)
        Finally
            ' The reply and request details are logged in the Finally, so too-old clients and
            ' failed calls are recorded as well.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(result.ToString & Environment.NewLine &
                                       String.Format("RequestorProgramType={0}, RequestorMachine={1}, RequestorJobId={2}", CType(ProgramType, MELRADEXProgramIds).ToString, RequestorMachine, JobId.ToString) & Environment.NewLine &
                                       String.Format("ClientVersionString={0}, ClientFlags={1}", ClientVersionString, ClientFlags.ToString) _
                                       , True,
                                       True)
            End If
            Call cMELRADEX.MELRADEX_RoutinePop(LocalRoutinePopLevel)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the stored callback context for a machine, or Nothing when none is stored. The name
    ''' is upper-cased again, so any case matches. A Nothing name throws inside the Try, is
    ''' reported, and also yields Nothing.
    ''' </summary>
    Public Function GetStatusOperationContext(MachineNameUpper As String) As OperationContext
        Dim result As OperationContext = Nothing

        Try
            SyncLock m_ServiceStatusOperationContexts
                m_ServiceStatusOperationContexts.TryGetValue(MachineNameUpper.ToUpperInvariant, result)
            End SyncLock

        Catch ex As Exception
            Call MELRADEX_AssertNotify(ex)
        End Try

        Return result
    End Function ' GetStatusOperationContext()

#End Region

End Class

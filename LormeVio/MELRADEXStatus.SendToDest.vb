' Delivers outgoing callbacks from the status service to its subscribers and publishers: publisher
' requests, commands and their responses, and object-change notifications. Each sender picks the
' two-way or one-way callback method from ClientSupportsTwoWayCallbacks. When an OperationContext
' is supplied, the call is made inside a scope on that context's channel, after routing headers
' (job, request, source and destination machine, source id, action, size) are set. Large command
' text, status alerts and log records are split into segments of about 20000 units and sent one
' callback per segment. A failed delivery drops the subscriber's subscription, and each sender
' pushes a routine id on entry and pops it in Finally.
Imports System.ServiceModel
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex
Imports MELRADEXFileIOShared

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ISPIStatus, IDisposable

#Region "Private Methods"
    ''' <summary>
    ''' Forwards one PublisherRequest to a publisher through its callback, stamping it with the
    ''' publisher's job id. When no OperationContext is given, the callback is invoked directly with
    ''' no headers. Any failure drops the publisher's subscription if it can still be found, and
    ''' Finally always pops the routine and releases the thread.
    ''' </summary>
    Private Sub CallbackToPublisher(ByVal StatusNeedChangeInfo As PublisherRequest, ByVal Callback As ISPIStatusCallback, ByVal OpContext As OperationContext, ByVal PublisherJobId As Guid, ByVal PublisherMachineName As String, ByVal ClientSupportsTwoWayCallbacks As Boolean)
        Dim RoutineId As Integer
        Dim Subscription As Subscription

        Try
            ' The log task id is set before the push so that this routine's log entries belong to
            ' the service's log task.
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CallbackToPublisher", MELRADEXCommon.EventCategory.Undefined)

            ' RuleSetId is overwritten with the publisher job id, so any value the caller put
            ' there is replaced.
            StatusNeedChangeInfo.RuleSetId = PublisherJobId
            ' A request id is needed for the RequestId header below, so a new Guid is assigned
            ' only when none was set. An existing id is kept.
            If StatusNeedChangeInfo.RequestId = Guid.Empty Then
                StatusNeedChangeInfo.RequestId = Guid.NewGuid
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackStatusPublisherRequest PublisherMachineName={0}", PublisherMachineName) & Environment.NewLine & StatusNeedChangeInfo.ToString, True, True)

            ' Without an OperationContext there is no channel to open a scope on, so the call goes
            ' out on the callback proxy as it is.
            If OpContext Is Nothing Then
                If ClientSupportsTwoWayCallbacks Then
                    Callback.CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo)
                Else
                    Callback.CallbackStatusPublisherRequest(StatusNeedChangeInfo)
                End If
            Else
                ' The headers are written while the scope on the publisher's channel is active, so
                ' the callback made inside the same scope runs under that context. The Action
                ' header names the callback method that is actually invoked in each branch.
                Using scope As New OperationContextScope(OpContext.Channel)
                    MELRADEXMsgHeader(Of Guid).Current("JobId") = PublisherJobId
                    MELRADEXMsgHeader(Of Guid).Current("RequestId") = StatusNeedChangeInfo.RequestId
                    MELRADEXMsgHeader(Of String).Current("DestMachine") = PublisherMachineName.ToUpperInvariant
                    MELRADEXMsgHeader(Of String).Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
                    MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
                    If ClientSupportsTwoWayCallbacks Then
                        MELRADEXMsgHeader(Of String).Current("Action") = "CallbackStatusPublisherRequestWithReply"
                        Callback.CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo)
                    Else
                        MELRADEXMsgHeader(Of String).Current("Action") = "CallbackStatusPublisherRequest"
                        Callback.CallbackStatusPublisherRequest(StatusNeedChangeInfo)
                    End If

                End Using
            End If

        Catch ex As Exception
            ' The subscription is looked up by job id because only its stored Request knows the
            ' subscriber type that DropSubscription needs. If it is already gone, nothing is
            ' dropped.
            cMELRADEX.MELRADEX_ErrAttach(0, "", 1, 0, -1, 0, 0, 0, ex, "")
            Subscription = FindSubscription(PublisherJobId)
            If Not Subscription Is Nothing Then
                DropSubscription(PublisherJobId, Subscription.Request.SubscriberType)
            End If
        Finally
            ' Pop and ThreadRelease sit in Finally so they run on success and on failure alike,
            ' matching the push above.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Drains the Cmds queue and sends each command to one subscriber. Responses with status alerts
    ''' or log records are split by item ClassSize and always sent through SendCommandCompleted.
    ''' Other responses are split by text length. Non-response commands are split by text length and
    ''' sent through CallbackCommand or CallbackCommandWithReply. The first failure drops the
    ''' subscription and stops the loop, leaving the remaining commands in Cmds unsent.
    ''' </summary>
    Private Sub SendCommandToDest(ByVal Cmds As Queue(Of CommandRequest), ByVal SubscriberType As MELRADEXProgramIds, ByVal SubscriberJobId As Guid, ByVal SubscriberUser As String, ByVal SubscriberMachine As String, ByVal SubscriberDetailsNeeded As SubscribeRequest.StatusDetailFlags, ByVal SubscriberComServiceId As Guid, ByVal SubscriberClientVersion As Integer, ByVal ClientSupportsTwoWayCallbacks As Boolean, ByVal Callback As ISPIStatusCallback, ByVal OpContext As OperationContext)
        Dim RoutineId As Integer

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendCommandToDest", MELRADEXCommon.EventCategory.Undefined)

            ' Commands are dequeued as they are handled, so after an early Exit Do the queue still
            ' holds only the commands that were never attempted.
            Do Until Cmds.Count = 0
                Dim Cmd As CommandRequest = Cmds.Dequeue

                ' Every segment of a command shares this one RequestId, so the receiver can match
                ' the segments to each other.
                If Cmd.RequestId = Guid.Empty Then
                    Cmd.RequestId = Guid.NewGuid
                End If

                ' Responses are tried in order: status alerts first, then log records, then plain
                ' command text. Only the first kind that is present is sent, because the first two
                ' paths end with Continue Do.
                If Cmd.CommandType = CommandRequest.CommandTypes.Response Then
                    Try
                        With Cmd
                            ' Items are grouped greedily: each is added, and the segment closes
                            ' once the running ClassSize reaches 20000. A segment can therefore
                            ' exceed the limit by its last item. For example, sizes 15000, 8000
                            ' and 3000 give the segments [15000, 8000] and [3000].
                            If Not .StatusAlerts Is Nothing AndAlso .StatusAlerts.Count > 0 Then
                                Dim StatusAlertsSegments As New List(Of List(Of StatusAlert))
                                Dim StatusAlerts As New Queue(Of StatusAlert)(.StatusAlerts)
                                ' The alerts are copied into a new queue, so dequeuing them does
                                ' not empty the command's own collection before it is replaced
                                ' segment by segment.
                                Dim SegmentMaxSize As Integer = 20000
                                Dim SegmentSize As Integer = 0
                                Do
                                    Dim StatusAlertSegment As New List(Of StatusAlert)
                                    SegmentSize = 0
                                    While StatusAlerts.Count > 0
                                        Dim StatusAlert As StatusAlert = StatusAlerts.Dequeue
                                        StatusAlertSegment.Add(StatusAlert)
                                        SegmentSize += StatusAlert.ClassSize
                                        If SegmentSize >= SegmentMaxSize Then
                                            Exit While
                                        End If
                                    End While
                                    StatusAlertsSegments.Add(StatusAlertSegment)
                                Loop Until StatusAlerts.Count = 0

                                ' SegmentNumber runs from 1 to NumberOfSegments. Only the last
                                ' segment clears the MoreSegments flag, which tells the receiver
                                ' that the response is complete.
                                .SegmentNumber = 0
                                .NumberOfSegments = StatusAlertsSegments.Count
                                For Each segment As List(Of StatusAlert) In StatusAlertsSegments
                                    .SegmentNumber += 1
                                    ' The same Cmd object is reused for every segment. Its
                                    ' StatusAlerts is swapped to the current slice, and the
                                    ' slice's ClassSize sum becomes the ClassSize header value.
                                    .StatusAlerts = segment
                                    SegmentSize = 0
                                    For Each SegmentAlert As StatusAlert In segment
                                        SegmentSize += SegmentAlert.ClassSize
                                    Next

                                    If .SegmentNumber = .NumberOfSegments Then
                                        .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegments
                                    Else
                                        .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegments
                                    End If

                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackCommandCompletedWithReply to SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)

                                    ' Response segments always use the completed-with-reply
                                    ' callback, whatever ClientSupportsTwoWayCallbacks says.
                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, SegmentSize)

                                    ' clean Response data
                                    .CommandText = Nothing
                                    .StatusAlertQuery = Nothing
                                Next
                                ' After each segment is sent, CommandText and StatusAlertQuery are
                                ' cleared, so only the first segment carries them. Continue Do
                                ' then moves on to the next queued command, skipping the
                                ' log-record and text paths.
                                Continue Do
                            End If
                            ' Log records are grouped with the same greedy 20000 rule as status
                            ' alerts. Each segment is assigned as an array, and CommandText and
                            ' LogRecords are cleared after each send.
                            If Not .LogRecords Is Nothing AndAlso .LogRecords.Count > 0 Then
                                Dim LogRecordSegments As New List(Of List(Of LogRecord))
                                Dim LogRecords As New Queue(Of LogRecord)(.LogRecords)
                                Dim SegmentMaxSize As Integer = 20000
                                Dim SegmentSize As Integer = 0
                                Do
                                    Dim LogRecordSegment As New List(Of LogRecord)
                                    SegmentSize = 0
                                    While LogRecords.Count > 0
                                        Dim LogRecord As LogRecord = LogRecords.Dequeue
                                        LogRecordSegment.Add(LogRecord)
                                        SegmentSize += LogRecord.ClassSize
                                        If SegmentSize >= SegmentMaxSize Then
                                            Exit While
                                        End If
                                    End While
                                    LogRecordSegments.Add(LogRecordSegment)
                                Loop Until LogRecords.Count = 0

                                .SegmentNumber = 0
                                .NumberOfSegments = LogRecordSegments.Count
                                For Each segment As List(Of LogRecord) In LogRecordSegments
                                    .SegmentNumber += 1
                                    .LogRecords = segment.ToArray
                                    SegmentSize = 0
                                    For Each SegmentRecord As LogRecord In segment
                                        SegmentSize += SegmentRecord.ClassSize
                                    Next

                                    If .SegmentNumber = .NumberOfSegments Then
                                        .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegments
                                    Else
                                        .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegments
                                    End If

                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackCommandCompletedWithReply to SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)

                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, SegmentSize)

                                    ' clean Response data
                                    .CommandText = Nothing
                                    .LogRecords = Nothing
                                Next
                                Continue Do
                            End If

                            ' NumberOfSegments is the ceiling of length / 20000. For example, a
                            ' length of 45000 gives (44999 \ 20000) + 1 = 3, sent as 20000, 20000
                            ' and 5000. An empty or Nothing text has length 0, which gives 0 + 1 =
                            ' 1, so one segment is still sent.
                            Dim cmdtext As String = .CommandText
                            .SegmentNumber = 0
                            .NumberOfSegments = ((Len(cmdtext) - 1) \ 20000) + 1
                            Do
                                .SegmentNumber += 1
                                ' Each pass sends one 20000-character slice with MoreSegments set
                                ' and keeps the rest. The final pass sends what remains, clears
                                ' the flag and empties cmdtext, which ends the loop.
                                If Len(cmdtext) > 20000 Then
                                    .CommandText = cmdtext.Substring(0, 20000)
                                    cmdtext = cmdtext.Substring(20000)
                                    .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegments
                                Else
                                    .CommandText = cmdtext
                                    cmdtext = ""
                                    .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegments
                                End If

                                ' Two-way clients get the text response through
                                ' SendCommandCompleted, with the slice length as ClassSize.
                                ' One-way clients get a direct CallbackCommandCompleted with no
                                ' scope or headers, even when an OperationContext is available.
                                If ClientSupportsTwoWayCallbacks Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackCommandCompletedWithReply to SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)
                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, Len(.CommandText))
                                Else
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackCommandCompleted to SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)
                                    Callback.CallbackCommandCompleted(Cmd, SubscriberComServiceId)
                                End If

                                ' The pause applies only between segments, because cmdtext is
                                ' still non-empty, and only for clients whose version is below
                                ' m_MultiSegmentSupported.
                                If Len(cmdtext) > 0 AndAlso SubscriberClientVersion < m_MultiSegmentSupported Then
                                    ' V70x does not handle file segments well. Wait until file is saved before sending next segment
                                    cMELRADEX.MELRADEX_Sleep(500, 0)
                                End If
                            Loop Until Len(cmdtext) = 0
                        End With
                    Catch ex As Exception
                        cMELRADEX.MELRADEX_ErrAttach(0, "", 1, 0, -1, 0, 0, 0, ex, "")
                        ' A failed response drops the subscription and leaves the command loop, so
                        ' no further commands are sent to this subscriber.
                        DropSubscription(SubscriberJobId, SubscriberType)
                        Exit Do
                    End Try
                Else
                    Try
                        With Cmd
                            ' Non-response commands use the same length-based split as text
                            ' responses. Each slice's length is sent as the ClassSize header.
                            Dim cmdtext As String = .CommandText
                            .SegmentNumber = 0
                            .NumberOfSegments = ((Len(cmdtext) - 1) \ 20000) + 1
                            Do
                                .SegmentNumber += 1
                                If Len(cmdtext) > 20000 Then
                                    .CommandText = cmdtext.Substring(0, 20000)
                                    cmdtext = cmdtext.Substring(20000)
                                    .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegments
                                Else
                                    .CommandText = cmdtext
                                    cmdtext = ""
                                    .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegments
                                End If

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackCommandWithReply to SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)

                                ' When a context is given, the destination header is the command's
                                ' RequestorMachine rather than SubscriberMachine.
                                If OpContext Is Nothing Then
                                    If ClientSupportsTwoWayCallbacks Then
                                        Callback.CallbackCommandWithReply(Cmd, SubscriberComServiceId)
                                    Else
                                        Callback.CallbackCommand(Cmd, SubscriberComServiceId)
                                    End If
                                Else
                                    Using scope As New OperationContextScope(OpContext.Channel)
                                        MELRADEXMsgHeader(Of Guid).Current("JobId") = Cmd.JobId
                                        MELRADEXMsgHeader(Of Guid).Current("RequestId") = Cmd.RequestId
                                        MELRADEXMsgHeader(Of Integer).Current("ClassSize") = Len(Cmd.CommandText)
                                        MELRADEXMsgHeader(Of String).Current("DestMachine") = Cmd.RequestorMachine.ToUpperInvariant
                                        MELRADEXMsgHeader(Of String).Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
                                        MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
                                        If ClientSupportsTwoWayCallbacks Then
                                            MELRADEXMsgHeader(Of String).Current("Action") = "CallbackCommandWithReply"
                                            Callback.CallbackCommandWithReply(Cmd, SubscriberComServiceId)
                                        Else
                                            MELRADEXMsgHeader(Of String).Current("Action") = "CallbackCommand"
                                            Callback.CallbackCommand(Cmd, SubscriberComServiceId)
                                        End If

                                    End Using
                                End If

                                If Len(cmdtext) > 0 AndAlso SubscriberClientVersion < m_MultiSegmentSupported Then
                                    ' V70x does not handle file segments well. Wait until file is saved before sending next segment
                                    cMELRADEX.MELRADEX_Sleep(500, 0)
                                End If
                            Loop Until Len(cmdtext) = 0
                        End With
                    Catch ex As Exception
                        cMELRADEX.MELRADEX_ErrAttach(0, "", 1, 0, -1, 0, 0, 0, ex, "")
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed command/reply for SubscriberType={0}, JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & Cmd.ToString, True, True)
                        ' After the subscription is dropped, the command is turned into a Response
                        ' that carries the exception. Its JobId is redirected to RequestorJobId,
                        ' so SendCommandOrResponse routes the failure back to whoever issued the
                        ' command.
                        DropSubscription(SubscriberJobId, SubscriberType)

                        ' return to requester
                        Cmd.ExData = New MELRADEXExceptionData(ex)
                        Cmd.CommandType = CommandRequest.CommandTypes.Response
                        Cmd.JobId = Cmd.RequestorJobId
                        SendCommandOrResponse(Cmd)
                        ' Only the first failing command is returned to its requester. Later
                        ' queued commands are left in Cmds.
                        Exit Do
                    End Try
                End If
            Loop
        Catch ex As Exception
            ' Reports anything that escapes the per-command handlers, including failures raised
            ' while handling an earlier error.
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Sends one completed-with-reply callback, with a ClassSize header taken from the caller's
    ''' BytesToSend instead of being computed here. It catches nothing itself, so its callers'
    ''' handlers deal with any failure.
    ''' </summary>
    Private Sub SendCommandCompleted(ByVal OpContext As OperationContext, ByVal CallBack As ISPIStatusCallback, ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid, ByVal BytesToSend As Integer)
        If CommandRequest.RequestId = Guid.Empty Then
            CommandRequest.RequestId = Guid.NewGuid
        End If

        ' This path uses CallbackCommandCompletedWithReply whether or not a context is given. The
        ' headers are set only when a context exists.
        If OpContext Is Nothing Then
            Callback.CallbackCommandCompletedWithReply(CommandRequest, ComServiceId)
        Else
            Using scope As New OperationContextScope(OpContext.Channel)
                MELRADEXMsgHeader(Of Guid).Current("JobId") = CommandRequest.JobId
                MELRADEXMsgHeader(Of Guid).Current("RequestId") = CommandRequest.RequestId
                MELRADEXMsgHeader(Of String).Current("Action") = "CallbackCommandCompletedWithReply"
                MELRADEXMsgHeader(Of Integer).Current("ClassSize") = BytesToSend
                ' The destination is the command's RequestorMachine, upper-cased to match the
                ' machine-name form used elsewhere in these headers.
                MELRADEXMsgHeader(Of String).Current("DestMachine") = CommandRequest.RequestorMachine.ToUpperInvariant
                MELRADEXMsgHeader(Of String).Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
                MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
                Callback.CallbackCommandCompletedWithReply(CommandRequest, ComServiceId)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends each object change to one subscriber, in list order. A failed send drops the
    ''' subscription, but the loop goes on and tries the remaining changes with the same callback.
    ''' </summary>
    Private Sub SendObjChangeToDest(ByVal ObjChanges As List(Of ObjectChange), ByVal SubscriberType As MELRADEXProgramIds, ByVal SubscriberJobId As Guid, ByVal SubscriberUser As String, ByVal SubscriberMachine As String, ByVal SubscriberDetailsNeeded As SubscribeRequest.StatusDetailFlags, ByVal SubscriberComServiceId As Guid, ByVal ClientSupportsTwoWayCallbacks As Boolean, ByVal OpContext As OperationContext, ByVal Callback As ISPIStatusCallback)
        Dim RoutineId As Integer
        Dim ObjChg As ObjectChange

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendObjChangeToDest", MELRADEXCommon.EventCategory.Undefined)

            ' Each change is logged before the filter below, so skipped changes are logged too.
            For Each ObjChg In ObjChanges
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackObjectChanged to SubscriberType={0}, Subscriber JobId={1}, SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString) & Environment.NewLine & ObjChg.ToString, True, True)

                ' For this subscriber type on a remote machine, only Server and ComService
                ' property changes are forwarded and all others are skipped. When the subscriber
                ' is on the local machine, every change is sent.
                If SubscriberType = MELRADEXProgramIds.SureSyncEndpoint AndAlso SubscriberMachine.ToUpperInvariant <> MachineName.LocalMachine.ComputerNameUpper AndAlso ObjChg.PropertyType <> MELRADEXEnums.PropertyPageTypes.Server AndAlso ObjChg.PropertyType <> MELRADEXEnums.PropertyPageTypes.ComService Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring ObjectChange event that is not for a SureSync Endpoint client. ", True, True)
                    Continue For
                End If

                ' The Try is per change, so a failure on one change does not leave the For Each.
                ' Only DropSubscription happens before the next change is tried.
                Try
                    If OpContext Is Nothing Then
                        If ClientSupportsTwoWayCallbacks Then
                            Callback.CallbackObjectChangedWithReply(ObjChg, SubscriberComServiceId)
                        Else
                            Callback.CallbackObjectChanged(ObjChg, SubscriberComServiceId)
                        End If
                    Else
                        Using scope As New OperationContextScope(OpContext.Channel)
                            MELRADEXMsgHeader(Of Guid).Current("JobId") = ObjChg.JobId
                            ' No RequestId header is set for object changes. The size header comes
                            ' from the change's own ClassSize.
                            MELRADEXMsgHeader(Of Integer).Current("ClassSize") = ObjChg.ClassSize
                            MELRADEXMsgHeader(Of String).Current("DestMachine") = SubscriberMachine.ToUpperInvariant
                            MELRADEXMsgHeader(Of String).Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
                            MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
                            If ClientSupportsTwoWayCallbacks Then
                                MELRADEXMsgHeader(Of String).Current("Action") = "CallbackObjectChangedWithReply"
                                Callback.CallbackObjectChangedWithReply(ObjChg, SubscriberComServiceId)
                            Else
                                MELRADEXMsgHeader(Of String).Current("Action") = "CallbackObjectChanged"
                                Callback.CallbackObjectChanged(ObjChg, SubscriberComServiceId)
                            End If

                        End Using
                    End If
                Catch ex As Exception
                    cMELRADEX.MELRADEX_ErrAttach(0, "", 1, 0, -1, 0, 0, 0, ex, "")
                    DropSubscription(SubscriberJobId, SubscriberType)
                End Try
            Next
        Catch ex As Exception
            ' Catches failures outside the per-change handler, such as a problem enumerating the
            ' list, and reports them rather than rethrowing.
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

#End Region

End Class

Imports System.ServiceModel
Imports System.Reflection
Imports DorleTra
Imports MELRADEXFileIOShared
Imports PelneVex
Imports MELRADEXLicenseLib4
Imports MELRADEXBrowseLib4
Imports JaldaVia
Imports AltaNix

Partial Public Class FileIOService : Inherits MELRADEXServiceBase : Implements IFileIOService, IUdpFileIOService, IDisposable

#Region "Class-level constants, variables and types"
#End Region

#Region "Service calls"
    'NOTE: Because multiple threads might be simultaneously making the same connection, locks are needed to
    '      serialize the connection access.  However, once most of the connections are made, operations 
    '      will mostly not be requesting the same UNC, so multiple operations can get the UNC lock and
    '      use the UNC path (making the operations simultaneous).

    'Returns Nothing or an exception object describing the error.
    Friend Function ConnectToPathsForJobId(ByVal JobId As Guid) As MELRADEXException
        Dim RoutineId As Integer
        Dim MultipleExceptionCodes As MELRADEXException = Nothing
        Try
            ' All connection attempts below run while holding m_LockUNCPathConnections, so two
            ' threads never connect to the same share at once. The Finally releases it on every
            ' exit path, including exceptions.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToPathsForJobId", -2)
            'Wait to be the single thread running. Release the lock when we are done.
            Me.m_LockUNCPathConnections.WaitOne()
            Dim ThreadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

            Dim NewThreads As New List(Of UNCPathConnection)

            ' ThreadIds records which managed threads have already connected a path. A thread
            ' connects a given path only once. Paths already failed are logged and skipped rather
            ' than retried.
            For Each SvrInfo In m_UNCPathConnections.Values

                'Scan list of UNC paths for those to be used for this job
                If SvrInfo.JobIds.Contains(JobId) Then

                    Dim NewThread As Boolean = False

                    'If thread hasn't been used yet on this connection, and it isn't failed...
                    If Not SvrInfo.ThreadIds.Contains(ThreadId) Then
                        If SvrInfo.ConnectionResult IsNot Nothing Then
                            'Previous connection previously failed...
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Prior connection to '{0}' Failed.", SvrInfo.PathKey) _
                                & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(SvrInfo.ConnectionResult), True, True)
                        Else
                            NewThread = True
                            NewThreads.Add(SvrInfo)
                            SvrInfo.ThreadIds.Add(ThreadId)
                        End If
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UNC NewThread={0}, Connection={1}, JobKeys=({2}), ThreadIds=({3})", NewThread, SvrInfo.PathKey,
                                                            MELRADEXCommon.DisplayIEnumerable(Of Guid)(SvrInfo.JobIds, True), MELRADEXCommon.DisplayIEnumerable(Of Integer)(SvrInfo.ThreadIds, True)), True, True)

                End If
            Next

            Dim MELRADEXServer As MELRADEXServerInfo = Nothing

            'Next, re-connect any dead or newly created UNC connections.
            For Each SvrInfo In NewThreads
                Dim sUserId As String = ""
                Dim sPassword As String = ""

                'Valid licensing stores the credentials for remote access in the registry
                If Len(SvrInfo.Reg1e) > 0 OrElse Len(SvrInfo.Reg2e) > 0 Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Reg1e={0}, Reg2e={1}", Len(SvrInfo.Reg1e) > 0, Len(SvrInfo.Reg2e) > 0), True, True)

                    ' Each credential is decrypted with its own key. The Key must be set before
                    ' each Decrypt, because the same symmetric object handles both values.
                    Using clsCryptoSymmetric As New MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric(MELRADEXCrypto.Symmetric.Provider.RijndaelManaged, True)
                        If Len(SvrInfo.Reg1e) > 0 Then
                            clsCryptoSymmetric.Key = New MELRADEXCrypto.Data("<USER_ID_KEY>")
                            Dim clsCryptoData As New MELRADEXCrypto.Data
                            clsCryptoData.Base64 = SvrInfo.Reg1e
                            sUserId = clsCryptoSymmetric.Decrypt(clsCryptoData).ToString
                        End If
                        If Len(SvrInfo.Reg2e) > 0 Then
                            clsCryptoSymmetric.Key = New MELRADEXCrypto.Data("<PASSWORD_KEY>")
                            Dim clsCryptoData As New MELRADEXCrypto.Data
                            clsCryptoData.Base64 = SvrInfo.Reg2e
                            sPassword = clsCryptoSymmetric.Decrypt(clsCryptoData).ToString
                        End If
                    End Using

                End If

                ' One server object is created only when at least one path needs connecting, and
                ' it is reused for every path in this call.
                If MELRADEXServer Is Nothing Then MELRADEXServer = New MELRADEXServerInfo

                ' When neither credential is stored, Connect receives empty strings for the user
                ' id and password.
                If Not MELRADEXServer.Connect(SvrInfo.PathKey, sUserId, sPassword, False) Then
                    'If we got it because of some other thread, that's fine, just release it
                    SvrInfo.ThreadIds.Remove(ThreadId)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removed ManagedThreadId={0} from connection", ThreadId), True, True)

                    ' The negated server error code becomes the exception number, so a failing
                    ' code of 53 is reported as -53.
                    Dim result As New MELRADEXException(cMELRADEX, True, Nothing, -MELRADEXServer.ErrorCode,
                                                  "Unable to connect to the UNC share name. ", MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.FileIO_Access, "")

                    SvrInfo.ConnectionResult = result
                    ' The first failure becomes the returned exception. Later failures, including
                    ' a caught exception, are appended to it as messages. The result is Nothing
                    ' when every path connected or no path belongs to JobId.
                    If MultipleExceptionCodes Is Nothing Then
                        MultipleExceptionCodes = result
                    Else
                        MultipleExceptionCodes.AddMessage(result.Message)
                    End If
                Else
                    ' Clearing the result lets later threads connect to this path normally.
                    SvrInfo.ConnectionResult = Nothing

                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Successfully connected to Path={0}", SvrInfo.PathKey), True, True)
                End If
            Next
        Catch ex As Exception
            Dim result As New MELRADEXException(cMELRADEX, True, ex, 0,
                           "Unable to connect to the UNC share name. ", MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.FileIO_Access, "")
            If MultipleExceptionCodes Is Nothing Then
                MultipleExceptionCodes = result
            Else
                MultipleExceptionCodes.AddMessage(result.Message)
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            Me.m_LockUNCPathConnections.ReleaseMutex()
        End Try
        Return MultipleExceptionCodes
    End Function

    'ConnectionTest can be sent from the Control Panel as a test, or can be sent on behalf of a user
    'specified connection to validate the connection.  In that case, the JobKey represents the
    'ConnectionTest.
    '
    'Options can contain the following flags:
    '   1 - Only test that the final configuration information is present, don't actually
    '       try to run the connection test.  This is the flag used when the connection is
    '       used as part of an actual job.  If the test is being run directly in the 
    '       connection configuration function, don't set Flag 1 so that the test is run.
    '
    '   2 - Get the Queue only when testing the FileIO connection (to validate compatibility with
    '       the old file I/O connection).
    '
    'Does a bi-directional test between hosts.  The source runs 1 and 3.
    'The destination runs 2 and 4.  They are:
    '   1, Check if outbound physical connection can be established.
    '   2, Control message goes to destination agent saying create a physical connection.
    '   3, Source sends test message
    '   4, Destination sends reply to source with test message.
    Public Function TestOutboundConnection(ByVal RequestId As Guid, ByVal JobDisplayId As String,
                                           ByVal DestComputerName As String, ByVal DestConfigId As Guid, ByVal Options As Integer) As MELRADEXExceptionData Implements IFileIOService.TestOutboundConnection
        'Return Nothing if OK, else return string showing what error occurred.
        '******************************************NOTE******************************************
        'This code is called from FileIOService.TestOutboundConnection throughout a number of
        'services.  Please consider impacts to multiple services when making further enhancements.
        '****************************************************************************************
        Dim RoutineId As Integer
        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            ' Log entries are tagged with the job display id when one is given, otherwise with the
            ' service task id.
            If Len(JobDisplayId) > 0 Then cMELRADEX.LogTaskId = JobDisplayId


            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TestOutboundConnection", -2)

            Dim TestOptions As MFTEnums.TestConnection_Options = CType(Options, MFTEnums.TestConnection_Options)

            Dim targetAgent As Guid

            Dim sessionId As String = ""
            Dim sourceMachine As String = ""
            Dim asynchronous = ExtractHeaderValues(targetAgent, sessionId, sourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", sourceMachine, targetAgent, sessionId) & Environment.NewLine &
                                             String.Format("RequestId={0}, DestComputerName={1}, DestConfigId={2}, Options={3}", RequestId, DestComputerName, DestConfigId, TestOptions), True, True)

            'If FileIO Connection Configuration window is testing a connection, just verify that all the config data
            'is present to connect to the other side.  In that case the parameter RequestId is the configuration ID
            'for the FileIO connection to be tested.
                ' Queries below run against the dataset returned by CloneConfigDataset rather than
                ' m_ServiceSet's own.
                Dim clsMELRADEXComConfig As MELRADEXComConfigLib.DBAgentConfig = m_ServiceSet.clsMELRADEXComConfig.CloneConfigDataset
                'Verify we have configuration data to test the other side
                Dim DestComputerNameUpper As String = DestComputerName.ToUpperInvariant


                'First check whether there is an agent configuration for this client machine
                If (From s In clsMELRADEXComConfig.ServiceConfigs
                    Where s.ComputerName.ToUpperInvariant = DestComputerNameUpper
                    Select s.ServiceConfigId).FirstOrDefault = Guid.Empty Then
                    Dim Errs As New MELRADEXExceptionData With {.ErrNumber = 1010, .EventSeverity = MELRADEXCommon.EventSeverity.Error, .EventCategory = MELRADEXCommon.EventCategory.Internal_Error, .Message = $"'{MachineName.LocalMachine.ComputerName}' does not have any agent configuration values for the machine '{DestComputerName}'. "}
                    Return Errs
                End If

                'Then check whether there is a specific agent configuration pair for communication between the two machines
                If DestConfigId <> Guid.Empty Then
                    ' A pair configuration marked DeletedByClient counts as missing.
                    If (From c In clsMELRADEXComConfig.AgentConfigs
                        Where c.AgentConfigId = DestConfigId AndAlso
                              Not c.DeletedByClient
                        Select c).FirstOrDefault Is Nothing Then
                        Dim Errs As New MELRADEXExceptionData With {.ErrNumber = 1010, .EventSeverity = MELRADEXCommon.EventSeverity.Error, .EventCategory = MELRADEXCommon.EventCategory.Internal_Error, .Message = $"'{MachineName.LocalMachine.ComputerName}' does not have the specific agent configuration requested for connecting to '{DestComputerName}'. "}
                        Return Errs
                    End If
                End If

            ' OperationContext.Current is tied to the calling thread and is not available on the
            ' task's thread. It is captured here so the callback channel can be reached later.
            Dim context = OperationContext.Current

            'Start the connection test in the background
            If (TestOptions And MFTEnums.TestConnection_Options.TestConfigurationOnly) = 0 Then
            Task.Factory.StartNew(Sub()

                                      'Run the test and send the results to the requesting agent
                                      TestOutboundConnection2(RequestId, JobDisplayId, DestComputerName, DestConfigId, TestOptions, context,
                                                              Me.m_ServiceSet.FindOrCreateServiceItem(sourceMachine, "", MFTEnums.AgentConfig_Flags.FileIO))

                                  End Sub, TaskCreationOptions.LongRunning)
            End If


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Dim Err As New MELRADEXExceptionData(ex) With {.ErrNumber = 1010, .EventSeverity = MELRADEXCommon.EventSeverity.Error, .EventCategory = MELRADEXCommon.EventCategory.Service_Port_File, .Message = $"Exception caught testing connection from '{MachineName.LocalMachine.ComputerName}' to '{DestComputerName}'. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex)}
            Return Err
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        'Return immediately with no errors. The results are returned in a separate message.
        'by the task started in the code sent to the requested agent
        Return Nothing

    End Function

    'ConnectionTest can be sent from the Control Panel as a test, or can be sent on behalf of a user
    'specified connection to validate the connection.  In that case, the JobKey represents the
    'ConnectionTest.
    Public Sub TestOutboundConnection2(ByVal RequestId As Guid, ByVal JobDisplayId As String, ByVal DestComputerName As String,
                                       ByVal DestConfigId As Guid, ByVal Options As MFTEnums.TestConnection_Options,
                                       ByVal Context As OperationContext, ByVal SourceAgent As MELRADEXComServiceSetLib.ComServiceItem)
        '******************************************NOTE******************************************
        'This code is called from FileIOService.TestOutboundConnection throughout a number of
        'services.  Please consider impacts to multiple services when making further enhancements.
        '****************************************************************************************
        Dim RoutineId As Integer
        ' The generated id remains only if the Try below fails before RequestId is copied into the
        ' response.
        Dim response As ConnectionStatus = New ConnectionStatus

        If response.RequestId = Guid.Empty Then
            response.RequestId = Guid.NewGuid()
        End If

        ' Severity starts at Information and is raised to Warning by any failed step or exception.
        ' Separate messages are divided by a blank line.
        Dim exs As MELRADEXException = New MELRADEXException(cMELRADEX, Nothing, 0, "", MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.Diagnostics, "")
        Dim messages As System.Text.StringBuilder = New System.Text.StringBuilder(2048)

        Try
            cMELRADEX.LogTaskId = JobDisplayId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TestOutboundConnection2", -2)

            response.ClientMachineName = MachineName.LocalMachine.ComputerName
            response.ConnectionStatus = ConnectionStatus.ConnectionStatuses.TestConnection
            response.DestMachineName = DestComputerName
            response.RequestId = RequestId
            response.ViaMachineName = ""

            Dim Result As MELRADEXException = Nothing

            'Find out about the subject agent
            Dim destinationAgent As MELRADEXComServiceSetLib.ComServiceItem = Me.m_ServiceSet.FindOrCreateServiceItem(DestComputerName, "",
                                                                MFTEnums.AgentConfig_Flags.FileIO)

            Dim ocConnection As MELRADEXComConfigLib.OutboundConnection = Nothing
            destinationAgent.StatusTestConnection(DestConfigId, Result, ocConnection)

            If Result IsNot Nothing Then
                exs.EventSeverity = MELRADEXCommon.EventSeverity.Warning

                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                If ocConnection Is Nothing Then
                    messages.AppendFormat("{0} failed to connect to the Status Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
                Else
                    With ocConnection
                        If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                            messages.AppendFormat("{0} failed to connect to the Status Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                        Else
                            messages.AppendFormat("{0} failed to connect to the Status Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                        End If
                    End With
                End If

                messages.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                messages.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Result))
                Exit Try
            Else
                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                With ocConnection
                    If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                        messages.AppendFormat("{0} successfully connected to the Status Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                    Else
                        messages.AppendFormat("{0} successfully connected to the Status Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                    End If
                End With
            End If

            destinationAgent.JrnlTestConnection(DestConfigId, Result, ocConnection)

            If Result IsNot Nothing Then
                exs.EventSeverity = MELRADEXCommon.EventSeverity.Warning

                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                If ocConnection Is Nothing Then
                    messages.AppendFormat("{0} failed to connect to the Journal Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
                Else
                    With ocConnection
                        If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                            messages.AppendFormat("{0} failed to connect to the Journal Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                        Else
                            messages.AppendFormat("{0} failed to connect to the Journal Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                        End If
                    End With
                End If

                messages.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                messages.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Result))
                Exit Try
            Else
                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                With ocConnection
                    If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                        messages.AppendFormat("{0} successfully connected to the Journal Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                    Else
                        messages.AppendFormat("{0} successfully connected to the Journal Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                    End If
                End With
            End If

            destinationAgent.FileIOTestConnection(DestConfigId, Result, ocConnection, Guid.Empty, JobDisplayId)

            If Result IsNot Nothing Then
                exs.EventSeverity = MELRADEXCommon.EventSeverity.Warning

                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                If ocConnection Is Nothing Then
                    messages.AppendFormat("{0} failed to connect to the File I/O Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
                Else
                    With ocConnection

                        If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                            messages.AppendFormat("{0} failed to connect to the File I/O Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                        Else
                            messages.AppendFormat("{0} failed to connect to the File I/O Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                        End If
                    End With
                End If

                messages.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                messages.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Result))
                Exit Try
            Else
                If messages.Length > 0 Then
                    messages.Append(Environment.NewLine & Environment.NewLine)
                End If

                With ocConnection
                    If .BindingType = MFTEnums.BindingTypes.NamedPipes Then
                        messages.AppendFormat("{0} successfully connected to the File I/O Service on {1} via local Named Pipes. ",
                                MachineName.LocalMachine.ComputerName, DestComputerName)
                    Else
                        messages.AppendFormat("{0} successfully connected to the File I/O Service on {1} via {2} Port {3}, {4}. ",
                                MachineName.LocalMachine.ComputerName,
                                If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
                                .BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
                    End If
                End With
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            exs.EventSeverity = MELRADEXCommon.EventSeverity.Warning
            If messages.Length > 0 Then
                messages.Append(Environment.NewLine)
            End If
            messages.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
        End Try

        ' The response is sent whether the test passed, failed or threw.
        Try

            exs.AddMessage(messages.ToString)

            response.exData = New MELRADEXExceptionData(exs)

            ' Context is the one captured in TestOutboundConnection, so the reply goes back over
            ' the requester's callback channel.
            Dim objFileIOCall As IFileIOCallback = Context.GetCallbackChannel(Of IFileIOCallback)()

            ' Make sure a OperationContextScope instance created:
            Using New OperationContextScope(Context.Channel)

                'Add information to the message headers
                MELRADEXMsgHeader(Of Guid).Current("RequestId") = response.RequestId
                MELRADEXMsgHeader(Of String).Current("Action") = "CallbackConnectionStatus"
                MELRADEXMsgHeader(Of String).Current("SourceMachine") = Me.m_ServiceSet.LocalServiceItem.ComServerNameUpper
                ' DestMachine is the agent that asked for the test, not the agent being tested.
                MELRADEXMsgHeader(Of String).Current("DestMachine") = SourceAgent.ComServerNameUpper
                MELRADEXMsgHeader(Of Guid).Current("SourceId") = Me.m_ServiceSet.SourceId

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Response test to {0}, RequestId={1}", DestComputerName, RequestId) & Environment.NewLine & response.ToString, True, True)

                objFileIOCall.CallbackConnectionStatus(response)

            End Using


        Catch ex As Exception
            ' A failure to deliver the callback is only logged, and the requester gets no result.
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return

    End Sub

    Public Sub UdpFileIORequest(Request As FileTaskRequest) Implements IUdpFileIOService.UdpFileIORequest
        'Forward this call to the old RESTful call.
        FileIORequest(Request, True)
    End Sub
#End Region

#Region "SetVolumeThrottle"

    'Throttle resetter sets a thread to cancel the throttle on a specified drive
    Friend Sub SetVolumeThrottle(ByVal Drive As String, ByVal MaxDiskBusy As Single)

        ' Only a two-character drive ending in a colon, such as "d:", is accepted. Any other form
        ' is ignored without error.
        If Len(Drive) = 2 AndAlso Drive.EndsWith(":"c) Then
            Dim VolumeInfo As DiskThrottleInfo = Nothing
            ' The task is started only when a drive is first seen. Later calls for the same drive
            ' only change its limit.
            Dim NeedToStartThread As Boolean = False
            SyncLock m_LogicalDriveThrottles
                If Not m_LogicalDriveThrottles.TryGetValue(Drive.ToUpperInvariant, VolumeInfo) Then
                    NeedToStartThread = True
                    VolumeInfo = New DiskThrottleInfo
                    m_LogicalDriveThrottles.Add(Drive.ToUpperInvariant, VolumeInfo)
                End If

                'Reset the volume throttle
                If MaxDiskBusy < 10 OrElse MaxDiskBusy > 100 Then
                    VolumeInfo.MaxDiskBusyForVolume = 100
                Else
                    VolumeInfo.MaxDiskBusyForVolume = MaxDiskBusy
                End If
            End SyncLock

            If NeedToStartThread Then
                'Start the throttle thread for this volume
                Task.Factory.StartNew(Sub()
                                      End Sub
                )
            End If
        End If

    End Sub

#End Region

#Region "Periodically called to create new outbound connections to the SYSTEM_HUB wherever the other machine is a CLIENT_AGENT"
    'Any client connection that isn't running Named Pipes must make outbound connections to each hub, 
    'but only when the outbound agent is unable to make an inbound agent.
    '
    ' We do this for both communication methods (named pipes and TCP/IP) since the result is a better
    ' diagnostic of which methods work between clients and hubs.
    Private Sub CreateOutboundConnectionsToHubs()
        cMELRADEX.LogTaskId = ServiceLogTaskId

        Dim RoutineId As Integer
        ' Only agents whose local item is marked ClientCreatesConnection make outbound connections
        ' to hubs.
        If Me.m_ServiceSet.LocalServiceItem.ClientCreatesConnection Then
            Try

                RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod().Name, -2)

                'NOTE: The services in clsMELRADEXComConfig.ServiceConfigs can include named pipes connections if
                'the configuration archive is being restored on this machine.  In that case, it still connects
                'to a remote computer.
                Dim clsMELRADEXComConfig As MELRADEXComConfigLib.DBAgentConfig = Me.m_ServiceSet.clsMELRADEXComConfig.CloneConfigDataset
                For Each refSC As MELRADEXComConfigLib.DBAgentConfig.ServiceConfigsRow In clsMELRADEXComConfig.ServiceConfigs
                    ' The local machine is skipped by an upper-case name comparison.
                    If refSC.ComputerName.ToUpperInvariant <> MachineName.LocalMachine.ComputerNameUpper Then

                        If (refSC.Flags And MFTEnums.AgentConfig_Flags.SystemHub) <> 0 Then
                            'Find or connect to the target machine.
                            Dim result As DorleTra.MELRADEXException = Nothing
                            Dim destinationAgent = Me.m_ServiceSet.FindOrCreateServiceItem(refSC.ComputerName, "",
                                                            MFTEnums.AgentConfig_Flags.FileIO)

                            ' Must be set before the connect calls below.
                            destinationAgent.AttemptDirectConnect = True

                            ' AndAlso short-circuits: the Journal connection is tried only after
                            ' File I/O succeeds, and Status only after both succeed.
                            If destinationAgent.FileIOConnectToService(result) AndAlso destinationAgent.JrnlConnectToService(result) Then
                                destinationAgent.StatusConnectToService(result)
                            End If
                        End If

                    End If
                Next refSC

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
            Finally
                cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            End Try
        End If
    End Sub

#End Region

End Class

' Handles a client's connect request and decrypts values the client sends with the server's public
' key. ConnectToService sets up per-job logging, fills gaps in the client's data from the message
' headers, checks the callback channel, version and product, validates the sender's address, saves
' the callback context, and creates or refreshes the JobStateItem for the job in m_JobStates.
' Errors are returned to the caller in Response.ExData. ProcessValue and GetSymKey decrypt values
' with ServerCertPrivateKey and cache each result for four minutes under a mutex. Expired cache
' entries are swept at most once every five minutes.
Imports System.IO
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Imports JaldaVia
Imports DorleTra
Imports MELRADEXCommonSource
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports MELRADEXBrowseLib4
Imports RalveTec
Imports FenraLia
Imports MELRADEXThrottleLib

Partial Public Class FileIOService
  Inherits MELRADEXServiceBase
  Implements IFileIOService
  Implements IUdpFileIOService
  Implements IDisposable

#Region "Class Variables"

#End Region

#Region "ConnectToService"

  ''' <summary>
  ''' A Response is returned on every path. Each Throw inside the Try is caught below and turned
  ''' into Response.ExData, so the caller must check ExData rather than rely on an exception
  ''' reaching it.
  ''' </summary>
  Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOService.ConnectToService

    Dim RoutineId As Integer = 0
    Const ModName As String = "ConnectToService"

    Dim FileIOSessionId As String = ""

    Dim Response As New FileIOConnectData
    Try

      ' Type is cast without a range check. A number that matches no program id takes the Case
      ' Else path below and gets a JobState.
      Dim ProgramId = CType(Type, MELRADEXCommon.MELRADEXProgramIds)
      If ProgramId = MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackup OrElse
         ProgramId = MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackupService Then
        ' Backup programs always log under the service-wide task id, whatever display id the
        ' caller sent. They also never get a JobState below.
        JobDisplayId = ServiceLogTaskId
      End If

      ' Per-job logging is set up only for a non-empty display id. The file prefix changes only
      ' when that id differs from ServiceLogTaskId, so backup sessions keep the service log name.
      If Len(JobDisplayId) > 0 Then

        cMELRADEX.LogTaskId = JobDisplayId
        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
        If JobDisplayId <> ServiceLogTaskId Then
          cMELRADEX.cMELRADEXLog.LogFileNamePrefix = JobDisplayId & " FileIO"
        End If

        ' The log starts only when the ClientServer bit is set in m_ServiceTraceFlags. The whole
        ' flag value then becomes the detail level. For example, flags holding ClientServer and
        ' TextLog start the log and also start memory statistics.
        If (CInt(m_ServiceTraceFlags) And PelneVex.MELRADEXEnums.LogDetailLevels.ClientServer) <> 0 Then

          cMELRADEX.cMELRADEXLog.DetailLevel = CInt(m_ServiceTraceFlags)
          If m_ServiceUsingWrapTrace Then
            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
          Else
            cMELRADEX.cMELRADEXLog.LogStart(True, True)
          End If
          If (CInt(m_ServiceTraceFlags) And (PelneVex.MELRADEXEnums.LogDetailLevels.TextLog Or
              PelneVex.MELRADEXEnums.LogDetailLevels.TextLog31)) <> 0 Then
            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
          End If
        End If
      Else
        cMELRADEX.LogTaskId = ServiceLogTaskId
      End If
      ' The push comes after the log setup so that the routine entry is written to the job's own
      ' log. The Finally block pops it.
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ModName)

      Dim SourceId As Guid = Nothing
      Dim SessionId As String = ""
      Dim SourceMachine As String = ""

      ' SourceMachine and SourceId from the message headers are used below to backfill the
      ' client's computer name and to pick which callbacks to drop.
      Dim ComSvc As ComServiceItem = ExtractHeaderValues(SourceId, SessionId, SourceMachine)

      ' A null ClientData is replaced by data describing this process, with a fixed version
      ' string. Its VersionInt is packed the same way as the response's, so the version check
      ' below still has a comparable number.
      If ClientData Is Nothing Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg("ClientData is Nothing", True)
        End If
        ClientData = New FileIOConnectData
        With ClientData
          .ComputerName = SourceMachine
          .JobKey = JobId
          .ProductId = cMELRADEX.MELRADEX_ProductId
          .ProgramId = cMELRADEX.MELRADEXProgramId
          .VersionString = "8.0.25.10"
          .VersionInt = cMELRADEX.BytesToInt(cMELRADEX.ParseVersionString(.VersionString))
        End With
      End If

      ' Fields are backfilled one at a time and only when missing. An empty ComputerName comes
      ' from the header machine, an empty JobKey from JobId, and ProductId None becomes the FileIO
      ' API product.
      With ClientData
        If Len(.ComputerName) = 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("ComputerName was missing.", True)
          End If
          .ComputerName = SourceMachine
        End If
        If .JobKey = Guid.Empty Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("JobKey was missing.", True)
          End If
          .JobKey = JobId
        End If
        If .ProductId = MELRADEXCommon.ProductIds.None Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("ProductId was missing.", True)
          End If
          .ProductId = MELRADEXCommon.ProductIds.MELRADEXFileIOAPI
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", SourceMachine, SourceId, SessionId) & Environment.NewLine & String.Format("Type={0}, AccessName={1}, JobId={2}, JobDisplayId={3}", ProgramId.ToString, AccessName, JobId.ToString, JobDisplayId) & Environment.NewLine & "ClientData with MELRADEXComServiceSetLib Version: " & Environment.NewLine & .ToString, True)
        End If
      End With

      Dim RequesterMachine As String = ""

      ' With no WCF operation context, the channel check and address lookup are skipped.
      ' RequesterMachine then stays empty, and the sender address validation further down does not
      ' run.
      If OperationContext.Current IsNot Nothing Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Callback Channel.State={0}", OperationContext.Current.Channel.State), True)
        End If
        ' Only Opened or Opening is accepted. Any other state throws a fatal exception, which the
        ' outer Catch turns into ExData.
        If OperationContext.Current.Channel.State <> CommunicationState.Opened AndAlso
           OperationContext.Current.Channel.State <> CommunicationState.Opening Then
          Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to process connect request. Callback channel is closed. ", MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.File)
        End If

        Dim Properties As MessageProperties = OperationContext.Current.IncomingMessageProperties
        ' The remote endpoint property is present only when the transport supplies it. Without it
        ' RequesterMachine stays empty.
        If Properties.Keys.Contains(RemoteEndpointMessageProperty.Name) Then
          Dim EndpointProperty As RemoteEndpointMessageProperty = CType(Properties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
          RequesterMachine = EndpointProperty.Address
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ConnectToService requested from {0}:{1}", RequesterMachine, EndpointProperty.Port), True)
          End If
        End If
      End If

      ' This holds the computer name the client reported, or an empty string when that is null. It
      ' is the name paired with the real remote address in ValidateSendersIPAddress.
      Dim ServerMachineName As String = If(ClientData.ComputerName, "")

      ' The response describes this agent. Flags start at 0 and PublicCert starts empty, so the
      ' certificate is sent only when the condition below holds.
      With Response
        .ProductId = cMELRADEX.MELRADEX_ProductId
        .ProgramId = cMELRADEX.MELRADEXProgramId
        .VersionString = MELRADEX_AssemblyFileVersion()
        .VersionInt = cMELRADEX.BytesToInt(cMELRADEX.ParseVersionString(.VersionString))
        .Flags = 0
        .PublicCert = ""

        ' Version and product checks run only when the client reports a positive VersionInt. The
        ' minimum is packed with BytesToInt from four bytes, the same way parsed version strings
        ' are, so the two integers compare directly. A different minimum applies when IsSureSync7
        ' is set.
        If ClientData.VersionInt > 0 Then
          Dim MinAgentVersion As Integer = cMELRADEX.BytesToInt(New Byte() {8, 0, 1, 1})
          If cMELRADEX.IsSureSync7 Then
            MinAgentVersion = cMELRADEX.BytesToInt(New Byte() {7, 1, 14, 0})
          End If
          If ClientData.VersionInt < MinAgentVersion Then
            ' The flag is set on Response before the throw. The Catch leaves Flags alone, so the
            ' client still receives MinimumProductVersionError along with ExData.
            .Flags = .Flags Or FileIOConnectData.ConnectFlags.MinimumProductVersionError
            Throw New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5795), MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.Login)
          End If
          ' In IsMFT mode only the FTPService, SecureFTP and MELRADEXRemoteCloud client products
          ' are accepted. Any other product fails with a message naming both products and this
          ' machine.
          If cMELRADEX.IsMFT AndAlso
             ClientData.ProductId <> MELRADEXCommon.ProductIds.FTPService AndAlso
             ClientData.ProductId <> MELRADEXCommon.ProductIds.SecureFTP AndAlso
             ClientData.ProductId <> MELRADEXCommon.ProductIds.MELRADEXRemoteCloud Then
            Throw New MELRADEXException(cMELRADEX, Nothing, 0,
                                   String.Format("The client product ({0}) is not compatible with the agent product ({1}) on {2}. ",
                                                 cMELRADEX.MELRADEX_ProductNameAndVersionFromId(ClientData.ProductId),
                                                 cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cMELRADEX.MELRADEX_ProductId),
                                                 MachineName.LocalMachine.ComputerName),
                                   MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.Login)
          End If
        End If

        .ComputerName = MachineName.LocalMachine.ComputerName
        ' The public key is sent only when a private key is loaded and the local machine name
        ' equals the cluster name, compared case-insensitively.
        If Len(ServerCertPrivateKey) > 0 AndAlso MachineName.LocalMachineName.ToUpperInvariant = MachineName.LocalMachineClusterName.ToUpperInvariant Then
          .PublicCert = ServerCertPublicKey
        End If
      End With

      ' Validation runs only when the remote address is known. In that case a client that reported
      ' no computer name is rejected with a warning-level exception before any address comparison.
      If Len(RequesterMachine) > 0 Then
        If Len(ServerMachineName) = 0 Then
          Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Machine identification is missing. ", MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.SecurityIdentityCheck)
        End If
        m_ServiceSet.clsMELRADEXComConfig.ValidateSendersIPAddress(ServerMachineName, RequesterMachine)
      End If

      If ClientData.VersionInt <> 0 Then
        ComSvc.SetAgentVersion(ClientData.VersionInt)
      End If
      ComSvc.ClientType = ProgramId

      ' Callbacks for SourceId are dropped before SaveOperationContext runs, so the context saved
      ' for this connection is not among those dropped. Backup programs never drop callbacks, even
      ' when they ask to.
      If OperationContext.Current IsNot Nothing Then
        ' IMPORTANT You must get the operation context before dropping existing callbacks
        If (CType(ClientData.Flags, MELRADEXFileIOShared.FileIOConnectData.ConnectFlags) And MELRADEXFileIOShared.FileIOConnectData.ConnectFlags.ClientDropCallbacks) <> 0 AndAlso
           ProgramId <> MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackup AndAlso
           ProgramId <> MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackupService Then
          ComSvc.FileIODropCallbacksForSourceId(SourceId)
        End If
        ComSvc.SaveOperationContext(System.ServiceModel.OperationContext.Current, SourceId, ClientData.VersionInt, ClientData.ProgramId)
      End If

      Dim JobState As JobStateItem = Nothing
      Dim DropJobId As JobStateItem = Nothing
      Dim JobCreated As Boolean
      ' Backup programs leave JobCreated False and DropJobId Nothing, so the throttle registration
      ' and old-job disposal after this Select are skipped.
      Select Case ProgramId
        Case MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackup,
             MELRADEXCommon.MELRADEXProgramIds.MELRADEXBackupService
          ' No non-critical server items required

        Case Else
          ' Create the job state info.
          SyncLock m_JobStates
            ' An existing entry for JobId is reused. Otherwise the first other entry with the same
            ' JobKey is removed, so a client reconnecting under a new JobId replaces its old job.
            ' For example, with A holding key K, a connect for B with key K removes A, adds B, and
            ' disposes A later.
            If Not m_JobStates.TryGetValue(JobId, JobState) Then
              If ClientData.JobKey <> Guid.Empty Then
                For Each JobStateItem As JobStateItem In m_JobStates.Values
                  If JobStateItem.JobKey = ClientData.JobKey AndAlso JobStateItem.JobId <> JobId Then
                    DropJobId = JobStateItem
                    m_JobStates.Remove(DropJobId.JobId)
                    Exit For
                  End If
                Next
              End If
              JobState = New JobStateItem(JobId)
              With JobState
                .JobDisplayId = JobDisplayId
                ' The default of 100 becomes a load of 1 when it is divided by 100 for the
                ' throttle below.
                .MaxNetLoad = 100
                .WinId = Nothing
                ' Retrieve pertinent session variables
                Dim UseCredential = "(not allowed)"
                ' A Windows identity is captured only when the client sets CanUseCredential.
                ' Anonymous, guest, system or unauthenticated identities are discarded, leaving
                ' WinId Nothing. UseCredential exists only for the log message.
                If (CType(ClientData.Flags, MELRADEXFileIOShared.FileIOConnectData.ConnectFlags) And MELRADEXFileIOShared.FileIOConnectData.ConnectFlags.CanUseCredential) <> 0 Then
                  .UseWindowsCredential = True
                  UseCredential = "(not available)"
                  Try
                    If ServiceSecurityContext.Current IsNot Nothing Then
                      .WinId = ServiceSecurityContext.Current.WindowsIdentity
                      If .WinId IsNot Nothing Then
                        If .WinId.IsAnonymous OrElse
                           .WinId.IsGuest OrElse
                           .WinId.IsSystem OrElse
                           Not .WinId.IsAuthenticated Then
                          .WinId = Nothing
                          If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Invalid Windows account passed that will be ignored. ", True)
                          End If
                        Else
                          UseCredential = .WinId.Name
                        End If
                      End If
                    End If
                  Catch ex As Exception
                    ' A failure reading the identity is logged but does not fail the connect. The
                    ' job simply has no WinId.
                    .WinId = Nothing
                    cMELRADEX.MELRADEX_ErrAttach(, "Error accessing Windows Identity. ", True, False, , False, , , ex)
                  End Try

                End If 'Can use credential
                JobCreated = True
                m_JobStates.Add(JobId, JobState)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created new JobState. m_JobStates.Count={0:n0}, ServerName={1}, RequestersIdentityName={2}", m_JobStates.Count, ServerMachineName, UseCredential) & Environment.NewLine & JobState.ToString, True)
                End If
              End With
            Else
              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobState already exists for {0}.", ServerMachineName), True)
              End If
            End If 'JobState exists
            ' Both new and reused jobs take the client's JobKey and a fresh UTC LastJobReference
            ' on every connect.
            With JobState
              ' Retrieve and update flow control
              .JobKey = ClientData.JobKey
              .LastJobReference = DateTime.UtcNow
            End With 'JobState
          End SyncLock
      End Select
      If JobCreated Then
        ' Registration with the throttle happens outside the lock and only for a newly created
        ' job. It reports 0 bytes uploaded and a load of MaxNetLoad/100, which is 1 for the
        ' default.
        MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(JobId, JobDisplayId, 0, JobState.MaxNetLoad / 100) ' Job data uploaded so far at last update
      End If

      ' The old job was taken out of m_JobStates under the lock. Its remaining cleanup runs here,
      ' after the lock is released.
      If DropJobId IsNot Nothing Then
        DropJobStateFromList(DropJobId.JobId, False)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting thread to dispose of old JobId={0}", DropJobId.JobId), True)
        End If
        ' The current log task id is captured so the background task can restore it on its own
        ' thread. Dispose messages then land in the same log.
        Dim DropJobIdDefer = cMELRADEX.LogTaskId

        ' Dispose runs on a long-running task so the connect reply is not held up. Any exception
        ' it throws is swallowed.
        Task.Factory.StartNew(Sub()
                                Try
                                  cMELRADEX.LogTaskId = DropJobIdDefer
                                  DropJobId.Dispose()
                                Catch
                                End Try
                              End Sub, TaskCreationOptions.LongRunning)
      End If

    Catch ex As Exception
      ' Every failure is reported with error 1010, Error severity and the SecurityCredentials
      ' category, whatever the original exception carried. Response fields set before the failure
      ' are still returned.
      MELRADEX_AssertErrAttach(ex)
      Response.ExData = New MELRADEXExceptionData(ex)
      With Response.ExData
        .ErrNumber = 1010
        .EventSeverity = MELRADEXCommon.EventSeverity.Error
        .EventCategory = MELRADEXCommon.EventCategory.SecurityCredentials
        .Message = String.Format("Exception caught connecting for session {0}. ", FileIOSessionId) & MELRADEXException.MELRADEX_ExceptionMessage(ex)
      End With
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Response with GalveZo Version: " & Environment.NewLine & Response.ToString, True)
      End If
      ' RoutineId is still 0 if the log setup throws before the push.
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Response

  End Function

#End Region

#Region "ProcessValuesFromClient"
  ''' <summary>
  ''' A value of at least three characters that starts with "*7" is read as base64 after those two
  ''' characters and decrypted with ServerCertPrivateKey. Any other value is returned unchanged. For
  ''' example, "*7abc" decrypts "abc", while "*7" alone is returned as is.
  ''' </summary>
  Friend Function ProcessValue(Item As String) As String

    If Len(Item) >= 3 AndAlso
       Item.StartsWith("*7") Then

      If Len(ServerCertPrivateKey) = 0 Then
        Throw New InvalidOperationException(MELRADEX_Msg(5796))
      End If

      '--------------------------------------------------------------
      Static SavedEKeys As New Dictionary(Of String, EKeySave)(256, StringComparer.OrdinalIgnoreCase)
      Static LockSavedEKeys As New MELRADEXMutexTraced("LockSavedEKeys")
      Dim Result As String
      Using New MELRADEXMutexWait(LockSavedEKeys)
        Dim EKeySave As EKeySave = Nothing
        ' A cache hit skips decryption and pushes expiry to four minutes from now, so a value in
        ' steady use never expires.
        If SavedEKeys.TryGetValue(Item, EKeySave) Then
          EKeySave.ExpireTime = DateTime.UtcNow.AddMinutes(4)
          Result = EKeySave.Result
        Else
          If Len(ServerCertPrivateKey) = 0 Then
            Throw New InvalidOperationException(MELRADEX_Msg(5796))
          End If
          Dim EncrytedKey As New MELRADEXCrypto.Data With {.Base64 = Item.Substring(2)}
          Using Crypto As New MELRADEXCrypto.Asymmetric
            Result = Crypto.Decrypt(EncrytedKey, ServerCertPrivateKey).Text
            EKeySave = New EKeySave With {.ExpireTime = DateTime.UtcNow.AddMinutes(4),
                                          .Result = Result}
            SavedEKeys.Add(Item, EKeySave)
          End Using

          '----------------------------------------------------
          ' Clean up EKeys list once every 5 minutes
          Dim KeyTime As DateTime = DateTime.UtcNow
          ' Sweeps run only on a cache miss, once the current time reaches NextKeyCheck. After
          ' each sweep the next one is due five minutes later.
          Static NextKeyCheck As New DateTime(599266080000000000)
          If KeyTime >= NextKeyCheck Then
            NextKeyCheck = KeyTime.AddMinutes(5)
            ' The expired keys are copied into a list first, because removing entries while
            ' enumerating the dictionary itself would fail.
            For Each KeyValue In (From k As KeyValuePair(Of String, EKeySave) In SavedEKeys
                                  Where k.Value.ExpireTime <= KeyTime
                                  Select k.Key).ToList()
              SavedEKeys.Remove(KeyValue)
            Next KeyValue
          End If
        End If
      End Using
      Return Result

    Else
      Return Item
    End If

  End Function

  ''' <summary>
  ''' This uses the same four-minute cache and five-minute sweep as ProcessValue, but the whole
  ''' input is base64 and the decrypted Data object itself is cached. Every caller with the same
  ''' encrypted key receives that same instance. The private key is checked only on a cache miss.
  ''' </summary>
  Friend Function GetSymKey(EncryptedSymKey As String) As MELRADEXCrypto.Data

    Static SavedKeys As New Dictionary(Of String, KeySave)(256, StringComparer.OrdinalIgnoreCase)
    Static LockSavedKeys As New MELRADEXMutexTraced("LockSavedKeys")
    Dim DecryptedSymKey As MELRADEXCrypto.Data = Nothing
    Using New MELRADEXMutexWait(LockSavedKeys)
      Dim KeySave As KeySave = Nothing
      If SavedKeys.TryGetValue(EncryptedSymKey, KeySave) Then
        ' Each hit renews the entry, so only keys unused for four minutes become eligible for the
        ' sweep.
        KeySave.ExpireTime = DateTime.UtcNow.AddMinutes(4) ' Set for 4 minutes from this "Receive"
        DecryptedSymKey = KeySave.SymKeyData
      Else

        '------------------------------------------------------------------------------
        If Len(ServerCertPrivateKey) = 0 Then
          Throw New InvalidOperationException(MELRADEX_Msg(5796))
        End If

        Dim EncrytedKey As New MELRADEXCrypto.Data With {.Base64 = EncryptedSymKey}
        Using Crypto As New MELRADEXCrypto.Asymmetric
          DecryptedSymKey = Crypto.Decrypt(EncrytedKey, ServerCertPrivateKey)
          KeySave = New KeySave With {.ExpireTime = DateTime.UtcNow.AddMinutes(4),
                                      .SymKeyData = DecryptedSymKey}
          SavedKeys.Add(EncryptedSymKey, KeySave)
        End Using

        '----------------------------------------------------
        ' Clean up map once every 5 minutes
        Dim KeyTime As DateTime = DateTime.UtcNow
        Static NextKeyCheck As New DateTime(599266080000000000)
        If KeyTime >= NextKeyCheck Then
          NextKeyCheck = KeyTime.AddMinutes(5)
          For Each KeyValue In (From k As KeyValuePair(Of String, KeySave) In SavedKeys
                                Where k.Value.ExpireTime <= KeyTime
                                Select k.Key).ToList()
            SavedKeys.Remove(KeyValue)
          Next KeyValue
        End If

      End If
    End Using

    Return DecryptedSymKey

  End Function

#End Region

End Class

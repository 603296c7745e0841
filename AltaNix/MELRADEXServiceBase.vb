Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXThrottleLib

Public MustInherit Class MELRADEXServiceBase

    ''' <summary>
    ''' Prefix for the routine names pushed onto the trace stack; each method joins it with its own
    ''' ThisMethod constant, such as ".StartService".
    ''' </summary>
    Protected ModuleName As String = "MELRADEXServiceBase"

    ''' <summary>
    ''' Shared helper for logging, trace stack push and pop, error notice and product or debug
    ''' settings. It is never assigned in this class, so it must be set before StartService or any
    ''' handler below runs, or every call through it fails.
    ''' </summary>
    Protected m_clsMELRADEX As MELRADEXCommon

    ''' <summary>
    ''' Declared WithEvents so that the Opening, Opened, Closing, Closed, Faulted and
    ''' UnknownMessageReceived handlers below log the host's lifecycle. StartService replaces it on
    ''' each call.
    ''' </summary>
    Protected WithEvents m_ServiceHost As ServiceHost

    ''' <summary>
    ''' Starts as the size StartService settles on. It is then overwritten with 65507 as soon as any
    ''' UDP listen port is met, so after StartService it reflects the last such port.
    ''' </summary>
    Private m_MaxMessageSize As Integer
    Private _ServiceName As String

    ''' <summary>
    ''' The local machine's configuration, found or created by computer name in StartService. It
    ''' supplies trace flags, base addresses and the listen ports that become endpoints.
    ''' </summary>
    Private _ComputerConfig As ComputerConfig

    ' certificate is needed to protect password during outbound connection negotiation
    Protected Shared _ServerCert As System.Security.Cryptography.X509Certificates.X509Certificate2
    ''' <summary>
    ''' XML key strings of _ServerCert, filled by CreateCert. The private one is set to empty
    ''' whenever key export fails, so an empty value marks a certificate that could not be used.
    ''' </summary>
    Private Shared _ServerCertPrivateKey As String
    Private Shared _ServerCertPublicKey As String

    Public ReadOnly Property ServiceName As String
        Get
            Return _ServiceName
        End Get
    End Property
    Public ReadOnly Property ComputerConfig As ComputerConfig
        Get
            Return _ComputerConfig
        End Get
    End Property
    Public ReadOnly Property MaxMessageSize As Integer
        Get
            Return m_MaxMessageSize
        End Get
    End Property
    Public ReadOnly Property ServiceHost As ServiceHost
        Get
            Return m_ServiceHost
        End Get
    End Property

    ''' <summary>
    ''' Builds and opens a WCF host with this object as the single service instance. It picks a
    ''' message size, starts tracing per service, adds throttling, debug and audit behaviors, then
    ''' adds one endpoint per base address of each usable listen port. Discovery and the server
    ''' certificate are added only when needed. Any failure is reported and rethrown; a host is
    ''' returned only once Open succeeds.
    ''' </summary>
    Public Function StartService(ServiceContractType As Type, ServiceName As String,
                                 clsMELRADEXComConfig As MELRADEXComConfig,
                                 Optional Extension As System.ServiceModel.IExtension(Of ServiceHostBase) = Nothing,
                                 Optional MaxMessageSize As Integer = 0, Optional UdpServiceContractType As Type = Nothing) As ServiceHost
        Const ThisMethod As String = ".StartService"

        Dim lIdx As Integer

        Dim clsHost As ServiceHost = Nothing
        Try

            ' Pushed before anything else and popped in Finally, so the trace stack stays balanced
            ' on success and on a rethrown error.
            lIdx = m_clsMELRADEX.MELRADEX_RoutinePush(ModuleName & ThisMethod, -2)
            _ServiceName = ServiceName
            ' Config is keyed by the local computer name, so every service on one machine reads
            ' the same ComputerConfig.
            _ComputerConfig = clsMELRADEXComConfig.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)

            ' A MaxMessageSize of 0 means use a default. A service whose name ends in
            ' "FileIOService" gets the IO buffer size, so it can carry larger file payloads; any
            ' other service gets the general default.
            If MaxMessageSize = 0 Then
                If ServiceName.EndsWith("FileIOService") Then
                    MaxMessageSize = clsMELRADEXComConfig.DefaultIOMaxBuffSize        'in case have to transfer a comtest.bin of 256kb   --large messages are a problem but larger internal buffer not making a difference
                Else
                    MaxMessageSize = clsMELRADEXComConfig.DefaultMaxBuffSize
                End If
            End If
            m_MaxMessageSize = MaxMessageSize

            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServiceName={0}, MaxMessageSize={1:n0}", ServiceName, MaxMessageSize), True, True)

            ' The config trace path is used only when no log folder is set yet, so an earlier
            ' setting wins and an empty TracePath changes nothing.
            If Len(ComputerConfig.TracePath) > 0 AndAlso Len(m_clsMELRADEX.cMELRADEXLog.LogFolder) = 0 Then
                ' only set this if not set earlier from command line or something else
                m_clsMELRADEX.cMELRADEXLog.LogFolder = ComputerConfig.TracePath
            End If

            ' Tracing is chosen by the service-name suffix. A full trace flag starts an unlimited
            ' log (third argument 0); a startup flag alone starts one capped at 1000 lines. The
            ' hub reads only startup flags, and other names start no log here.
            If ServiceName.EndsWith("FileIOService") Then
                'tracing for IO handled in FileIOAgent
                If ComputerConfig.TraceIO Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ComputerConfig.ServiceConfigsFlags And General.Flags32.TraceIOAgentStartup) <> General.Flags32.None Then
                    ' this one limited to 1000 lines if no other tracing is turned on
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXStatus") Then
                If ComputerConfig.TraceStatus Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ComputerConfig.ServiceConfigsFlags And General.Flags32.TraceStatusStartup) <> General.Flags32.None Then
                    ' this one limited to 1000 lines if no other tracing is turned on
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXFileJrnl") Then
                If ComputerConfig.TraceJournal Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ComputerConfig.ServiceConfigsFlags And General.Flags32.TraceJournalStartup) <> General.Flags32.None Then
                    ' this one limited to 1000 lines if no other tracing is turned on
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXHub") Then
                If (ComputerConfig.ServiceConfigsFlags And General.Flags32.TraceHubStartup) <> General.Flags32.None Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ComputerConfig.ServiceConfigsFlags And General.Flags32.TraceHubStartupLimit) <> General.Flags32.None Then
                    ' this one limited to 1000 lines if no other tracing is turned on
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If
            End If

            ' Passing Me makes this object the one instance serving every call, so its fields are
            ' shared by concurrent calls. Base addresses come from the config for this service
            ' name and debug mode.
            m_ServiceHost = New ServiceHost(Me, ComputerConfig.BaseAddresses(ServiceName, m_clsMELRADEX.DebugMode))

            ' Raises WCF's default throttles so many concurrent calls, instances and sessions are
            ' served before requests queue.
            Dim threadiness As New Description.ServiceThrottlingBehavior
            threadiness.MaxConcurrentCalls = 5000
            threadiness.MaxConcurrentInstances = 1000
            threadiness.MaxConcurrentSessions = 10000
            ' Must be added before Open; behaviors added after the host opens have no effect.
            m_ServiceHost.Description.Behaviors.Add(threadiness)

            ' In debug mode, exception details go back to clients in faults. An existing debug
            ' behavior is reused, because adding a second behavior of the same type to the keyed
            ' collection would throw.
            If m_clsMELRADEX.DebugMode Then
                Dim debug As Description.ServiceDebugBehavior = m_ServiceHost.Description.Behaviors.Find(Of Description.ServiceDebugBehavior)()
                If debug Is Nothing Then
                    debug = New Description.ServiceDebugBehavior
                    ' debug the server
                    debug.IncludeExceptionDetailInFaults = True
                    m_ServiceHost.Description.Behaviors.Add(debug)
                Else
                    debug.IncludeExceptionDetailInFaults = True
                End If

                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding endpoint for metadata exchange at " & "http://localhost:8000/" + ServiceName + "/mex", True, True)
                ' Publishes metadata over HTTP GET and a mex endpoint on a fixed local address
                ' built from ServiceName, only in debug mode.
                Dim metadata As New Description.ServiceMetadataBehavior
                metadata.HttpGetEnabled = True
                metadata.HttpGetUrl = New Uri("http://localhost:8000/" + ServiceName + "/mex")
                m_ServiceHost.Description.Behaviors.Add(metadata)

                m_ServiceHost.AddServiceEndpoint(GetType(Description.IMetadataExchange), ServiceModel.Description.MetadataExchangeBindings.CreateMexHttpBinding(), "http://localhost:8000/" + ServiceName + "/mex")
            End If

            ' Mono has no security audit (its behaviour throws NotImplementedException when the
            ' host opens), so there the host runs without it.
            If Not MonoTcpPortShare.IsMono Then
                ' Only failed message authentication and authorization are audited, into the
                ' Application log. SuppressAuditFailure keeps a failed audit write from failing
                ' the call.
                Dim audit As New Description.ServiceSecurityAuditBehavior
                audit.AuditLogLocation = AuditLogLocation.Application
                audit.MessageAuthenticationAuditLevel = AuditLevel.Failure
                audit.ServiceAuthorizationAuditLevel = AuditLevel.Failure
                audit.SuppressAuditFailure = True

                ' Any existing audit behavior is removed first, since the keyed behavior
                ' collection rejects a second one of the same type.
                m_ServiceHost.Description.Behaviors.Remove(Of Description.ServiceSecurityAuditBehavior)()
                m_ServiceHost.Description.Behaviors.Add(audit)
            End If

            ' Off Windows the SID stays empty and lError stays 0, so the error line is still
            ' logged, with code 0, when logging is active.
            Dim lError As Integer = 0
            ' The computer SID is logged only; advapi32 is there on Windows alone.
            Dim localMachineSid As String = If(Environment.OSVersion.Platform = PlatformID.Win32NT, m_clsMELRADEX.MELRADEX_GetLocalComputerSID(lError), "")
            If String.IsNullOrEmpty(localMachineSid) AndAlso m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error obtaining local machine SID - {0}", lError), True, True)
            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Local machine SID is: {0}", localMachineSid), True, True)
            ' Only the file-IO service looks for a listen port flagged AgentActive. Finding one
            ' turns on the discovery metadata per endpoint and the host-level discovery behavior
            ' further down.
            Dim anyFileIOAgentActive As Boolean = False
            If ServiceName.EndsWith("FileIOService") Then
                For Each ports As OutboundConnection In ComputerConfig.ListenPorts
                    If (ports.AgentConfigFlags And General.Flags32.AgentActive) <> General.Flags32.None Then
                        anyFileIOAgentActive = True
                        Exit For
                    End If
                Next
            End If

            ' Set when any endpoint ends up using ECDHEAndRSA; it decides below whether the server
            ' certificate is attached.
            Dim bWantsEncryption As Boolean = False
            For Each ports As OutboundConnection In ComputerConfig.ListenPorts
                With ports

                    ' UDP ports are served only by the file-IO service; every other service skips
                    ' them and makes no endpoint for them.
                    If (.BindingType = BindingTypes.WcfUdp) AndAlso (Not ServiceName.EndsWith("FileIOService")) Then
                        ' is a udp endpoint now and this is not the udp fileio service - keep going
                        Continue For
                    End If
                    ' Binding types not listed fall through the Select and get no endpoint.
                    Select Case ports.BindingType
                        Case BindingTypes.WcfNetTcp, BindingTypes.WcfHttp, BindingTypes.WcfUdp, BindingTypes.WcfIPCDuplex, BindingTypes.WcfBasicHttpS

                            ' UDP and IPC are forced to EncryptionTypes.Both. A port whose type is
                            ' None takes the connection default; any other port keeps its
                            ' configured type.
                            Dim lEncryptionType As EncryptionTypes = .EncryptionType
                            If ports.BindingType = BindingTypes.WcfUdp Then
                                'no security on udp until we solve throttle data capture
                                lEncryptionType = EncryptionTypes.Both
                                ' Overwrites the host-wide size, so the MaxMessageSize property
                                ' reports 65507 once a UDP port is seen, whatever was passed in.
                                m_MaxMessageSize = 65507
                            ElseIf ports.BindingType = BindingTypes.WcfIPCDuplex Then
                                'also, no security on ipc
                                lEncryptionType = EncryptionTypes.Both
                            ElseIf lEncryptionType = EncryptionTypes.None Then
                                lEncryptionType = ConnectionConfig.DefaultEncryptionType
                            End If
                            ' Each endpoint uses this local size: 65507 for UDP, otherwise the
                            ' size settled above, which a UDP port earlier in the list does not
                            ' change.
                            Dim lMaxMessageSize As Integer = If(ports.BindingType = BindingTypes.WcfUdp, 65507, MaxMessageSize)
                            If lEncryptionType = EncryptionTypes.ECDHEAndRSA Then bWantsEncryption = True

                            ' The endpoint path starts as the service name. UDP always uses the
                            ' one shared UDP file-IO service name.
                            Dim wcfBindingName As String = ServiceName
                            If .BindingType = BindingTypes.WcfUdp Then
                                ' this is a plain text service on udp endpoint
                                ' hardcode the udp service name of udp
                                ' so don't split into fileio and status.. until need to
                                wcfBindingName = clsMELRADEXComConfig.ServiceName_UdpFileIOService
                            End If
                            ' The product IDs listed keep the bare name. For any other product the
                            ' encryption enum's number is appended, so a service "X" whose
                            ' encryption value were 3 would listen at base address + "X3".
                            Select Case m_clsMELRADEX.MELRADEX_ProductId
                                Case MELRADEXCommon.ProductIds.FileMoverPlus, MELRADEXCommon.ProductIds.FileMover, MELRADEXCommon.ProductIds.FileMoverStandard,
                                     MELRADEXCommon.ProductIds.FileMoverEnterprise, MELRADEXCommon.ProductIds.FileMoverExpress
                                    'fall through
                                Case Else
                                    wcfBindingName &= CInt(lEncryptionType).ToString
                            End Select
                            ' One endpoint per base address of the port, each with a fresh
                            ' binding, so elements are never shared between endpoints.
                            For Each baseAddress As Uri In .BaseAddrList
                                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                                     m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Creating Endpoint: {0}", baseAddress.ToString & wcfBindingName) & vbNewLine & ports.ToString, True, True)

                                Dim binding As System.ServiceModel.Channels.Binding
                                ' The configured binding is wrapped in a CustomBinding so that
                                ' single elements can be read and replaced below.
                                binding = clsMELRADEXComConfig.CreateBinding(.BindingType, lEncryptionType, lMaxMessageSize, True, .TimeoutSeconds)
                                Dim customBinding As New ServiceModel.Channels.CustomBinding(binding)

                                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                    For Each bindingElement As System.ServiceModel.Channels.BindingElement In customBinding.Elements
                                        m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BindingElement Endpoint={0}, Type={1}, IsMessageEncodingBindingElement={2}",
                                                                                 baseAddress.ToString & wcfBindingName, bindingElement.GetType.ToString,
                                                                                 TypeOf bindingElement Is System.ServiceModel.Channels.MessageEncodingBindingElement), True, True)
                                    Next
                                End If

                                ' Lets the config adjust the custom binding for this binding type
                                ' and name before the encoder is wrapped.
                                clsMELRADEXComConfig.UpdateBinding(customBinding, ports.BindingType, wcfBindingName)

                                ' The first message encoder is replaced by a
                                ' CountingEncoderBindingElement wrapping it, tagged with host:port
                                ' and the binding name. binding then points at the custom binding
                                ' so the counting version is used. If no encoder element exists,
                                ' the original binding is used unchanged.
                                For elementIdx As Integer = 0 To customBinding.Elements.Count - 1
                                    If TypeOf customBinding.Elements(elementIdx) Is System.ServiceModel.Channels.MessageEncodingBindingElement Then
                                        Dim countEncoder As New CountingEncoderBindingElement(m_clsMELRADEX, customBinding.Elements(elementIdx), baseAddress.Authority, wcfBindingName, lMaxMessageSize)
                                        customBinding.Elements(elementIdx) = countEncoder
                                        binding = customBinding
                                        Exit For
                                    End If
                                Next

                                ' Only one contract is exposed. The contract is implemented by this class. 
                                If ports.BindingType <> BindingTypes.WcfUdp Then
                                    ' The full address is base address + binding name. The
                                    ' returned endpoint is kept so Mono listen URIs and discovery
                                    ' behaviors can be attached to it.
                                    Dim serviceEndpoint As Description.ServiceEndpoint = m_ServiceHost.AddServiceEndpoint(ServiceContractType, binding, baseAddress.ToString & wcfBindingName)
                                    ' Under Mono the hosts of this process share the configured port through MonoTcpPortShare.
                                    If ports.BindingType = BindingTypes.WcfNetTcp AndAlso MonoTcpPortShare.IsMono Then serviceEndpoint.ListenUri = MonoTcpPortShare.Register(m_ServiceHost, serviceEndpoint.Address.Uri)

                                    If ports.BindingType = BindingTypes.WcfIPCDuplex Then
                                        For Each apps As OutboundConnection In ComputerConfig.ListenPorts
                                            If (apps.AgentConfigFlags And General.Flags32.AgentActive) <> General.Flags32.None Then
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' Discovery metadata is added only for the file-IO service
                                    ' with an active agent port. Each non-UDP endpoint then
                                    ' carries an XML block describing this machine, the access
                                    ' name, port, binding, encryption, flags, version and product.
                                    If anyFileIOAgentActive Then

                                        Dim xRoot As New System.Xml.Linq.XElement("root")
                                        xRoot.Add(New System.Xml.Linq.XElement("LocalMachineSid", localMachineSid))
                                        xRoot.Add(New System.Xml.Linq.XElement("ComServerName", MachineName.LocalMachine.ComputerName))
                                        xRoot.Add(New System.Xml.Linq.XElement("AccessName", baseAddress.DnsSafeHost))
                                        xRoot.Add(New System.Xml.Linq.XElement("BindingType", CInt(ports.BindingType).ToString))
                                        xRoot.Add(New System.Xml.Linq.XElement("Port", ports.PortResolved.ToString))
                                        xRoot.Add(New System.Xml.Linq.XElement("EncryptionType", CInt(ports.EncryptionTypeResolved).ToString))
                                        xRoot.Add(New System.Xml.Linq.XElement("ServiceConfigFlags", CInt(ComputerConfig.ServiceConfigsFlags).ToString))
                                        xRoot.Add(New System.Xml.Linq.XElement("AssemblyVersion", m_clsMELRADEX.AssemblyVersion))
                                        xRoot.Add(New System.Xml.Linq.XElement("ProductId", CType(m_clsMELRADEX.MELRADEX_ProductId, Integer).ToString))
                                        xRoot.Add(New System.Xml.Linq.XElement("AgentConfigFlags", CInt(ports.AgentConfigFlags).ToString))

                                        ' The XML goes into the endpoint's discovery extensions,
                                        ' with a scope naming this computer, so discovery clients
                                        ' can filter by machine.
                                        Dim melradexExtensions As New System.ServiceModel.Discovery.EndpointDiscoveryBehavior
                                        melradexExtensions.Extensions.Add(xRoot)
                                        melradexExtensions.Scopes.Add(New System.Uri("http://MELRADEXServiceBase." & MachineName.LocalMachine.ComputerName))

                                        ' should announce if incoming endpoint

                                        If (ports.AgentConfigFlags And General.Flags32.AgentActive) <> General.Flags32.None OrElse ports.BindingType = BindingTypes.WcfIPCDuplex Then
                                            ' Active agent ports and IPC ports are published for
                                            ' discovery. Other ports get the same behavior with
                                            ' Enabled False, which keeps them out of discovery
                                            ' results.
                                            melradexExtensions.Enabled = True
                                            serviceEndpoint.Behaviors.Add(melradexExtensions)
                                            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                                            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Added discovery behavior for AccessName={0}, BindingType={1}, Port={2}, EncryptionType={3}",
                                                                                    baseAddress.DnsSafeHost, ports.BindingType, ports.PortResolved, ports.EncryptionTypeResolved), True, True)
                                        Else
                                            melradexExtensions.Enabled = False
                                            serviceEndpoint.Behaviors.Add(melradexExtensions)
                                            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                                            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Disabling discovery behavior for AccessName={0}, BindingType={1}, Port={2}, EncryptionType={3}",
                                                                                    baseAddress.DnsSafeHost, ports.BindingType, ports.PortResolved, ports.EncryptionTypeResolved), True, True)
                                        End If

                                    End If
                                Else
                                    ' UDP endpoints use the separate UDP contract type, so
                                    ' StartService needs UdpServiceContractType whenever a UDP
                                    ' port reaches this branch.
                                    m_ServiceHost.AddServiceEndpoint(UdpServiceContractType, binding, baseAddress.ToString & wcfBindingName)
                                End If
                            Next


                    End Select

                End With
            Next

            ' Anonymous Windows logons are accepted, and group membership is not loaded into the
            ' caller's identity.
            m_ServiceHost.Credentials.WindowsAuthentication.AllowAnonymousLogons = True
            m_ServiceHost.Credentials.WindowsAuthentication.IncludeWindowsGroups = False

            ' The server certificate is attached only when some endpoint uses ECDHEAndRSA.
            ' ServerCert is whatever CreateCert left, so CreateCert must run first or the
            ' certificate is Nothing.
            If bWantsEncryption Then

                m_ServiceHost.Credentials.ServiceCertificate.Certificate = ServerCert

                ' Issued-token certificates are not chain-validated or checked for revocation. The
                ' trusted store location is set to LocalMachine as well.
                m_ServiceHost.Credentials.IssuedTokenAuthentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.None
                m_ServiceHost.Credentials.IssuedTokenAuthentication.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.NoCheck

                'this does not bite us since we are technically acting as the client.   The service side needs to call ServiceCertificate.SetCertificate first
                m_ServiceHost.Credentials.IssuedTokenAuthentication.TrustedStoreLocation = System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine

                m_clsMELRADEX.cMELRADEXLog.InsertMsg("Credentials.ServiceCertificate.Certificate set", True, True)

            End If

            ' The host gets a discovery behavior, one UDP announcement endpoint and a UDP
            ' discovery endpoint. This lets the per-endpoint behaviors above be announced and
            ' found by probes.
            If anyFileIOAgentActive Then
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding discovery behavior to host.", True, True)

                Dim discover As New System.ServiceModel.Discovery.ServiceDiscoveryBehavior
                m_ServiceHost.Description.Behaviors.Add(discover)

                ' must have at least one announcement endpoint per host
                Dim announcementEndpoint = New System.ServiceModel.Discovery.UdpAnnouncementEndpoint()
                discover.AnnouncementEndpoints.Add(announcementEndpoint)

                ' add a new udp discovery endpoint
                ServiceHost.Description.Endpoints.Add(New System.ServiceModel.Discovery.UdpDiscoveryEndpoint())
            End If

            ' An optional extension is attached before Open, so it is in place when the host
            ' starts.
            If Extension IsNot Nothing Then m_ServiceHost.Extensions.Add(Extension)
            ' Opening starts every endpoint and fires the Opening and Opened handlers. A bind or
            ' config error goes to the Catch and is rethrown.
            m_ServiceHost.Open()
            ' Assigned only after Open succeeds. Since the Catch rethrows, the Return below is
            ' reached only with an open host.
            clsHost = m_ServiceHost

        Catch exp As Exception
            ' The error is reported first; the bare Throw then rethrows the original exception
            ' unchanged.
            m_clsMELRADEX.MELRADEX_DebugNotify(exp, "", MsgBoxStyle.Critical)
            Throw

        Finally
            m_clsMELRADEX.MELRADEX_RoutinePop(lIdx)

        End Try

        Return clsHost

    End Function

    ''' <summary>
    ''' Turns on all WCF performance counters by writing the diagnostic setting into the running
    ''' exe's config file. The change applies from the next time that config is loaded.
    ''' </summary>
    Protected Sub EnablePerformanceCounters()
        Const ThisMethod As String = ".EnablePerformanceCounters"

        Dim lIdx As Integer

        Try

            lIdx = m_clsMELRADEX.MELRADEX_RoutinePush(ModuleName & ThisMethod, -2)
            ' Opens the exe's own config at ConfigurationUserLevel.None, so the write needs access
            ' to the application's config file.
            Dim configuration As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None)

            ' get the system.serviceModel section group
            Dim serviceModelGroup As System.ServiceModel.Configuration.ServiceModelSectionGroup = System.ServiceModel.Configuration.ServiceModelSectionGroup.GetSectionGroup(configuration)

            serviceModelGroup.Diagnostic.PerformanceCounters = System.ServiceModel.Diagnostics.PerformanceCounterScope.All
            configuration.Save()

        Catch exp As Exception
            ' Failures are reported and swallowed, so callers continue without counters.
            m_clsMELRADEX.MELRADEX_DebugNotify("Performance Counters may be corrupted. ", MsgBoxStyle.Critical, True)
        Finally
            m_clsMELRADEX.MELRADEX_RoutinePop(lIdx)

        End Try

    End Sub

    ''' <summary>
    ''' Each lifecycle handler sets LogTaskId to the service name before writing, so its line is
    ''' tagged with the host it came from.
    ''' </summary>
    Private Sub m_ServiceHost_Closed(sender As Object, e As System.EventArgs) Handles m_ServiceHost.Closed
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closed", True, True)
    End Sub
    Private Sub m_ServiceHost_Closing(sender As Object, e As System.EventArgs) Handles m_ServiceHost.Closing
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closing", True, True)
    End Sub
    ''' <summary>
    ''' A fault is reported as an error-severity service exception through the same notice path as
    ''' startup errors, not just written to the log.
    ''' </summary>
    Private Sub m_ServiceHost_Faulted(sender As Object, e As System.EventArgs) Handles m_ServiceHost.Faulted
        m_clsMELRADEX.LogTaskId = ServiceName
        Dim exp As New MELRADEXException(m_clsMELRADEX, True, Nothing, 0, String.Format("m_ServiceHost_Faulted ServiceName={0}", ServiceName), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
        m_clsMELRADEX.MELRADEX_DebugNotify(exp, "", MsgBoxStyle.Critical)
    End Sub
    Private Sub m_ServiceHost_Opened(sender As Object, e As System.EventArgs) Handles m_ServiceHost.Opened
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opened", True, True)
    End Sub
    Private Sub m_ServiceHost_Opening(sender As Object, e As System.EventArgs) Handles m_ServiceHost.Opening
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opening", True, True)
    End Sub


    ''' <summary>
    ''' Logs messages that match no operation, plus the sender's type when there is one.
    ''' </summary>
    Private Sub m_ServiceHost_UnknownMessageReceived(sender As Object, e As ServiceModel.UnknownMessageReceivedEventArgs) Handles m_ServiceHost.UnknownMessageReceived
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_UnknownMessageReceived " & e.Message.ToString, True, True)
        If sender IsNot Nothing Then m_clsMELRADEX.cMELRADEXLog.InsertMsg("sender.GetType=" & sender.GetType.ToString, True, True)
    End Sub

    ''' <summary>
    ''' Shared by every service in the process; set only by CreateCert.
    ''' </summary>
    Protected Shared ReadOnly Property ServerCert As System.Security.Cryptography.X509Certificates.X509Certificate2
        Get
            Return _ServerCert
        End Get
    End Property
    Protected Shared Property ServerCertPrivateKey As String
        Get
            Return _ServerCertPrivateKey
        End Get
        Set(value As String)
            _ServerCertPrivateKey = value
        End Set
    End Property
    Protected Shared Property ServerCertPublicKey As String
        Get
            Return _ServerCertPublicKey
        End Get
        Set(value As String)
            _ServerCertPublicKey = value
        End Set
    End Property
    ''' <summary>
    ''' Finds or creates the machine's server certificate, keeps the copy with the latest expiry,
    ''' and caches its public and private keys as XML. It tries up to three passes. A certificate
    ''' whose keys cannot be read is deleted from the LocalMachine personal store and the next pass
    ''' tries again; the last pass throws. The outer Catch logs that error and clears the private
    ''' key instead of passing it on.
    ''' </summary>
    Public Shared Sub CreateCert(ByVal clsMELRADEX As MELRADEXCommon)
        Dim lIdx As Integer
        ' Created before the Try and disposed in Finally on every path.
        Dim cLicLib As New MELRADEXLicenseLib4.MELRADEXLicense(clsMELRADEX)
        Try
            lIdx = clsMELRADEX.MELRADEXEnter("MELRADEXServiceBase.CreateCert", MELRADEXCommon.EnterExitTraceLevels.Normal)

            'must have one admin to create this
            Const sPublicKeyName As String = "SureSyncSSL"

            ' Cleared first, so an empty private key after this Sub means no usable certificate
            ' was obtained.
            ServerCertPrivateKey = ""
            Const maxTries = 3
            For count As Integer = 1 To maxTries
                ' Each pass searches the LocalMachine stores again by the exact subject name, so a
                ' certificate deleted on an earlier pass is no longer found.
                Dim certCol As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = MELRADEXLicenseLib4.CertificateCreator.FindCerts(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, String.Format("CN={0}, O=BravaDor", sPublicKeyName), System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName)
                _ServerCert = Nothing
                If certCol IsNot Nothing Then
                    ' Of several matches, the one with the latest NotAfter wins. For example, with
                    ' expiries in two and ten years, the ten-year one is kept.
                    Dim currentMaxExpire As DateTime = New DateTime(1900, 1, 1)
                    For Each cert As System.Security.Cryptography.X509Certificates.X509Certificate2 In certCol
                        If cert.NotAfter > currentMaxExpire Then
                            _ServerCert = cert
                            currentMaxExpire = cert.NotAfter
                        End If
                    Next
                End If

                ' With no match, a self-signed certificate is created in local-machine storage,
                ' valid from two days back to twenty years ahead, which allows for clock skew.
                If _ServerCert Is Nothing Then
                    ServerCertPublicKey = ""
                    _ServerCert = MELRADEXLicenseLib4.CertificateCreator.CreateSelfSignCertificate(New System.Security.Cryptography.X509Certificates.X500DistinguishedName(String.Format("CN={0}, O=BravaDor", sPublicKeyName)),
                                                                        DateTime.UtcNow.AddDays(-2), DateTime.UtcNow.AddYears(20),
                                                                        MELRADEXLicenseLib4.CertificateCreator.CertStoreLocations.LocalMachineP81, "BravaDor SSL")
                End If
                ' Set just before a rethrow, so the Finally below neither deletes the certificate
                ' nor throws a second exception.
                Dim throwIfError As Boolean = False
                Try
                    ' The public key is exported first; the private key is checked next.
                    ServerCertPublicKey = ServerCert.PublicKey.Key.ToXmlString(False)
                    ' On the first pass a missing private key causes a 2-second wait. count is
                    ' bumped to 2 and the loop's Next makes it 3, so the retry after the pause is
                    ' the last pass.
                    If ServerCert.PrivateKey Is Nothing Then
                        If count = 1 Then
                            'e.g. found no private key at root/personal
                            count += 1
                            System.Threading.Thread.Sleep(2000)
                            Continue For
                        End If
                    End If
                    ' Exported with private parameters; a key that cannot be exported throws and
                    ' lands in the Catch below.
                    ServerCertPrivateKey = ServerCert.PrivateKey.ToXmlString(True)

                    'ok
                    Exit For

                Catch exc As Exception
                    ' The error is recorded and the private key cleared. Only on the last pass is
                    ' it rethrown; earlier passes fall to Finally, which deletes the certificate.
                    MELRADEX_AssertErrAttach(exc, "", "")
                    ServerCertPrivateKey = ""
                    If count > 2 Then
                        throwIfError = True
                        Throw
                    End If

                Finally
                    ' Runs after every pass, including the early Continue For. A certificate
                    ' missing either key string is removed so the next pass finds or creates
                    ' another. On the last pass it throws instead.
                    If _ServerCert IsNot Nothing AndAlso Not throwIfError Then
                        If Len(ServerCertPrivateKey) = 0 OrElse Len(ServerCertPublicKey) = 0 Then
                            If count > 2 Then
                                Throw New ApplicationException("Unable to create required SureSyncSSL certificate. ")
                            End If
                            'bad cert - delete it - quickly
                            Dim store As System.Security.Cryptography.X509Certificates.X509Store = Nothing
                            Try
                                ' OpenExistingOnly stops the store from being created. A failed
                                ' removal is only logged, and _ServerCert is still cleared so the
                                ' next pass searches again.
                                store = New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
                                store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite Or System.Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
                                store.Remove(ServerCert)

                            Catch exc As Exception
                                MELRADEX_AssertErrAttach(exc, "Unable to delete problem certificate. ", "")
                            Finally
                                _ServerCert = Nothing
                                If store IsNot Nothing Then store.Close()
                            End Try
                        End If
                    End If

                End Try
            Next

        Catch e As Exception
            ' Any error, including the third-pass throws, is logged rather than rethrown. The
            ' caller learns of failure only through an empty ServerCertPrivateKey.
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, e, "")
            ServerCertPrivateKey = ""
        Finally
            cLicLib.Dispose()
            cLicLib = Nothing
            clsMELRADEX.MELRADEXExit(lIdx)

        End Try

    End Sub
End Class

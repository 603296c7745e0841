Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports DorleTra

''' <summary>
''' The configuration of this computer's services and of the connections to other computers'
''' services, kept in an XML database (a DBAgentConfig data set written to XMLDatabaseFile).
''' </summary>
Public Class MELRADEXComConfig

    Public Const ServiceName_StatusService As String = "MELRADEXStatus"
    Public Const ServiceName_JrnlService As String = "MELRADEXFileJrnl"
    Public Const ServiceName_FileIOService As String = "FileIOService"
    Public Const ServiceName_UdpFileIOService As String = "UdpFileIOService"

    ''' <summary>Largest message of the status and journal services.</summary>
    Public Const DefaultMaxBuffSize As Integer = 65536
    ''' <summary>Largest message of the file-IO service (a 256 KB block and its header).</summary>
    Public Const DefaultIOMaxBuffSize As Integer = 262144 + 65536
    Public Const DefaultTCPPort As Integer = 8730
    Public Const DefaultHttpPort As Integer = 8731
    Public Const DBSchemaVersion As Integer = 1

    ''' <summary>The XML database of this computer.</summary>
    Public Shared Property XMLDatabaseFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MELRADEX", "MELRADEXComConfig.xml")

    Private ReadOnly m_clsMELRADEX As MELRADEXCommon
    Private ReadOnly m_Lock As New Object
    Private m_DB As New DBAgentConfig

    Public Property ProductId As MELRADEXCommon.ProductIds
    Public ReadOnly Property DBConfigLoaded As Boolean
    ''' <summary>Set by the status monitor (021) when the configuration window or the GUI reads the local configuration.</summary>
    Public Property ForLocalConfigUtility As Boolean

    Public Sub New(clsMELRADEX As MELRADEXCommon, Optional ProductId As MELRADEXCommon.ProductIds = MELRADEXCommon.ProductIds.None)
        m_clsMELRADEX = clsMELRADEX
        Me.ProductId = ProductId
        ReadXMLDatabase()
    End Sub

    ''' <summary>
    ''' (Re)reads the XML database. A service (IsService) also makes sure that this computer has
    ''' a configuration of its own, and CreateFile writes it when the file is missing.
    ''' </summary>
    Public Sub InitServiceConfig2(IsService As Boolean, Optional CreateFile As Boolean = False)
        ReadXMLDatabase()
        If IsService Then FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
        If CreateFile AndAlso Not File.Exists(XMLDatabaseFile) Then WriteXMLDatabase()
    End Sub

    Private Sub ReadXMLDatabase()
        SyncLock m_Lock
            Dim DB As New DBAgentConfig
            If File.Exists(XMLDatabaseFile) Then
                DB.ReadXml(XMLDatabaseFile, XmlReadMode.IgnoreSchema)
                DB.AcceptChanges()
                _DBConfigLoaded = True
            End If
            m_DB = DB
        End SyncLock
    End Sub

    Public Sub WriteXMLDatabase()
        SyncLock m_Lock
            Directory.CreateDirectory(Path.GetDirectoryName(XMLDatabaseFile))
            Dim TempFile As String = XMLDatabaseFile & ".tmp"
            m_DB.WriteXml(TempFile, XmlWriteMode.IgnoreSchema)
            If File.Exists(XMLDatabaseFile) Then File.Delete(XMLDatabaseFile)
            File.Move(TempFile, XMLDatabaseFile)
            m_DB.AcceptChanges()
            _DBConfigLoaded = True
        End SyncLock
    End Sub

    Public ReadOnly Property DBHasChanges As Boolean
        Get
            SyncLock m_Lock
                Return m_DB.HasChanges
            End SyncLock
        End Get
    End Property

    Public Function CloneConfigDataset() As DBAgentConfig
        SyncLock m_Lock
            Dim Copy As New DBAgentConfig
            Copy.Merge(m_DB)
            Return Copy
        End SyncLock
    End Function

    ''' <summary>
    ''' The part of this configuration that the named computers need, as the XML of a
    ''' DBAgentConfig (what an agent's MergeConfig takes): their services, the connections to
    ''' them and the routes between them. AgentReg1 and AgentReg2 are the receiving agent's login
    ''' (ServerItem.AgentReg1S / AgentReg2S); the configuration holds no login, so none is written.
    ''' </summary>
    Public Function CloneDBtoXML(AgentReg1 As String, AgentReg2 As String, ComputerNames As IEnumerable(Of String)) As String
        Dim Names As New HashSet(Of String)(ComputerNames, StringComparer.OrdinalIgnoreCase)
        Dim Copy As DBAgentConfig = CloneConfigDataset()
        For Each Service In Copy.ServiceConfigs.Where(Function(s) Not Names.Contains(s.ComputerName)).ToList
            Service.Delete()
        Next
        ValidateConfigDB(Copy)
        Copy.AcceptChanges()
        Using Writer As New StringWriter
            Copy.WriteXml(Writer, XmlWriteMode.IgnoreSchema)
            Return Writer.ToString
        End Using
    End Function

    ''' <summary>Puts a whole new configuration in place of this one.</summary>
    Public Sub ReplaceDataset(NewConfig As DBAgentConfig)
        SyncLock m_Lock
            Dim DB As New DBAgentConfig
            DB.Merge(NewConfig)
            m_DB = DB
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks that a request naming ComputerName really comes from that computer: the sender's
    ''' address must be one of the computer's configured send addresses or one that its name
    ''' resolves to (a loopback address only for this computer). Throws when it is not.
    ''' </summary>
    Public Sub ValidateSendersIPAddress(ComputerName As String, SenderIPAddress As String)
        Dim Sender As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(SenderIPAddress, Sender) Then
            If Net.IPAddress.IsLoopback(Sender) Then
                If String.Compare(ComputerName, MachineName.LocalMachine.ComputerName, True) = 0 Then Return
            Else
                Dim Configured As String = ""
                SyncLock m_Lock
                    Dim Row = FindServiceRow(ComputerName)
                    If Row IsNot Nothing Then Configured = Row.SendIPAddress
                End SyncLock
                For Each Address As String In Configured.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Allowed As Net.IPAddress = Nothing
                    If Net.IPAddress.TryParse(Address, Allowed) AndAlso Allowed.Equals(Sender) Then Return
                Next
                Try
                    If Net.Dns.GetHostAddresses(ComputerName).Contains(Sender) Then Return
                Catch ex As Net.Sockets.SocketException
                    ' an unknown name: falls through to the refusal
                End Try
            End If
        End If
        Throw New MELRADEXException(m_clsMELRADEX, Nothing, 0,
                                    String.Format("The request from {0} does not come from an address of {1}. ", SenderIPAddress, ComputerName),
                                    MELRADEXCommon.EventSeverity.Event_AppFail, MELRADEXCommon.EventCategory.MachineAuthentication)
    End Sub

    ''' <summary>
    ''' Drops from a configuration the rows that point at rows it does not hold: connections
    ''' (AgentConfigs) of missing services and routes (AgentConnections) between missing ones.
    ''' </summary>
    Public Sub ValidateConfigDB(Config As DBAgentConfig)
        Dim Services As New HashSet(Of Guid)(From s In Config.ServiceConfigs Where s.RowState <> DataRowState.Deleted Select s.ServiceConfigId)
        For Each Agent In Config.AgentConfigs.Where(Function(a) a.RowState <> DataRowState.Deleted AndAlso Not Services.Contains(a.ServiceConfigId)).ToList
            Agent.Delete()
        Next
        Dim Agents As New HashSet(Of Guid)(From a In Config.AgentConfigs Where a.RowState <> DataRowState.Deleted Select a.AgentConfigId)
        For Each Route In Config.AgentConnections.Where(Function(c) c.RowState <> DataRowState.Deleted AndAlso
                                                           Not (Services.Contains(c.SourceServiceConfigId) AndAlso Services.Contains(c.DestServiceConfigId) AndAlso
                                                                Services.Contains(c.RouteServiceConfigId) AndAlso Agents.Contains(c.RouteAgentConfigId))).ToList
            Route.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Takes the rows of another configuration into this one: rows with a known key replace
    ''' the current ones, new rows are added. Source names the sender (for the log).
    ''' </summary>
    Public Sub MergeConfiguration(Config As DBAgentConfig, Source As String)
        Dim Changes As List(Of String) = Nothing
        UpdateConfiguration(Config, Changes)
        If m_clsMELRADEX IsNot Nothing AndAlso m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Configuration from {0}: {1}", Source, String.Join(", ", Changes)), True, True)
        End If
    End Sub

    ''' <summary>
    ''' As MergeConfiguration; ConfigChanges lists each row taken ("table key").
    ''' </summary>
    Public Sub UpdateConfiguration(Config As DBAgentConfig, ByRef ConfigChanges As List(Of String))
        ConfigChanges = New List(Of String)
        SyncLock m_Lock
            For Each Table As DataTable In Config.Tables
                For Each Row As DataRow In Table.Rows
                    If Row.RowState = DataRowState.Deleted Then Continue For
                    Dim Target As DataTable = m_DB.Tables(Table.TableName)
                    Dim Current As DataRow = Target.Rows.Find(Row(Target.PrimaryKey(0).ColumnName))
                    If Current Is Nothing Then
                        Target.ImportRow(Row)
                        Dim Imported As DataRow = Target.Rows(Target.Rows.Count - 1)
                        If Imported.RowState = DataRowState.Unchanged Then Imported.SetAdded()
                    ElseIf Not Current.ItemArray.SequenceEqual(Row.ItemArray) Then
                        Current.ItemArray = Row.ItemArray
                    Else
                        Continue For
                    End If
                    ConfigChanges.Add(Table.TableName & " " & Row(Target.PrimaryKey(0).ColumnName).ToString)
                Next
            Next
        End SyncLock
    End Sub

    Private Function FindServiceRow(ComputerName As String) As DBAgentConfig.ServiceConfigsRow
        Return (From s In m_DB.ServiceConfigs Where s.RowState <> DataRowState.Deleted AndAlso
                String.Compare(s.ComputerName, ComputerName, True) = 0 Select s).FirstOrDefault
    End Function

    ''' <summary>
    ''' The configuration of the named computer. A computer without one gets a new entry that
    ''' listens on the default TCP connection.
    ''' </summary>
    Public Function FindOrCreateComputerConfig(ComputerName As String) As ComputerConfig
        SyncLock m_Lock
            Dim Row = FindServiceRow(ComputerName)
            If Row Is Nothing Then Row = AddServiceRow(ComputerName, "", 0, BindingTypes.WcfNetTcp, EncryptionTypes.None, 0, 0)
            Return New ComputerConfig(Row)
        End SyncLock
    End Function

    Public Function ReloadComputerConfig(ComputerName As String) As ComputerConfig
        ReadXMLDatabase()
        Return FindOrCreateComputerConfig(ComputerName)
    End Function

    ''' <summary>
    ''' The configuration of the named computer; one that has none gets an entry with one
    ''' connection of the given binding, encryption and port (0: the binding's default port).
    ''' </summary>
    Public Function FindOrCreateServiceConfig(ComputerName As String, AccessName As String, Flags As Integer,
                                              Optional BindingType As BindingTypes = BindingTypes.WcfNetTcp,
                                              Optional EncryptionType As EncryptionTypes = EncryptionTypes.None,
                                              Optional Port As Integer = 0,
                                              Optional ServiceConfigsFlags As Integer = 0) As ServiceConfig
        SyncLock m_Lock
            Dim Row = FindServiceRow(ComputerName)
            If Row Is Nothing Then Row = AddServiceRow(ComputerName, AccessName, Flags, BindingType, EncryptionType, Port, ServiceConfigsFlags)
            Return New ServiceConfig(Row)
        End SyncLock
    End Function

    Private Function AddServiceRow(ComputerName As String, AccessName As String, Flags As Integer, BindingType As BindingTypes,
                                   EncryptionType As EncryptionTypes, Port As Integer, ServiceConfigsFlags As Integer) As DBAgentConfig.ServiceConfigsRow
        Dim Row = m_DB.ServiceConfigs.NewServiceConfigsRow
        Row.ServiceConfigId = Guid.NewGuid
        Row.ComputerName = ComputerName
        Row.Flags = Flags
        Row.ServiceConfigsFlags = ServiceConfigsFlags
        Row.AlterDate = DateTime.UtcNow
        Row.SystemLimitPercentOfNet = 1.0#
        m_DB.ServiceConfigs.AddServiceConfigsRow(Row)

        Dim Agent = m_DB.AgentConfigs.NewAgentConfigsRow
        Agent.AgentConfigId = Guid.NewGuid
        Agent.ServiceConfigId = Row.ServiceConfigId
        Agent.AccessName = If(AccessName, "")
        Agent.BindingType = BindingType
        Agent.EncryptionType = EncryptionType
        Agent.PortNumber = Port
        Agent.AlterDate = DateTime.UtcNow
        Agent.LimitPercentOfNet = 1.0#
        m_DB.AgentConfigs.AddAgentConfigsRow(Agent)
        Return Row
    End Function

    Public Function ServiceConfigList() As List(Of ServiceConfig)
        SyncLock m_Lock
            Return (From s In m_DB.ServiceConfigs Where s.RowState <> DataRowState.Deleted Select New ServiceConfig(s)).ToList
        End SyncLock
    End Function

    Friend Shared Function DefaultPort(BindingType As BindingTypes) As Integer
        Select Case BindingType And Not (BindingTypes.Inbound Or BindingTypes.Outbound)
            Case BindingTypes.WcfHttp, BindingTypes.WcfBasicHttpS
                Return DefaultHttpPort
            Case Else
                Return DefaultTCPPort
        End Select
    End Function

    Friend Shared Function UriScheme(BindingType As BindingTypes) As String
        Select Case BindingType And Not (BindingTypes.Inbound Or BindingTypes.Outbound)
            Case BindingTypes.WcfHttp : Return "http"
            Case BindingTypes.WcfBasicHttpS : Return "https"
            Case BindingTypes.WcfIPCDuplex : Return "net.pipe"
            Case BindingTypes.WcfUdp : Return "soap.udp"
            Case Else : Return "net.tcp"
        End Select
    End Function

    ''' <summary>
    ''' The binding of a service endpoint (IsService) or of a client's channel to it. Both ends
    ''' build it from the same values, so they match.
    ''' </summary>
    Public Function CreateBinding(BindingType As BindingTypes, EncryptionType As EncryptionTypes, MaxMessageSize As Integer,
                                  IsService As Boolean, Optional TimeoutSeconds As Integer = 0) As Binding
        If EncryptionType = EncryptionTypes.None Then EncryptionType = ConnectionConfig.DefaultEncryptionType
        Dim Secure As Boolean = (EncryptionType = EncryptionTypes.ECDHEAndRSA)
        Dim Result As Binding
        Select Case BindingType And Not (BindingTypes.Inbound Or BindingTypes.Outbound)
            Case BindingTypes.WcfHttp
                Dim Http As New WSDualHttpBinding(If(Secure, WSDualHttpSecurityMode.Message, WSDualHttpSecurityMode.None))
                If Secure Then Http.Security.Message.ClientCredentialType = MessageCredentialType.None
                Http.MaxReceivedMessageSize = MaxMessageSize
                SetQuotas(Http.ReaderQuotas, MaxMessageSize)
                Result = Http
            Case BindingTypes.WcfBasicHttpS
                Dim Https As New BasicHttpBinding(BasicHttpSecurityMode.Transport)
                Https.MaxReceivedMessageSize = MaxMessageSize
                Https.MaxBufferSize = MaxMessageSize
                SetQuotas(Https.ReaderQuotas, MaxMessageSize)
                Result = Https
            Case BindingTypes.WcfIPCDuplex
                Dim Pipe As New NetNamedPipeBinding(NetNamedPipeSecurityMode.None)
                Pipe.MaxReceivedMessageSize = MaxMessageSize
                Pipe.MaxBufferSize = MaxMessageSize
                SetQuotas(Pipe.ReaderQuotas, MaxMessageSize)
                Result = Pipe
            Case BindingTypes.WcfUdp
                Result = CreateUdpBinding(MaxMessageSize)
            Case Else
                Dim Tcp As New NetTcpBinding(If(Secure, SecurityMode.Message, SecurityMode.None))
                If Secure Then Tcp.Security.Message.ClientCredentialType = MessageCredentialType.None
                Tcp.MaxReceivedMessageSize = MaxMessageSize
                Tcp.MaxBufferSize = MaxMessageSize
                SetQuotas(Tcp.ReaderQuotas, MaxMessageSize)
                Result = Tcp
        End Select
        If TimeoutSeconds > 0 Then
            Result.OpenTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
            Result.SendTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
            Result.CloseTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
        End If
        ' Subscriptions stay open between publishes: an idle session is not dropped.
        Result.ReceiveTimeout = TimeSpan.MaxValue
        Return Result
    End Function

    ''' <summary>
    ''' Apart from CreateBinding because UdpBinding's assembly (System.ServiceModel.Channels) does
    ''' not exist under Mono: there only this method fails, when a UDP endpoint is configured.
    ''' </summary>
    Private Shared Function CreateUdpBinding(MaxMessageSize As Integer) As Binding
        Dim Udp As New UdpBinding
        Udp.MaxReceivedMessageSize = MaxMessageSize
        SetQuotas(Udp.ReaderQuotas, MaxMessageSize)
        Return Udp
    End Function

    Private Shared Sub SetQuotas(Quotas As System.Xml.XmlDictionaryReaderQuotas, MaxMessageSize As Integer)
        Quotas.MaxArrayLength = MaxMessageSize
        Quotas.MaxStringContentLength = MaxMessageSize
        Quotas.MaxBytesPerRead = MaxMessageSize
    End Sub

    ''' <summary>
    ''' Names a custom binding after its endpoint, so that both ends of an endpoint agree on it.
    ''' </summary>
    Public Sub UpdateBinding(Binding As CustomBinding, BindingType As BindingTypes, BindingName As String)
        Binding.Name = BindingName
        Binding.Namespace = "http://vendor.example/" & UriScheme(BindingType)
    End Sub

End Class

' Wraps one row of the Servers table together with an in-memory ServerInfo snapshot (m_SvrInfo),
' and exposes the row's columns, flag bits, listen configurations and outgoing connections as
' bindable properties that raise PropertyChanged. The constructor either builds and adds a new row
' or adopts an existing one. UseServer later queries the machine through a ComServiceItem, stores
' the answer in m_SvrInfo and copies it into the row through CopySvrInfoToRecord. During these
' server-info updates, Security2 is recomputed from the row columns after they are written. Before
' the data set is committed, PrepareForWrite stamps the row and its AgentConfig and ConnectionItem
' children, while RejectChanges and DeleteServer undo or remove the same group of rows.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports QuaroTo.DBServers
Imports QuaroTo.MELRADEXServerSet
Imports PelneVex
Imports PelneVex.WinAPIs
Imports PelneVex.MFTEnums
Imports PelneVex.MELRADEXEnums
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib
Imports MELRADEXComServiceSetLib.ComServiceSet
Imports MELRADEXComConfigLib
Imports MELRADEXLicenseLib4
Imports System.Text
Imports BindingTypes = MELRADEXComConfigLib.BindingTypes
Imports EncryptionTypes = MELRADEXComConfigLib.EncryptionTypes

Public Class MELRADEXServerItem
  Implements IDisposable, ComponentModel.INotifyPropertyChanged

  ''' <summary>
  ''' The constructor appends "[ServerId,ServerName]" to this name, so every routine-stack entry
  ''' identifies the instance, e.g. "MELRADEXServerItem[7,FS1].UseServer".
  ''' </summary>
  Dim ModuleName As String = "MELRADEXServerItem"

  Dim m_ServerId As Integer
  ''' <summary>
  ''' Snapshot of what is known about the machine; an SV_Type of 0 means the information has not
  ''' been read yet, and NetType packs the network type into the high 16 bits and the subtype into
  ''' the low 16 bits.
  ''' </summary>
  Dim m_SvrInfo As ServerInfo
  ''' <summary>
  ''' Set when UseServer fails or through the ServerVoid property; _ServerVoidReason holds the
  ''' matching exception.
  ''' </summary>
  Dim m_ServerVoid As Boolean
  ''' <summary>
  ''' Cache filled lazily by the ComService property; the AgentRunning setter and DeleteServer set
  ''' it back to Nothing.
  ''' </summary>
  Friend m_ComService As ComServiceItem
  ''' <summary>
  ''' Supplies the ComServiceSet used by ComService and DeleteServer, the FindServer lookup used by
  ''' UseServer, and the Dispatcher used by DeleteAllAgentConfigs.
  ''' </summary>
  Friend m_ServerSet As MELRADEXServerSet
  ''' <summary>
  ''' Read by FindOrAddListenPort for the default TCP port when a port number of 0 is requested.
  ''' </summary>
  Friend m_ServiceSet As ComServiceSet
  Dim m_ServerActivated As Boolean = True
  Dim m_ActivationChecked As Boolean = True
  ''' <summary>
  ''' Created for each item in the constructor and released in Dispose.
  ''' </summary>
  Friend cMELRADEXLicense As MELRADEXLicenseLib4.MELRADEXLicense

  ''' <summary>
  ''' Raised only through OnPropertyChanged, which follows each named event with a second one named
  ''' "ClassChanged".
  ''' </summary>
  Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' HasChanges, RejectChanges and the constructor use this field directly instead of the property,
  ''' so they do not trigger the getter's detached-row lookup.
  ''' </summary>
  Dim _ServersRow As ServersRow
  Friend Property ServersRow() As ServersRow
    Get
      ' A Static local in an instance property keeps one value per MELRADEXServerItem across
      ' calls. While it is True, the getter returns the stored row at once, so handlers that read
      ' ServersRow during SignalAllPropertiesChanged do not start another lookup and another round
      ' of notifications.
      Static _SettingServerInfo As Boolean
      If _SettingServerInfo Then
        Return _ServersRow
      End If
      ' A detached row no longer belongs to g_ServersTables.Servers, for instance after the table
      ' is refilled. The getter then looks up the row with the same ServerId and switches to it;
      ' if none is found, the detached row is still returned.
      If _ServersRow IsNot Nothing AndAlso _ServersRow.RowState = DataRowState.Detached Then
        Dim fnd As ServersRow = g_ServersTables.Servers.FindByServerId(Me.m_ServerId)
        If fnd IsNot Nothing Then
          _ServersRow = fnd
          _SettingServerInfo = True
          Me.SignalAllPropertiesChanged()
          _SettingServerInfo = False
        End If
      End If
      Return _ServersRow
    End Get
    Set(ByVal Value As ServersRow)
      ' The setter records the row and its ServerId and then copies the identity columns into
      ' m_SvrInfo, each only when it differs. Assigning Nothing clears only the field and leaves
      ' m_SvrInfo as it was.
      _ServersRow = Value
      If _ServersRow IsNot Nothing Then
        Me.m_ServerId = _ServersRow.ServerId
        With _ServersRow
          If m_SvrInfo.SV_Type <> .SV_Type Then m_SvrInfo.SV_Type = .SV_Type
          If m_SvrInfo.SID <> .SID Then m_SvrInfo.SID = .SID
          If m_SvrInfo.DomainName <> .DomainName Then m_SvrInfo.DomainName = .DomainName
          If m_SvrInfo.Provider <> .Provider Then m_SvrInfo.Provider = .Provider
          If m_SvrInfo.VersionMajor <> .VersionMajor Then m_SvrInfo.VersionMajor = .VersionMajor
          If m_SvrInfo.VersionMinor <> .VersionMinor Then m_SvrInfo.VersionMinor = .VersionMinor
          ' The two row columns are packed into one value: NetType 3 with NetSubType 2 gives (3 <<
          ' 16) Or 2 = &H30002. CopySvrInfoToRecord splits it back into the two columns.
          If m_SvrInfo.NetType <> ((CInt(.NetType) << 16) Or .NetSubType) Then m_SvrInfo.NetType = (CInt(.NetType) << 16) Or .NetSubType
          If m_SvrInfo.Flags <> .SV_Flags Then m_SvrInfo.Flags = .SV_Flags
        End With
      End If
    End Set
  End Property

  ''' <summary>
  ''' Raises notifications for the row-backed properties, so bindings re-read them after the
  ''' ServersRow getter has switched to a reattached row or after RejectChanges; each name is also
  ''' followed by "ClassChanged".
  ''' </summary>
  Private Sub SignalAllPropertiesChanged()
    OnPropertyChanged("IsVista")
    OnPropertyChanged("ServerType")
    OnPropertyChanged("ServerName")
    OnPropertyChanged("SID")
    OnPropertyChanged("Domain")
    OnPropertyChanged("Provider")
    OnPropertyChanged("OperSysName")
    OnPropertyChanged("AgentRunning")
    OnPropertyChanged("LicensedUse")
    OnPropertyChanged("ProductUse")
    OnPropertyChanged("SystemLimitMbps")
    OnPropertyChanged("SystemLimitPercent")
    OnPropertyChanged("TracePath")
    OnPropertyChanged("ServerVoid")
    OnPropertyChanged("ServerId")
    OnPropertyChanged("AgentRunning")
    OnPropertyChanged("RunsScheduler")
    OnPropertyChanged("TraceDriver")
    OnPropertyChanged("TraceTransmissionHeaders")
    OnPropertyChanged("TraceIOService")
    OnPropertyChanged("TraceJrnlService")
    OnPropertyChanged("TraceStatusService")
    OnPropertyChanged("ServiceVersion")
    OnPropertyChanged("Flags")
    OnPropertyChanged("DiscoverOtherServices")
    OnPropertyChanged("AgentReg1C")
    OnPropertyChanged("AgentReg2C")
    OnPropertyChanged("HasScheduler")
    OnPropertyChanged("SchedBusyProcessId")
    OnPropertyChanged("PathAgentReg1")
    OnPropertyChanged("PathAgentReg2")
    OnPropertyChanged("OperSysName")
  End Sub


  ''' <summary>
  ''' Set together with m_ServerVoid by the ServerVoid setter and the UseServer Catch block, and
  ''' cleared when UseServer starts a new read or when the constructor adopts an existing row.
  ''' </summary>
  Dim _ServerVoidReason As MELRADEXException
  Public ReadOnly Property ServerVoidReason() As MELRADEXException
    Get
      Return _ServerVoidReason
    End Get
  End Property

  ''' <summary>
  ''' Filled by AddDefaultListenConnections and FindOrAddListenPort, searched by FindAgentConfig and
  ''' emptied by DeleteAllAgentConfigs; each entry wraps a row in g_ServersTables.AgentConfigs whose
  ''' AgentId is this ServerId.
  ''' </summary>
  Private WithEvents _AgentConfigs As ObservableCollection(Of AgentConfig) = New ObservableCollection(Of AgentConfig)

  ''' <summary>
  ''' Get a read-only list of [[AgentConfig]]s related to the current 
  ''' [[ServersRow]]. For servers which are running the [[ComAgent]] service, this list
  ''' identifies configurations for incoming connections that other servers may establish
  ''' </summary>

  Public ReadOnly Property AgentConfigs() As ObservableCollection(Of AgentConfig)
    Get
      Return _AgentConfigs
    End Get
  End Property

  ''' <summary>
  ''' AgentAccessName returns this configuration's ListenAccessName, or ServerName while it is
  ''' Nothing.
  ''' </summary>
  Dim _PrimaryAgentConfig As AgentConfig
  Public Property PrimaryAgentConfig() As AgentConfig
    Get
      Return _PrimaryAgentConfig
    End Get
    Set(ByVal value As AgentConfig)
      _PrimaryAgentConfig = value
    End Set
  End Property

  ''' <summary>
  ''' Indicates that the ServersRow has been changed or that a
  ''' change is pending in an associated [[AgentConfig]] or [[ConnectionItem]].
  ''' </summary>

  Public ReadOnly Property HasChanges() As Boolean
    Get
      ' Without a row there is nothing to save, and the children are not inspected.
      If _ServersRow Is Nothing Then Return False
      ' A row state other than Unchanged is tested again after cAdoNet.VerifyRowChanged, so only a
      ' state that is still changed after that call counts as a change.
      If _ServersRow.RowState <> DataRowState.Unchanged Then
        cAdoNet.VerifyRowChanged(g_ServersTables.Servers, _ServersRow)
        If _ServersRow.RowState <> DataRowState.Unchanged Then Return True
      End If
      ' The children are checked after the row, and the first one with pending changes ends the
      ' scan. Reading ConnectionsFromAgent here builds that collection from the AgentConnections
      ' table if it does not exist yet.
      For Each ch As AgentConfig In Me.AgentConfigs
        If ch.HasChanges Then Return True
      Next
      For Each ch As ConnectionItem In Me.ConnectionsFromAgent
        If ch.HasChanges Then Return True
      Next
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Read by AddDefaultListenConnections; while it is Nothing or empty, the new configurations use
  ''' ServerName as their listen access name.
  ''' </summary>
  Dim _NewServerAccessName As String

  ''' <summary>
  ''' Identifies the server name that can be used to access the communications
  ''' agent's listening port. When set, it is saved to the new
  ''' [[AgentConfig.ListenAccessName]] setting at the time a new [[AgentConfig]] is added.
  ''' It should be left set to the empty string at all other times.
  ''' </summary>

  Public Property NewServerAccessName() As String
    Get
      Return _NewServerAccessName
    End Get
    Set(ByVal value As String)
      _NewServerAccessName = value
    End Set
  End Property


  ''' <summary>
  '''  Raised when starting to query a server to get its 
  '''   attributes (e.g., operating system and so forth). 
  ''' </summary>
  ''' <param name="ServerItem">The server that is about to
  '''   be queried.</param>
  Public Event GettingServerInfo(ByVal ServerItem As MELRADEXServerItem)

  ''' <summary>
  ''' Identifies the privileges to be activated in the process token when file I/O or other 
  ''' admin activity is performed for the current server.
  ''' </summary>
  Public Property PrivilegesNeeded() As TokenPrivileges

  ''' <summary>
  ''' Indicates the privileges actually enabled in the process
  ''' token when file I/O or other
  ''' admin activity is performed for the current server (usually the same
  ''' as the [[PrivilegesNeeded]]). 
  ''' </summary>
  Public Property PrivilegesEnabled() As TokenPrivileges

  ''' <summary>
  ''' Set to Nothing by the constructor and by Dispose.
  ''' </summary>
  Dim _Volumes As Object

  Property Volumes() As Object
    Get
      Return _Volumes
    End Get
    Set(ByVal value As Object)
      _Volumes = value
    End Set
  End Property

  Dim _ShareSet As Object

  Property ShareSet() As Object
    Get
      Return _ShareSet
    End Get
    Set(ByVal value As Object)
      _ShareSet = value
    End Set
  End Property

  ''' <summary>
  ''' The AgentReg2 setter accepts a new value only while this count is below 10 and then increments
  ''' it; PrepareForWrite resets it to 0 whenever it returns True.
  ''' </summary>
  Dim _NumPswdChanges As Integer

  ''' <summary>
  ''' Counts the number of password changes made to the current server.
  ''' </summary>
  Public Property NumPswdChanges() As Integer
    Get
      Return _NumPswdChanges
    End Get
    Set(ByVal Value As Integer)
      _NumPswdChanges = Value
    End Set
  End Property

  Dim _RootRefCount As Integer

  ''' <summary>
  ''' Counts the references to the current server held by [[RootItem]] objects.
  ''' </summary>
  Public Property RootRefCount() As Integer
    Get
      Return _RootRefCount
    End Get
    Set(ByVal value As Integer)
      _RootRefCount = value
    End Set
  End Property

  Dim _ServerName As String

  Public ReadOnly Property ComService As ComServiceItem
    Get
      ' Resolved once and cached in m_ComService. When the agent is not running, the local service
      ' item of the service set is used; otherwise FindOrCreateServiceItem(ServerName, "")
      ' supplies one. The AgentRunning setter drops the cache, so the next read picks the source
      ' again.
      If m_ComService Is Nothing Then
        If Not AgentRunning Then m_ComService = m_ServerSet.m_ComServiceSet.LocalServiceItem _
        Else m_ComService = m_ServerSet.m_ComServiceSet.FindOrCreateServiceItem(ServerName, "")
      End If
      Return m_ComService
    End Get
  End Property

  Public ReadOnly Property DisplayName As String
    Get
      ' OptionsText formats its message with this value.
      Return ServerName
    End Get
  End Property


  Public Sub RejectChanges()
    ' Pending edits are undone first on the row, then on each changed agent configuration and
    ' outgoing connection, and finally ConnectionsFromAgent is rebuilt from the table and every
    ' binding is notified.
    If _ServersRow IsNot Nothing Then _ServersRow.RejectChanges()
    ' Configurations whose row was in the Added state are collected here and removed from
    ' AgentConfigs only after the loop, because changing an ObservableCollection while For Each
    ' enumerates it throws InvalidOperationException. Rejecting an Added DataRow also removes it
    ' from its table, so these wrappers would otherwise keep a detached row.
    Dim lst As New List(Of AgentConfig)
    For Each ch As AgentConfig In Me.AgentConfigs
      If ch.HasChanges Then
        If ch.AgentConfigsRow.RowState = DataRowState.Added Then
          lst.Add(ch)
        End If
        ch.RejectChanges()
      End If
    Next
    For Each ch As AgentConfig In lst
      Me.AgentConfigs.Remove(ch)
    Next
    ' Connections are rejected one by one before the collection is rebuilt, so a connection whose
    ' Added row left the table on rejection is not loaded again.
    For Each ch As ConnectionItem In Me.ConnectionsFromAgent
      If ch.HasChanges Then ch.RejectChanges()
    Next
    ' After Clear, the same collection is reloaded from the AgentConnections table.
    Me.ConnectionsFromAgent.Clear()
    ' Uses the same query as the lazy ConnectionsFromAgent getter: rows whose SourceAgentId is
    ' this ServerId, ordered by AccessName. The Clear call above went through the property, so
    ' _ConnectionsFromAgent exists at this point.
    For Each a As DBServers.AgentConnectionsRow In (From s In g_ServersTables.AgentConnections _
                                                    Where s.SourceAgentId = ServerId _
                                                    Order By s.AccessName
                                                    Select s).ToList
      _ConnectionsFromAgent.Add(New ConnectionItem(Me, a))
    Next
    Me.SignalAllPropertiesChanged()
  End Sub

  ''' <summary>
  ''' Marks all data for the current server as deleted, so that the database
  ''' record will be removed along with its agent configurations and connections.
  ''' </summary>
  Friend Sub DeleteServer()
    Dim StackLevel As Integer
    Try
      ' MELRADEX_RoutinePush returns a level that the Finally block hands to MELRADEX_RoutinePop,
      ' so the routine stack is unwound on success and on error alike; the same pattern recurs in
      ' the other routines here.
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteServer", -2)
      ' Remove any connections to this server or connections that originate here
      Dim ConnectionRemoved As Boolean = True
      ' Each pass deletes only the first connection and then restarts the For Each, because
      ' DeleteConnection may change the collection being enumerated. The loop ends on a pass that
      ' finds no item, so it relies on DeleteConnection taking the connection out of
      ' _ConnectionsFromAgent.
      Do While ConnectionRemoved = True
        ConnectionRemoved = False
        If _ConnectionsFromAgent IsNot Nothing Then
          For Each fct As ConnectionItem In _ConnectionsFromAgent
            fct.DeleteConnection()
            ConnectionRemoved = True
            Exit For
          Next
        End If
      Loop
      ' Every server, this one included, is scanned for connections that use this server as
      ' source, routing or destination agent. Items whose row is already Deleted are dropped from
      ' that server's collection, matching ones are deleted, and each change restarts the scan of
      ' that server; a pass without a change moves on to the next server.
      For Each fs As MELRADEXServerItem In g_ServerSet.Servers
        ConnectionRemoved = True
        Do While ConnectionRemoved = True
          ConnectionRemoved = False
          For Each fct As ConnectionItem In fs.ConnectionsFromAgent
            If fct.AgentConnectionsRow.RowState = DataRowState.Deleted Then
              fs.ConnectionsFromAgent.Remove(fct)
              ConnectionRemoved = True
              Exit For
            ElseIf fct.SourceAgentId = Me.ServerId OrElse _
              fct.RoutingAgentId = Me.ServerId OrElse _
              fct.DestAgentId = Me.ServerId Then
              fct.DeleteConnection()
              ConnectionRemoved = True
              Exit For
            End If
          Next
        Loop
      Next
      ' Delete AgentConfig entries for this server
      Dim lst As List(Of DBServers.AgentConfigsRow) = (From c In g_ServersTables.AgentConfigs
                                                       Where c.AgentId = Me.ServerId
                                                       Select c).ToList
      ' The rows are gathered with ToList first, so removing them does not disturb enumeration of
      ' the table. Rows still Added were never saved and are removed from the table outright;
      ' saved rows are marked with Delete so the commit removes them from the database.
      For Each c As DBServers.AgentConfigsRow In lst
        If c.RowState = DataRowState.Added Then
          g_ServersTables.AgentConfigs.Rows.Remove(c)
        Else
          c.Delete()
        End If
      Next
      ' The upper-case name is compared with ComServerNameUpper, so the cached service item is
      ' removed from the service set only when its name matches this server regardless of case;
      ' otherwise it stays in the set and in m_ComService.
      Dim SvrUpper As String = Me.ServerName.ToUpperInvariant
      Me.ServersRow.Delete()
      If m_ComService IsNot Nothing Then
        If m_ComService.ComServerNameUpper = SvrUpper Then
          m_ServerSet.m_ComServiceSet.RemoveComServiceItem(m_ComService)
          m_ComService = Nothing
        End If
      End If
    Catch ex As Exception
      ' Errors are recorded with MELRADEX_AssertErrAttach and rethrown, so the caller sees the
      ' failure after the routine stack is popped.
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Adds information about the various licensed products supported by
  ''' the current [[ServersRow]] object to any existing log file
  ''' </summary>
  Sub TraceLicenses()
    ' Nothing is built when no log is active. With the Workstation flag and LicensedUse = SureSync
    ' Or Locking (1 Or 16 = 17), the message reads "NAME is licensed as a Workstation for:
    ' SureSync, Locking, ".
    If Not cMELRADEX.cMELRADEXLog.LogIsActive Then Return
    Dim s As New System.Text.StringBuilder(1024)
    s.Append(Me.ServerName)
    ' A non-zero result of the And converts to True, so each test only checks whether the single
    ' bit is present.
    If (Me.Flags And ServersFlags.Workstation) Then
      s.Append(" is licensed as a Workstation for: ")
    Else
      s.Append(" is licensed as a Server for: ")
    End If
    If (Me.LicensedUse And ProductFlags.SureSync) Then s.Append("SureSync, ")
    If (Me.LicensedUse And ProductFlags.ComAgent) Then s.Append("Communications Service, ")
    If (Me.LicensedUse And ProductFlags.ArchiveSource) Then s.Append("Archive Source, ")
    If (Me.LicensedUse And ProductFlags.MigratePro) Then s.Append("MigratePro, ")
    If (Me.LicensedUse And ProductFlags.Locking) Then s.Append("Locking, ")
    If (Me.LicensedUse And ProductFlags.SyncEndpoint) Then s.Append("SureSync Endpoint, ")
    If (Me.LicensedUse And ProductFlags.SQLProtect) Then s.Append("SQL Protect, ")
    cMELRADEX.cMELRADEXLog.InsertMsg(s.ToString)
  End Sub

  Public Property ServerVoid() As Boolean
    Get
      Return m_ServerVoid
    End Get
    Set(ByVal NewValue As Boolean)
      ' True builds a critical MELRADEXException from message 5852 formatted with ServerName;
      ' False clears the reason. The notification is raised even when the value did not change.
      m_ServerVoid = NewValue
      If m_ServerVoid Then
        _ServerVoidReason = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(5852), Me.ServerName), EventSeverity.Critical, EventCategory.Exception)
      Else
        _ServerVoidReason = Nothing
      End If
      Me.OnPropertyChanged("ServerVoid")
    End Set
  End Property

  Public ReadOnly Property PlatformId() As Integer
    Get
      Return m_SvrInfo.PlatformID
    End Get
  End Property

  Public ReadOnly Property ServerName() As String
    Get
      ' Fixed at construction; there is no setter, and RefreshServersRow does not change it.
      Return _ServerName
    End Get
  End Property

  'Typically, the globally unique Integer value identifying the server
  '   within an MELRADEX installation.
  '   Relationships between data records include ServerId values.
  Public Property ServerId() As Integer
    Get
      Return m_ServerId
    End Get
    Friend Set(ByVal NewValue As Integer)
      ' The value is written to the row through the ServersRow getter, which may first switch to a
      ' reattached row.
      m_ServerId = NewValue
      Me.ServersRow.ServerId = m_ServerId
      OnPropertyChanged("ServerId")
    End Set
  End Property

  ''' <summary>
  ''' The Windows SID (Security IDentifier) that defines this machine. 
  ''' A 0-length string indicates that the SID has not been gotten 
  ''' correctly for this server.
  ''' </summary>

  Public Property SID As String
    Get
      ' Returned upper-cased with the invariant culture, so comparisons of SIDs ignore case; the
      ' setter stores the value as given, and an empty SID stays empty.
      Return m_SvrInfo.SID.ToUpperInvariant
    End Get
    Friend Set(ByVal Value As String)
      m_SvrInfo.SID = Value
    End Set
  End Property

  ''' <summary>
  ''' The value of [[SIDNameUse]] reflects the type of account represented by the SID
  ''' after a successful lookup operation.
  ''' </summary>
  Public ReadOnly Property SIDNameUse As SID_NAME_USE
    Get
      Return m_SvrInfo.SIDNameUse
    End Get
  End Property

  'Returns the operating system version: a major version number
  '   followed by a period, followed by the minor version number.
  Public ReadOnly Property NICMAC() As String
    Get
      ' VersionMajor 6 and VersionMinor 1 give "6.1"; an unread snapshot gives "0.0".
      Return String.Format("{0}.{1}", m_SvrInfo.VersionMajor, m_SvrInfo.VersionMinor)
    End Get
  End Property

  Public ReadOnly Property VersionMajor() As Integer
    Get
      Return m_SvrInfo.VersionMajor
    End Get
  End Property

  Public ReadOnly Property VersionMinor() As Integer
    Get
      Return m_SvrInfo.VersionMinor
    End Get
  End Property

  Public Sub SetOSVersion(ByVal VersionMajor As Integer, ByVal VersionMinor As Integer)
    Dim StackLevel As Integer
    Try
      ' The version is written to both the snapshot and the row, and Security2 is then recomputed
      ' from the row columns so that it reflects the new version.
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetOSVersion")
      m_SvrInfo.VersionMajor = VersionMajor
      m_SvrInfo.VersionMinor = VersionMinor
      With ServersRow
        .VersionMajor = VersionMajor
        .VersionMinor = VersionMinor
        .Security2 = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, _
                        .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
      End With
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Sub

  'Indicates the server type (workstation, server, NT and so forth) as
  '   obtained via the NetServerGetInfo API.
  Public ReadOnly Property ServerType() As PelneVex.WinAPIs.SV_101_TYPES
    Get
      Return m_SvrInfo.SV_Type
    End Get
  End Property

  Public ReadOnly Property Comment() As String
    Get
      Return m_SvrInfo.Comment
    End Get
  End Property

  Public ReadOnly Property Domain() As String
    Get
      Return m_SvrInfo.DomainName
    End Get
  End Property

  Public ReadOnly Property Provider() As String
    Get
      Return m_SvrInfo.Provider
    End Get
  End Property

  Public ReadOnly Property NetType() As Integer
    Get
      Return m_SvrInfo.NetType
    End Get
  End Property

  Public ReadOnly Property ProviderVersion() As Integer
    Get
      Return m_SvrInfo.ProviderVersion
    End Get
  End Property

  Public ReadOnly Property IsWinNT() As Boolean
    Get
      ' Only the SV_TYPE_NT bit is tested. IsWin2K and IsVista add a minimum major version: major
      ' 5 with the NT bit gives IsWin2K True and IsVista False, major 6 makes both True, and
      ' without the NT bit all three are False.
      Return (m_SvrInfo.SV_Type And SV_101_TYPES.SV_TYPE_NT) <> 0
    End Get
  End Property

  Public ReadOnly Property IsWin2K() As Boolean
    Get
      Return (m_SvrInfo.SV_Type And SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso _
                   Not m_SvrInfo.VersionMajor < 5
    End Get
  End Property

  Public ReadOnly Property IsVista() As Boolean
    Get
      Return (m_SvrInfo.SV_Type And SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso _
                        Not m_SvrInfo.VersionMajor < 6
    End Get
  End Property

  ''' <summary>
  ''' Returns True if the server information identifies a server
  ''' rather than a workstation.
  ''' </summary>

  Public ReadOnly Property IsServer() As Boolean
    Get
      ' Any non-zero result of the And converts to True.
      Return (m_SvrInfo.Flags And ServerInfo.MELRADEXServerInfoFlags.Server)
    End Get
  End Property

  Public ReadOnly Property IsNetwareNet() As Boolean
    Get
      ' Only the high 16 bits, the network type part, are compared, so &H30002 and &H30000 both
      ' give True whatever the subtype.
      Return (m_SvrInfo.NetType And &HFFFF0000) = &H30000
    End Get
  End Property

  ''' <summary>
  ''' This method returns True if the current server object is a Unix or Mac
  '''  server mounted via NFS.
  ''' </summary>

  Public ReadOnly Property IsNFSServer() As Boolean
    Get
      ' The subtype bits are masked off before the conversion, so the NetworkTypes members listed
      ' here must be values that lie in the high half.
      Select Case CType(m_SvrInfo.NetType And &HFFFF0000, NetworkTypes)
        Case NetworkTypes.net_NFSxxx, NetworkTypes.net_MacOSX_xx, NetworkTypes.net_UnixShell_xx
          Return True
      End Select
      Return False
    End Get
  End Property

  ''' <summary>
  ''' This method returns True if the current server object is an MELRADEX Endpoint
  '''  client computer.
  ''' </summary>

  Public ReadOnly Property IsSyncEndpointClient() As Boolean
    Get
      ' Reads the row's Flags column rather than m_SvrInfo, so it follows the row directly even
      ' before UseServer has run.
      Return (Me.ServersRow.Flags And ServersFlags.SyncEndpointClient)
    End Get
  End Property

  ''' <summary>
  ''' This method returns True if the MELRADEX Synchronization Endpoint
  ''' client is enabled.
  ''' </summary>

  Public Property IsSyncEndpointClientEnabled() As Boolean
    Get
      Return Me.ServersRow.Flags And ServersFlags.SyncEndpointClientEnabled
    End Get
    Set(ByVal NewValue As Boolean)
      ' Only the SyncEndpointClientEnabled bit changes; all other Flags bits are kept, and the
      ' notification is raised on every assignment.
      If NewValue _
      Then Me.ServersRow.Flags = Me.ServersRow.Flags Or ServersFlags.SyncEndpointClientEnabled _
      Else Me.ServersRow.Flags = Me.ServersRow.Flags And (Not ServersFlags.SyncEndpointClientEnabled)
      Me.OnPropertyChanged("IsSyncEndpointClientEnabled")
    End Set
  End Property

  Public Property IsLogReceiver() As Boolean
    Get
      Return (Me.ServersRow.Flags And ServersFlags.IsLogReceiver)
    End Get
    Set(ByVal Value As Boolean)
      ' Turning log reception on also turns the scheduler off. HasScheduler is cleared first
      ' because the RunsScheduler setter forces RunsScheduler on while HasScheduler is True and
      ' the bit is clear. Turning it off leaves the scheduler settings as they are.
      If Value Then
        Me.ServersRow.Flags = Me.ServersRow.Flags Or ServersFlags.IsLogReceiver
        Me.HasScheduler = False
        Me.RunsScheduler = False
      Else
        Me.ServersRow.Flags = Me.ServersRow.Flags And (Not ServersFlags.IsLogReceiver)
      End If
      Me.OnPropertyChanged("IsLogReceiver")
    End Set
  End Property

  Public Property AgentRunning() As Boolean
    Get
      ' The ComAgent bit of the row's ProductUse column, converted to Boolean.
      Return (Me.ServersRow.ProductUse And ProductFlags.ComAgent)
    End Get
    Set(ByVal Value As Boolean)
      If Value Then
        ' When the bit already has the requested state, the setter returns early with no cache
        ' reset, no default configurations and no notification. The change goes through the
        ' ProductUse setter, which also trims LicensedUse to the new ProductUse bits.
        If Me.ProductUse And ProductFlags.ComAgent Then Return
        Me.ProductUse = Me.ProductUse Or ProductFlags.ComAgent
      Else
        If (Me.ProductUse And ProductFlags.ComAgent) = 0 Then Return
        Me.ProductUse = Me.ProductUse And (Not ProductFlags.ComAgent)
      End If
      ' Dropping m_ComService makes the next ComService read choose again between the local item
      ' and FindOrCreateServiceItem. When no configurations exist, the two default ones are added,
      ' whichever way the flag changed.
      Me.m_ComService = Nothing
      If Me.AgentConfigs.Count = 0 Then Me.AddDefaultListenConnections()
      OnPropertyChanged("AgentRunning")
    End Set
  End Property

  Friend Sub AddDefaultListenConnections()
    Dim StackLevel As Integer
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
      ' Two TCP listen configurations with port 0 are added: one unencrypted with
      ' ScanFilesAtStart, one with ConnectionConfig.DefaultConfigEncryptionType and SupportsFTP as
      ' well. Both use NewServerAccessName when it is non-empty, otherwise ServerName, and carry
      ' this ServerId as AgentId.
      Dim AccessName As String = Me.ServerName
      If Not String.IsNullOrEmpty(Me.NewServerAccessName) Then AccessName = Me.NewServerAccessName
      Dim row As AgentConfigsRow = g_ServersTables.AgentConfigs.NewAgentConfigsRow
      With row ' connection object
        ' A new GUID string identifies the configuration; FindAgentConfig and
        ' FindOrAddAgentConnection look configurations up by this value.
        .AgentConfigId = System.Guid.NewGuid.ToString
        .AgentId = ServerId
        .AlterDate = DateTime.UtcNow
        .AlterUser = UserAndMachineNames
        .BindingType = BindingTypes.TCP
        .EncryptionType = EncryptionTypes.None
        .Flags = AgentConfig_Flags.ScanFilesAtStart
        .ListenAccessName = AccessName
        .PortNumber = 0
      End With
      ' Each row is added to the table before it is wrapped and placed in AgentConfigs, so the
      ' table and the collection stay in step for HasChanges, RejectChanges and DeleteServer.
      g_ServersTables.AgentConfigs.AddAgentConfigsRow(row)
      Me.AgentConfigs.Add(New AgentConfig(Me, row))
      row = g_ServersTables.AgentConfigs.NewAgentConfigsRow
      With row ' connection object
        .AgentConfigId = System.Guid.NewGuid.ToString
        .AgentId = ServerId
        .AlterDate = DateTime.UtcNow
        .AlterUser = UserAndMachineNames
        .BindingType = BindingTypes.TCP
        .EncryptionType = ConnectionConfig.DefaultConfigEncryptionType
        .Flags = AgentConfig_Flags.ScanFilesAtStart Or AgentConfig_Flags.SupportsFTP
        .ListenAccessName = AccessName
        .PortNumber = 0
      End With
      g_ServersTables.AgentConfigs.AddAgentConfigsRow(row)
      Me.AgentConfigs.Add(New AgentConfig(Me, row))
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True if the current computer has the MELRADEX Scheduler service
  ''' installed and configured to run.
  ''' </summary>
  Public Property RunsScheduler() As Boolean
    Get
      ' Reading the property can change the row: when HasScheduler is True and the RunsScheduler
      ' bit is clear, the getter sets the bit, after which HasChanges reports a change. With
      ' HasScheduler True and ServiceConfigFlags 0, the first read stores the RunsScheduler bit
      ' and returns True.
      If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
        Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.RunsScheduler
      End If
      Return Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler
    End Get
    Set(ByVal Value As Boolean)
      ' While HasScheduler is True and the bit is clear, the bit is set whatever Value is.
      ' Otherwise Value decides, so once the bit is set, assigning False clears it even when
      ' HasScheduler is True.
      If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
        Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.RunsScheduler
      ElseIf Value Then
        Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.RunsScheduler
      Else
        Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags And (Not Server_ServiceConfigsFlags.RunsScheduler)
      End If
      OnPropertyChanged("RunsScheduler")
    End Set
  End Property

  Public ReadOnly Property OptionsText() As String
    Get
      ' Message 4922 formatted with DisplayName.
      Return String.Format(MELRADEX_Msg(4922), Me.DisplayName)
    End Get
  End Property

  ''' <summary>
  ''' Indicates that tracing is enabled at the ScheduleService (IOService aka SyncService)
  '''  for the current server. When set to False, [[TraceIOServiceWrap]] is also cleared
  '''  unless [[TraceIOForAllRuleSets]] is set.
  ''' </summary>

  Public Property TraceIOService() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceIOService)
    End Get
    Set(ByVal Value As Boolean)
      ' The new bit set is computed from the current one, and the row is written and notifications
      ' raised only when it differs, so assigning the current value leaves the row alone. Turning
      ' IO tracing off clears the wrap bit unless tracing for all rule sets is on: with
      ' TraceIOService and TraceIOServiceWrap on and TraceIOForAllRuleSets off, assigning False
      ' clears both bits.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceIOService
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceIOService)
        If Not TraceIOForAllRuleSets Then flgs = flgs And Not Server_ServiceConfigsFlags.TraceIOServiceWrap
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceIOServiceWrap")
        OnPropertyChanged("TraceIOService")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Set this flag to explicitly wrap the trace file every day, regardless of
  ''' the size of the file.
  ''' </summary>
  ''' <remarks>
  ''' The [[TraceIOService]] or [[TraceIOForAllRuleSets]] flag must be set in conjunction with
  ''' this flag.
  ''' </remarks>
  Public Property TraceIOServiceWrap() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceIOServiceWrap)
    End Get
    Set(ByVal Value As Boolean)
      ' A request to turn wrapping on is dropped unless TraceIOService or TraceIOForAllRuleSets is
      ' set; flgs then equals the current bits and nothing is written or raised. Turning wrapping
      ' off always applies.
      Dim flgs As Integer = Me.ServersRow.ServiceConfigFlags
      If Value Then
        If TraceIOService Or TraceIOForAllRuleSets Then
              flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceIOServiceWrap
        End If
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceIOServiceWrap)
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceIOServiceWrap")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates that tracing is enabled for *all rule sets* on the current server.
  ''' </summary>
  Public Property TraceIOForAllRuleSets() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceIOServiceForAllRuleSets)
    End Get
    Set(ByVal Value As Boolean)
      ' Mirrors TraceIOService: clearing tracing for all rule sets clears the wrap bit only when
      ' TraceIOService is off as well.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceIOServiceForAllRuleSets
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceIOServiceForAllRuleSets)
        If Not TraceIOService Then flgs = flgs And Not Server_ServiceConfigsFlags.TraceIOServiceWrap
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceIOServiceWrap")
        OnPropertyChanged("TraceIOForAllRuleSets")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates that tracing is enabled at the JournalService for the current server.
  '''  When set to False, driver tracing is also cleared, and [[TraceJrnlServiceWrap]]
  '''  is cleared unless [[TraceJournalForAllRuleSets]] is set.
  ''' </summary>

  Public Property TraceJrnlService() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceJrnlService)
    End Get
    Set(ByVal Value As Boolean)
      ' Turning journal tracing off clears driver tracing too, because the TraceDriver setter
      ' turns journal tracing on with it; the wrap bit is kept while TraceJournalForAllRuleSets is
      ' set.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceJrnlService
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceJrnlService Or _
                     Server_ServiceConfigsFlags.TraceServiceDriver)
        If Not TraceJournalForAllRuleSets Then flgs = flgs And Not Server_ServiceConfigsFlags.TraceJrnlServiceWrap
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceJrnlService")
        OnPropertyChanged("TraceJrnlServiceWrap")
        OnPropertyChanged("TraceDriver")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Set this flag to explicitly wrap the journal trace file every day, regardless of
  ''' the size of the file.
  ''' </summary>
  ''' <remarks>
  '''  If both TraceJrnlService and TraceJournalForAllRuleSets are False,
  '''  a trace file wrap request is ignored.
  ''' </remarks>
  Public Property TraceJrnlServiceWrap() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceJrnlServiceWrap)
    End Get
    Set(ByVal Value As Boolean)
      ' Same rule as TraceIOServiceWrap: wrapping is set only while TraceJrnlService or
      ' TraceJournalForAllRuleSets is on.
      Dim flgs As Integer = Me.ServersRow.ServiceConfigFlags
      If Value Then
        If TraceJrnlService Or TraceJournalForAllRuleSets Then
              flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceJrnlServiceWrap
        End If
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceJrnlServiceWrap)
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceJrnlServiceWrap")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates that journal tracing is enabled for *all rule sets* on the current server.
  ''' </summary>
  Public Property TraceJournalForAllRuleSets() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceJournalServiceForAllRuleSets)
    End Get
    Set(ByVal Value As Boolean)
      ' Mirrors TraceJrnlService: clearing journal tracing for all rule sets clears the wrap bit
      ' only when TraceJrnlService is off.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceJournalServiceForAllRuleSets
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceJournalServiceForAllRuleSets)
        If Not TraceJrnlService Then flgs = flgs And Not Server_ServiceConfigsFlags.TraceJrnlServiceWrap
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceJrnlServiceWrap")
        OnPropertyChanged("TraceJournalForAllRuleSets")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates tracing is to take place at the kernel driver level. Setting this
  ''' flag also sets [[TraceJrnlService]].
  ''' </summary>
  Public Property TraceDriver() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceServiceDriver)
    End Get
    Set(ByVal Value As Boolean)
      ' Turning driver tracing on sets the journal tracing bit in the same write; turning it off
      ' clears only the driver bit and leaves journal tracing on.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceServiceDriver Or Server_ServiceConfigsFlags.TraceJrnlService
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceServiceDriver
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceJrnlService")
        OnPropertyChanged("TraceDriver")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates that trace entries should include data from the protocol
  ''' transmission headers. This control flag is only applicable to the kernel driver.  
  ''' </summary>
  Public Property TraceTransmissionHeaders() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceTransmissionHeaders)
    End Get
    Set(ByVal Value As Boolean)
      ' A plain bit toggle; the row is written and the notification raised only when the bit set
      ' changes.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceTransmissionHeaders
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceTransmissionHeaders
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceTransmissionHeaders")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indicates tracing is enabled in the MELRADEX Status service for the current server.
  '''  If set to False, TraceStatusServiceWrap is also set to False.
  ''' </summary>

  Public Property TraceStatusService() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceStatusService)
    End Get
    Set(ByVal Value As Boolean)
      ' Turning status tracing off clears the wrap bit with it; turning it on leaves the wrap bit
      ' as it was.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceStatusService
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceStatusService Or _
                   Server_ServiceConfigsFlags.TraceStatusServiceWrap)
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceStatusService")
        OnPropertyChanged("TraceStatusServiceWrap")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Set this flag to explicitly wrap the status trace files daily. Setting this
  ''' flag also sets [[TraceStatusService]].
  ''' </summary>
  Public Property TraceStatusServiceWrap() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceStatusServiceWrap)
    End Get
    Set(ByVal Value As Boolean)
      ' Turning wrapping on also sets TraceStatusService; turning it off clears only the wrap bit.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceStatusServiceWrap Or Server_ServiceConfigsFlags.TraceStatusService
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceStatusServiceWrap
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("TraceStatusService")
            OnPropertyChanged("TraceStatusServiceWrap")
      End If
    End Set
  End Property

  Public Property OpenHandlesOnLockedReplicaFiles() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles)
    End Get
    Set(ByVal Value As Boolean)
      ' A plain bit toggle with the same change check as the tracing properties.
      Dim flgs As Integer
      If Value Then
        flgs = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles
      Else
        flgs = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles)
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("OpenHandlesOnLockedReplicaFiles")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Identifies the trace path used by the MELRADEX communication agent.
  ''' </summary>

  Public Property AgentTracePath() As String
    Get
      Return (Me.ServersRow.AgentTracePath)
    End Get
    Set(ByVal Value As String)
      ' VB string comparison treats Nothing and "" as equal, so replacing one with the other does
      ' not write the row or raise a notification; AlterUser and CertMatchValue behave the same
      ' way.
      If Value <> Me.ServersRow.AgentTracePath Then
        Me.ServersRow.AgentTracePath = Value
        OnPropertyChanged("AgentTracePath")
      End If
    End Set
  End Property

  Public Property AlterUser As String
    Get
      Return Me.ServersRow.AlterUser
    End Get
    Set(ByVal value As String)
      If value <> Me.ServersRow.AlterUser Then
        Me.ServersRow.AlterUser = value
        OnPropertyChanged("AlterUser")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Kept only in this field, not in the row, although the constructor writes 0 to the row's
  ''' AgentOptions column for a new server.
  ''' </summary>
  Dim _AgentOptions As Integer
  Public Property AgentOptions As Integer
    Get
      Return _AgentOptions
    End Get
    Set(ByVal value As Integer)
      _AgentOptions = value
    End Set
  End Property


  Public Property CertFindType As System.Security.Cryptography.X509Certificates.X509FindType
    Get
      ' Stored in the row as an integer column; the constructor's default for a new server is
      ' FindByTimeNotYetValid.
      Return Me.ServersRow.CertFindType
    End Get
    Set(ByVal value As System.Security.Cryptography.X509Certificates.X509FindType)
      If value <> Me.ServersRow.CertFindType Then
        Me.ServersRow.CertFindType = value
        Me.OnPropertyChanged("CertFindType")
      End If
    End Set
  End Property

  Public Property CertMatchValue As String
    Get
      Return Me.ServersRow.CertMatchValue
    End Get
    Set(ByVal value As String)
      If value <> Me.ServersRow.CertMatchValue Then
        Me.ServersRow.CertMatchValue = value
        Me.OnPropertyChanged("CertMatchValue")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Specifies the maximum disk time allowed when backup or replication activity
  ''' is scheduled. The normal scale is from 0.00 to 1.00.
  ''' </summary>
  Public Property MaxDiskBusy() As Single
        Get
            ' The constructor's default for a new server is 1, the top of the normal scale.
            Return Me.ServersRow.MaxDiskBusy
        End Get
        Set(ByVal Value As Single)
            If Value <> Me.ServersRow.MaxDiskBusy Then
                Me.ServersRow.MaxDiskBusy = Value
                Me.OnPropertyChanged("MaxDiskBusy")
            End If
        End Set
    End Property

    Public Property MaxFileCopies() As Short
        Get
            Return Me.ServersRow.MaxFileCopies
        End Get
        Set(ByVal Value As Short)
            If Value <> Me.ServersRow.MaxFileCopies Then
                Me.ServersRow.MaxFileCopies = Value
                Me.OnPropertyChanged("MaxFileCopies")
            End If
        End Set
    End Property

  Public Property PriorityAdjust() As Short
    Get
      Return Me.ServersRow.PriorityAdjust
    End Get
    Set(ByVal Value As Short)
      If Value <> Me.ServersRow.PriorityAdjust Then
        Me.ServersRow.PriorityAdjust = Value
        Me.OnPropertyChanged("PriorityAdjust")
      End If
    End Set
  End Property

  Public Property AlterDate() As DateTime
    Get
      Return Me.ServersRow.AlterDate
    End Get
    Set(ByVal Value As DateTime)
      ' No notification is raised here, and PrepareForWrite overwrites the column with the current
      ' UTC time whenever it prepares a change.
      If Value <> Me.ServersRow.AlterDate Then
        Me.ServersRow.AlterDate = Value
      End If
    End Set
  End Property

  Public Property SendIPAddresses() As String
    Get
      Return Me.ServersRow.SendIPAddress
    End Get
    Set(ByVal value As String)
      ' Concatenating "" turns Nothing into an empty string before and after Replace, and all
      ' spaces are removed, so " a, b " becomes "a,b". The comparison runs on the cleaned value,
      ' so input that differs only in spaces does not change the row.
      value = Replace(value & "", " ", "") & ""
      If value <> Me.ServersRow.SendIPAddress Then
        Me.ServersRow.SendIPAddress = value
              OnPropertyChanged("SendIPAddresses")
      End If
    End Set
  End Property

  Public Property ServiceVersion() As String
    Get
      Return Me.ServersRow.ServiceVersion
    End Get
    Set(ByVal Value As String)
      If Value <> Me.ServersRow.ServiceVersion Then
        Me.ServersRow.ServiceVersion = Value
        Me.OnPropertyChanged("ServiceVersion")
        ' OperSysName appends the service version, so it is notified as well.
        Me.OnPropertyChanged("OperSysName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Bits of the Servers.Flags column. Workstation is maintained from IsServer by the constructor
  ''' and UseServer, while FTP and SyncEndpointClient are set from the constructor arguments.
  ''' </summary>
  <Flags()> Public Enum ServersFlags
    Workstation = 2 'Introduced with 4.5 beta
    DFS_Root = 32
    FTP = 64 'Indicates the server object is a FTP site (not a real server)
    'LockingDriverInstalled indicates that MELRADEXFileIO has installed a file-locking driver
    LockingDriverInstalled = 512
    'Indicates that the server is a [[SyncEndpoint]] client.
    SyncEndpointClient = 1024
    'Indicates that the [[SyncEndpoint]] client side has been enabled.
    SyncEndpointClientEnabled = 2048
    CompressTransmissions = 16384 'Introduced with connection performance test
    IsLogReceiver = &H8000
    RequiresActivation = &H800000
    ' 025: the licence count found a required activation missing or expired.
    ClippedLicense = &H1000000
  End Enum

  Public Property Flags() As ServersFlags
    Get
      Return Me.ServersRow.Flags
    End Get
    Set(ByVal Value As ServersFlags)
      ' The row is written only when the value differs, but both notifications are raised on every
      ' assignment; OperSysName depends on the LockingDriverInstalled bit.
      If Me.ServersRow.Flags <> Value Then
        Me.ServersRow.Flags = Value
      End If
      OnPropertyChanged("Flags")
      OnPropertyChanged("OperSysName")
    End Set
  End Property

  ''' <summary>
  ''' One bit set shared by the LicensedUse and ProductUse columns; TraceLicenses names the licensed
  ''' bits in its log message.
  ''' </summary>
  <Flags()> Public Enum ProductFlags
    none = 0
    SureSync = 1
    MigratePro = 2
    ComAgent = 4
    ArchiveSource = 8
    Locking = 16
    SQLProtect = 32
    ' 025: the server runs agent workflows (rules or schedules not run by the scheduler alone).
    LazySync = 64
    SyncEndpoint = 128
    ComAgentLicenseRequired = 256
  End Enum

  Public Property LicensedUse() As ProductFlags
    Get
      Return Me.ServersRow.LicensedUse
    End Get
    Set(ByVal value As ProductFlags)
      ' Only a different value writes the row and raises the notification.
      If Me.ServersRow.LicensedUse <> value Then
        Me.ServersRow.LicensedUse = value
                Me.OnPropertyChanged("LicensedUse")
      End If
    End Set
  End Property

  Public Property ProductUse() As ProductFlags
    Get
      Return Me.ServersRow.ProductUse
    End Get
    Set(ByVal Value As ProductFlags)
      If Me.ServersRow.ProductUse <> Value Then
        Me.ServersRow.ProductUse = Value
                ' Licensed bits not present in the new ProductUse are dropped: LicensedUse 5
                ' (SureSync Or ComAgent) with a new ProductUse of 1 (SureSync) leaves LicensedUse
                ' 1. A ProductUse change can therefore only remove licensed bits, never add them.
                LicensedUse = LicensedUse And Value
                Me.OnPropertyChanged("ProductUse")
      End If
    End Set
  End Property

  Public Property DiscoverOtherServices() As Boolean
    Get
      Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.DiscoverOtherServices)
    End Get
    Set(ByVal Value As Boolean)
      Dim flgs As Server_ServiceConfigsFlags
      If Value Then
        ' The column value is converted to the enum so the bit operations are typed; the
        ' comparison with the integer column below still decides whether the row is written.
        flgs = CType(Me.ServersRow.ServiceConfigFlags, Server_ServiceConfigsFlags) Or
                   Server_ServiceConfigsFlags.DiscoverOtherServices
      Else
            flgs = CType(Me.ServersRow.ServiceConfigFlags, Server_ServiceConfigsFlags) And
                       Not (Server_ServiceConfigsFlags.DiscoverOtherServices)
      End If
      If flgs <> Me.ServersRow.ServiceConfigFlags Then
        Me.ServersRow.ServiceConfigFlags = flgs
        OnPropertyChanged("DiscoverOtherServices")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Maximum bytes per millisecond permitted for the current server.
  ''' </summary>
  Public Property SystemLimitBytesPerMS() As Single
    Get
      Return Me.ServersRow.SystemLimitBytesPerMS
    End Get
    Set(ByVal Value As Single)
      ' The column is written without a change check, and the notification goes out for
      ' SystemLimitMbps, which is computed from this column.
      Me.ServersRow.SystemLimitBytesPerMS = Value
      OnPropertyChanged("SystemLimitMbps")
    End Set
  End Property

  Public Property SystemLimitPercentOfNet() As Single
    Get
      Return Me.ServersRow.SystemLimitPercentOfNet
    End Get
    Set(ByVal Value As Single)
      ' Written without a change check; the notification goes out for SystemLimitPercent, which is
      ' computed from this column.
      Me.ServersRow.SystemLimitPercentOfNet = Value
      OnPropertyChanged("SystemLimitPercent")
    End Set
  End Property

  ''' <summary>
  ''' Returns the number of megabits per second permitted.
  ''' </summary>
  Public Property SystemLimitMbps() As Double
    Get
      ' Bytes per millisecond times 8 gives kilobits per second, and dividing by 1000 gives
      ' megabits per second: 125 bytes/ms gives 125 * 8 / 1000 = 1 Mbps.
      Return Me.ServersRow.SystemLimitBytesPerMS * 8 / 1000
    End Get
    Set(ByVal Value As Double)
      ' The reverse conversion: 10 Mbps is stored as 10 * 1000 / 8 = 1250 bytes per millisecond.
      Me.ServersRow.SystemLimitBytesPerMS = CType(Value * 1000 / 8, Single)
      OnPropertyChanged("SystemLimitMbps")
    End Set
  End Property

  ''' <summary>
  ''' Returns the timeout in seconds configured for the current server.
  ''' </summary>
  Public Property TimeoutSeconds() As Int16
    Get
      Return Me.ServersRow.TimeoutSeconds
    End Get
    Set(ByVal value As Short)
      Me.ServersRow.TimeoutSeconds = value
      Me.OnPropertyChanged("TimeoutSeconds")
    End Set
  End Property

  ''' <summary>
  ''' Returns the percentage of net link for replication of this server.
  ''' </summary>
  Public Property SystemLimitPercent() As Double
    Get
      ' The column holds a fraction: the constructor default of 1 reads as 100, and assigning 25
      ' stores 0.25.
      Return Me.ServersRow.SystemLimitPercentOfNet * 100
    End Get
    Set(ByVal Value As Double)
      Me.ServersRow.SystemLimitPercentOfNet = CType(Value / 100, Single)
      OnPropertyChanged("SystemLimitPercent")
    End Set
  End Property

  Public ReadOnly Property AgentAccessName() As String
    Get
      ' Falls back to ServerName when no primary configuration is set.
      If Me.PrimaryAgentConfig Is Nothing Then
        Return Me.ServerName
      Else
        Return Me.PrimaryAgentConfig.ListenAccessName
      End If
    End Get
  End Property

  'AgentReg1 contains the encrypted main password; together with Reg2, it is
  '   used to sign into the remote computer via the MELRADEX Comm. Svc
  Public Property AgentReg1() As String
    Get
      ' Returns "" while the agent is not running, whatever is stored; AgentReg1S and UseServer's
      ' query read this property.
      If Not AgentRunning Then Return ""
      Return Me.ServersRow.AgentReg1
    End Get
    Set(ByVal Value As String)
      ' Clearing _AgentReg1S makes the next AgentReg1S read run ProcessValue again on the new
      ' value.
      If Me.ServersRow.AgentReg1 <> Value Then
        Me.ServersRow.AgentReg1 = Value
        _AgentReg1S = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' Cache for AgentReg1S, computed once through ComService.ProcessValue(AgentReg1). It stays until
  ''' the AgentReg1 or AgentReg1C setter clears it, even if AgentRunning changes in the meantime.
  ''' </summary>
  Dim _AgentReg1S As String
  Public ReadOnly Property AgentReg1S() As String
    Get
      If _AgentReg1S Is Nothing Then _AgentReg1S = Me.ComService.ProcessValue(Me.AgentReg1)
      Return _AgentReg1S
    End Get
  End Property

  Public Property AgentReg1C() As String
    Get
      If Not AgentRunning Then Return ""
      ' Decoded with MELRADEXCrypto.Symmetric.TranslateFrom and argument 1; AgentReg2C uses
      ' argument 2 and the row's Security column argument 3.
      Return MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg1, 1)
    End Get
    Set(ByVal Value As String)
      ' A stored value beginning with "*7" is always overwritten with TranslateTo(Value, 1)
      ' without a comparison; any other stored value is decoded first and replaced only when it
      ' differs. The cache is cleared whenever the column is written, and the notification is
      ' raised either way.
      If Len(Me.ServersRow.AgentReg1) > 0 AndAlso Me.ServersRow.AgentReg1.StartsWith("*7") Then
        Me.ServersRow.AgentReg1 = MELRADEXCrypto.Symmetric.TranslateTo(Value, 1)
        _AgentReg1S = Nothing
      Else
        Dim OldValu As String = MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg1, 1)
        If Value <> OldValu Then
          Me.ServersRow.AgentReg1 = MELRADEXCrypto.Symmetric.TranslateTo(Value, 1)
          _AgentReg1S = Nothing
        End If
      End If
      Me.OnPropertyChanged("AgentReg1C")
    End Set
  End Property

  Public Property AgentReg2() As String
    Get
      If Not AgentRunning Then Return ""
      Return Me.ServersRow.AgentReg2
    End Get
    Set(ByVal Value As String)
      ' At most 10 changes are accepted between two writes; once NumPswdChanges reaches 10,
      ' further values are ignored until PrepareForWrite returns True and resets the count.
      If Me.ServersRow.AgentReg2 <> Value AndAlso Me.NumPswdChanges < 10 Then
        Me.ServersRow.AgentReg2 = Value
        Me.NumPswdChanges += 1
      End If
    End Set
  End Property

  Public ReadOnly Property AgentReg2S() As String
    Get
      ' Not cached: each read calls ProcessValue, and PrepareForWrite reads it once per prepared
      ' write.
      Return Me.ComService.ProcessValue(Me.AgentReg2)
    End Get
  End Property

  Public Property AgentReg2C() As String
    Get
      If Not AgentRunning Then Return ""
      Return MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg2, 2)
    End Get
    Set(ByVal Value As String)
      ' Follows the AgentReg1C rules with argument 2; writes through this property are not counted
      ' in NumPswdChanges.
      If Len(Me.ServersRow.AgentReg2) > 0 AndAlso Me.ServersRow.AgentReg2.StartsWith("*7") Then
        Me.ServersRow.AgentReg2 = MELRADEXCrypto.Symmetric.TranslateTo(Value, 2)
      Else
        Dim OldValu As String = MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg2, 2)
        If Value <> OldValu Then
          Me.ServersRow.AgentReg2 = MELRADEXCrypto.Symmetric.TranslateTo(Value, 2)
        End If
      End If
      Me.OnPropertyChanged("AgentReg2C")
    End Set
  End Property

  Public Property HasScheduler() As Boolean
    Get
      Return Me.ServersRow.HasScheduler
    End Get
    Set(ByVal Value As Boolean)
      If Me.ServersRow.HasScheduler <> Value Then
        Me.ServersRow.HasScheduler = Value
        ' Turning HasScheduler on also sets the RunsScheduler bit if it is clear; turning it off
        ' leaves the bit unchanged.
        If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
          Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.RunsScheduler
          OnPropertyChanged("RunsScheduler")
        End If
        OnPropertyChanged("HasScheduler")
      End If
    End Set
  End Property

  Public Property SchedBusyProcessId() As Integer
    Get
      Return Me.ServersRow.SchedBusyProcessId
    End Get
    Set(ByVal Value As Integer)
      If Me.ServersRow.SchedBusyProcessId <> Value Then
        Me.ServersRow.SchedBusyProcessId = Value
        OnPropertyChanged("SchedBusyProcessId")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Return the RowState for the ServersRow.
  ''' </summary>

  Public ReadOnly Property SvrRowState() As DataRowState
    Get
      ' Reads through the ServersRow getter, so a detached row may first be replaced by the
      ' table's current row.
      Return Me.ServersRow.RowState
    End Get
  End Property

  ''' <summary>
  ''' Clears certain values in the SvrInfo settings only, so that the next 
  ''' attempt to use the server will cause it to reread the data.
  ''' Specific settings that will be cleared when the method is called include: 
  ''' * SvrInfo.SV_Type = 0
  ''' </summary>
  Public Sub ForceNewServerInfo()
    Dim StackLevel As Integer
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ForceNewServerInfo")
      ' UseServer treats SV_Type 0 as unread, so its next call queries the server again; all other
      ' snapshot fields stay until that query replaces them.
      m_SvrInfo.SV_Type = SV_101_TYPES.None
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Reads the operating system information for the current server through
  ''' the communication service when it has not been read yet.
  ''' </summary>
  ''' <param name="ComService">The [[ComServiceItem]] used to query the server.</param>
  ''' <returns>Returns True if the server type, SID, flags or security value of
  ''' the current server changed; otherwise, False.
  ''' </returns>
  Public Function UseServer(ByVal ComService As ComServiceItem) As Boolean
    Dim StackLevel As Integer
    ' A Static local in an instance method keeps one value per item across calls; it holds the
    ' start of the first stale-date re-read, and #1/1/1900# means none has happened yet.
    Static _LastInitializationTime As DateTime = #1/1/1900#
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".UseServer")
      Dim CurrDate As DateTime = DateTime.UtcNow.Date
      If (Me.ServersRow.Flags And ServersFlags.FTP) <> 0 AndAlso Me.AgentRunning AndAlso ComService IsNot Nothing Then
        'This case should not occur. Under 5.0, the FTP flag is cleared
        '   for a server that runs the communications agent.
        Me.ServersRow.Flags = Me.ServersRow.Flags And Not ServersFlags.FTP
        'Setting the server type to 0 will result in the server information being read again.
        m_SvrInfo.SV_Type = SV_101_TYPES.None
      End If
      Dim GetServerInfoNow As Boolean = (m_SvrInfo.SV_Type = 0)
      ' Without a user interface, information already read is refreshed only when the row's
      ' DateChecked is more than six months before today's UTC date and either no such refresh has
      ' happened on this item or the first began less than ten seconds ago. With DateChecked seven
      ' months old and a first call at T, calls at T and T+5s re-read, a call at T+15s does not.
      ' With a user interface, only an SV_Type of 0 triggers a read.
      If Not GetServerInfoNow AndAlso cMELRADEX.NoUserInterface Then
        GetServerInfoNow = (Me.ServersRow.DateChecked.AddMonths(6) < CurrDate) _
                     AndAlso
                     (_LastInitializationTime = #1/1/1900# OrElse _
                      DateTime.UtcNow < _LastInitializationTime.AddSeconds(10))
        If GetServerInfoNow AndAlso _LastInitializationTime = #1/1/1900# _
        Then _LastInitializationTime = DateTime.UtcNow
      End If
      If GetServerInfoNow Then
        ' The void state is cleared before the query, so a successful read ends with the server
        ' usable; the Catch block sets it again on any exception.
        m_ServerVoid = False
        Me._ServerVoidReason = Nothing
        ' The previous type, SID, flags and Security2 are kept to compute the return value at the
        ' end.
        Dim SvType As SV_101_TYPES = m_SvrInfo.SV_Type
        Dim SvrInfoSID As String = m_SvrInfo.SID
        Dim SvrFlgs As Integer = Me.ServersRow.Flags
        Dim Security2 As Integer = Me.ServersRow.Security2
        g_ServerSet.ServerRecReChecks += 1

        Dim SvrItem As MELRADEXServerItem
        ' FTP rows get fixed server stub values with Provider "FTP" and are never queried; only
        ' DateChecked is stamped.
        If (Me.ServersRow.Flags And ServersFlags.FTP) Then
          With m_SvrInfo
            .SV_Type = SV_101_TYPES.SV_TYPE_SERVER
            .VersionMajor = 0
            .VersionMinor = 0
            .SID = ""
            .DomainName = ""
            .Provider = "FTP"
            .NetType = 0
            .Flags = ServerInfo.MELRADEXServerInfoFlags.Server
          End With
          With Me.ServersRow
            .DateChecked = DateTime.UtcNow
          End With
          Me.CopySvrInfoToRecord()
        Else
          RaiseEvent GettingServerInfo(Me)
          ' The query runs with the AgentReg1, AgentReg2 and PrivilegesNeeded of the server item
          ' named after the ComService's machine, not with this item's own. If that item's service
          ' is not FileIO-connected, nothing is queried and the current snapshot is kept, although
          ' the row is still refreshed below.
          SvrItem = m_ServerSet.FindServer(ComService.MachineName.ComputerName)
          If SvrItem.ComService.FileIOConnected Then
            Dim err As MELRADEXException = Nothing
            Dim SvInfo As ServerInfo = ComService.GetServerInfo(Me.ServerName, SvrItem.AgentReg1, SvrItem.AgentReg2, SvrItem.PrivilegesNeeded, err)
            ' An error object from GetServerInfo is thrown here and handled by the Catch block,
            ' which marks the server void.
            If err IsNot Nothing Then Throw err
            ' A result with a server type and a major version above 0 counts as usable: its error
            ' code is logged and reset to 0, so the whole result is taken below.
            If SvInfo.SV_Type Then
              If SvInfo.VersionMajor > 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring error={0} 0x{0:x} from GetServerInfo", SvInfo.ErrorCode))
                SvInfo.ErrorCode = 0
              End If
            End If
            'Everything but ErrorCode is copied only when no error is reported
            If SvInfo.ErrorCode = 0 Then
              m_SvrInfo = SvInfo
            Else
              m_SvrInfo.ErrorCode = SvInfo.ErrorCode
            End If
            ' Error code 53 keeps the earlier snapshot fields and only stamps DateChecked; any
            ' other non-zero code replaces the snapshot with a server stub of version 0 and empty
            ' SID, domain and provider.
            If m_SvrInfo.ErrorCode Then
              If m_SvrInfo.ErrorCode <> 53 Then
                With m_SvrInfo
                  .SV_Type = SV_101_TYPES.SV_TYPE_SERVER
                  .VersionMajor = 0 'Indicates stub for Server or server not available
                  .VersionMinor = 0
                  .SID = ""
                  .DomainName = ""
                  .Provider = ""
                  .NetType = 0
                  .Flags = ServerInfo.MELRADEXServerInfoFlags.Server
                End With
              Else
                With Me.ServersRow
                  .DateChecked = DateTime.UtcNow
                End With
              End If
            End If
            With Me.ServersRow
              ' DateChecked is stamped after every query that ran, whatever its error code.
              .DateChecked = DateTime.UtcNow
            End With ' ServersRow
          End If
        End If
        Dim rr As ServersRow = Me.ServersRow
        ' The snapshot is copied into the row first; the Workstation bit then follows the
        ' snapshot's Server flag when a type is known, and DateChecked and Security2 are set last,
        ' so Security2 is computed from the final Flags and DateChecked.
        CopySvrInfoToRecord()
        If m_SvrInfo.SV_Type <> 0 Then
          If (m_SvrInfo.Flags And ServerInfo.MELRADEXServerInfoFlags.Server) Then
            rr.Flags = rr.Flags And Not ServersFlags.Workstation
          Else
            rr.Flags = rr.Flags Or ServersFlags.Workstation
          End If
        End If
        rr.DateChecked = DateTime.UtcNow
        rr.Security2 = Servers_Security2_Calc(rr.ServerId, _
           rr.NetType, rr.NetSubType, rr.DateChecked, rr.Flags, rr.VersionMajor, rr.VersionMinor, _
           rr.SV_Type, rr.SV_Flags, rr.LicensedUse, rr.ProductUse)
        ' True when the type, SID, row Flags or Security2 differ from their values before the
        ' read; when no read happened, the function keeps its default result of False.
        UseServer = _
         SvType <> m_SvrInfo.SV_Type OrElse _
         SvrInfoSID <> m_SvrInfo.SID OrElse _
         SvrFlgs <> Me.ServersRow.Flags OrElse _
         Security2 <> rr.Security2
      End If
      ' ServiceVersion is taken from the service's FileSvcDLLVersion whenever that is non-empty,
      ' also when no read happened.
      If Len(ComService.FileSvcDLLVersion) > 0 _
      Then ServiceVersion = ComService.FileSvcDLLVersion
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        Dim NetType As String = m_SvrInfo.NetType.ToString
        ' The network type is logged by its NetworkTypes name when the conversion succeeds;
        ' otherwise the numeric text prepared above is kept.
        Try : NetType = CType(m_SvrInfo.NetType, DorleTra.MELRADEXCommon.NetworkTypes).ToString
        Catch ex As Exception
        End Try
        cMELRADEX.cMELRADEXLog.InsertMsg( _
            String.Format( _
            "Domain={0}, ServerName={1}, AgentAccessName={2}, ServerVoid={3}", Domain, ServerName, AgentAccessName, _
                m_ServerVoid) & vbNewLine & _
            String.Format( _
                "Comment={0}, Flags={1}, ErrorCode={2}", _
                Comment, Flags.ToString, m_SvrInfo.ErrorCode) & vbNewLine & _
            String.Format( _
            "NetType={0}, PlatformId={1}, Version={2} {3}", _
            NetType, PlatformId, _
            VersionMajor & "." & VersionMinor, cMELRADEX.GetOperatingSystemName(VersionMajor, VersionMinor, Not IsServer)) & vbNewLine & _
            String.Format( _
                "ServerType={0}, Provider={1}, ProviderVersion={2}", _
                ServerType.ToString, Provider, ProviderVersion) & vbNewLine & _
            String.Format( _
                "IsServer={0}, IsWinNT={1}, IsWin2K={2}, IsNetwareNet={3}", _
                IsServer, IsWinNT, IsWin2K, IsNetwareNet))
        TraceLicenses()
      End If
    Catch ex As Exception
      ' Exceptions are not rethrown: they are recorded, the item is marked void with a critical
      ' reason built from message 5852 that wraps the exception, and the function returns False.
      cMELRADEX.MELRADEX_ErrAttach(0, "", True, , , , , , ex)
      Me.m_ServerVoid = True
      Me._ServerVoidReason = New MELRADEXException(cMELRADEX, ex, 0, String.Format(MELRADEX_Msg(5852), Me.ServerName), EventSeverity.Critical, EventCategory.Exception)
    Finally
      ' The Finally block raises notifications for every snapshot-derived property on each exit,
      ' including failures and calls that read nothing.
      Me.OnPropertyChanged("ServerVoid")
      Me.OnPropertyChanged("ServiceVersion")
      Me.OnPropertyChanged("Flags")
      Me.OnPropertyChanged("PlatformId")
      Me.OnPropertyChanged("VersionMajor")
      Me.OnPropertyChanged("VersionMinor")
      Me.OnPropertyChanged("Comment")
      Me.OnPropertyChanged("NetType")
      Me.OnPropertyChanged("ProviderVersion")
      Me.OnPropertyChanged("IsServer")
      Me.OnPropertyChanged("IsNFSServer")
      Me.OnPropertyChanged("IsVista")
      Me.OnPropertyChanged("ServerType")
      Me.OnPropertyChanged("ServerName")
      Me.OnPropertyChanged("SID")
      Me.OnPropertyChanged("SIDNameUse")
      Me.OnPropertyChanged("Domain")
      Me.OnPropertyChanged("Provider")
      Me.OnPropertyChanged("OperSysName")
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Function

#Region "IDisposable Support"
  'This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Dispose() passes False, which selects the branch that releases resources; the True branch
    ' only writes a log message.
    Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub

  'IDisposable
  Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
    If FromFinalize Then
      cMELRADEX.cMELRADEXLog.InsertMsg(Me.ModuleName & ".Finalize called")
    Else
      Try
        Me.Volumes = Nothing
        ' The license object is disposed and its reference cleared, so a second Dispose call skips
        ' it.
        If cMELRADEXLicense IsNot Nothing Then
          Me.cMELRADEXLicense.Dispose()
          Me.cMELRADEXLicense = Nothing
        End If
        GC.SuppressFinalize(Me)
      Catch ex As Exception
        MELRADEX_AssertErrAttach(ex)
        Throw
      End Try
    End If
  End Sub
#End Region

  Friend Function PrepareForWrite() As Boolean
    Dim StackLevel As Integer
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".PrepareForWrite", 0)
      ' Returns True without further work when there is no row or the row is already marked
      ' Deleted. Otherwise True only when the row or a child has changes or agent configurations
      ' were deleted; False means there is nothing to write for this server.
      If Me.ServersRow Is Nothing Then
        PrepareForWrite = True
        Exit Function
      End If
      If Me.ServersRow.RowState = DataRowState.Deleted Then
        PrepareForWrite = True
        Exit Function
      End If
      ' The snapshot is copied into the row first, so differences it holds show up in HasChanges.
      Me.CopySvrInfoToRecord()
      Dim Changed As Boolean = Me.HasChanges
      'Remove AgentConfig entries, if MELRADEX Communication Agent is no longer used
      If Not Me.AgentRunning Then
        ' DeleteAllAgentConfigs reports whether it deleted anything, and that result is added to
        ' Changed.
        Changed = Changed Or Me.DeleteAllAgentConfigs()
      End If
      If Changed Then
        'Getting the password could access network resources; for this reason, it is called when
        '   preparing for write. The commit is not done here because the data set
        '   knows what tables must be committed.
        Dim AgentReg2 As String = Me.AgentReg2S
        ' The AgentReg2S result is written back when the stored value begins with "*7" and differs
        ' from it, or when the stored value does not begin with "*7" but the result does. VB's
        ' AndAlso binds tighter than OrElse, so the two halves are alternatives.
        If Me.ServersRow.AgentReg2.StartsWith("*7") AndAlso AgentReg2 <> Me.ServersRow.AgentReg2 OrElse _
             Not Me.ServersRow.AgentReg2.StartsWith("*7") AndAlso AgentReg2.StartsWith("*7") Then
          Me.ServersRow.AgentReg2 = AgentReg2
        End If
        ' The row is stamped with the UTC time and UserAndMachineNames, then every configuration
        ' and outgoing connection prepares itself.
        Me.ServersRow.AlterDate = DateTime.UtcNow
        Me.ServersRow.AlterUser = UserAndMachineNames
        For Each c As AgentConfig In Me.AgentConfigs
          c.PrepareForWrite()
        Next
            For Each c As ConnectionItem In Me.ConnectionsFromAgent
                c.PrepareForWrite()
            Next
            PrepareForWrite = True
        End If
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      ' The count is reset only when the function returns True, which allows another 10 AgentReg2
      ' changes before the next write.
      If PrepareForWrite Then Me.NumPswdChanges = 0
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Function

  Private Function DeleteAllAgentConfigs() As Boolean
    Dim StackLevel As Integer
    Dim DeletedConfigs As Boolean = False
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".DeleteAllAgentConfigs")
      ' When a Dispatcher exists and the call comes from another thread, the method reruns itself
      ' on the Dispatcher's thread through Invoke and returns that Boolean, so AgentConfigs is
      ' changed only on that thread.
      If m_ServerSet.Dispatcher IsNot Nothing AndAlso _
         m_ServerSet.Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
        Dim ret As Object = m_ServerSet.Dispatcher.Invoke( _
            CType(Function() DeleteAllAgentConfigs(), Func(Of Boolean)), New Object() {})
        If ret IsNot Nothing Then DeletedConfigs = CType(ret, Boolean)
        Return DeletedConfigs
      End If
      ' Walks from the last index down, so the loop stays valid if DeleteConfig takes an entry out
      ' of AgentConfigs; the results are ORed, and the collection is cleared afterwards either
      ' way.
      For i As Integer = Me.AgentConfigs.Count - 1 To 0 Step -1
        DeletedConfigs = DeletedConfigs Or Me.AgentConfigs(i).DeleteConfig
      Next
      Me.AgentConfigs.Clear()
      Return DeletedConfigs
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Function

  Private Sub CopySvrInfoToRecord()
    ' Each column is written only when it differs from the snapshot, so an unchanged value leaves
    ' the row as it was.
    With Me.ServersRow
      If .DomainName <> m_SvrInfo.DomainName Then .DomainName = m_SvrInfo.DomainName
      If .Provider <> m_SvrInfo.Provider Then .Provider = m_SvrInfo.Provider
      ' The packed value is split: &H30002 gives NetType 3 from the high 16 bits and NetSubType 2
      ' from the low 16 bits.
      Dim NetType As Short = CType(m_SvrInfo.NetType >> 16, Short) 'NET TYPE
      If .NetType <> NetType Then .NetType = NetType
      Dim SubNet As Short = CType(m_SvrInfo.NetType And &HFFFF&, Short)
      If .NetSubType <> SubNet Then .NetSubType = SubNet
      If .VersionMajor <> m_SvrInfo.VersionMajor Then .VersionMajor = m_SvrInfo.VersionMajor
      If .VersionMinor <> m_SvrInfo.VersionMinor Then .VersionMinor = m_SvrInfo.VersionMinor
      ' DateChecked is restamped when the type, flags or SID change, but not for domain, provider,
      ' network type or version changes.
      If .SV_Type <> m_SvrInfo.SV_Type Then
        .SV_Type = m_SvrInfo.SV_Type
        .DateChecked = DateTime.UtcNow
      End If
      If .SV_Flags <> m_SvrInfo.Flags Then
        .SV_Flags = m_SvrInfo.Flags
        .DateChecked = DateTime.UtcNow
      End If
      If .SID <> m_SvrInfo.SID Then
        .SID = m_SvrInfo.SID
        .DateChecked = DateTime.UtcNow
      End If
      'Exposes any unchecked changes to server version and SID
      Dim Value As Integer = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, _
                    .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
      ' Security2 is written only when the value computed from the final columns differs from the
      ' stored one.
      If .Security2 <> Value Then .Security2 = Value
    End With
  End Sub

  Property SvrInfo() As ServerInfo
    Get
      Return m_SvrInfo
    End Get
    Set(ByVal value As ServerInfo)
      ' The snapshot is replaced and copied into the row before the notifications go out, so
      ' bindings read the updated row.
      m_SvrInfo = value
      CopySvrInfoToRecord()
      Me.OnPropertyChanged("IsVista")
      Me.OnPropertyChanged("ServerType")
      Me.OnPropertyChanged("ServerName")
      Me.OnPropertyChanged("SID")
      Me.OnPropertyChanged("Domain")
      Me.OnPropertyChanged("Provider")
      Me.OnPropertyChanged("OperSysName")
      Me.OnPropertyChanged("AgentRunning")
      Me.OnPropertyChanged("LicensedUse")
      Me.OnPropertyChanged("ProductUse")
    End Set
  End Property

  Public ReadOnly Property OperSysName() As String
    Get
      Dim s As String
      ' An unread snapshot gives message 4924; otherwise the text starts with the version and
      ' GetOperatingSystemName, with workstation mode chosen when IsServer is False.
      If SvrInfo.SV_Type = 0 Then
        s = MELRADEX_Msg(4924)
      Else
        s = String.Format("OS Version {0}.{1} {2} ", _
                    VersionMajor, VersionMinor, cMELRADEX.GetOperatingSystemName(VersionMajor, VersionMinor, Not Me.IsServer))
      End If
      If Len(ServiceVersion) > 0 Then s &= String.Format(MELRADEX_Msg(4927), ServiceVersion)
      ' Checked only when a service item is already cached, so reading OperSysName never creates
      ' one.
      If m_ComService IsNot Nothing Then
        If m_ComService.FileIOConnected AndAlso m_ComService.RDCVersion = 0 _
        Then s &= vbNewLine & MELRADEX_Msg(4928)
      End If
      If Me.ServersRow IsNot Nothing Then
        If (Me.ServersRow.Flags And ServersFlags.LockingDriverInstalled) _
        Then s &= vbNewLine & MELRADEX_Msg(5854)
      End If
      ' Every read is logged, including reads made by bindings and by ToString.
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXServerItem ServerName={0}, OperSysName={1}", Me.ServerName, s))
      End If
      Return s
    End Get
  End Property


  Friend Sub New(ByVal ServerName As String, ByVal ServerId As Integer, ByVal ServersRow As ServersRow, _
                 ByVal IsFTP As Boolean, ByVal ServerSet As MELRADEXServerSet, ByVal ServiceSet As ComServiceSet, _
                 ByVal IsSyncEndpointClient As Boolean)
    Dim StackLevel As Integer
    Try
      ' The suffix is added before the first routine push, so all entries from construction onward
      ' carry the ServerId and name.
      Me.ModuleName &= String.Format("[{0},{1}]", ServerId, ServerName)
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".New")
      Me.m_ServerId = ServerId
      Me.m_ServerSet = ServerSet
      m_ServiceSet = ServiceSet
      _ServerName = ServerName
      cMELRADEXLicense = New MELRADEXLicenseLib4.MELRADEXLicense(cMELRADEX)
      Volumes = Nothing
      ' SV_Type None marks the snapshot as unread, so UseServer will query the server unless a
      ' branch below fills in a stub.
      m_SvrInfo = New ServerInfo
      With m_SvrInfo
        .ServerName = ServerName
        .Comment = ""
        .SV_Type = SV_101_TYPES.None
        'A value of 0 is returned if the attribute cannot be determined
        .VersionMajor = 0
        .VersionMinor = 0
        .SID = ""
        .DomainName = ""
        .Provider = ""
        .NetType = 0
        .Flags = ServerInfo.MELRADEXServerInfoFlags.Server
      End With
      If ServersRow Is Nothing Then
        ' A new row gets every column set, so no column is null when the typed accessors read it;
        ' the branches below then fill the snapshot and adjust DateChecked and Flags.
        Me._ServersRow = g_ServersTables.Servers.NewServersRow
        With Me._ServersRow
          .ServerId = ServerId
          .AgentOptions = 0
          .AgentReg1 = ""
          .AgentReg2 = ""
          .AgentTracePath = ""
          .AlterDate = DateTime.UtcNow
          .AlterUser = UserAndMachineNames
          .CertFindType = CType(System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeNotYetValid, Int32)
          .CertMatchValue = ""
          .ClientId = ""
          .DateChecked = #1/1/1900#
          .DBReg1 = ""
          .DBReg2 = ""
          .DomainName = ""
          .Flags = 0
          .HasScheduler = False
          .IsEnabled = True
          .LicensedUse = 0
          .MaxDiskBusy = 1
          .MaxFileCopies = 0
          .MonitorId = 0
          .NetSubType = 0
          .NetType = 0
          .PriorityAdjust = 0
          .ProductUse = 0
          .Provider = ""
          .SchedBusyProcessId = 0
          .Security = "" 'Set after ServerId is assigned
          .Security2 = 0
          .SendIPAddress = ""
          .ServerName = ServerName
          .ServiceConfigFlags = 0
          .ServiceVersion = ""
          .SID = ""
          .StorageAccessName = ""
          .StorageType = 0
          .SV_Flags = 0
          .SV_Type = 0
          .SystemLimitBytesPerMS = 0
          .SystemLimitPercentOfNet = 1 '100%
          .TimeoutSeconds = 0
          .VersionMajor = 0
          .VersionMinor = 0
          If IsFTP Then 'Indicates the server is a 4.5 FTP site, when in reality there is no SMB session
            'Use 4.5 convention instead of 5.0
            m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_SERVER
            m_SvrInfo.VersionMajor = 0
            m_SvrInfo.VersionMinor = 0
            m_SvrInfo.SID = ""
            m_SvrInfo.DomainName = ""
            m_SvrInfo.Provider = "FTP"
            m_SvrInfo.NetType = 0
            m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.Server
            ' The FTP stub needs no query, so DateChecked is stamped now; the FTP flag makes
            ' UseServer keep the stub instead of querying.
            .DateChecked = DateTime.UtcNow
            .Flags = .Flags Or ServersFlags.FTP
          ElseIf IsSyncEndpointClient Then
            ' A sync endpoint client gets a workstation stub without the Server flag, DateChecked
            ' stays at 1900, and both SyncEndpointClient and SyncEndpointClientEnabled are set.
            m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_WORKSTATION
            m_SvrInfo.VersionMajor = 0
            m_SvrInfo.VersionMinor = 0
            m_SvrInfo.SID = ""
            m_SvrInfo.DomainName = ""
            m_SvrInfo.Provider = ""
            m_SvrInfo.NetType = 0
            m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.None
            .DateChecked = #1/1/1900#
            .Flags = .Flags Or ServersFlags.SyncEndpointClient Or _
                  ServersFlags.SyncEndpointClientEnabled
          ElseIf m_ComService Is Nothing Then
            ' Without a service, the snapshot stays unread with DateChecked at 1900, so the first
            ' UseServer call queries the server.
            m_SvrInfo.SV_Type = SV_101_TYPES.None
            m_SvrInfo.VersionMajor = 0
            m_SvrInfo.VersionMinor = 0
            m_SvrInfo.SID = ""
            m_SvrInfo.DomainName = ""
            m_SvrInfo.Provider = ""
            m_SvrInfo.NetType = 0
            m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.Server
            .DateChecked = #1/1/1900#
          Else
            RaiseEvent GettingServerInfo(Me)
            Dim ee As MELRADEXException = Nothing
            Dim gr As ServerInfo = Me.ComService.GetServerInfo(Me.ServerName, Me.AgentReg1, Me.AgentReg2, Me.PrivilegesNeeded, ee)
            If ee IsNot Nothing AndAlso ee.EventSeverity >= EventSeverity.Error Then
              MELRADEX_AssertNotify(ee, String.Format(MELRADEX_Msg(4930), Me.ServerName))
            Else
              If gr.SV_Type Then
                If gr.VersionMajor > 0 Then
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring error={0} 0x{0:x} from GetServerInfo", gr.ErrorCode))
                  gr.ErrorCode = 0
                End If
              End If
              'Everything but ErrorCode is copied only when no error is reported
              If gr.ErrorCode = 0 Then
                m_SvrInfo = gr
              Else
                m_SvrInfo.ErrorCode = gr.ErrorCode
              End If
              If m_SvrInfo.ErrorCode = 0 Then
                .DateChecked = DateTime.UtcNow
              Else
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, , m_SvrInfo.ErrorCode)
                MELRADEX_AssertNotify(cMELRADEX.MELRADEXErr_LastException, String.Format(MELRADEX_Msg(4930), Me.ServerName))
              End If
            End If
          End If
          ' The Workstation bit follows the snapshot's Server flag: the FTP stub counts as a
          ' server and the endpoint client stub as a workstation.
          If Me.IsServer Then
            .Flags = .Flags And Not ServersFlags.Workstation
          Else
            .Flags = .Flags Or ServersFlags.Workstation
          End If
          ' The Security column holds ServerName encoded with argument 3; for adopted rows the
          ' constructor decodes it and re-encodes it when it no longer matches ServerName.
          .Security = MELRADEXCrypto.Symmetric.TranslateTo(.ServerName, 3)
          'This instruction must follow assignment of all initial data
          '   elements that may be Security-2 tested subsequently
          .Security2 = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, _
              .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
          ' The row joins the Servers table only after Security2 has been computed from its final
          ' columns.
          g_ServersTables.Servers.AddServersRow(Me._ServersRow)
        End With
      Else 'Row not Nothing, so fill in server item
        ' A null TimeoutSeconds is set to 0 before adoption, so the typed TimeoutSeconds accessor
        ' can read the column.
        If ServersRow.IsTimeoutSecondsNull Then ServersRow.TimeoutSeconds = 0
        ' Assigning through the property copies the row's identity columns into the snapshot.
        Me.ServersRow = ServersRow
        With Me.ServersRow
          m_ServerVoid = False
          Me._ServerVoidReason = Nothing
          Dim lSecurity As Integer = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, _
              .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
          ' When the recomputed value differs from the stored Security2, the stored value is
          ' replaced and the change logged. Otherwise Security is re-encoded if it no longer
          ' decodes to ServerName, and version, network type and flags are loaded into the
          ' snapshot with ProviderVersion set to 0.
          If lSecurity <> .Security2 Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Security2 updated from 0x{0:x} to 0x{1:x}", .Security2, lSecurity))
            .Security2 = lSecurity
          Else
            If MELRADEXCrypto.Symmetric.TranslateFrom(.Security, 3) <> .ServerName Then _
              .Security = MELRADEXCrypto.Symmetric.TranslateTo(.ServerName, 3)
            m_SvrInfo.VersionMajor = .VersionMajor
            m_SvrInfo.VersionMinor = .VersionMinor
            m_SvrInfo.NetType = (CInt(.NetType) << 16) Or .NetSubType
            m_SvrInfo.ProviderVersion = 0
            m_SvrInfo.Flags = CType(.SV_Flags, ServerInfo.MELRADEXServerInfoFlags)
          End If
        End With
      End If
    Catch ex As Exception
      cMELRADEX.MELRADEX_ErrAttach(0, "", True, , , , , , ex)
      Throw
    Finally
      ' The Finally block logs ToString even when construction fails, and ToString reads many
      ' properties of the partly built item.
      If cMELRADEX.cMELRADEXLog.LogIsActive Then _
        cMELRADEX.cMELRADEXLog.InsertMsg(Me.ToString)
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
  End Sub

  Private Sub OnPropertyChanged(ByVal propname As String)
    ' Empty or Nothing names raise nothing; any other name raises its own event followed by
    ' "ClassChanged", so a listener can react to any change through one name.
    If Not String.IsNullOrEmpty(propname) Then
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ClassChanged"))
    End If
  End Sub

  ''' <summary>
  ''' Return the [[AgentConfig]] object with the specified unique
  ''' AgentConfigId.
  ''' </summary>
  ''' <param name="AgentConfigId"></param>
  ''' <returns></returns>
  Public Function FindAgentConfig(ByVal AgentConfigId As String) As AgentConfig
    ' A linear search over AgentConfigs that stops at the first matching AgentConfigId and returns
    ' Nothing when none matches.
    Dim ff As AgentConfig = Nothing
    For Each f As AgentConfig In Me.AgentConfigs
      If f.AgentConfigsRow.AgentConfigId = AgentConfigId Then
        ff = f : Exit For
      End If
    Next
    Return ff
  End Function

  Public Function FindOrAddListenPort(ByVal PortNumber As Integer, _
        ByVal BindingType As BindingTypes, _
        ByVal EncryptionType As EncryptionTypes, ByRef ErrorMessage As String, _
        Optional ByVal ListenAccessName As String = "") _
      As AgentConfig
    Dim StackLevel As Integer
    Dim Config As AgentConfig = Nothing
    ErrorMessage = ""
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".FindOrAddListenPort", -2)
      Dim LookupPort As Integer = PortNumber
      ' A port of 0 is looked up as the default: DefaultTCPPort from the service set for TCP, 80
      ' for FTP, and 0 unchanged for any other binding type.
      If LookupPort = 0 Then
        Select Case BindingType
          Case BindingTypes.TCP : LookupPort = m_ServiceSet.clsMELRADEXComConfig.DefaultTCPPort
          Case BindingTypes.FTP : LookupPort = 80
        End Select
      End If
      ' The search uses LookupPort, but a new row stores PortNumber as given: PortNumber 0 with
      ' TCP searches for DefaultTCPPort and, on a miss, adds a row with port 0.
      Dim enm1 As IEnumerable(Of AgentConfig) = From c As AgentConfig In AgentConfigs _
                                                Where c.PortNumber = LookupPort _
                                                      AndAlso c.BindingType = BindingType _
                                                      AndAlso c.EncryptionType = EncryptionType
      Config = (From c As AgentConfig In enm1 Select c).FirstOrDefault
      If Config Is Nothing Then
        Dim rrow As DBServers.AgentConfigsRow = g_ServersTables.AgentConfigs.NewAgentConfigsRow
        With rrow
          .AgentConfigId = System.Guid.NewGuid.ToString
          .AgentId = ServerId
          .AlterDate = DateTime.UtcNow
          .AlterUser = UserAndMachineNames
          .BindingType = BindingType
          .EncryptionType = EncryptionType
          .Flags = 0
          ' An explicit listen access name wins; otherwise AgentAccessName supplies the primary
          ' configuration's name or ServerName.
          If Len(ListenAccessName) > 0 Then .ListenAccessName = ListenAccessName _
          Else .ListenAccessName = Me.AgentAccessName
          .PortNumber = PortNumber
        End With
        g_ServersTables.AgentConfigs.AddAgentConfigsRow(rrow)
        Config = New AgentConfig(Me, rrow)
        AgentConfigs.Add(Config)
      End If
    Catch ex As Exception
      ' Errors are reported through MELRADEX_AssertNotify and not rethrown; the caller gets
      ' Nothing and a message starting with "Unexpected error. ".
      MELRADEX_AssertNotify(ex)
      ErrorMessage = "Unexpected error. " + MELRADEXException.MELRADEX_ExceptionMessage(ex)
      Config = Nothing
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
    Return Config
  End Function

  ''' <summary>
  ''' Find or add a connection from the current [[MELRADEXServerItem]] that uses the
  ''' listen configuration identified by AgentConfigId.
  ''' </summary>
  ''' <param name="SourceAgentId">The [[MELRADEXServerItem.ServerId]] value identifying
  ''' the source server.</param>
  ''' <param name="AgentConfigId">Identifies the listen configuration used by the connection.</param>
  ''' <param name="ErrorMessage">Identifies an error message to be returned to
  '''     the caller if the connection cannot be added.</param>
  ''' <returns>Returns the existing [[ConnectionItem]] or a new connection item
  ''' created by this routine.</returns>
  Public Function FindOrAddAgentConnection(ByVal SourceAgentId As Integer, ByVal AgentConfigId As String, ByRef ErrorMessage As String) As ConnectionItem
    Dim StackLevel As Integer
    Dim Connection As ConnectionItem = Nothing
    ErrorMessage = ""
    Try
      StackLevel = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".FindOrAddAgentConnection", -2)
      ' A connection matches when it has the same SourceAgentId and AgentConfigId among this
      ' server's outgoing connections; the first match is returned.
      Dim enm1 As IEnumerable(Of ConnectionItem) = From c In ConnectionsFromAgent _
                                Where c.SourceAgentId = SourceAgentId _
                                      AndAlso c.AgentConfigId = AgentConfigId
      Connection = (From c In enm1 Select c).FirstOrDefault
      If Connection Is Nothing Then
        ' A new connection starts with DestAgentId and RoutingAgentId 0, Priority 100,
        ' LimitPercentOfNet 1, an empty AccessName and a PerformanceTestDate of 1900, and is added
        ' to the table before it is wrapped.
        Dim rrow As DBServers.AgentConnectionsRow = g_ServersTables.AgentConnections.NewAgentConnectionsRow
        rrow.AlterDate = DateTime.UtcNow
        rrow.AccessName = ""
        With rrow
          .AgentConfigId = AgentConfigId
          .BestBytesPerMS = 0
          .Compression = 0
          .ConnectionId = System.Guid.NewGuid.ToString
          .DestAgentId = 0
          .Flags = 0
          .Latency = 0
          .LimitBytesPerMS = 0
          .LimitPercentOfNet = 1
          .PerformanceTestDate = #1/1/1900#
          .Priority = 100
          .RoutingAgentId = 0
          .SendIPAddress = ""
          .SourceAgentId = SourceAgentId
          .TimeoutSeconds = 0
        End With
        g_ServersTables.AgentConnections.AddAgentConnectionsRow(rrow)
        Connection = New ConnectionItem(Me, rrow)
        ConnectionsFromAgent.Add(Connection)
      End If
    Catch ex As Exception
      ' Errors are reported and not rethrown; ErrorMessage is set and Connection is returned as it
      ' stands, which is Nothing when the failure came before it was created.
      MELRADEX_AssertNotify(ex)
      ErrorMessage = "Unexpected error. " + MELRADEXException.MELRADEX_ExceptionMessage(ex)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StackLevel)
    End Try
    Return Connection
  End Function

  Dim _ConnectionsFromAgent As ObservableCollection(Of ConnectionItem)

  Public ReadOnly Property ConnectionsFromAgent() As ObservableCollection(Of ConnectionItem)
    Get
      ' Built once from the AgentConnections rows whose SourceAgentId is this ServerId, ordered by
      ' AccessName; RejectChanges clears and rebuilds it.
      If _ConnectionsFromAgent Is Nothing Then
        _ConnectionsFromAgent = New ObservableCollection(Of ConnectionItem)
        Dim lst As IEnumerable(Of DBServers.AgentConnectionsRow) = From s In g_ServersTables.AgentConnections _
                                                            Where s.SourceAgentId = ServerId _
                                                            Order By s.AccessName
                                                            Select s
        Dim result As List(Of DBServers.AgentConnectionsRow) = lst.ToList
        For Each a As DBServers.AgentConnectionsRow In result
          _ConnectionsFromAgent.Add(New ConnectionItem(Me, a))
        Next
      End If
      Return _ConnectionsFromAgent
    End Get
  End Property

  ''' <summary>
  ''' Refresh the current [[ServersRow]] with the latest data contained in
  ''' the database, so that the latest changes are effective for the current
  ''' server and the current dataset.
  ''' </summary>
  Public Sub RefreshServersRow()
    Try
      ' The table is refilled with a query built from m_ServerId; the setter then copies the row
      ' into the snapshot, and when no row is found ServersRow becomes Nothing.
      cAdoNet.FillDataTable("Select * From Servers Where ServerId=" & m_ServerId, False, g_ServersTables.Servers, _
                CommandType.Text, 600)
      Me.ServersRow = (From fn As ServersRow In g_ServersTables.Servers Where fn.ServerId = m_ServerId).FirstOrDefault
    Catch ex As Exception
      Throw
    End Try
  End Sub

    ''' <summary>
    ''' Return a relatively complete string describing the current 
    ''' MELRADEXServerItem object, including the SvrInfo properties.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' Building the text has side effects: RunsScheduler may set its bit in the row, HasChanges
        ' calls cAdoNet.VerifyRowChanged, and OperSysName writes to the log.
        Dim s As New StringBuilder(4096)
        s.AppendFormat("MELRADEXServerItem ServerName={0}", Me.ServerName)
        s.AppendFormat(", ServerId={0}", Me.ServerId)
        s.AppendFormat(", IsServer={0}", Me.IsServer)
        s.AppendFormat(", ServerType={0}", Me.ServerType)
        s.Append(Environment.NewLine)

        s.AppendFormat("    LicensedUse={0}", Me.LicensedUse)
        s.AppendFormat(", ProductUse={0}", Me.ProductUse)
        s.Append(Environment.NewLine)

        s.AppendFormat("    AgentAccessName={0}", Me.AgentAccessName)
        s.AppendFormat(", AgentOptions={0}", Me.AgentOptions)
        s.AppendFormat(", AgentRunning={0}", Me.AgentRunning)
        s.AppendFormat(", AgentTracePath={0}", Me.AgentTracePath)
        s.AppendFormat(", CertFindType={0}", Me.CertFindType)
        s.AppendFormat(", CertMatchValue={0}", Me.CertMatchValue)
        s.Append(Environment.NewLine)

        s.AppendFormat("    Flags={0}", Me.Flags)
        s.AppendFormat(", HasChanges={0}", Me.HasChanges)
        s.AppendFormat(", HasScheduler={0}", Me.HasScheduler)
        s.AppendFormat(", DiscoverOtherServices={0}", Me.DiscoverOtherServices)
        s.Append(Environment.NewLine)

        s.AppendFormat("    RunsScheduler={0}", Me.RunsScheduler)
        s.AppendFormat(", IsLogReceiver={0}", Me.IsLogReceiver)
        s.AppendFormat(", IsNetwareNet={0}", Me.IsNetwareNet)
        s.AppendFormat(", IsNFSServer={0}", Me.IsNFSServer)
        s.AppendFormat(", IsSyncEndpointClient={0}", Me.IsSyncEndpointClient)
        s.AppendFormat(", IsSyncEndpointClientEnabled={0}", Me.IsSyncEndpointClientEnabled)
        s.AppendFormat(", IsVista={0}", Me.IsVista)
        s.AppendFormat(", IsWin2K={0}", Me.IsWin2K)
        s.AppendFormat(", IsWinNT={0}", Me.IsWinNT)
        s.Append(Environment.NewLine)

        s.AppendFormat("    NICMAC={0}", Me.NICMAC)
        s.AppendFormat(", Domain={0}", Me.Domain)
        s.AppendFormat(", OperSysName={0}", Me.OperSysName)
        s.AppendFormat(", NetType={0}", Me.NetType)
        s.Append(Environment.NewLine)

        s.AppendFormat("    Comment={0}", Me.Comment)
        s.AppendFormat(", OptionsText={0}", Me.OptionsText)
        s.AppendFormat(", PlatformId={0}", Me.PlatformId)
        s.Append(Environment.NewLine)

        s.AppendFormat("    MaxDiskBusy={0}", Me.MaxDiskBusy)
        s.AppendFormat(", MaxFileCopies={0:n0}", Me.MaxFileCopies)
        s.AppendFormat(", NumPswdChanges={0}", Me.NumPswdChanges)
        s.AppendFormat(", OpenHandlesOnLockedReplicaFiles={0}", Me.OpenHandlesOnLockedReplicaFiles)
        s.AppendFormat(", PriorityAdjust={0}", Me.PriorityAdjust)
        s.Append(Environment.NewLine)

        s.AppendFormat("    PrivilegesEnabled={0}", Me.PrivilegesEnabled)
        s.AppendFormat(", PrivilegesNeeded={0}", Me.PrivilegesNeeded)
        s.AppendFormat(", Provider={0}", Me.Provider)
        s.AppendFormat(", ProviderVersion={0}", Me.ProviderVersion)
        s.Append(Environment.NewLine)

        s.AppendFormat("    RootRefCount={0:n0}", Me.RootRefCount)
        s.AppendFormat(", SchedBusyProcessId={0}", Me.SchedBusyProcessId)
        s.AppendFormat(", SendIPAddresses={0}", Me.SendIPAddresses)
        s.AppendFormat(", ServerVoid={0}", Me.ServerVoid)
        s.AppendFormat(", ServiceVersion={0}", Me.ServiceVersion)
        s.Append(Environment.NewLine)

        s.AppendFormat("    SystemLimitBytesPerMS={0}", Me.SystemLimitBytesPerMS)
        s.AppendFormat(", SystemLimitMbps={0}", Me.SystemLimitMbps)
        s.AppendFormat(", SystemLimitPercent={0}", Me.SystemLimitPercent)
        s.AppendFormat(", SystemLimitPercentOfNet={0}", Me.SystemLimitPercentOfNet)
        s.AppendFormat(", TimeoutSeconds={0}", Me.TimeoutSeconds)
        s.Append(Environment.NewLine)

        s.AppendFormat("    TraceDriver={0}", Me.TraceDriver)
        s.AppendFormat(", TraceIOForAllRuleSets={0}", Me.TraceIOForAllRuleSets)
        s.AppendFormat(", TraceIOService={0}", Me.TraceIOService)
        s.AppendFormat(", TraceIOServiceWrap={0}", Me.TraceIOServiceWrap)
        s.AppendFormat(", TraceJournalForAllRuleSets={0}", Me.TraceJournalForAllRuleSets)
        s.AppendFormat(", TraceJrnlService={0}", Me.TraceJrnlService)
        s.AppendFormat(", TraceJrnlServiceWrap={0}", Me.TraceJrnlServiceWrap)
        s.AppendFormat(", TraceStatusService={0}", Me.TraceStatusService)
        s.AppendFormat(", TraceStatusServiceWrap={0}", Me.TraceStatusServiceWrap)
        s.AppendFormat(", TraceTransmissionHeaders={0}", Me.TraceTransmissionHeaders)
        s.Append(Environment.NewLine)

        s.AppendFormat("    VersionMajor={0}", Me.VersionMajor)
        s.AppendFormat(", VersionMinor={0}", Me.VersionMinor)
        s.AppendFormat(", AlterDate={0}", Me.AlterDate)
        s.AppendFormat(", AlterUser={0}", Me.AlterUser)
        s.Append(Environment.NewLine)

        s.Append(Me.SvrInfo.ToString)
        Return s.ToString
    End Function

End Class

Imports DorleTra
Imports MELRADEXComConfigLib
Imports BindingTypes = MELRADEXComConfigLib.BindingTypes
Imports EncryptionTypes = MELRADEXComConfigLib.EncryptionTypes

''' <summary>
''' One listening configuration of an agent (an AgentConfigs row of its server): port, binding,
''' encryption and access name.
''' </summary>
Public Class AgentConfig
  ''' <summary>
  ''' The wrapper copies nothing; every property reads the live row, so changes to the row show
  ''' immediately.
  ''' </summary>
  Public ReadOnly Property ServerItem As MELRADEXServerItem
  Public ReadOnly Property AgentConfigsRow As SyncDBLib.DBTables.AgentConfigsRow

  ''' <summary>
  ''' Neither argument is checked, so a Nothing row fails only at the first property read.
  ''' </summary>
  Public Sub New(ServerItem As MELRADEXServerItem, Row As SyncDBLib.DBTables.AgentConfigsRow)
    Me.ServerItem = ServerItem
    AgentConfigsRow = Row
  End Sub

  Public ReadOnly Property PortNumber As Integer
    Get
      ' Reading any column of a row in the Deleted state throws, so use these properties only
      ' before DeleteConfig.
      Return AgentConfigsRow.PortNumber
    End Get
  End Property
  Public ReadOnly Property BindingType As BindingTypes
    Get
      ' CType does not validate the stored number; a value outside BindingTypes still converts, as
      ' an unnamed member.
      Return CType(AgentConfigsRow.BindingType, BindingTypes)
    End Get
  End Property
  Public ReadOnly Property EncryptionType As EncryptionTypes
    Get
      Return CType(AgentConfigsRow.EncryptionType, EncryptionTypes)
    End Get
  End Property
  Public ReadOnly Property Flags As Integer
    Get
      Return AgentConfigsRow.Flags
    End Get
  End Property
  Public ReadOnly Property ListenAccessName As String
    Get
      Return AgentConfigsRow.ListenAccessName
    End Get
  End Property

  ''' <summary>
  ''' This is True for Added, Modified and Deleted rows, and for Detached rows too.
  ''' </summary>
  Public ReadOnly Property HasChanges As Boolean
    Get
      Return AgentConfigsRow.RowState <> DataRowState.Unchanged
    End Get
  End Property

  Public Sub RejectChanges()
    ' RejectChanges removes an Added row from its table and restores a Modified or Deleted row to
    ' its original values; a Detached row belongs to no table and is left alone.
    If AgentConfigsRow.RowState <> DataRowState.Detached Then AgentConfigsRow.RejectChanges()
  End Sub

  ''' <summary>Stamps a changed row with the time and user before it is written.</summary>
  Public Sub PrepareForWrite()
    ' Unchanged rows are not stamped, because writing the stamp would mark them Modified and force
    ' a write. Deleted rows are skipped because their columns cannot be set.
    If AgentConfigsRow.RowState = DataRowState.Added OrElse AgentConfigsRow.RowState = DataRowState.Modified Then
      AgentConfigsRow.AlterDate = DateTime.UtcNow
      AgentConfigsRow.AlterUser = MELRADEXCommon.UserAndMachineNames
    End If
  End Sub

  ''' <summary>Marks the row deleted; True when there was a row to delete.</summary>
  Public Function DeleteConfig() As Boolean
    ' A second call returns False. Deleting an Added row detaches it outright, so nothing is sent
    ' to the database for it.
    If AgentConfigsRow.RowState = DataRowState.Deleted OrElse AgentConfigsRow.RowState = DataRowState.Detached Then Return False
    AgentConfigsRow.Delete()
    Return True
  End Function
End Class

''' <summary>
''' One route from an agent (an AgentConnections row): source, routing and destination agents and
''' the configuration it connects to.
''' </summary>
Public Class ConnectionItem
  Public ReadOnly Property ServerItem As MELRADEXServerItem
  ''' <summary>
  ''' As with AgentConfig, the properties read this live row, and none may be read after
  ''' DeleteConnection.
  ''' </summary>
  Public ReadOnly Property AgentConnectionsRow As SyncDBLib.DBTables.AgentConnectionsRow

  Public Sub New(ServerItem As MELRADEXServerItem, Row As SyncDBLib.DBTables.AgentConnectionsRow)
    Me.ServerItem = ServerItem
    AgentConnectionsRow = Row
  End Sub

  Public ReadOnly Property SourceAgentId As Integer
    Get
      Return AgentConnectionsRow.SourceAgentId
    End Get
  End Property
  Public ReadOnly Property RoutingAgentId As Integer
    Get
      Return AgentConnectionsRow.RoutingAgentId
    End Get
  End Property
  Public ReadOnly Property DestAgentId As Integer
    Get
      Return AgentConnectionsRow.DestAgentId
    End Get
  End Property
  ''' <summary>
  ''' This string refers to the AgentConfig row this route uses.
  ''' </summary>
  Public ReadOnly Property AgentConfigId As String
    Get
      Return AgentConnectionsRow.AgentConfigId
    End Get
  End Property

  Public ReadOnly Property HasChanges As Boolean
    Get
      ' As in AgentConfig, Detached rows also count as changed.
      Return AgentConnectionsRow.RowState <> DataRowState.Unchanged
    End Get
  End Property

  Public Sub RejectChanges()
    If AgentConnectionsRow.RowState <> DataRowState.Detached Then AgentConnectionsRow.RejectChanges()
  End Sub

  Public Sub PrepareForWrite()
    ' As in AgentConfig, this stamp is applied to Added and Modified rows only.
    If AgentConnectionsRow.RowState = DataRowState.Added OrElse AgentConnectionsRow.RowState = DataRowState.Modified Then
      AgentConnectionsRow.AlterDate = DateTime.UtcNow
      AgentConnectionsRow.AlterUser = MELRADEXCommon.UserAndMachineNames
    End If
  End Sub

  Public Sub DeleteConnection()
    ' This is the same guard as DeleteConfig, but it returns nothing, so a repeated call is
    ' silently ignored.
    If AgentConnectionsRow.RowState <> DataRowState.Deleted AndAlso AgentConnectionsRow.RowState <> DataRowState.Detached Then AgentConnectionsRow.Delete()
  End Sub
End Class

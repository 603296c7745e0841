' The configuration database of this computer's services and connections (its XML file is
' written by MELRADEXComConfig.WriteXMLDatabase): four tables keyed by Guid, every column with
' a default so that a new row can be added before all its values are known.
Partial Public Class DBAgentConfig
    Inherits DataSet

    Public ReadOnly Property SourceDatabases As SourceDatabasesDataTable
    Public ReadOnly Property ServiceConfigs As ServiceConfigsDataTable
    Public ReadOnly Property AgentConfigs As AgentConfigsDataTable
    Public ReadOnly Property AgentConnections As AgentConnectionsDataTable

    Public Sub New()
        DataSetName = "DBAgentConfig"
        _SourceDatabases = New SourceDatabasesDataTable : Tables.Add(_SourceDatabases)
        _ServiceConfigs = New ServiceConfigsDataTable : Tables.Add(_ServiceConfigs)
        _AgentConfigs = New AgentConfigsDataTable : Tables.Add(_AgentConfigs)
        _AgentConnections = New AgentConnectionsDataTable : Tables.Add(_AgentConnections)
        Relations.Add(New DataRelation("ServiceConfigs_AgentConfigs", _ServiceConfigs.Columns("ServiceConfigId"), _AgentConfigs.Columns("ServiceConfigId"), False))
    End Sub

    Private Shared Sub AddColumn(Table As DataTable, Name As String, ColType As Type, DefaultValue As Object)
        Table.Columns.Add(Name, ColType).DefaultValue = DefaultValue
    End Sub

    Public Class SourceDatabasesDataTable
        Inherits DataTable
        Implements IEnumerable(Of SourceDatabasesRow)
        Public Sub New()
            TableName = "SourceDatabases"
            AddColumn(Me, "DBGUID", GetType(Guid), Guid.Empty)
            AddColumn(Me, "SchemaVersion", GetType(Integer), 0)
            AddColumn(Me, "AlterDate", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "DBDateZero", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "Description", GetType(String), "")
            AddColumn(Me, "Flags", GetType(Integer), 0)
            PrimaryKey = {Columns("DBGUID")}
        End Sub
        Public Function NewSourceDatabasesRow() As SourceDatabasesRow
            Return CType(NewRow(), SourceDatabasesRow)
        End Function
        Public Sub AddSourceDatabasesRow(Row As SourceDatabasesRow)
            Rows.Add(Row)
        End Sub
        Public Function FindByDBGUID(DBGUID As Guid) As SourceDatabasesRow
            Return CType(Rows.Find(DBGUID), SourceDatabasesRow)
        End Function
        Default Public ReadOnly Property Item(Index As Integer) As SourceDatabasesRow
            Get
                Return CType(Rows(Index), SourceDatabasesRow)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of SourceDatabasesRow) Implements IEnumerable(Of SourceDatabasesRow).GetEnumerator
            Return Rows.Cast(Of SourceDatabasesRow).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property
        Protected Overrides Function CreateInstance() As DataTable
            Return New SourceDatabasesDataTable
        End Function
        Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
            Return New SourceDatabasesRow(Builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(SourceDatabasesRow)
        End Function
    End Class

    Public Class SourceDatabasesRow
        Inherits DataRow
        Protected Friend Sub New(Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub
        Public Property DBGUID As Guid
            Get
                Return CType(Me("DBGUID"), Guid)
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        Public Function IsDBGUIDNull() As Boolean
            Return IsNull("DBGUID")
        End Function
        Public Property SchemaVersion As Integer
            Get
                Return CType(Me("SchemaVersion"), Integer)
            End Get
            Set(value As Integer)
                Me("SchemaVersion") = value
            End Set
        End Property
        Public Function IsSchemaVersionNull() As Boolean
            Return IsNull("SchemaVersion")
        End Function
        Public Property AlterDate As Date
            Get
                Return CType(Me("AlterDate"), Date)
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Function IsAlterDateNull() As Boolean
            Return IsNull("AlterDate")
        End Function
        Public Property DBDateZero As Date
            Get
                Return CType(Me("DBDateZero"), Date)
            End Get
            Set(value As Date)
                Me("DBDateZero") = value
            End Set
        End Property
        Public Function IsDBDateZeroNull() As Boolean
            Return IsNull("DBDateZero")
        End Function
        Public Property Description As String
            Get
                Return CType(Me("Description"), String)
            End Get
            Set(value As String)
                Me("Description") = value
            End Set
        End Property
        Public Function IsDescriptionNull() As Boolean
            Return IsNull("Description")
        End Function
        Public Property Flags As Integer
            Get
                Return CType(Me("Flags"), Integer)
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
    End Class

    Public Class ServiceConfigsDataTable
        Inherits DataTable
        Implements IEnumerable(Of ServiceConfigsRow)
        Public Sub New()
            TableName = "ServiceConfigs"
            AddColumn(Me, "ServiceConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "DBGUID", GetType(Guid), Guid.Empty)
            AddColumn(Me, "ComputerName", GetType(String), "")
            AddColumn(Me, "Flags", GetType(Integer), 0)
            AddColumn(Me, "ServiceConfigsFlags", GetType(Integer), 0)
            AddColumn(Me, "AgentOptions", GetType(Integer), 0)
            AddColumn(Me, "AlterDate", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "AlterUser", GetType(String), "")
            AddColumn(Me, "CertFindType", GetType(Integer), 0)
            AddColumn(Me, "CertMatchValue", GetType(String), "")
            AddColumn(Me, "MaxDiskBusy", GetType(Short), CShort(0))
            AddColumn(Me, "MaxFileCopies", GetType(Integer), 0)
            AddColumn(Me, "SendIPAddress", GetType(String), "")
            AddColumn(Me, "ServerId", GetType(Integer), 0)
            AddColumn(Me, "SID", GetType(String), "")
            AddColumn(Me, "SystemLimitBytesPerMS", GetType(Double), 0.0#)
            AddColumn(Me, "SystemLimitPercentOfNet", GetType(Double), 0.0#)
            AddColumn(Me, "TimeoutSeconds", GetType(Integer), 0)
            AddColumn(Me, "TracePath", GetType(String), "")
            AddColumn(Me, "VersionMajor", GetType(Integer), 0)
            AddColumn(Me, "VersionMinor", GetType(Integer), 0)
            PrimaryKey = {Columns("ServiceConfigId")}
        End Sub
        Public Function NewServiceConfigsRow() As ServiceConfigsRow
            Return CType(NewRow(), ServiceConfigsRow)
        End Function
        Public Sub AddServiceConfigsRow(Row As ServiceConfigsRow)
            Rows.Add(Row)
        End Sub
        Public Function FindByServiceConfigId(ServiceConfigId As Guid) As ServiceConfigsRow
            Return CType(Rows.Find(ServiceConfigId), ServiceConfigsRow)
        End Function
        Default Public ReadOnly Property Item(Index As Integer) As ServiceConfigsRow
            Get
                Return CType(Rows(Index), ServiceConfigsRow)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ServiceConfigsRow) Implements IEnumerable(Of ServiceConfigsRow).GetEnumerator
            Return Rows.Cast(Of ServiceConfigsRow).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property
        Protected Overrides Function CreateInstance() As DataTable
            Return New ServiceConfigsDataTable
        End Function
        Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
            Return New ServiceConfigsRow(Builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(ServiceConfigsRow)
        End Function
    End Class

    Public Class ServiceConfigsRow
        Inherits DataRow
        Protected Friend Sub New(Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub
        Public Property ServiceConfigId As Guid
            Get
                Return CType(Me("ServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        Public Function IsServiceConfigIdNull() As Boolean
            Return IsNull("ServiceConfigId")
        End Function
        Public Property DBGUID As Guid
            Get
                Return CType(Me("DBGUID"), Guid)
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        Public Function IsDBGUIDNull() As Boolean
            Return IsNull("DBGUID")
        End Function
        Public Property ComputerName As String
            Get
                Return CType(Me("ComputerName"), String)
            End Get
            Set(value As String)
                Me("ComputerName") = value
            End Set
        End Property
        Public Function IsComputerNameNull() As Boolean
            Return IsNull("ComputerName")
        End Function
        Public Property Flags As Integer
            Get
                Return CType(Me("Flags"), Integer)
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
        Public Property ServiceConfigsFlags As Integer
            Get
                Return CType(Me("ServiceConfigsFlags"), Integer)
            End Get
            Set(value As Integer)
                Me("ServiceConfigsFlags") = value
            End Set
        End Property
        Public Function IsServiceConfigsFlagsNull() As Boolean
            Return IsNull("ServiceConfigsFlags")
        End Function
        Public Property AgentOptions As Integer
            Get
                Return CType(Me("AgentOptions"), Integer)
            End Get
            Set(value As Integer)
                Me("AgentOptions") = value
            End Set
        End Property
        Public Function IsAgentOptionsNull() As Boolean
            Return IsNull("AgentOptions")
        End Function
        Public Property AlterDate As Date
            Get
                Return CType(Me("AlterDate"), Date)
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Function IsAlterDateNull() As Boolean
            Return IsNull("AlterDate")
        End Function
        Public Property AlterUser As String
            Get
                Return CType(Me("AlterUser"), String)
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        Public Function IsAlterUserNull() As Boolean
            Return IsNull("AlterUser")
        End Function
        Public Property CertFindType As Integer
            Get
                Return CType(Me("CertFindType"), Integer)
            End Get
            Set(value As Integer)
                Me("CertFindType") = value
            End Set
        End Property
        Public Function IsCertFindTypeNull() As Boolean
            Return IsNull("CertFindType")
        End Function
        Public Property CertMatchValue As String
            Get
                Return CType(Me("CertMatchValue"), String)
            End Get
            Set(value As String)
                Me("CertMatchValue") = value
            End Set
        End Property
        Public Function IsCertMatchValueNull() As Boolean
            Return IsNull("CertMatchValue")
        End Function
        Public Property MaxDiskBusy As Short
            Get
                Return CType(Me("MaxDiskBusy"), Short)
            End Get
            Set(value As Short)
                Me("MaxDiskBusy") = value
            End Set
        End Property
        Public Function IsMaxDiskBusyNull() As Boolean
            Return IsNull("MaxDiskBusy")
        End Function
        Public Property MaxFileCopies As Integer
            Get
                Return CType(Me("MaxFileCopies"), Integer)
            End Get
            Set(value As Integer)
                Me("MaxFileCopies") = value
            End Set
        End Property
        Public Function IsMaxFileCopiesNull() As Boolean
            Return IsNull("MaxFileCopies")
        End Function
        Public Property SendIPAddress As String
            Get
                Return CType(Me("SendIPAddress"), String)
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
        Public Function IsSendIPAddressNull() As Boolean
            Return IsNull("SendIPAddress")
        End Function
        Public Property ServerId As Integer
            Get
                Return CType(Me("ServerId"), Integer)
            End Get
            Set(value As Integer)
                Me("ServerId") = value
            End Set
        End Property
        Public Function IsServerIdNull() As Boolean
            Return IsNull("ServerId")
        End Function
        Public Property SID As String
            Get
                Return CType(Me("SID"), String)
            End Get
            Set(value As String)
                Me("SID") = value
            End Set
        End Property
        Public Function IsSIDNull() As Boolean
            Return IsNull("SID")
        End Function
        Public Property SystemLimitBytesPerMS As Double
            Get
                Return CType(Me("SystemLimitBytesPerMS"), Double)
            End Get
            Set(value As Double)
                Me("SystemLimitBytesPerMS") = value
            End Set
        End Property
        Public Function IsSystemLimitBytesPerMSNull() As Boolean
            Return IsNull("SystemLimitBytesPerMS")
        End Function
        Public Property SystemLimitPercentOfNet As Double
            Get
                Return CType(Me("SystemLimitPercentOfNet"), Double)
            End Get
            Set(value As Double)
                Me("SystemLimitPercentOfNet") = value
            End Set
        End Property
        Public Function IsSystemLimitPercentOfNetNull() As Boolean
            Return IsNull("SystemLimitPercentOfNet")
        End Function
        Public Property TimeoutSeconds As Integer
            Get
                Return CType(Me("TimeoutSeconds"), Integer)
            End Get
            Set(value As Integer)
                Me("TimeoutSeconds") = value
            End Set
        End Property
        Public Function IsTimeoutSecondsNull() As Boolean
            Return IsNull("TimeoutSeconds")
        End Function
        Public Property TracePath As String
            Get
                Return CType(Me("TracePath"), String)
            End Get
            Set(value As String)
                Me("TracePath") = value
            End Set
        End Property
        Public Function IsTracePathNull() As Boolean
            Return IsNull("TracePath")
        End Function
        Public Property VersionMajor As Integer
            Get
                Return CType(Me("VersionMajor"), Integer)
            End Get
            Set(value As Integer)
                Me("VersionMajor") = value
            End Set
        End Property
        Public Function IsVersionMajorNull() As Boolean
            Return IsNull("VersionMajor")
        End Function
        Public Property VersionMinor As Integer
            Get
                Return CType(Me("VersionMinor"), Integer)
            End Get
            Set(value As Integer)
                Me("VersionMinor") = value
            End Set
        End Property
        Public Function IsVersionMinorNull() As Boolean
            Return IsNull("VersionMinor")
        End Function
        Public Function GetAgentConfigsRows() As AgentConfigsRow()
            Return CType(GetChildRows("ServiceConfigs_AgentConfigs"), AgentConfigsRow())
        End Function
    End Class

    Public Class AgentConfigsDataTable
        Inherits DataTable
        Implements IEnumerable(Of AgentConfigsRow)
        Public Sub New()
            TableName = "AgentConfigs"
            AddColumn(Me, "AgentConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "ServiceConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "AccessName", GetType(String), "")
            AddColumn(Me, "AlterDate", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "AlterUser", GetType(String), "")
            AddColumn(Me, "BindingType", GetType(Integer), 0)
            AddColumn(Me, "EncryptionType", GetType(Integer), 0)
            AddColumn(Me, "Flags", GetType(Integer), 0)
            AddColumn(Me, "LimitBytesPerMS", GetType(Double), 0.0#)
            AddColumn(Me, "LimitPercentOfNet", GetType(Double), 0.0#)
            AddColumn(Me, "PortNumber", GetType(Integer), 0)
            AddColumn(Me, "TimeoutSeconds", GetType(Integer), 0)
            ' The file-IO service's (016) mark of a connection pair that its client deleted.
            AddColumn(Me, "DeletedByClient", GetType(Boolean), False)
            PrimaryKey = {Columns("AgentConfigId")}
        End Sub
        Public Function NewAgentConfigsRow() As AgentConfigsRow
            Return CType(NewRow(), AgentConfigsRow)
        End Function
        Public Sub AddAgentConfigsRow(Row As AgentConfigsRow)
            Rows.Add(Row)
        End Sub
        Public Function FindByAgentConfigId(AgentConfigId As Guid) As AgentConfigsRow
            Return CType(Rows.Find(AgentConfigId), AgentConfigsRow)
        End Function
        Default Public ReadOnly Property Item(Index As Integer) As AgentConfigsRow
            Get
                Return CType(Rows(Index), AgentConfigsRow)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of AgentConfigsRow) Implements IEnumerable(Of AgentConfigsRow).GetEnumerator
            Return Rows.Cast(Of AgentConfigsRow).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property
        Protected Overrides Function CreateInstance() As DataTable
            Return New AgentConfigsDataTable
        End Function
        Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
            Return New AgentConfigsRow(Builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(AgentConfigsRow)
        End Function
    End Class

    Public Class AgentConfigsRow
        Inherits DataRow
        Protected Friend Sub New(Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub
        Public Property AgentConfigId As Guid
            Get
                Return CType(Me("AgentConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("AgentConfigId") = value
            End Set
        End Property
        Public Function IsAgentConfigIdNull() As Boolean
            Return IsNull("AgentConfigId")
        End Function
        Public Property ServiceConfigId As Guid
            Get
                Return CType(Me("ServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        Public Function IsServiceConfigIdNull() As Boolean
            Return IsNull("ServiceConfigId")
        End Function
        Public Property AccessName As String
            Get
                Return CType(Me("AccessName"), String)
            End Get
            Set(value As String)
                Me("AccessName") = value
            End Set
        End Property
        Public Function IsAccessNameNull() As Boolean
            Return IsNull("AccessName")
        End Function
        Public Property AlterDate As Date
            Get
                Return CType(Me("AlterDate"), Date)
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Function IsAlterDateNull() As Boolean
            Return IsNull("AlterDate")
        End Function
        Public Property AlterUser As String
            Get
                Return CType(Me("AlterUser"), String)
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        Public Function IsAlterUserNull() As Boolean
            Return IsNull("AlterUser")
        End Function
        Public Property BindingType As Integer
            Get
                Return CType(Me("BindingType"), Integer)
            End Get
            Set(value As Integer)
                Me("BindingType") = value
            End Set
        End Property
        Public Function IsBindingTypeNull() As Boolean
            Return IsNull("BindingType")
        End Function
        Public Property EncryptionType As Integer
            Get
                Return CType(Me("EncryptionType"), Integer)
            End Get
            Set(value As Integer)
                Me("EncryptionType") = value
            End Set
        End Property
        Public Function IsEncryptionTypeNull() As Boolean
            Return IsNull("EncryptionType")
        End Function
        Public Property Flags As Integer
            Get
                Return CType(Me("Flags"), Integer)
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
        Public Property LimitBytesPerMS As Double
            Get
                Return CType(Me("LimitBytesPerMS"), Double)
            End Get
            Set(value As Double)
                Me("LimitBytesPerMS") = value
            End Set
        End Property
        Public Function IsLimitBytesPerMSNull() As Boolean
            Return IsNull("LimitBytesPerMS")
        End Function
        Public Property LimitPercentOfNet As Double
            Get
                Return CType(Me("LimitPercentOfNet"), Double)
            End Get
            Set(value As Double)
                Me("LimitPercentOfNet") = value
            End Set
        End Property
        Public Function IsLimitPercentOfNetNull() As Boolean
            Return IsNull("LimitPercentOfNet")
        End Function
        Public Property DeletedByClient As Boolean
            Get
                Return CType(Me("DeletedByClient"), Boolean)
            End Get
            Set(value As Boolean)
                Me("DeletedByClient") = value
            End Set
        End Property
        Public Property PortNumber As Integer
            Get
                Return CType(Me("PortNumber"), Integer)
            End Get
            Set(value As Integer)
                Me("PortNumber") = value
            End Set
        End Property
        Public Function IsPortNumberNull() As Boolean
            Return IsNull("PortNumber")
        End Function
        Public Property TimeoutSeconds As Integer
            Get
                Return CType(Me("TimeoutSeconds"), Integer)
            End Get
            Set(value As Integer)
                Me("TimeoutSeconds") = value
            End Set
        End Property
        Public Function IsTimeoutSecondsNull() As Boolean
            Return IsNull("TimeoutSeconds")
        End Function
    End Class

    Public Class AgentConnectionsDataTable
        Inherits DataTable
        Implements IEnumerable(Of AgentConnectionsRow)
        Public Sub New()
            TableName = "AgentConnections"
            AddColumn(Me, "ConnectionId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "SourceServiceConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "DestServiceConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "RouteServiceConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "RouteAgentConfigId", GetType(Guid), Guid.Empty)
            AddColumn(Me, "AccessName", GetType(String), "")
            AddColumn(Me, "AlterDate", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "BestBytesPerMS", GetType(Double), 0.0#)
            AddColumn(Me, "Compression", GetType(Integer), 0)
            AddColumn(Me, "Flags", GetType(Integer), 0)
            AddColumn(Me, "Latency", GetType(Integer), 0)
            AddColumn(Me, "LimitBytesPerMS", GetType(Double), 0.0#)
            AddColumn(Me, "LimitPercentOfNet", GetType(Double), 0.0#)
            AddColumn(Me, "PerformanceTestDate", GetType(Date), New Date(1900, 1, 1))
            AddColumn(Me, "Priority", GetType(Integer), 0)
            AddColumn(Me, "SendIPAddress", GetType(String), "")
            AddColumn(Me, "TimeoutSeconds", GetType(Integer), 0)
            PrimaryKey = {Columns("ConnectionId")}
        End Sub
        Public Function NewAgentConnectionsRow() As AgentConnectionsRow
            Return CType(NewRow(), AgentConnectionsRow)
        End Function
        Public Sub AddAgentConnectionsRow(Row As AgentConnectionsRow)
            Rows.Add(Row)
        End Sub
        Public Function FindByConnectionId(ConnectionId As Guid) As AgentConnectionsRow
            Return CType(Rows.Find(ConnectionId), AgentConnectionsRow)
        End Function
        Default Public ReadOnly Property Item(Index As Integer) As AgentConnectionsRow
            Get
                Return CType(Rows(Index), AgentConnectionsRow)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of AgentConnectionsRow) Implements IEnumerable(Of AgentConnectionsRow).GetEnumerator
            Return Rows.Cast(Of AgentConnectionsRow).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property
        Protected Overrides Function CreateInstance() As DataTable
            Return New AgentConnectionsDataTable
        End Function
        Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
            Return New AgentConnectionsRow(Builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(AgentConnectionsRow)
        End Function
    End Class

    Public Class AgentConnectionsRow
        Inherits DataRow
        Protected Friend Sub New(Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub
        Public Property ConnectionId As Guid
            Get
                Return CType(Me("ConnectionId"), Guid)
            End Get
            Set(value As Guid)
                Me("ConnectionId") = value
            End Set
        End Property
        Public Function IsConnectionIdNull() As Boolean
            Return IsNull("ConnectionId")
        End Function
        Public Property SourceServiceConfigId As Guid
            Get
                Return CType(Me("SourceServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("SourceServiceConfigId") = value
            End Set
        End Property
        Public Function IsSourceServiceConfigIdNull() As Boolean
            Return IsNull("SourceServiceConfigId")
        End Function
        Public Property DestServiceConfigId As Guid
            Get
                Return CType(Me("DestServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("DestServiceConfigId") = value
            End Set
        End Property
        Public Function IsDestServiceConfigIdNull() As Boolean
            Return IsNull("DestServiceConfigId")
        End Function
        Public Property RouteServiceConfigId As Guid
            Get
                Return CType(Me("RouteServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("RouteServiceConfigId") = value
            End Set
        End Property
        Public Function IsRouteServiceConfigIdNull() As Boolean
            Return IsNull("RouteServiceConfigId")
        End Function
        Public Property RouteAgentConfigId As Guid
            Get
                Return CType(Me("RouteAgentConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("RouteAgentConfigId") = value
            End Set
        End Property
        Public Function IsRouteAgentConfigIdNull() As Boolean
            Return IsNull("RouteAgentConfigId")
        End Function
        Public Property AccessName As String
            Get
                Return CType(Me("AccessName"), String)
            End Get
            Set(value As String)
                Me("AccessName") = value
            End Set
        End Property
        Public Function IsAccessNameNull() As Boolean
            Return IsNull("AccessName")
        End Function
        Public Property AlterDate As Date
            Get
                Return CType(Me("AlterDate"), Date)
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Function IsAlterDateNull() As Boolean
            Return IsNull("AlterDate")
        End Function
        Public Property BestBytesPerMS As Double
            Get
                Return CType(Me("BestBytesPerMS"), Double)
            End Get
            Set(value As Double)
                Me("BestBytesPerMS") = value
            End Set
        End Property
        Public Function IsBestBytesPerMSNull() As Boolean
            Return IsNull("BestBytesPerMS")
        End Function
        Public Property Compression As Integer
            Get
                Return CType(Me("Compression"), Integer)
            End Get
            Set(value As Integer)
                Me("Compression") = value
            End Set
        End Property
        Public Function IsCompressionNull() As Boolean
            Return IsNull("Compression")
        End Function
        Public Property Flags As Integer
            Get
                Return CType(Me("Flags"), Integer)
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
        Public Property Latency As Integer
            Get
                Return CType(Me("Latency"), Integer)
            End Get
            Set(value As Integer)
                Me("Latency") = value
            End Set
        End Property
        Public Function IsLatencyNull() As Boolean
            Return IsNull("Latency")
        End Function
        Public Property LimitBytesPerMS As Double
            Get
                Return CType(Me("LimitBytesPerMS"), Double)
            End Get
            Set(value As Double)
                Me("LimitBytesPerMS") = value
            End Set
        End Property
        Public Function IsLimitBytesPerMSNull() As Boolean
            Return IsNull("LimitBytesPerMS")
        End Function
        Public Property LimitPercentOfNet As Double
            Get
                Return CType(Me("LimitPercentOfNet"), Double)
            End Get
            Set(value As Double)
                Me("LimitPercentOfNet") = value
            End Set
        End Property
        Public Function IsLimitPercentOfNetNull() As Boolean
            Return IsNull("LimitPercentOfNet")
        End Function
        Public Property PerformanceTestDate As Date
            Get
                Return CType(Me("PerformanceTestDate"), Date)
            End Get
            Set(value As Date)
                Me("PerformanceTestDate") = value
            End Set
        End Property
        Public Function IsPerformanceTestDateNull() As Boolean
            Return IsNull("PerformanceTestDate")
        End Function
        Public Property Priority As Integer
            Get
                Return CType(Me("Priority"), Integer)
            End Get
            Set(value As Integer)
                Me("Priority") = value
            End Set
        End Property
        Public Function IsPriorityNull() As Boolean
            Return IsNull("Priority")
        End Function
        Public Property SendIPAddress As String
            Get
                Return CType(Me("SendIPAddress"), String)
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
        Public Function IsSendIPAddressNull() As Boolean
            Return IsNull("SendIPAddress")
        End Function
        Public Property TimeoutSeconds As Integer
            Get
                Return CType(Me("TimeoutSeconds"), Integer)
            End Get
            Set(value As Integer)
                Me("TimeoutSeconds") = value
            End Set
        End Property
        Public Function IsTimeoutSecondsNull() As Boolean
            Return IsNull("TimeoutSeconds")
        End Function
    End Class

End Class

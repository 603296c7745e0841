Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ServersDataTable
        Inherits Global.System.Data.TypedTableBase(Of ServersRow)
        
        Private columnServerId As Global.System.Data.DataColumn
        
        Private columnServerName As Global.System.Data.DataColumn
        
        Private columnIsEnabled As Global.System.Data.DataColumn
        
        Private columnSV_Type As Global.System.Data.DataColumn
        
        Private columnVersionMajor As Global.System.Data.DataColumn
        
        Private columnVersionMinor As Global.System.Data.DataColumn
        
        Private columnProvider As Global.System.Data.DataColumn
        
        Private columnPriorityAdjust As Global.System.Data.DataColumn
        
        Private columnNetType As Global.System.Data.DataColumn
        
        Private columnNetSubType As Global.System.Data.DataColumn
        
        Private columnSV_Flags As Global.System.Data.DataColumn
        
        Private columnSecurity As Global.System.Data.DataColumn
        
        Private columnSecurity2 As Global.System.Data.DataColumn
        
        Private columnDateChecked As Global.System.Data.DataColumn
        
        Private columnAgentReg1 As Global.System.Data.DataColumn
        
        Private columnAgentReg2 As Global.System.Data.DataColumn
        
        Private columnDBReg1 As Global.System.Data.DataColumn
        
        Private columnDBReg2 As Global.System.Data.DataColumn
        
        Private columnDomainName As Global.System.Data.DataColumn
        
        Private columnSID As Global.System.Data.DataColumn
        
        Private columnCertFindType As Global.System.Data.DataColumn
        
        Private columnCertMatchValue As Global.System.Data.DataColumn
        
        Private columnClientId As Global.System.Data.DataColumn
        
        Private columnServiceConfigFlags As Global.System.Data.DataColumn
        
        Private columnLicensedUse As Global.System.Data.DataColumn
        
        Private columnProductUse As Global.System.Data.DataColumn
        
        Private columnMaxFileCopies As Global.System.Data.DataColumn
        
        Private columnMaxDiskBusy As Global.System.Data.DataColumn
        
        Private columnSystemLimitBytesPerMS As Global.System.Data.DataColumn
        
        Private columnSystemLimitPercentOfNet As Global.System.Data.DataColumn
        
        Private columnAgentTracePath As Global.System.Data.DataColumn
        
        Private columnAgentOptions As Global.System.Data.DataColumn
        
        Private columnServiceVersion As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnStorageType As Global.System.Data.DataColumn
        
        Private columnStorageAccessName As Global.System.Data.DataColumn
        
        Private columnSendIPAddress As Global.System.Data.DataColumn
        
        Private columnHasScheduler As Global.System.Data.DataColumn
        
        Private columnSchedBusyProcessId As Global.System.Data.DataColumn
        
        Private columnMonitorId As Global.System.Data.DataColumn
        
        Private columnTimeoutSeconds As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property StorageAccessNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnStorageAccessName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property SendIPAddressColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSendIPAddress
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property HasSchedulerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnHasScheduler
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property SchedBusyProcessIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSchedBusyProcessId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property MonitorIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMonitorId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property TimeoutSecondsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTimeoutSeconds
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As ServersRow
            Get
                Return CType(Me.Rows(index),ServersRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event ServersRowChanging As ServersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event ServersRowChanged As ServersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event ServersRowDeleting As ServersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event ServersRowDeleted As ServersRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Sub AddServersRow(ByVal row As ServersRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Function AddServersRow( _
                    ByVal ServerId As Integer,  _
                    ByVal ServerName As String,  _
                    ByVal IsEnabled As Boolean,  _
                    ByVal SV_Type As Integer,  _
                    ByVal VersionMajor As Integer,  _
                    ByVal VersionMinor As Integer,  _
                    ByVal Provider As String,  _
                    ByVal PriorityAdjust As Short,  _
                    ByVal NetType As Short,  _
                    ByVal NetSubType As Integer,  _
                    ByVal SV_Flags As Integer,  _
                    ByVal Security As String,  _
                    ByVal Security2 As Integer,  _
                    ByVal DateChecked As Date,  _
                    ByVal AgentReg1 As String,  _
                    ByVal AgentReg2 As String,  _
                    ByVal DBReg1 As String,  _
                    ByVal DBReg2 As String,  _
                    ByVal DomainName As String,  _
                    ByVal SID As String,  _
                    ByVal CertFindType As Integer,  _
                    ByVal CertMatchValue As String,  _
                    ByVal ClientId As String,  _
                    ByVal ServiceConfigFlags As Integer,  _
                    ByVal LicensedUse As Integer,  _
                    ByVal ProductUse As Integer,  _
                    ByVal MaxFileCopies As Short,  _
                    ByVal MaxDiskBusy As Single,  _
                    ByVal SystemLimitBytesPerMS As Single,  _
                    ByVal SystemLimitPercentOfNet As Single,  _
                    ByVal AgentTracePath As String,  _
                    ByVal AgentOptions As Integer,  _
                    ByVal ServiceVersion As String,  _
                    ByVal Flags As Integer,  _
                    ByVal AlterDate As Date,  _
                    ByVal AlterUser As String,  _
                    ByVal StorageType As Short,  _
                    ByVal StorageAccessName As String,  _
                    ByVal SendIPAddress As String,  _
                    ByVal HasScheduler As Boolean,  _
                    ByVal SchedBusyProcessId As Integer,  _
                    ByVal MonitorId As Integer,  _
                    ByVal TimeoutSeconds As Short) As ServersRow
            Dim rowServersRow As ServersRow = CType(Me.NewRow,ServersRow)
            Dim columnValuesArray() As Object = New Object() {ServerId, ServerName, IsEnabled, SV_Type, VersionMajor, VersionMinor, Provider, PriorityAdjust, NetType, NetSubType, SV_Flags, Security, Security2, DateChecked, AgentReg1, AgentReg2, DBReg1, DBReg2, DomainName, SID, CertFindType, CertMatchValue, ClientId, ServiceConfigFlags, LicensedUse, ProductUse, MaxFileCopies, MaxDiskBusy, SystemLimitBytesPerMS, SystemLimitPercentOfNet, AgentTracePath, AgentOptions, ServiceVersion, Flags, AlterDate, AlterUser, StorageType, StorageAccessName, SendIPAddress, HasScheduler, SchedBusyProcessId, MonitorId, TimeoutSeconds}
            rowServersRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowServersRow)
            Return rowServersRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function FindByServerId(ByVal ServerId As Integer) As ServersRow
            Return CType(Me.Rows.Find(New Object() {ServerId}),ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ServersDataTable = CType(MyBase.Clone,ServersDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ServersDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnServerId = MyBase.Columns("ServerId")
            Me.columnServerName = MyBase.Columns("ServerName")
            Me.columnIsEnabled = MyBase.Columns("IsEnabled")
            Me.columnSV_Type = MyBase.Columns("SV_Type")
            Me.columnVersionMajor = MyBase.Columns("VersionMajor")
            Me.columnVersionMinor = MyBase.Columns("VersionMinor")
            Me.columnProvider = MyBase.Columns("Provider")
            Me.columnPriorityAdjust = MyBase.Columns("PriorityAdjust")
            Me.columnNetType = MyBase.Columns("NetType")
            Me.columnNetSubType = MyBase.Columns("NetSubType")
            Me.columnSV_Flags = MyBase.Columns("SV_Flags")
            Me.columnSecurity = MyBase.Columns("Security")
            Me.columnSecurity2 = MyBase.Columns("Security2")
            Me.columnDateChecked = MyBase.Columns("DateChecked")
            Me.columnAgentReg1 = MyBase.Columns("AgentReg1")
            Me.columnAgentReg2 = MyBase.Columns("AgentReg2")
            Me.columnDBReg1 = MyBase.Columns("DBReg1")
            Me.columnDBReg2 = MyBase.Columns("DBReg2")
            Me.columnDomainName = MyBase.Columns("DomainName")
            Me.columnSID = MyBase.Columns("SID")
            Me.columnCertFindType = MyBase.Columns("CertFindType")
            Me.columnCertMatchValue = MyBase.Columns("CertMatchValue")
            Me.columnClientId = MyBase.Columns("ClientId")
            Me.columnServiceConfigFlags = MyBase.Columns("ServiceConfigFlags")
            Me.columnLicensedUse = MyBase.Columns("LicensedUse")
            Me.columnProductUse = MyBase.Columns("ProductUse")
            Me.columnMaxFileCopies = MyBase.Columns("MaxFileCopies")
            Me.columnMaxDiskBusy = MyBase.Columns("MaxDiskBusy")
            Me.columnSystemLimitBytesPerMS = MyBase.Columns("SystemLimitBytesPerMS")
            Me.columnSystemLimitPercentOfNet = MyBase.Columns("SystemLimitPercentOfNet")
            Me.columnAgentTracePath = MyBase.Columns("AgentTracePath")
            Me.columnAgentOptions = MyBase.Columns("AgentOptions")
            Me.columnServiceVersion = MyBase.Columns("ServiceVersion")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnStorageType = MyBase.Columns("StorageType")
            Me.columnStorageAccessName = MyBase.Columns("StorageAccessName")
            Me.columnSendIPAddress = MyBase.Columns("SendIPAddress")
            Me.columnHasScheduler = MyBase.Columns("HasScheduler")
            Me.columnSchedBusyProcessId = MyBase.Columns("SchedBusyProcessId")
            Me.columnMonitorId = MyBase.Columns("MonitorId")
            Me.columnTimeoutSeconds = MyBase.Columns("TimeoutSeconds")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Private Sub InitClass()
            Me.columnServerId = New Global.System.Data.DataColumn("ServerId", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerId)
            Me.columnServerName = New Global.System.Data.DataColumn("ServerName", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerName)
            Me.columnIsEnabled = New Global.System.Data.DataColumn("IsEnabled", GetType(System.Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsEnabled)
            Me.columnSV_Type = New Global.System.Data.DataColumn("SV_Type", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Type)
            Me.columnVersionMajor = New Global.System.Data.DataColumn("VersionMajor", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMajor)
            Me.columnVersionMinor = New Global.System.Data.DataColumn("VersionMinor", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMinor)
            Me.columnProvider = New Global.System.Data.DataColumn("Provider", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProvider)
            Me.columnPriorityAdjust = New Global.System.Data.DataColumn("PriorityAdjust", GetType(System.Int16), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityAdjust)
            Me.columnNetType = New Global.System.Data.DataColumn("NetType", GetType(System.Int16), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetType)
            Me.columnNetSubType = New Global.System.Data.DataColumn("NetSubType", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetSubType)
            Me.columnSV_Flags = New Global.System.Data.DataColumn("SV_Flags", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Flags)
            Me.columnSecurity = New Global.System.Data.DataColumn("Security", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity)
            Me.columnSecurity2 = New Global.System.Data.DataColumn("Security2", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity2)
            Me.columnDateChecked = New Global.System.Data.DataColumn("DateChecked", GetType(System.DateTime), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateChecked)
            Me.columnAgentReg1 = New Global.System.Data.DataColumn("AgentReg1", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg1)
            Me.columnAgentReg2 = New Global.System.Data.DataColumn("AgentReg2", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg2)
            Me.columnDBReg1 = New Global.System.Data.DataColumn("DBReg1", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg1)
            Me.columnDBReg2 = New Global.System.Data.DataColumn("DBReg2", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg2)
            Me.columnDomainName = New Global.System.Data.DataColumn("DomainName", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDomainName)
            Me.columnSID = New Global.System.Data.DataColumn("SID", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSID)
            Me.columnCertFindType = New Global.System.Data.DataColumn("CertFindType", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertFindType)
            Me.columnCertMatchValue = New Global.System.Data.DataColumn("CertMatchValue", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertMatchValue)
            Me.columnClientId = New Global.System.Data.DataColumn("ClientId", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnClientId)
            Me.columnServiceConfigFlags = New Global.System.Data.DataColumn("ServiceConfigFlags", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceConfigFlags)
            Me.columnLicensedUse = New Global.System.Data.DataColumn("LicensedUse", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicensedUse)
            Me.columnProductUse = New Global.System.Data.DataColumn("ProductUse", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProductUse)
            Me.columnMaxFileCopies = New Global.System.Data.DataColumn("MaxFileCopies", GetType(System.Int16), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxFileCopies)
            Me.columnMaxDiskBusy = New Global.System.Data.DataColumn("MaxDiskBusy", GetType(System.Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxDiskBusy)
            Me.columnSystemLimitBytesPerMS = New Global.System.Data.DataColumn("SystemLimitBytesPerMS", GetType(System.Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitBytesPerMS)
            Me.columnSystemLimitPercentOfNet = New Global.System.Data.DataColumn("SystemLimitPercentOfNet", GetType(System.Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitPercentOfNet)
            Me.columnAgentTracePath = New Global.System.Data.DataColumn("AgentTracePath", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentTracePath)
            Me.columnAgentOptions = New Global.System.Data.DataColumn("AgentOptions", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentOptions)
            Me.columnServiceVersion = New Global.System.Data.DataColumn("ServiceVersion", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceVersion)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(System.DateTime), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnStorageType = New Global.System.Data.DataColumn("StorageType", GetType(System.Int16), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageType)
            Me.columnStorageAccessName = New Global.System.Data.DataColumn("StorageAccessName", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageAccessName)
            Me.columnSendIPAddress = New Global.System.Data.DataColumn("SendIPAddress", GetType(System.String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSendIPAddress)
            Me.columnHasScheduler = New Global.System.Data.DataColumn("HasScheduler", GetType(System.Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHasScheduler)
            Me.columnSchedBusyProcessId = New Global.System.Data.DataColumn("SchedBusyProcessId", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedBusyProcessId)
            Me.columnMonitorId = New Global.System.Data.DataColumn("MonitorId", GetType(System.Int32), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMonitorId)
            Me.columnTimeoutSeconds = New Global.System.Data.DataColumn("TimeoutSeconds", GetType(System.Int16), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTimeoutSeconds)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnServerId}, true))
            Me.columnServerId.AllowDBNull = false
            Me.columnServerId.Unique = true
            Me.columnServerName.MaxLength = 254
            Me.columnProvider.MaxLength = 254
            Me.columnSecurity.MaxLength = 254
            Me.columnAgentReg1.MaxLength = 536870910
            Me.columnAgentReg2.MaxLength = 536870910
            Me.columnDBReg1.MaxLength = 536870910
            Me.columnDBReg2.MaxLength = 536870910
            Me.columnDomainName.MaxLength = 254
            Me.columnSID.MaxLength = 254
            Me.columnCertMatchValue.MaxLength = 536870910
            Me.columnClientId.MaxLength = 536870910
            Me.columnAgentTracePath.MaxLength = 255
            Me.columnServiceVersion.MaxLength = 255
            Me.columnAlterUser.MaxLength = 255
            Me.columnStorageAccessName.MaxLength = 255
            Me.columnSendIPAddress.MaxLength = 255
            Me.columnTimeoutSeconds.DefaultValue = CType(0,Short)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function NewServersRow() As ServersRow
            Return CType(Me.NewRow,ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ServersRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent ServersRowChanged(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent ServersRowChanging(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent ServersRowDeleted(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent ServersRowDeleting(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub RemoveServersRow(ByVal row As ServersRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBTables = New DBTables()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "ServersDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
End Class

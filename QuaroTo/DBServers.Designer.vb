Partial Public Class DBServers
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ServersDataTable
        Inherits Global.System.Data.TypedTableBase(Of ServersRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Overloads Function AddServersRow(ByVal ServerId As Integer, ByVal ServerName As String, ByVal IsEnabled As Boolean, ByVal SV_Type As Integer, ByVal VersionMajor As Integer, ByVal VersionMinor As Integer, ByVal Provider As String, ByVal PriorityAdjust As Short, ByVal NetType As Short, ByVal NetSubType As Integer, ByVal SV_Flags As Integer, ByVal Security As String, ByVal Security2 As Integer, ByVal DateChecked As Date, ByVal AgentReg1 As String, ByVal AgentReg2 As String, ByVal DBReg1 As String, ByVal DBReg2 As String, ByVal DomainName As String, ByVal SID As String, ByVal CertFindType As Integer, ByVal CertMatchValue As String, ByVal ClientId As String, ByVal ServiceConfigFlags As Integer, ByVal LicensedUse As Integer, ByVal ProductUse As Integer, ByVal MaxFileCopies As Short, ByVal MaxDiskBusy As Single, ByVal SystemLimitBytesPerMS As Single, ByVal SystemLimitPercentOfNet As Single, ByVal AgentTracePath As String, ByVal AgentOptions As Integer, ByVal ServiceVersion As String, ByVal Flags As Integer, ByVal AlterDate As Date, ByVal AlterUser As String, ByVal StorageType As Short, ByVal StorageAccessName As String, ByVal SendIPAddress As String, ByVal HasScheduler As Boolean, ByVal SchedBusyProcessId As Integer, ByVal MonitorId As Integer, ByVal TimeoutSeconds As Short) As ServersRow
            Dim rowServersRow As ServersRow = CType(Me.NewRow,ServersRow)
            Dim columnValuesArray() As Object = New Object() {ServerId, ServerName, IsEnabled, SV_Type, VersionMajor, VersionMinor, Provider, PriorityAdjust, NetType, NetSubType, SV_Flags, Security, Security2, DateChecked, AgentReg1, AgentReg2, DBReg1, DBReg2, DomainName, SID, CertFindType, CertMatchValue, ClientId, ServiceConfigFlags, LicensedUse, ProductUse, MaxFileCopies, MaxDiskBusy, SystemLimitBytesPerMS, SystemLimitPercentOfNet, AgentTracePath, AgentOptions, ServiceVersion, Flags, AlterDate, AlterUser, StorageType, StorageAccessName, SendIPAddress, HasScheduler, SchedBusyProcessId, MonitorId, TimeoutSeconds}
            rowServersRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowServersRow)
            Return rowServersRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function FindByServerId(ByVal ServerId As Integer) As ServersRow
            Return CType(Me.Rows.Find(New Object() {ServerId}),ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ServersDataTable = CType(MyBase.Clone,ServersDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ServersDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Private Sub InitClass()
            Me.columnServerId = New Global.System.Data.DataColumn("ServerId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerId)
            Me.columnServerName = New Global.System.Data.DataColumn("ServerName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerName)
            Me.columnIsEnabled = New Global.System.Data.DataColumn("IsEnabled", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsEnabled)
            Me.columnSV_Type = New Global.System.Data.DataColumn("SV_Type", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Type)
            Me.columnVersionMajor = New Global.System.Data.DataColumn("VersionMajor", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMajor)
            Me.columnVersionMinor = New Global.System.Data.DataColumn("VersionMinor", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMinor)
            Me.columnProvider = New Global.System.Data.DataColumn("Provider", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProvider)
            Me.columnPriorityAdjust = New Global.System.Data.DataColumn("PriorityAdjust", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityAdjust)
            Me.columnNetType = New Global.System.Data.DataColumn("NetType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetType)
            Me.columnNetSubType = New Global.System.Data.DataColumn("NetSubType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetSubType)
            Me.columnSV_Flags = New Global.System.Data.DataColumn("SV_Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Flags)
            Me.columnSecurity = New Global.System.Data.DataColumn("Security", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity)
            Me.columnSecurity2 = New Global.System.Data.DataColumn("Security2", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity2)
            Me.columnDateChecked = New Global.System.Data.DataColumn("DateChecked", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateChecked)
            Me.columnAgentReg1 = New Global.System.Data.DataColumn("AgentReg1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg1)
            Me.columnAgentReg2 = New Global.System.Data.DataColumn("AgentReg2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg2)
            Me.columnDBReg1 = New Global.System.Data.DataColumn("DBReg1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg1)
            Me.columnDBReg2 = New Global.System.Data.DataColumn("DBReg2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg2)
            Me.columnDomainName = New Global.System.Data.DataColumn("DomainName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDomainName)
            Me.columnSID = New Global.System.Data.DataColumn("SID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSID)
            Me.columnCertFindType = New Global.System.Data.DataColumn("CertFindType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertFindType)
            Me.columnCertMatchValue = New Global.System.Data.DataColumn("CertMatchValue", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertMatchValue)
            Me.columnClientId = New Global.System.Data.DataColumn("ClientId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnClientId)
            Me.columnServiceConfigFlags = New Global.System.Data.DataColumn("ServiceConfigFlags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceConfigFlags)
            Me.columnLicensedUse = New Global.System.Data.DataColumn("LicensedUse", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicensedUse)
            Me.columnProductUse = New Global.System.Data.DataColumn("ProductUse", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProductUse)
            Me.columnMaxFileCopies = New Global.System.Data.DataColumn("MaxFileCopies", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxFileCopies)
            Me.columnMaxDiskBusy = New Global.System.Data.DataColumn("MaxDiskBusy", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxDiskBusy)
            Me.columnSystemLimitBytesPerMS = New Global.System.Data.DataColumn("SystemLimitBytesPerMS", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitBytesPerMS)
            Me.columnSystemLimitPercentOfNet = New Global.System.Data.DataColumn("SystemLimitPercentOfNet", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitPercentOfNet)
            Me.columnAgentTracePath = New Global.System.Data.DataColumn("AgentTracePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentTracePath)
            Me.columnAgentOptions = New Global.System.Data.DataColumn("AgentOptions", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentOptions)
            Me.columnServiceVersion = New Global.System.Data.DataColumn("ServiceVersion", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceVersion)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnStorageType = New Global.System.Data.DataColumn("StorageType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageType)
            Me.columnStorageAccessName = New Global.System.Data.DataColumn("StorageAccessName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageAccessName)
            Me.columnSendIPAddress = New Global.System.Data.DataColumn("SendIPAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSendIPAddress)
            Me.columnHasScheduler = New Global.System.Data.DataColumn("HasScheduler", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHasScheduler)
            Me.columnSchedBusyProcessId = New Global.System.Data.DataColumn("SchedBusyProcessId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedBusyProcessId)
            Me.columnMonitorId = New Global.System.Data.DataColumn("MonitorId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMonitorId)
            Me.columnTimeoutSeconds = New Global.System.Data.DataColumn("TimeoutSeconds", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTimeoutSeconds)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnServerId}, true))
            Me.columnServerId.AllowDBNull = false
            Me.columnServerId.Unique = true
            Me.columnServerId.DefaultValue = CType(0,Integer)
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
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function NewServersRow() As ServersRow
            Return CType(Me.NewRow,ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ServersRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.ServersRowChangedEvent) Is Nothing) Then
                RaiseEvent ServersRowChanged(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.ServersRowChangingEvent) Is Nothing) Then
                RaiseEvent ServersRowChanging(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.ServersRowDeletedEvent) Is Nothing) Then
                RaiseEvent ServersRowDeleted(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.ServersRowDeletingEvent) Is Nothing) Then
                RaiseEvent ServersRowDeleting(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub RemoveServersRow(ByVal row As ServersRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBServers = New DBServers()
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
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class AgentAdaptersRow
        Inherits Global.System.Data.DataRow
        
        Private tableAgentAdapters As AgentAdaptersDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableAgentAdapters = CType(Me.Table,AgentAdaptersDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AgentAdapterId() As String
            Get
                Return CType(Me(Me.tableAgentAdapters.AgentAdapterIdColumn),String)
            End Get
            Set
                Me(Me.tableAgentAdapters.AgentAdapterIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AgentId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AgentIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentId' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AgentIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AdapterName() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AdapterNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AdapterName' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AdapterNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AdapterId() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AdapterIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AdapterId' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AdapterIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property NetworkInterfaceType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NetworkInterfaceType' in table 'AgentAdapters' is DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AlterDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterDate' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AlterDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property AlterUser() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AlterUserColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterUser' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AlterUserColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function IsAgentIdNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AgentIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub SetAgentIdNull()
            Me(Me.tableAgentAdapters.AgentIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function IsAdapterNameNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AdapterNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub SetAdapterNameNull()
            Me(Me.tableAgentAdapters.AdapterNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function IsAdapterIdNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AdapterIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub SetAdapterIdNull()
            Me(Me.tableAgentAdapters.AdapterIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function IsNetworkInterfaceTypeNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.NetworkInterfaceTypeColumn)
        End Function
        
    End Class
    
End Class

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class RootPathsDataTable
        Inherits Global.System.Data.TypedTableBase(Of RootPathsRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AlertFilterColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertFilter
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property BackupRetentionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBackupRetention
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property LastBackupPurgeDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLastBackupPurgeDate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property StorageTypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnStorageType
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AltRootPathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAltRootPath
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As RootPathsRow
            Get
                Return CType(Me.Rows(index),RootPathsRow)
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Sub AddRootPathsRow(ByVal row As RootPathsRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Function AddRootPathsRow(ByVal parentRelationRootsRowByRelationRoots_RootPaths As RelationRootsRow, ByVal RootNumber As Short, ByVal RootPath As String, ByVal ConnectionName As String, ByVal ConnectionName2 As String, ByVal FtpRegister1 As String, ByVal FtpRegister2 As String, ByVal LastVolumeSerial As Integer, ByVal LastVolumeName As String, ByVal EnableMonitoring As Boolean, ByVal FtpProfileID As Integer, ByVal AgentId As Integer, ByVal ServerId As Integer, ByVal DateChecked As Date, ByVal Security As Integer, ByVal Flags As Integer, ByVal ZoneAdj As Short, ByVal AlterDate As Date, ByVal AlterUser As String, ByVal IsSource As Boolean, ByVal IsBackupRoot As Boolean, ByVal PriorityAdjust As Short, ByVal BackupRootPathId As Integer, ByVal AlertDefnId As String, ByVal AlertFilter As Integer, ByVal BackupRetention As Integer, ByVal LastBackupPurgeDate As Date, ByVal StorageType As Short, ByVal AltRootPath As String) As RootPathsRow
            Dim rowRootPathsRow As RootPathsRow = CType(Me.NewRow,RootPathsRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, RootNumber, RootPath, ConnectionName, ConnectionName2, FtpRegister1, FtpRegister2, LastVolumeSerial, LastVolumeName, EnableMonitoring, FtpProfileID, AgentId, ServerId, DateChecked, Security, Flags, ZoneAdj, AlterDate, AlterUser, IsSource, IsBackupRoot, PriorityAdjust, BackupRootPathId, AlertDefnId, AlertFilter, BackupRetention, LastBackupPurgeDate, StorageType, AltRootPath}
            If (Not (parentRelationRootsRowByRelationRoots_RootPaths) Is Nothing) Then
                columnValuesArray(0) = parentRelationRootsRowByRelationRoots_RootPaths(0)
            End If
            rowRootPathsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowRootPathsRow)
            Return rowRootPathsRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function FindByRelationIdRootNumber(ByVal RelationId As Integer, ByVal RootNumber As Short) As RootPathsRow
            Return CType(Me.Rows.Find(New Object() {RelationId, RootNumber}),RootPathsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As RootPathsDataTable = CType(MyBase.Clone,RootPathsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New RootPathsDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnRootNumber = MyBase.Columns("RootNumber")
            Me.columnRootPath = MyBase.Columns("RootPath")
            Me.columnConnectionName = MyBase.Columns("ConnectionName")
            Me.columnConnectionName2 = MyBase.Columns("ConnectionName2")
            Me.columnFtpRegister1 = MyBase.Columns("FtpRegister1")
            Me.columnFtpRegister2 = MyBase.Columns("FtpRegister2")
            Me.columnLastVolumeSerial = MyBase.Columns("LastVolumeSerial")
            Me.columnLastVolumeName = MyBase.Columns("LastVolumeName")
            Me.columnEnableMonitoring = MyBase.Columns("EnableMonitoring")
            Me.columnFtpProfileID = MyBase.Columns("FtpProfileID")
            Me.columnAgentId = MyBase.Columns("AgentId")
            Me.columnServerId = MyBase.Columns("ServerId")
            Me.columnDateChecked = MyBase.Columns("DateChecked")
            Me.columnSecurity = MyBase.Columns("Security")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnZoneAdj = MyBase.Columns("ZoneAdj")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnIsSource = MyBase.Columns("IsSource")
            Me.columnIsBackupRoot = MyBase.Columns("IsBackupRoot")
            Me.columnPriorityAdjust = MyBase.Columns("PriorityAdjust")
            Me.columnBackupRootPathId = MyBase.Columns("BackupRootPathId")
            Me.columnAlertDefnId = MyBase.Columns("AlertDefnId")
            Me.columnAlertFilter = MyBase.Columns("AlertFilter")
            Me.columnBackupRetention = MyBase.Columns("BackupRetention")
            Me.columnLastBackupPurgeDate = MyBase.Columns("LastBackupPurgeDate")
            Me.columnStorageType = MyBase.Columns("StorageType")
            Me.columnAltRootPath = MyBase.Columns("AltRootPath")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Private Sub InitClass()
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnRootNumber = New Global.System.Data.DataColumn("RootNumber", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRootNumber)
            Me.columnRootPath = New Global.System.Data.DataColumn("RootPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRootPath)
            Me.columnConnectionName = New Global.System.Data.DataColumn("ConnectionName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnConnectionName)
            Me.columnConnectionName2 = New Global.System.Data.DataColumn("ConnectionName2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnConnectionName2)
            Me.columnFtpRegister1 = New Global.System.Data.DataColumn("FtpRegister1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFtpRegister1)
            Me.columnFtpRegister2 = New Global.System.Data.DataColumn("FtpRegister2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFtpRegister2)
            Me.columnLastVolumeSerial = New Global.System.Data.DataColumn("LastVolumeSerial", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastVolumeSerial)
            Me.columnLastVolumeName = New Global.System.Data.DataColumn("LastVolumeName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastVolumeName)
            Me.columnEnableMonitoring = New Global.System.Data.DataColumn("EnableMonitoring", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEnableMonitoring)
            Me.columnFtpProfileID = New Global.System.Data.DataColumn("FtpProfileID", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFtpProfileID)
            Me.columnAgentId = New Global.System.Data.DataColumn("AgentId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentId)
            Me.columnServerId = New Global.System.Data.DataColumn("ServerId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerId)
            Me.columnDateChecked = New Global.System.Data.DataColumn("DateChecked", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateChecked)
            Me.columnSecurity = New Global.System.Data.DataColumn("Security", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnZoneAdj = New Global.System.Data.DataColumn("ZoneAdj", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnZoneAdj)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnIsSource = New Global.System.Data.DataColumn("IsSource", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsSource)
            Me.columnIsBackupRoot = New Global.System.Data.DataColumn("IsBackupRoot", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsBackupRoot)
            Me.columnPriorityAdjust = New Global.System.Data.DataColumn("PriorityAdjust", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityAdjust)
            Me.columnBackupRootPathId = New Global.System.Data.DataColumn("BackupRootPathId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBackupRootPathId)
            Me.columnAlertDefnId = New Global.System.Data.DataColumn("AlertDefnId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertDefnId)
            Me.columnAlertFilter = New Global.System.Data.DataColumn("AlertFilter", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertFilter)
            Me.columnBackupRetention = New Global.System.Data.DataColumn("BackupRetention", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBackupRetention)
            Me.columnLastBackupPurgeDate = New Global.System.Data.DataColumn("LastBackupPurgeDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastBackupPurgeDate)
            Me.columnStorageType = New Global.System.Data.DataColumn("StorageType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageType)
            Me.columnAltRootPath = New Global.System.Data.DataColumn("AltRootPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAltRootPath)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnRelationId, Me.columnRootNumber}, true))
            Me.columnRelationId.AllowDBNull = false
            Me.columnRootNumber.AllowDBNull = false
            Me.columnRootPath.MaxLength = 255
            Me.columnConnectionName.MaxLength = 254
            Me.columnConnectionName2.MaxLength = 254
            Me.columnFtpRegister1.MaxLength = 536870910
            Me.columnFtpRegister2.MaxLength = 536870910
            Me.columnLastVolumeName.MaxLength = 254
            Me.columnAlterUser.MaxLength = 254
            Me.columnAlertDefnId.MaxLength = 255
            Me.columnAltRootPath.MaxLength = 255
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function NewRootPathsRow() As RootPathsRow
            Return CType(Me.NewRow,RootPathsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New RootPathsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(RootPathsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.RootPathsRowChangedEvent) Is Nothing) Then
                RaiseEvent RootPathsRowChanged(Me, New RootPathsRowChangeEvent(CType(e.Row,RootPathsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.RootPathsRowChangingEvent) Is Nothing) Then
                RaiseEvent RootPathsRowChanging(Me, New RootPathsRowChangeEvent(CType(e.Row,RootPathsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.RootPathsRowDeletedEvent) Is Nothing) Then
                RaiseEvent RootPathsRowDeleted(Me, New RootPathsRowChangeEvent(CType(e.Row,RootPathsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.RootPathsRowDeletingEvent) Is Nothing) Then
                RaiseEvent RootPathsRowDeleting(Me, New RootPathsRowChangeEvent(CType(e.Row,RootPathsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub RemoveRootPathsRow(ByVal row As RootPathsRow)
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
            attribute2.FixedValue = "RootPathsDataTable"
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableAgentAdapters = CType(Me.Table,AgentAdaptersDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property AgentAdapterId() As String
            Get
                Return CType(Me(Me.tableAgentAdapters.AgentAdapterIdColumn),String)
            End Get
            Set
                Me(Me.tableAgentAdapters.AgentAdapterIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property NetworkInterfaceType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NetworkInterfaceType' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn) = value
            End Set
        End Property
        
    End Class
    
End Class

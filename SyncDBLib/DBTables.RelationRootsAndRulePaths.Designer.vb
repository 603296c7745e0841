Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class RelationRootsDataTable
        Inherits Global.System.Data.TypedTableBase(Of RelationRootsRow)
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnDesktopFolderId As Global.System.Data.DataColumn
        
        Private columnRelationName As Global.System.Data.DataColumn
        
        Private columnRelationDesc As Global.System.Data.DataColumn
        
        Private columnLastExecuted As Global.System.Data.DataColumn
        
        Private columnLastScheduleId As Global.System.Data.DataColumn
        
        Private columnBusyScheduleId As Global.System.Data.DataColumn
        
        Private columnBusyExecId As Global.System.Data.DataColumn
        
        Private columnBusyMachine As Global.System.Data.DataColumn
        
        Private columnBusyProcessId As Global.System.Data.DataColumn
        
        Private columnUserId As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnSchedulerUsed As Global.System.Data.DataColumn
        
        Private columnLastDuration As Global.System.Data.DataColumn
        
        Private columnLastBlocksize As Global.System.Data.DataColumn
        
        Private columnLastNumFiles As Global.System.Data.DataColumn
        
        Private columnLastNumScanned As Global.System.Data.DataColumn
        
        Private columnLastBytesPerSecond As Global.System.Data.DataColumn
        
        Private columnRetryFileCount As Global.System.Data.DataColumn
        
        Private columnRetryFileWait As Global.System.Data.DataColumn
        
        Private columnPriorityId As Global.System.Data.DataColumn
        
        Private columnCompression As Global.System.Data.DataColumn
        
        Private columnEncryption As Global.System.Data.DataColumn
        
        Private columnMaxDeletesWarning As Global.System.Data.DataColumn
        
        Private columnMaxDeletesCancel As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnBusyAgentId As Global.System.Data.DataColumn
        
        Private columnScanSecurDate As Global.System.Data.DataColumn
        
        Private columnNextSecurityId As Global.System.Data.DataColumn
        
        Private columnNextNodeId As Global.System.Data.DataColumn
        
        Private columnNextFileId As Global.System.Data.DataColumn
        
        Private columnLastCompleted As Global.System.Data.DataColumn
        
        Private columnLastFullScanDate As Global.System.Data.DataColumn
        
        Private columnLastFullScanFiles As Global.System.Data.DataColumn
        
        Private columnLastFullScanDuration As Global.System.Data.DataColumn
        
        Private columnIsLPJob As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnDesktopFolderId = MyBase.Columns("DesktopFolderId")
            Me.columnRelationName = MyBase.Columns("RelationName")
            Me.columnRelationDesc = MyBase.Columns("RelationDesc")
            Me.columnLastExecuted = MyBase.Columns("LastExecuted")
            Me.columnLastScheduleId = MyBase.Columns("LastScheduleId")
            Me.columnBusyScheduleId = MyBase.Columns("BusyScheduleId")
            Me.columnBusyExecId = MyBase.Columns("BusyExecId")
            Me.columnBusyMachine = MyBase.Columns("BusyMachine")
            Me.columnBusyProcessId = MyBase.Columns("BusyProcessId")
            Me.columnUserId = MyBase.Columns("UserId")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnSchedulerUsed = MyBase.Columns("SchedulerUsed")
            Me.columnLastDuration = MyBase.Columns("LastDuration")
            Me.columnLastBlocksize = MyBase.Columns("LastBlocksize")
            Me.columnLastNumFiles = MyBase.Columns("LastNumFiles")
            Me.columnLastNumScanned = MyBase.Columns("LastNumScanned")
            Me.columnLastBytesPerSecond = MyBase.Columns("LastBytesPerSecond")
            Me.columnRetryFileCount = MyBase.Columns("RetryFileCount")
            Me.columnRetryFileWait = MyBase.Columns("RetryFileWait")
            Me.columnPriorityId = MyBase.Columns("PriorityId")
            Me.columnCompression = MyBase.Columns("Compression")
            Me.columnEncryption = MyBase.Columns("Encryption")
            Me.columnMaxDeletesWarning = MyBase.Columns("MaxDeletesWarning")
            Me.columnMaxDeletesCancel = MyBase.Columns("MaxDeletesCancel")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnBusyAgentId = MyBase.Columns("BusyAgentId")
            Me.columnScanSecurDate = MyBase.Columns("ScanSecurDate")
            Me.columnNextSecurityId = MyBase.Columns("NextSecurityId")
            Me.columnNextNodeId = MyBase.Columns("NextNodeId")
            Me.columnNextFileId = MyBase.Columns("NextFileId")
            Me.columnLastCompleted = MyBase.Columns("LastCompleted")
            Me.columnLastFullScanDate = MyBase.Columns("LastFullScanDate")
            Me.columnLastFullScanFiles = MyBase.Columns("LastFullScanFiles")
            Me.columnLastFullScanDuration = MyBase.Columns("LastFullScanDuration")
            Me.columnIsLPJob = MyBase.Columns("IsLPJob")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Private Sub InitClass()
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnDesktopFolderId = New Global.System.Data.DataColumn("DesktopFolderId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDesktopFolderId)
            Me.columnRelationName = New Global.System.Data.DataColumn("RelationName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationName)
            Me.columnRelationDesc = New Global.System.Data.DataColumn("RelationDesc", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationDesc)
            Me.columnLastExecuted = New Global.System.Data.DataColumn("LastExecuted", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastExecuted)
            Me.columnLastScheduleId = New Global.System.Data.DataColumn("LastScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastScheduleId)
            Me.columnBusyScheduleId = New Global.System.Data.DataColumn("BusyScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyScheduleId)
            Me.columnBusyExecId = New Global.System.Data.DataColumn("BusyExecId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyExecId)
            Me.columnBusyMachine = New Global.System.Data.DataColumn("BusyMachine", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyMachine)
            Me.columnBusyProcessId = New Global.System.Data.DataColumn("BusyProcessId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyProcessId)
            Me.columnUserId = New Global.System.Data.DataColumn("UserId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUserId)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnSchedulerUsed = New Global.System.Data.DataColumn("SchedulerUsed", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedulerUsed)
            Me.columnLastDuration = New Global.System.Data.DataColumn("LastDuration", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastDuration)
            Me.columnLastBlocksize = New Global.System.Data.DataColumn("LastBlocksize", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastBlocksize)
            Me.columnLastNumFiles = New Global.System.Data.DataColumn("LastNumFiles", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastNumFiles)
            Me.columnLastNumScanned = New Global.System.Data.DataColumn("LastNumScanned", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastNumScanned)
            Me.columnLastBytesPerSecond = New Global.System.Data.DataColumn("LastBytesPerSecond", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastBytesPerSecond)
            Me.columnRetryFileCount = New Global.System.Data.DataColumn("RetryFileCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryFileCount)
            Me.columnRetryFileWait = New Global.System.Data.DataColumn("RetryFileWait", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryFileWait)
            Me.columnPriorityId = New Global.System.Data.DataColumn("PriorityId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityId)
            Me.columnCompression = New Global.System.Data.DataColumn("Compression", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCompression)
            Me.columnEncryption = New Global.System.Data.DataColumn("Encryption", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEncryption)
            Me.columnMaxDeletesWarning = New Global.System.Data.DataColumn("MaxDeletesWarning", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxDeletesWarning)
            Me.columnMaxDeletesCancel = New Global.System.Data.DataColumn("MaxDeletesCancel", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxDeletesCancel)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnBusyAgentId = New Global.System.Data.DataColumn("BusyAgentId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyAgentId)
            Me.columnScanSecurDate = New Global.System.Data.DataColumn("ScanSecurDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScanSecurDate)
            Me.columnNextSecurityId = New Global.System.Data.DataColumn("NextSecurityId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextSecurityId)
            Me.columnNextNodeId = New Global.System.Data.DataColumn("NextNodeId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextNodeId)
            Me.columnNextFileId = New Global.System.Data.DataColumn("NextFileId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextFileId)
            Me.columnLastCompleted = New Global.System.Data.DataColumn("LastCompleted", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastCompleted)
            Me.columnLastFullScanDate = New Global.System.Data.DataColumn("LastFullScanDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastFullScanDate)
            Me.columnLastFullScanFiles = New Global.System.Data.DataColumn("LastFullScanFiles", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastFullScanFiles)
            Me.columnLastFullScanDuration = New Global.System.Data.DataColumn("LastFullScanDuration", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastFullScanDuration)
            Me.columnIsLPJob = New Global.System.Data.DataColumn("IsLPJob", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsLPJob)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnRelationId}, true))
            Me.columnRelationId.AllowDBNull = false
            Me.columnRelationId.Unique = true
            Me.columnRelationName.MaxLength = 254
            Me.columnRelationDesc.MaxLength = 536870910
            Me.columnBusyMachine.MaxLength = 254
            Me.columnUserId.MaxLength = 254
            Me.columnAlterUser.MaxLength = 254
            Me.columnSchedulerUsed.MaxLength = 254
            Me.columnBusyAgentId.MaxLength = 254
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function NewRelationRootsRow() As RelationRootsRow
            Return CType(Me.NewRow,RelationRootsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New RelationRootsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(RelationRootsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.RelationRootsRowChangedEvent) Is Nothing) Then
                RaiseEvent RelationRootsRowChanged(Me, New RelationRootsRowChangeEvent(CType(e.Row,RelationRootsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.RelationRootsRowChangingEvent) Is Nothing) Then
                RaiseEvent RelationRootsRowChanging(Me, New RelationRootsRowChangeEvent(CType(e.Row,RelationRootsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.RelationRootsRowDeletedEvent) Is Nothing) Then
                RaiseEvent RelationRootsRowDeleted(Me, New RelationRootsRowChangeEvent(CType(e.Row,RelationRootsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.RelationRootsRowDeletingEvent) Is Nothing) Then
                RaiseEvent RelationRootsRowDeleting(Me, New RelationRootsRowChangeEvent(CType(e.Row,RelationRootsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub RemoveRelationRootsRow(ByVal row As RelationRootsRow)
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
            attribute2.FixedValue = "RelationRootsDataTable"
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
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class RelationRulePathsDataTable
        Inherits Global.System.Data.TypedTableBase(Of RelationRulePathsRow)
        
        Private columnRelationId As Global.System.Data.DataColumn

        Private columnRuleNumber As Global.System.Data.DataColumn

        Private columnRootNumber As Global.System.Data.DataColumn

        Private columnAction As Global.System.Data.DataColumn

        Private columnFlags As Global.System.Data.DataColumn

        Private columnAlterDate As Global.System.Data.DataColumn

        Private columnAlterUser As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "RelationRulePaths"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property RelationIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRelationId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property RuleNumberColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRuleNumber
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property RootNumberColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRootNumber
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property ActionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAction
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AlterDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterDate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AlterUserColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterUser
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As RelationRulePathsRow
            Get
                Return CType(Me.Rows(index),RelationRulePathsRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RelationRulePathsRowChanging As RelationRulePathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RelationRulePathsRowChanged As RelationRulePathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RelationRulePathsRowDeleting As RelationRulePathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RelationRulePathsRowDeleted As RelationRulePathsRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Sub AddRelationRulePathsRow(ByVal row As RelationRulePathsRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Function AddRelationRulePathsRow(ByVal _parentRelationRootsRowBy_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_ As RelationRootsRow, ByVal RuleNumber As Short, ByVal RootNumber As Short, ByVal Action As Byte, ByVal Flags As Integer, ByVal AlterDate As Date, ByVal AlterUser As String) As RelationRulePathsRow
            Dim rowRelationRulePathsRow As RelationRulePathsRow = CType(Me.NewRow,RelationRulePathsRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, RuleNumber, RootNumber, Action, Flags, AlterDate, AlterUser}
            If (Not (_parentRelationRootsRowBy_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_) Is Nothing) Then
                columnValuesArray(0) = _parentRelationRootsRowBy_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_(0)
            End If
            rowRelationRulePathsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowRelationRulePathsRow)
            Return rowRelationRulePathsRow
        End Function
        
    End Class
    
End Class

Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class SchedulesDataTable
        Inherits Global.System.Data.TypedTableBase(Of SchedulesRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnScheduleId = MyBase.Columns("ScheduleId")
            Me.columnDesktopFolderId = MyBase.Columns("DesktopFolderId")
            Me.columnScheduleName = MyBase.Columns("ScheduleName")
            Me.columnScheduleType = MyBase.Columns("ScheduleType")
            Me.columnDescription = MyBase.Columns("Description")
            Me.columnStatus = MyBase.Columns("Status")
            Me.columnNextExecution = MyBase.Columns("NextExecution")
            Me.columnNextSchedExec = MyBase.Columns("NextSchedExec")
            Me.columnRunTime = MyBase.Columns("RunTime")
            Me.columnTerminate = MyBase.Columns("Terminate")
            Me.columnSchedServer = MyBase.Columns("SchedServer")
            Me.columnExecId = MyBase.Columns("ExecId")
            Me.columnUserId = MyBase.Columns("UserId")
            Me.columnSchedulerUsed = MyBase.Columns("SchedulerUsed")
            Me.columnLastStarted = MyBase.Columns("LastStarted")
            Me.columnLastCompleted = MyBase.Columns("LastCompleted")
            Me.columnLastDuration = MyBase.Columns("LastDuration")
            Me.columnLastNumFilesScanned = MyBase.Columns("LastNumFilesScanned")
            Me.columnLastNumFiles = MyBase.Columns("LastNumFiles")
            Me.columnLastBytesPerSecond = MyBase.Columns("LastBytesPerSecond")
            Me.columnSchedInterval = MyBase.Columns("SchedInterval")
            Me.columnWeekdays = MyBase.Columns("Weekdays")
            Me.columnDays = MyBase.Columns("Days")
            Me.columnWeeks = MyBase.Columns("Weeks")
            Me.columnMonths = MyBase.Columns("Months")
            Me.columnRepeat = MyBase.Columns("Repeat")
            Me.columnRepeatInterval = MyBase.Columns("RepeatInterval")
            Me.columnRepeatUntil = MyBase.Columns("RepeatUntil")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnScriptOnStart = MyBase.Columns("ScriptOnStart")
            Me.columnScriptWait = MyBase.Columns("ScriptWait")
            Me.columnScriptOnFinish = MyBase.Columns("ScriptOnFinish")
            Me.columnRetryCount = MyBase.Columns("RetryCount")
            Me.columnFailCount = MyBase.Columns("FailCount")
            Me.columnRetryWait = MyBase.Columns("RetryWait")
            Me.columnFilterFileSize = MyBase.Columns("FilterFileSize")
            Me.columnPriorityId = MyBase.Columns("PriorityId")
            Me.columnBusyMachine = MyBase.Columns("BusyMachine")
            Me.columnBusyProcessId = MyBase.Columns("BusyProcessId")
            Me.columnMaxErrorForScript = MyBase.Columns("MaxErrorForScript")
            Me.columnStatsResetInterval = MyBase.Columns("StatsResetInterval")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnEventLogLevel = MyBase.Columns("EventLogLevel")
            Me.columnLoggingLevel = MyBase.Columns("LoggingLevel")
            Me.columnBusyAgentId = MyBase.Columns("BusyAgentId")
            Me.columnLogPath = MyBase.Columns("LogPath")
            Me.columnNextSecurityId = MyBase.Columns("NextSecurityId")
            Me.columnJobKey = MyBase.Columns("JobKey")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Private Sub InitClass()
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnDesktopFolderId = New Global.System.Data.DataColumn("DesktopFolderId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDesktopFolderId)
            Me.columnScheduleName = New Global.System.Data.DataColumn("ScheduleName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleName)
            Me.columnScheduleType = New Global.System.Data.DataColumn("ScheduleType", GetType(System.Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleType)
            Me.columnDescription = New Global.System.Data.DataColumn("Description", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDescription)
            Me.columnStatus = New Global.System.Data.DataColumn("Status", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStatus)
            Me.columnNextExecution = New Global.System.Data.DataColumn("NextExecution", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextExecution)
            Me.columnNextSchedExec = New Global.System.Data.DataColumn("NextSchedExec", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextSchedExec)
            Me.columnRunTime = New Global.System.Data.DataColumn("RunTime", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRunTime)
            Me.columnTerminate = New Global.System.Data.DataColumn("Terminate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTerminate)
            Me.columnSchedServer = New Global.System.Data.DataColumn("SchedServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedServer)
            Me.columnExecId = New Global.System.Data.DataColumn("ExecId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnExecId)
            Me.columnUserId = New Global.System.Data.DataColumn("UserId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUserId)
            Me.columnSchedulerUsed = New Global.System.Data.DataColumn("SchedulerUsed", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedulerUsed)
            Me.columnLastStarted = New Global.System.Data.DataColumn("LastStarted", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastStarted)
            Me.columnLastCompleted = New Global.System.Data.DataColumn("LastCompleted", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastCompleted)
            Me.columnLastDuration = New Global.System.Data.DataColumn("LastDuration", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastDuration)
            Me.columnLastNumFilesScanned = New Global.System.Data.DataColumn("LastNumFilesScanned", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastNumFilesScanned)
            Me.columnLastNumFiles = New Global.System.Data.DataColumn("LastNumFiles", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastNumFiles)
            Me.columnLastBytesPerSecond = New Global.System.Data.DataColumn("LastBytesPerSecond", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastBytesPerSecond)
            Me.columnSchedInterval = New Global.System.Data.DataColumn("SchedInterval", GetType(System.Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedInterval)
            Me.columnWeekdays = New Global.System.Data.DataColumn("Weekdays", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWeekdays)
            Me.columnDays = New Global.System.Data.DataColumn("Days", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDays)
            Me.columnWeeks = New Global.System.Data.DataColumn("Weeks", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWeeks)
            Me.columnMonths = New Global.System.Data.DataColumn("Months", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMonths)
            Me.columnRepeat = New Global.System.Data.DataColumn("Repeat", GetType(System.Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRepeat)
            Me.columnRepeatInterval = New Global.System.Data.DataColumn("RepeatInterval", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRepeatInterval)
            Me.columnRepeatUntil = New Global.System.Data.DataColumn("RepeatUntil", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRepeatUntil)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnScriptOnStart = New Global.System.Data.DataColumn("ScriptOnStart", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScriptOnStart)
            Me.columnScriptWait = New Global.System.Data.DataColumn("ScriptWait", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScriptWait)
            Me.columnScriptOnFinish = New Global.System.Data.DataColumn("ScriptOnFinish", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScriptOnFinish)
            Me.columnRetryCount = New Global.System.Data.DataColumn("RetryCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryCount)
            Me.columnFailCount = New Global.System.Data.DataColumn("FailCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFailCount)
            Me.columnRetryWait = New Global.System.Data.DataColumn("RetryWait", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryWait)
            Me.columnFilterFileSize = New Global.System.Data.DataColumn("FilterFileSize", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilterFileSize)
            Me.columnPriorityId = New Global.System.Data.DataColumn("PriorityId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityId)
            Me.columnBusyMachine = New Global.System.Data.DataColumn("BusyMachine", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyMachine)
            Me.columnBusyProcessId = New Global.System.Data.DataColumn("BusyProcessId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyProcessId)
            Me.columnMaxErrorForScript = New Global.System.Data.DataColumn("MaxErrorForScript", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxErrorForScript)
            Me.columnStatsResetInterval = New Global.System.Data.DataColumn("StatsResetInterval", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStatsResetInterval)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnEventLogLevel = New Global.System.Data.DataColumn("EventLogLevel", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventLogLevel)
            Me.columnLoggingLevel = New Global.System.Data.DataColumn("LoggingLevel", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLoggingLevel)
            Me.columnBusyAgentId = New Global.System.Data.DataColumn("BusyAgentId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBusyAgentId)
            Me.columnLogPath = New Global.System.Data.DataColumn("LogPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLogPath)
            Me.columnNextSecurityId = New Global.System.Data.DataColumn("NextSecurityId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNextSecurityId)
            Me.columnJobKey = New Global.System.Data.DataColumn("JobKey", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnJobKey)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnScheduleId}, true))
            Me.columnScheduleId.AllowDBNull = false
            Me.columnScheduleId.Unique = true
            Me.columnScheduleName.MaxLength = 254
            Me.columnDescription.MaxLength = 536870910
            Me.columnStatus.MaxLength = 1
            Me.columnSchedServer.MaxLength = 254
            Me.columnUserId.MaxLength = 254
            Me.columnSchedulerUsed.MaxLength = 254
            Me.columnWeekdays.MaxLength = 7
            Me.columnDays.MaxLength = 32
            Me.columnWeeks.MaxLength = 5
            Me.columnMonths.MaxLength = 12
            Me.columnAlterUser.MaxLength = 255
            Me.columnScriptOnStart.MaxLength = 255
            Me.columnScriptOnFinish.MaxLength = 255
            Me.columnBusyMachine.MaxLength = 254
            Me.columnBusyAgentId.MaxLength = 254
            Me.columnLogPath.MaxLength = 255
            Me.columnJobKey.MaxLength = 255
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function NewSchedulesRow() As SchedulesRow
            Return CType(Me.NewRow,SchedulesRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New SchedulesRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(SchedulesRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.SchedulesRowChangedEvent) Is Nothing) Then
                RaiseEvent SchedulesRowChanged(Me, New SchedulesRowChangeEvent(CType(e.Row,SchedulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.SchedulesRowChangingEvent) Is Nothing) Then
                RaiseEvent SchedulesRowChanging(Me, New SchedulesRowChangeEvent(CType(e.Row,SchedulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.SchedulesRowDeletedEvent) Is Nothing) Then
                RaiseEvent SchedulesRowDeleted(Me, New SchedulesRowChangeEvent(CType(e.Row,SchedulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.SchedulesRowDeletingEvent) Is Nothing) Then
                RaiseEvent SchedulesRowDeleting(Me, New SchedulesRowChangeEvent(CType(e.Row,SchedulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub RemoveSchedulesRow(ByVal row As SchedulesRow)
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
            attribute2.FixedValue = "SchedulesDataTable"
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
    Partial Public Class RootPathsDataTable
        Inherits Global.System.Data.TypedTableBase(Of RootPathsRow)
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnRootNumber As Global.System.Data.DataColumn
        
        Private columnRootPath As Global.System.Data.DataColumn
        
        Private columnConnectionName As Global.System.Data.DataColumn
        
        Private columnConnectionName2 As Global.System.Data.DataColumn
        
        Private columnFtpRegister1 As Global.System.Data.DataColumn
        
        Private columnFtpRegister2 As Global.System.Data.DataColumn
        
        Private columnLastVolumeSerial As Global.System.Data.DataColumn
        
        Private columnLastVolumeName As Global.System.Data.DataColumn
        
        Private columnEnableMonitoring As Global.System.Data.DataColumn
        
        Private columnFtpProfileID As Global.System.Data.DataColumn
        
        Private columnAgentId As Global.System.Data.DataColumn
        
        Private columnServerId As Global.System.Data.DataColumn
        
        Private columnDateChecked As Global.System.Data.DataColumn
        
        Private columnSecurity As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnZoneAdj As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnIsSource As Global.System.Data.DataColumn
        
        Private columnIsBackupRoot As Global.System.Data.DataColumn
        
        Private columnPriorityAdjust As Global.System.Data.DataColumn
        
        Private columnBackupRootPathId As Global.System.Data.DataColumn
        
        Private columnAlertDefnId As Global.System.Data.DataColumn
        
        Private columnAlertFilter As Global.System.Data.DataColumn
        
        Private columnBackupRetention As Global.System.Data.DataColumn
        
        Private columnLastBackupPurgeDate As Global.System.Data.DataColumn
        
        Private columnStorageType As Global.System.Data.DataColumn
        
        Private columnAltRootPath As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "RootPaths"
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
        Public ReadOnly Property RootNumberColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRootNumber
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property RootPathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRootPath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property ConnectionNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnConnectionName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property ConnectionName2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnConnectionName2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property FtpRegister1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnFtpRegister1
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property FtpRegister2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnFtpRegister2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property LastVolumeSerialColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLastVolumeSerial
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property LastVolumeNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLastVolumeName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property EnableMonitoringColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnEnableMonitoring
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property FtpProfileIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFtpProfileID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AgentIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAgentId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property ServerIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServerId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property DateCheckedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDateChecked
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property SecurityColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSecurity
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
        Public ReadOnly Property ZoneAdjColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnZoneAdj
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
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property IsSourceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsSource
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property IsBackupRootColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsBackupRoot
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property PriorityAdjustColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPriorityAdjust
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property BackupRootPathIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBackupRootPathId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property AlertDefnIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertDefnId
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RootPathsRowChanging As RootPathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RootPathsRowChanged As RootPathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RootPathsRowDeleting As RootPathsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RootPathsRowDeleted As RootPathsRowChangeEventHandler
        
    End Class
    
End Class

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class RelationRulesDataTable
        Inherits Global.System.Data.TypedTableBase(Of RelationRulesRow)
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnRuleNumber As Global.System.Data.DataColumn
        
        Private columnSubDir As Global.System.Data.DataColumn
        
        Private columnMethod As Global.System.Data.DataColumn
        
        Private columnSaveHistory As Global.System.Data.DataColumn
        
        Private columnDoSubs As Global.System.Data.DataColumn
        
        Private columnFileMask As Global.System.Data.DataColumn
        
        Private columnIncludeAttr As Global.System.Data.DataColumn
        
        Private columnExcludeAttr As Global.System.Data.DataColumn
        
        Private columnForceAttrOn As Global.System.Data.DataColumn
        
        Private columnForceAttrOff As Global.System.Data.DataColumn
        
        Private columnDateLow As Global.System.Data.DataColumn
        
        Private columnDateHigh As Global.System.Data.DataColumn
        
        Private columnDateRelative As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnRetryBusyCount As Global.System.Data.DataColumn
        
        Private columnRetryBusyWait As Global.System.Data.DataColumn
        
        Private columnFilterFileSize As Global.System.Data.DataColumn
        
        Private columnDeleteFileSize As Global.System.Data.DataColumn
        
        Private columnArchiveRuleId As Global.System.Data.DataColumn
        
        Private columnRestoreDate As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnFlags2 As Global.System.Data.DataColumn
        
        Private columnMigratedUserPassword As Global.System.Data.DataColumn
        
        Private columnNewUserName As Global.System.Data.DataColumn
        
        Private columnNewGroupName As Global.System.Data.DataColumn
        
        Private columnNewShareName As Global.System.Data.DataColumn
        
        Private columnFolderIncludeAttr As Global.System.Data.DataColumn
        
        Private columnFolderExcludeAttr As Global.System.Data.DataColumn
        
        Private columnFolderForceAttrOn As Global.System.Data.DataColumn
        
        Private columnFolderForceAttrOff As Global.System.Data.DataColumn
        
        Private columnPriorityAdjust As Global.System.Data.DataColumn
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event RelationRulesRowDeleted As RelationRulesRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Sub AddRelationRulesRow(ByVal row As RelationRulesRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overloads Function AddRelationRulesRow( _
                    ByVal _parentRelationRootsRowBy_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_ As RelationRootsRow,  _
                    ByVal RuleNumber As Short,  _
                    ByVal SubDir As String,  _
                    ByVal Method As Short,  _
                    ByVal SaveHistory As Boolean,  _
                    ByVal DoSubs As Boolean,  _
                    ByVal FileMask As String,  _
                    ByVal IncludeAttr As Integer,  _
                    ByVal ExcludeAttr As Integer,  _
                    ByVal ForceAttrOn As Integer,  _
                    ByVal ForceAttrOff As Integer,  _
                    ByVal DateLow As Date,  _
                    ByVal DateHigh As Date,  _
                    ByVal DateRelative As Boolean,  _
                    ByVal AlterDate As Date,  _
                    ByVal AlterUser As String,  _
                    ByVal RetryBusyCount As Short,  _
                    ByVal RetryBusyWait As Double,  _
                    ByVal FilterFileSize As Decimal,  _
                    ByVal DeleteFileSize As Decimal,  _
                    ByVal ArchiveRuleId As Integer,  _
                    ByVal RestoreDate As Date,  _
                    ByVal Flags As Integer,  _
                    ByVal Flags2 As Integer,  _
                    ByVal MigratedUserPassword As String,  _
                    ByVal NewUserName As String,  _
                    ByVal NewGroupName As String,  _
                    ByVal NewShareName As String,  _
                    ByVal FolderIncludeAttr As Integer,  _
                    ByVal FolderExcludeAttr As Integer,  _
                    ByVal FolderForceAttrOn As Integer,  _
                    ByVal FolderForceAttrOff As Integer,  _
                    ByVal PriorityAdjust As Short) As RelationRulesRow
            Dim rowRelationRulesRow As RelationRulesRow = CType(Me.NewRow,RelationRulesRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, RuleNumber, SubDir, Method, SaveHistory, DoSubs, FileMask, IncludeAttr, ExcludeAttr, ForceAttrOn, ForceAttrOff, DateLow, DateHigh, DateRelative, AlterDate, AlterUser, RetryBusyCount, RetryBusyWait, FilterFileSize, DeleteFileSize, ArchiveRuleId, RestoreDate, Flags, Flags2, MigratedUserPassword, NewUserName, NewGroupName, NewShareName, FolderIncludeAttr, FolderExcludeAttr, FolderForceAttrOn, FolderForceAttrOff, PriorityAdjust}
            If (Not (_parentRelationRootsRowBy_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_) Is Nothing) Then
                columnValuesArray(0) = _parentRelationRootsRowBy_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_(0)
            End If
            rowRelationRulesRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowRelationRulesRow)
            Return rowRelationRulesRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function FindByRelationIdRuleNumber(ByVal RelationId As Integer, ByVal RuleNumber As Short) As RelationRulesRow
            Return CType(Me.Rows.Find(New Object() {RelationId, RuleNumber}),RelationRulesRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As RelationRulesDataTable = CType(MyBase.Clone,RelationRulesDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New RelationRulesDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnRuleNumber = MyBase.Columns("RuleNumber")
            Me.columnSubDir = MyBase.Columns("SubDir")
            Me.columnMethod = MyBase.Columns("Method")
            Me.columnSaveHistory = MyBase.Columns("SaveHistory")
            Me.columnDoSubs = MyBase.Columns("DoSubs")
            Me.columnFileMask = MyBase.Columns("FileMask")
            Me.columnIncludeAttr = MyBase.Columns("IncludeAttr")
            Me.columnExcludeAttr = MyBase.Columns("ExcludeAttr")
            Me.columnForceAttrOn = MyBase.Columns("ForceAttrOn")
            Me.columnForceAttrOff = MyBase.Columns("ForceAttrOff")
            Me.columnDateLow = MyBase.Columns("DateLow")
            Me.columnDateHigh = MyBase.Columns("DateHigh")
            Me.columnDateRelative = MyBase.Columns("DateRelative")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnRetryBusyCount = MyBase.Columns("RetryBusyCount")
            Me.columnRetryBusyWait = MyBase.Columns("RetryBusyWait")
            Me.columnFilterFileSize = MyBase.Columns("FilterFileSize")
            Me.columnDeleteFileSize = MyBase.Columns("DeleteFileSize")
            Me.columnArchiveRuleId = MyBase.Columns("ArchiveRuleId")
            Me.columnRestoreDate = MyBase.Columns("RestoreDate")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnFlags2 = MyBase.Columns("Flags2")
            Me.columnMigratedUserPassword = MyBase.Columns("MigratedUserPassword")
            Me.columnNewUserName = MyBase.Columns("NewUserName")
            Me.columnNewGroupName = MyBase.Columns("NewGroupName")
            Me.columnNewShareName = MyBase.Columns("NewShareName")
            Me.columnFolderIncludeAttr = MyBase.Columns("FolderIncludeAttr")
            Me.columnFolderExcludeAttr = MyBase.Columns("FolderExcludeAttr")
            Me.columnFolderForceAttrOn = MyBase.Columns("FolderForceAttrOn")
            Me.columnFolderForceAttrOff = MyBase.Columns("FolderForceAttrOff")
            Me.columnPriorityAdjust = MyBase.Columns("PriorityAdjust")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Private Sub InitClass()
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnRuleNumber = New Global.System.Data.DataColumn("RuleNumber", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRuleNumber)
            Me.columnSubDir = New Global.System.Data.DataColumn("SubDir", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSubDir)
            Me.columnMethod = New Global.System.Data.DataColumn("Method", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMethod)
            Me.columnSaveHistory = New Global.System.Data.DataColumn("SaveHistory", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSaveHistory)
            Me.columnDoSubs = New Global.System.Data.DataColumn("DoSubs", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDoSubs)
            Me.columnFileMask = New Global.System.Data.DataColumn("FileMask", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileMask)
            Me.columnIncludeAttr = New Global.System.Data.DataColumn("IncludeAttr", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIncludeAttr)
            Me.columnExcludeAttr = New Global.System.Data.DataColumn("ExcludeAttr", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnExcludeAttr)
            Me.columnForceAttrOn = New Global.System.Data.DataColumn("ForceAttrOn", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnForceAttrOn)
            Me.columnForceAttrOff = New Global.System.Data.DataColumn("ForceAttrOff", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnForceAttrOff)
            Me.columnDateLow = New Global.System.Data.DataColumn("DateLow", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateLow)
            Me.columnDateHigh = New Global.System.Data.DataColumn("DateHigh", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateHigh)
            Me.columnDateRelative = New Global.System.Data.DataColumn("DateRelative", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateRelative)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnRetryBusyCount = New Global.System.Data.DataColumn("RetryBusyCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryBusyCount)
            Me.columnRetryBusyWait = New Global.System.Data.DataColumn("RetryBusyWait", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRetryBusyWait)
            Me.columnFilterFileSize = New Global.System.Data.DataColumn("FilterFileSize", GetType(Global.System.Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilterFileSize)
            Me.columnDeleteFileSize = New Global.System.Data.DataColumn("DeleteFileSize", GetType(Global.System.Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDeleteFileSize)
            Me.columnArchiveRuleId = New Global.System.Data.DataColumn("ArchiveRuleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnArchiveRuleId)
            Me.columnRestoreDate = New Global.System.Data.DataColumn("RestoreDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRestoreDate)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnFlags2 = New Global.System.Data.DataColumn("Flags2", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags2)
            Me.columnMigratedUserPassword = New Global.System.Data.DataColumn("MigratedUserPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMigratedUserPassword)
            Me.columnNewUserName = New Global.System.Data.DataColumn("NewUserName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNewUserName)
            Me.columnNewGroupName = New Global.System.Data.DataColumn("NewGroupName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNewGroupName)
            Me.columnNewShareName = New Global.System.Data.DataColumn("NewShareName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNewShareName)
            Me.columnFolderIncludeAttr = New Global.System.Data.DataColumn("FolderIncludeAttr", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFolderIncludeAttr)
            Me.columnFolderExcludeAttr = New Global.System.Data.DataColumn("FolderExcludeAttr", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFolderExcludeAttr)
            Me.columnFolderForceAttrOn = New Global.System.Data.DataColumn("FolderForceAttrOn", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFolderForceAttrOn)
            Me.columnFolderForceAttrOff = New Global.System.Data.DataColumn("FolderForceAttrOff", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFolderForceAttrOff)
            Me.columnPriorityAdjust = New Global.System.Data.DataColumn("PriorityAdjust", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityAdjust)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnRelationId, Me.columnRuleNumber}, true))
            Me.columnRelationId.AllowDBNull = false
            Me.columnRuleNumber.AllowDBNull = false
            Me.columnSubDir.MaxLength = 536870910
            Me.columnFileMask.MaxLength = 536870910
            Me.columnAlterUser.MaxLength = 254
            Me.columnMigratedUserPassword.MaxLength = 255
            Me.columnNewUserName.MaxLength = 255
            Me.columnNewGroupName.MaxLength = 255
            Me.columnNewShareName.MaxLength = 255
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Function NewRelationRulesRow() As RelationRulesRow
            Return CType(Me.NewRow,RelationRulesRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New RelationRulesRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(RelationRulesRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.RelationRulesRowChangedEvent) Is Nothing) Then
                RaiseEvent RelationRulesRowChanged(Me, New RelationRulesRowChangeEvent(CType(e.Row,RelationRulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.RelationRulesRowChangingEvent) Is Nothing) Then
                RaiseEvent RelationRulesRowChanging(Me, New RelationRulesRowChangeEvent(CType(e.Row,RelationRulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.RelationRulesRowDeletedEvent) Is Nothing) Then
                RaiseEvent RelationRulesRowDeleted(Me, New RelationRulesRowChangeEvent(CType(e.Row,RelationRulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.RelationRulesRowDeletingEvent) Is Nothing) Then
                RaiseEvent RelationRulesRowDeleting(Me, New RelationRulesRowChangeEvent(CType(e.Row,RelationRulesRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub RemoveRelationRulesRow(ByVal row As RelationRulesRow)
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
            attribute2.FixedValue = "RelationRulesDataTable"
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
    Partial Public Class SecurityDataTable
        Inherits Global.System.Data.TypedTableBase(Of SecurityRow)
        
        Private columnDesktopFolderId As Global.System.Data.DataColumn
        
        Private columnScheduleId As Global.System.Data.DataColumn
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnSecurityId As Global.System.Data.DataColumn
        
        Private columnSID As Global.System.Data.DataColumn
        
        Private columnGroupName As Global.System.Data.DataColumn
        
        Private columnPermissions As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Security"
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
        Public ReadOnly Property DesktopFolderIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDesktopFolderId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property ScheduleIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnScheduleId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property RelationIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRelationId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property SecurityIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSecurityId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property SIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property GroupNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGroupName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public ReadOnly Property PermissionsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPermissions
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
        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As SecurityRow
            Get
                Return CType(Me.Rows(index),SecurityRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event SecurityRowChanging As SecurityRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Event SecurityRowChanged As SecurityRowChangeEventHandler
        
    End Class
    
End Class

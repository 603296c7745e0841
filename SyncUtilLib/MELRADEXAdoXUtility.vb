' Builds database schema through ADOX for either a SQL Server or a Jet database: tables, columns,
' column properties, descriptions, indexes and foreign-key relationships. Each object follows a
' Start, repeated Column, Finish sequence, and the Start call must come first because it creates
' the pending DBTable, DBIndex or DBKey that the later calls fill in. CurTableName and DBTable act
' as a one-table cache shared by all methods, reloaded only when a different table name is passed.
' On SQL Server, defaults, indexes and relationships are issued as DDL text over the catalog's
' connection; on Jet they mostly go through ADOX collections. SetADOXCatalog opens that connection
' lazily, and Dispose closes it.
Imports ADOX
Imports DorleTra
Imports SyviRel
Imports SPILicenseLib4

''' <summary>
''' Callers must set clsAdoNet before the first call, since SetADOXCatalog and every provider test
''' read it.
''' </summary>
Friend Class MELRADEXAdoXUtility
	Implements IDisposable

    Const ModuleName As String = "MELRADEXAdoXUtility"

    ''' <summary>
    ''' Supplies the provider checks (IsSqlServer, IsJet, IsSqlServer2005) and the connection
    ''' details used by SetADOXCatalog.
    ''' </summary>
    Public clsAdoNet As SPIAdoNet
    Public DBCatalog As Catalog
    ''' <summary>
    ''' When False, SetColumnDesc writes nothing.
    ''' </summary>
    Public SetComments As Boolean

    ''' <summary>
    ''' Unprefixed name of the cached table; compared with each incoming TableName to decide whether
    ''' DBTable must be looked up again.
    ''' </summary>
    Dim CurTableName As String
    Dim DBTable As Table
    Dim DBIndex As Index
    Dim DBKey As Key

    ''' <summary>
    ''' Per-instance counter used to number generated relationship names; it is never reset, so
    ''' names keep rising across calls.
    ''' </summary>
    Dim i As Integer

    ''' <summary>
    ''' Owner is prefixed only on SQL Server, so "Orders" becomes "dbo.Orders" there and stays
    ''' "Orders" on Jet. CurTableName keeps the unprefixed name, and CreateTableFinish looks the
    ''' table up by that name. The new table exists only in memory until CreateTableFinish appends
    ''' it.
    ''' </summary>
    Public Sub CreateTableStart(ByRef TableName As String, Optional ByVal Owner As String = "dbo.")
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateTableStart")
        '
        CurTableName = TableName
        If clsAdoNet.IsSqlServer = False Then Owner = ""
        Call SetADOXCatalog()
        DBTable = New Table
        DBTable.Name = Owner & TableName
        DBTable.ParentCatalog = DBCatalog
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Unlike the other methods, this always refreshes the Tables collection and looks the table up
    ''' again, so it also picks up tables created by DDL text.
    ''' </summary>
    Public Function TableReference(ByRef TableName As String) As Table
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "TableReference")
        '
        CurTableName = TableName
        Call SetADOXCatalog()
        DBCatalog.Tables.Refresh()
        DBTable = DBCatalog.Tables(CurTableName)
        TableReference = DBTable
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Function

    ''' <summary>
    ''' Columns are added to the pending DBTable from CreateTableStart, so this must run between
    ''' CreateTableStart and CreateTableFinish. Because ColumnType is ByRef, the SQL Server switch
    ''' from adDate to adDBTimeStamp also changes the caller's variable.
    ''' </summary>
    Public Sub CreateColumn(ByRef ColumnName As String, ByRef ColumnType As Integer, ByRef DefinedSize As Integer, ByRef Attributes As Integer, Optional ByRef NumericScale As Byte = 0, Optional ByRef Precision As Integer = 0, Optional ByRef AutoIncrement As Boolean = False, Optional ByRef CompressUnicode As Boolean = True)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateColumn")
        Dim NewColumn As Column
        '
        If clsAdoNet.IsSqlServer Then
            If ColumnType = DataTypeEnum.adDate Then
                ColumnType = DataTypeEnum.adDBTimeStamp
            End If
        End If
        NewColumn = New Column
        NewColumn.Name = ColumnName
        NewColumn.Type = ColumnType
        NewColumn.DefinedSize = DefinedSize
        NewColumn.Attributes = Attributes
        NewColumn.NumericScale = NumericScale
        NewColumn.Precision = Precision
        Call DBTable.Columns.Append(NewColumn, DataTypeEnum.adVarWChar)
        ' The Jet compression property is written only when compression is turned off, only for
        ' adVarWChar or adWChar columns and only on Jet; every other case keeps the provider
        ' default. The column must already be appended before its Properties can be reached by
        ' name.
        If (Not CompressUnicode) And (ColumnType = DataTypeEnum.adVarWChar Or ColumnType = DataTypeEnum.adWChar) Then
            If clsAdoNet.IsJet Then
                DBTable.Columns(ColumnName).Properties("Jet OLEDB:Compressed UNICODE Strings").Value = CompressUnicode
            End If
        End If
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    Public Sub CreateTableFinish()
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateTableFinish")
        '
        Call DBCatalog.Tables.Append(DBTable)
        Call DBCatalog.Tables.Refresh()
        DBTable = DBCatalog.Tables(CurTableName)
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Defaults are written as DDL text, Jet-specific properties are ignored on SQL Server and set
    ''' only on Jet, and every other property goes through ADOX. The column's stored Type decides
    ''' how PropValue is quoted, so the column must already exist in the catalog.
    ''' </summary>
    Public Sub SetColumnProp(ByRef TableName As String, ByRef ColumnName As String, ByRef PropName As String, ByVal PropValue As String)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "SetColumnProp")
        Dim UpdateText As String
        '
        If clsAdoNet.IsSqlServer Then
            Call SetADOXCatalog()
            If TableName <> CurTableName Then
                CurTableName = TableName
                DBTable = DBCatalog.Tables(CurTableName)
            End If
            If PropName = "Default" Then
                '
                ' Unlike other OLEDB DBMSs, SQLServer needs a constraint to set a default value
                '
                UpdateText = "Alter Table [" & DBTable.Name & "] "
                UpdateText = UpdateText & "ADD CONSTRAINT [" & DBTable.Name & "." & ColumnName & "] "
                UpdateText = UpdateText & "Default "
                Select Case DBTable.Columns(ColumnName).Type
                    Case DataTypeEnum.adSmallInt, DataTypeEnum.adInteger, DataTypeEnum.adSingle, DataTypeEnum.adDouble, DataTypeEnum.adCurrency, DataTypeEnum.adDecimal,
                     DataTypeEnum.adTinyInt, DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt, DataTypeEnum.adUnsignedInt, DataTypeEnum.adBigInt,
                     DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adBinary, DataTypeEnum.adNumeric, DataTypeEnum.adVarNumeric, DataTypeEnum.adVarBinary, DataTypeEnum.adLongVarBinary
                        '
                        UpdateText = UpdateText & PropValue
                        '
                    Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp
                        '
                        If Left(PropValue, 1) = "#" Then
                            ' A value wrapped in # characters has its first and last characters
                            ' removed, for example "#x#" becomes "x". The remaining text is
                            ' converted with CDate and formatted by clsAdoNet.SQLDateTime.
                            UpdateText = UpdateText & clsAdoNet.SQLDateTime(CDate(Mid(PropValue, 2, Len(PropValue) - 2)), False)
                        Else
                            ' Any value whose first three characters are "Now" becomes GETDATE();
                            ' other unwrapped values are passed through as written.
                            If Left(PropValue, 3) = "Now" Then
                                PropValue = "GETDATE()"
                            End If
                            UpdateText = UpdateText & PropValue
                        End If
                        '
                    Case DataTypeEnum.adBoolean
                        '
                        If PropValue = "True" Or PropValue = "Yes" Then
                            UpdateText = UpdateText & 1
                        Else
                            UpdateText = UpdateText & 0
                        End If
                    Case Else
                        '
                        If Left(PropValue, 1) = """" And Right(PropValue, 1) = """" Then
                            UpdateText = UpdateText & "'" & Replace(Mid(PropValue, 2, Len(PropValue) - 2), "'", "''") & "'"
                        Else
                            UpdateText = UpdateText & "'" & Replace(PropValue, "'", "''") & "'"
                        End If
                End Select
                UpdateText = UpdateText & " FOR [" & ColumnName & "]"
                Call DirectCast(DBCatalog.ActiveConnection, ADODB.Connection).Execute(UpdateText)
            ElseIf StrComp(Left(PropName, 10), "Jet OLEDB:", CompareMethod.Text) = 0 Then
                '
                ' Do nothing, not valid for SQLServer
                '
            Else
                '
                ' Rely on ADOX for everything else
                '
                DBTable.Columns(ColumnName).Properties(PropName).Value = PropValue
            End If
        Else
            ' Outside SQL Server the prefix test on "Jet OLEDB:" is case-sensitive, and such
            ' properties are applied only when the provider is Jet.
            Call SetADOXCatalog()
            If TableName <> CurTableName Then
                CurTableName = TableName
                DBTable = DBCatalog.Tables(CurTableName)
            End If
            If Left(PropName, 10) = "Jet OLEDB:" Then
                If clsAdoNet.IsJet Then
                    '
                    ' Jet ColumnProperties must be set at the column, not the table or catalog level
                    '
                    DBTable.Columns(ColumnName).Properties(PropName).Value = PropValue
                End If
            ElseIf PropName = "Default" Then
                ' Jet form of the default: Alter Table [Orders] Alter Column [Status] Set Default
                ' "Open". Unlike the SQL Server branch, no named constraint is created.
                UpdateText = "Alter Table [" & DBTable.Name & "] "
                UpdateText = UpdateText & "Alter Column [" & ColumnName & "] "
                UpdateText = UpdateText & "Set Default "
                Select Case DBTable.Columns(ColumnName).Type
                    Case DataTypeEnum.adSmallInt, DataTypeEnum.adInteger, DataTypeEnum.adSingle, DataTypeEnum.adDouble, DataTypeEnum.adCurrency, DataTypeEnum.adDecimal,
                     DataTypeEnum.adTinyInt, DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt, DataTypeEnum.adUnsignedInt, DataTypeEnum.adBigInt,
                     DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adBinary, DataTypeEnum.adNumeric, DataTypeEnum.adVarNumeric, DataTypeEnum.adVarBinary, DataTypeEnum.adLongVarBinary
                        '
                        UpdateText = UpdateText & PropValue
                        '
                    Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp
                        '
                        If Left(PropValue, 1) = "#" Then
                            ' Dates lose their # wrappers and are put in single quotes without any
                            ' reformatting.
                            UpdateText = UpdateText & "'" & Mid(PropValue, 2, Len(PropValue) - 2) & "'"
                        Else
                            UpdateText = UpdateText & PropValue
                        End If
                        '
                    Case DataTypeEnum.adBoolean
                        '
                        If PropValue = "True" Or PropValue = "Yes" Then
                            UpdateText = UpdateText & 1
                        Else
                            UpdateText = UpdateText & 0
                        End If
                    Case Else
                        '
                        If Left(PropValue, 1) = """" And Right(PropValue, 1) = """" Then
                            ' Already double-quoted text passes through unchanged; other text gets
                            ' its inner double quotes doubled and is wrapped in double quotes.
                            UpdateText = UpdateText & PropValue
                        Else
                            UpdateText = UpdateText & """" & Replace(PropValue, """", """""") & """"
                        End If
                End Select
                '
                ' ADO objects will not reflect this change when executed, use direct update instead
                '
                Call DirectCast(DBCatalog.ActiveConnection, ADODB.Connection).Execute(UpdateText)
            Else
                DBTable.Columns(ColumnName).Properties(PropName).Value = PropValue
            End If
        End If
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Descriptions are written only outside SQL Server, only when SetComments is True and only for
    ''' non-empty text; every other call does nothing.
    ''' </summary>
    Public Sub SetColumnDesc(ByRef TableName As String, ByRef ColumnName As String, ByRef Description As String)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "SetColumnDesc")
        '
        If SetComments And Len(Description) > 0 Then
            If clsAdoNet.IsSqlServer = False Then
                Call SetADOXCatalog()
                If TableName <> CurTableName Then
                    CurTableName = TableName
                    DBTable = DBCatalog.Tables(CurTableName)
                End If
                DBTable.Columns(ColumnName).Properties("Description").Value = Description
            End If
        End If
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Builds a pending index in memory for CreateIndexColumn and CreateIndexFinish. Clustered is
    ''' recorded only on SQL Server. There, CreateIndexFinish writes the clustered choice into its
    ''' own DDL and does not read this flag.
    ''' </summary>
    Public Sub CreateIndexStart(ByRef TableName As String, ByRef IndexName As String, ByRef PrimaryKey As Boolean, ByRef IndexNulls As Integer, Optional ByRef Unique As Boolean = False, Optional ByRef Clustered As Boolean = False)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateIndexStart")
        '
        Call SetADOXCatalog()
        If TableName <> CurTableName Then
            CurTableName = TableName
            DBTable = DBCatalog.Tables(CurTableName)
        End If
        DBIndex = New Index
        DBIndex.Name = IndexName
        DBIndex.PrimaryKey = PrimaryKey
        DBIndex.IndexNulls = IndexNulls
        DBIndex.Unique = Unique
        If clsAdoNet.IsSqlServer Then
            DBIndex.Clustered = Clustered
        End If
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Must follow CreateIndexStart, since DBIndex is Nothing outside a Start and Finish pair.
    ''' Column order here becomes the key order in the index.
    ''' </summary>
    Public Sub CreateIndexColumn(ByRef ColumnName As String)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateIndexColumn")
        '
        Call DBIndex.Columns.Append(ColumnName, DataTypeEnum.adVarWChar)
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' On SQL Server the ADOX index is used only to build DDL text and is never appended. Columns A
    ''' and B with Unique set give: CREATE UNIQUE NONCLUSTERED INDEX [IX] ON [T] ([A], [B]).
    ''' </summary>
    Public Sub CreateIndexFinish()
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateIndexColumn")
        Dim UpdateText As String
        Dim Ptr As Integer
        '
        If clsAdoNet.IsSqlServer Then
            Call SetADOXCatalog()
            If DBIndex.PrimaryKey Then
                ' A primary key named IX on table T starts as: Alter Table [T] Add Constraint
                ' [PK_T_IX.
                UpdateText = "Alter Table [" & DBTable.Name & "] Add Constraint [PK_"
                UpdateText = UpdateText & DBTable.Name & "_" & DBIndex.Name
                If Not clsAdoNet.IsSqlServer2005 Then
                    ' When IsSqlServer2005 is False, these listed tables get a nonclustered
                    ' primary key and every other table gets a clustered one.
                    If (DBTable.Name = "Servers") OrElse (DBTable.Name = "Schedules") OrElse
                     (DBTable.Name = "RootPaths") OrElse (DBTable.Name = "RelationRules") OrElse
                     (DBTable.Name = "RelationRoots") OrElse (DBTable.Name = "Licenses") OrElse
                     (DBTable.Name = "FtpProfiles") OrElse (DBTable.Name = "DesktopFolders") Then

                        UpdateText = UpdateText & "] PRIMARY KEY NONCLUSTERED ("
                    Else
                        UpdateText = UpdateText & "] PRIMARY KEY CLUSTERED ("
                    End If
                Else
                    UpdateText = UpdateText & "] PRIMARY KEY CLUSTERED ("
                End If
            Else
                UpdateText = "CREATE "
                If DBIndex.Unique Then
                    UpdateText = UpdateText & "UNIQUE "
                End If
                UpdateText = UpdateText & "NONCLUSTERED "
                UpdateText = UpdateText & "INDEX [" & DBIndex.Name
                UpdateText = UpdateText & "] ON [" & DBTable.Name & "] ("
            End If
            ' The separator is added after every column except the last, so one column gives ([A])
            ' and two give ([A], [B]).
            For Ptr = 0 To DBIndex.Columns.Count - 1
                UpdateText = UpdateText & "[" & DBIndex.Columns(Ptr).Name & "]"
                If Ptr <> DBIndex.Columns.Count - 1 Then
                    UpdateText = UpdateText & ", "
                End If
            Next
            UpdateText = UpdateText & ")"
            '
            DBIndex = Nothing
            Call DirectCast(DBCatalog.ActiveConnection, ADODB.Connection).Execute(UpdateText)
        Else
            Call DBTable.Indexes.Append(DBIndex)
        End If
        DBIndex = Nothing
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' A key name beginning with "{" is replaced on non-Jet providers by a fixed prefix plus the
    ''' incremented counter. The third such call from one instance therefore ends in 3. KeyName is
    ''' ByRef, so the caller's variable receives the generated name as well.
    ''' </summary>
    Public Sub CreateRelationshipStart(ByRef TableName As String, ByRef KeyName As String, ByRef KeyType As Integer, ByRef RelatedTable As String, ByRef UpdateRule As Integer, ByRef DeleteRule As Integer)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateRelationshipStart")
        '
        Call SetADOXCatalog()
        If TableName <> CurTableName Then
            CurTableName = TableName
            DBTable = DBCatalog.Tables(CurTableName)
        End If
        DBKey = New Key
        If Left(KeyName, 1) = "{" Then
            If clsAdoNet.IsJet = False Then
                i = i + 1
                KeyName = "SureSyncRelationship" & CStr(i)
            End If
        End If
        DBKey.Name = KeyName
        DBKey.Type = KeyType
        DBKey.RelatedTable = RelatedTable
        DBKey.UpdateRule = UpdateRule
        DBKey.DeleteRule = DeleteRule
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Each foreign column is paired with its referenced column by appending it first and then
    ''' setting RelatedColumn on the appended entry. The pairs keep their order when
    ''' CreateRelationshipFinish builds its lists.
    ''' </summary>
    Public Sub CreateRelationshipColumn(ByRef ColumnName As String, ByRef RelatedColumn As String)
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateRelationshipColumn")
        '
        Call DBKey.Columns.Append(ColumnName, DataTypeEnum.adVarWChar)
        DBKey.Columns(ColumnName).RelatedColumn = RelatedColumn
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' On SQL Server this emits ALTER TABLE with FOREIGN KEY and REFERENCES lists built in parallel
    ''' from the key's columns. For example, (A, B) referencing (X, Y) in table R gives FOREIGN KEY
    ''' ([A], [B]) REFERENCES [R] ([X], [Y]). The key name itself is written without brackets.
    ''' </summary>
    Public Sub CreateRelationshipFinish()
        Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "CreateRelationshipFinish")
        Dim UpdateText As String
        Dim ColumnsText As String = ""
        Dim RelatedColumnsText As String = ""
        Dim Ptr As Integer
        '
        If clsAdoNet.IsSqlServer Then
            Call SetADOXCatalog()
            UpdateText = "ALTER TABLE [" & DBTable.Name & "] "
            UpdateText = UpdateText & "ADD CONSTRAINT " & DBKey.Name & " "
            For Ptr = 0 To DBKey.Columns.Count - 1
                ColumnsText = ColumnsText & "[" & DBKey.Columns(Ptr).Name & "]"
                RelatedColumnsText = RelatedColumnsText & "[" & DBKey.Columns(Ptr).RelatedColumn & "]"
                If Ptr <> DBKey.Columns.Count - 1 Then
                    ColumnsText = ColumnsText & ", "
                    RelatedColumnsText = RelatedColumnsText & ", "
                End If
            Next
            UpdateText = UpdateText & "FOREIGN KEY (" & ColumnsText & ") "
            UpdateText = UpdateText & "REFERENCES [" & DBKey.RelatedTable & "] (" & RelatedColumnsText & ") "
            '
            If DBKey.DeleteRule = RuleEnum.adRICascade Then
                UpdateText = UpdateText & "ON DELETE CASCADE "
            ElseIf DBKey.DeleteRule = RuleEnum.adRINone Then
                UpdateText = UpdateText & "ON DELETE NO ACTION "
            End If
            If DBKey.UpdateRule = RuleEnum.adRICascade Then
                UpdateText = UpdateText & "ON UPDATE CASCADE "
            ElseIf DBKey.UpdateRule = RuleEnum.adRINone Then
                UpdateText = UpdateText & "ON UPDATE NO ACTION "
            End If
            '
            Call DirectCast(DBCatalog.ActiveConnection, ADODB.Connection).Execute(UpdateText)
        Else
            Call DBTable.Keys.Append(DBKey, KeyTypeEnum.adKeyPrimary)
        End If
        DBKey = Nothing
        '
        Call cSPI.SPI_RoutinePop(Routine)
    End Sub

    ''' <summary>
    ''' Doubles each single quote, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Function DblQuotes(ByRef SQLString As String) As String
        DblQuotes = Replace(SQLString, "'", "''")
    End Function

    ' IDisposable
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Passing False takes the full path, which also closes the catalog's connection.
        Call Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Object references are always released. The catalog is detached from its connection and the
    ''' connection is closed only when FromFinalize is False. Any exception is handed to DebugNotify
    ''' instead of being thrown.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            DBKey = Nothing
            DBIndex = Nothing
            DBTable = Nothing
            clsAdoNet = Nothing
            If Not FromFinalize Then
                Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & "." & "Dispose")
                If Not DBCatalog Is Nothing Then
                    Dim cn As ADODB.Connection = DirectCast(DBCatalog.ActiveConnection, ADODB.Connection)
                    ' The connection is detached before it is closed, and DBCatalog is cleared
                    ' afterwards, so a later SetADOXCatalog call starts with a new catalog and a
                    ' new connection.
                    DBCatalog.ActiveConnection = Nothing
                    If Not cn Is Nothing AndAlso cn.State <> ADODB.ObjectStateEnum.adStateClosed Then
                        cn.Close()
                    End If
                    DBCatalog = Nothing
                End If
                Call cSPI.SPI_RoutinePop(Routine)
            End If
        Catch ex As Exception
            Call g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Called at the start of most operations. It creates the catalog once and opens a connection
    ''' only when none is attached, so repeated calls reuse the same open connection.
    ''' </summary>
    Friend Sub SetADOXCatalog()
        '
        ' make sure the catalog exists
        '
        If DBCatalog Is Nothing Then
            DBCatalog = New Catalog
        End If
        If DBCatalog.ActiveConnection Is Nothing Then
            Dim cn As ADODB.Connection = New ADODB.Connection
            If clsAdoNet.IsSqlServer Then
                Dim CS As String
                CS = String.Format("Provider=SQLOLEDB;Server={0};Database={1};", clsAdoNet.SQLServerName, clsAdoNet.SQLDBName)
                ' An empty Register1 selects a Windows trusted connection. Otherwise the uid and
                ' pwd come from SPICrypto.Symmetric.TranslateFrom applied to Register1 and
                ' Register2, with 1 and 2 as the second argument.
                If Len(clsAdoNet.Register1) = 0 Then
                    CS = CS & "Trusted_Connection=Yes;"
                Else
                    Using LicenseX As New SPILicense(cSPI)
                        Dim sUID As String
                        Dim sPWD As String
                        sUID = SPICrypto.Symmetric.TranslateFrom(clsAdoNet.Register1, 1)
                        sPWD = SPICrypto.Symmetric.TranslateFrom(clsAdoNet.Register2, 2)
                        CS = CS & String.Format("uid={0};pwd={1};", sUID, sPWD)
                    End Using
                End If
                cn.ConnectionString = CS
            Else
                ' The Jet connection is built from JetPath alone.
                cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & clsAdoNet.JetPath & ";"
            End If
            cn.Open()
            DBCatalog.ActiveConnection = cn
        End If
    End Sub

End Class

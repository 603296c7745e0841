' The status window's two grid tables, as DetailDisplay fills and reads them: the files being
' copied (one row per file and set of destinations) and the locked files (one row per computer,
' folder and file). A typed DataSet.
Public Class DBStatusDetail
    Inherits DataSet

    Public Class FileStatusDataTable
        Inherits TypedTableBase(Of FileStatusRow)

        ''' <summary>
        ''' Columns are created in this order with no default values, so a new row holds DBNull in
        ''' every column until each one is set.
        ''' </summary>
        Public Sub New()
            TableName = "FileStatus"
            Columns.Add("RecordId", GetType(Guid))
            Columns.Add("FileName", GetType(String))
            Columns.Add("SourcePath", GetType(String))
            Columns.Add("DestinationFolders", GetType(String))
            Columns.Add("NumDests", GetType(Integer))
            Columns.Add("Action", GetType(String))
            Columns.Add("PercentComplete", GetType(Single))
            Columns.Add("BytesCopied", GetType(Long))
            Columns.Add("BytesTransmitted", GetType(Long))
            Columns.Add("DisplayBytesCopied", GetType(String))
            Columns.Add("FileSize", GetType(Long))
            Columns.Add("StartTime", GetType(Date))
            Columns.Add("Duration", GetType(TimeSpan))
            Columns.Add("DurationFormatted", GetType(String))
            ' Making RecordId the primary key also makes it unique and non-null, so each row needs
            ' its own Guid before it is added; a repeated Guid is refused when the row is added.
            PrimaryKey = {Columns("RecordId")}
        End Sub

        ''' <summary>
        ''' Casts the row at this position in Rows order; an index outside 0 to Count-1 throws
        ''' instead of returning Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As FileStatusRow
            Get
                Return CType(Rows(index), FileStatusRow)
            End Get
        End Property

        ''' <summary>
        ''' NewRow goes through NewRowFromBuilder, so this cast always succeeds. The row stays
        ''' detached, and the table and its readers do not see it, until AddFileStatusRow adds it.
        ''' </summary>
        Public Function NewFileStatusRow() As FileStatusRow
            Return CType(NewRow(), FileStatusRow)
        End Function

        ''' <summary>
        ''' Adding checks the key: a missing RecordId, or one already in the table, throws and the
        ''' row is not added.
        ''' </summary>
        Public Sub AddFileStatusRow(ByVal row As FileStatusRow)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' DataTable calls this from NewRow, which is what makes every row of this table a
        ''' FileStatusRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FileStatusRow(builder)
        End Function

        ''' <summary>
        ''' DataTable asks for this when it needs the row class, for instance when it creates arrays
        ''' of its rows.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(FileStatusRow)
        End Function
    End Class

    ''' <summary>
    ''' Each property reads or writes the column of the same name by string, so renaming a column in
    ''' the table constructor means changing the matching name here as well.
    ''' </summary>
    Public Class FileStatusRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property RecordId As Guid
            Get
                ' Every getter casts the raw value, so reading a column that was never set finds
                ' DBNull and throws InvalidCastException rather than returning an empty value.
                ' String columns behave the same way.
                Return CType(Me("RecordId"), Guid)
            End Get
            Set(ByVal value As Guid)
                Me("RecordId") = value
            End Set
        End Property
        Public Property FileName As String
            Get
                Return CType(Me("FileName"), String)
            End Get
            Set(ByVal value As String)
                Me("FileName") = value
            End Set
        End Property
        Public Property SourcePath As String
            Get
                Return CType(Me("SourcePath"), String)
            End Get
            Set(ByVal value As String)
                Me("SourcePath") = value
            End Set
        End Property
        Public Property DestinationFolders As String
            Get
                Return CType(Me("DestinationFolders"), String)
            End Get
            Set(ByVal value As String)
                Me("DestinationFolders") = value
            End Set
        End Property
        Public Property NumDests As Integer
            Get
                Return CType(Me("NumDests"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("NumDests") = value
            End Set
        End Property
        Public Property Action As String
            Get
                Return CType(Me("Action"), String)
            End Get
            Set(ByVal value As String)
                Me("Action") = value
            End Set
        End Property
        Public Property PercentComplete As Single
            Get
                ' No range is enforced, so whatever scale the caller stores is what readers get
                ' back.
                Return CType(Me("PercentComplete"), Single)
            End Get
            Set(ByVal value As Single)
                Me("PercentComplete") = value
            End Set
        End Property
        Public Property BytesCopied As Long
            Get
                Return CType(Me("BytesCopied"), Long)
            End Get
            Set(ByVal value As Long)
                Me("BytesCopied") = value
            End Set
        End Property
        Public Property BytesTransmitted As Long
            Get
                Return CType(Me("BytesTransmitted"), Long)
            End Get
            Set(ByVal value As Long)
                Me("BytesTransmitted") = value
            End Set
        End Property
        ''' <summary>
        ''' DisplayBytesCopied is its own text column. Setting BytesCopied does not change it, so
        ''' callers write both.
        ''' </summary>
        Public Property DisplayBytesCopied As String
            Get
                Return CType(Me("DisplayBytesCopied"), String)
            End Get
            Set(ByVal value As String)
                Me("DisplayBytesCopied") = value
            End Set
        End Property
        Public Property FileSize As Long
            Get
                Return CType(Me("FileSize"), Long)
            End Get
            Set(ByVal value As Long)
                Me("FileSize") = value
            End Set
        End Property
        Public Property StartTime As Date
            Get
                Return CType(Me("StartTime"), Date)
            End Get
            Set(ByVal value As Date)
                Me("StartTime") = value
            End Set
        End Property
        ''' <summary>
        ''' Duration and DurationFormatted are stored independently, and nothing here derives the
        ''' text from the TimeSpan, so callers keep the two in step.
        ''' </summary>
        Public Property Duration As TimeSpan
            Get
                Return CType(Me("Duration"), TimeSpan)
            End Get
            Set(ByVal value As TimeSpan)
                Me("Duration") = value
            End Set
        End Property
        Public Property DurationFormatted As String
            Get
                Return CType(Me("DurationFormatted"), String)
            End Get
            Set(ByVal value As String)
                Me("DurationFormatted") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Typed table for locked files, built the same way as FileStatusDataTable but keyed by a
    ''' string the caller composes rather than a Guid, which is what lets FindByStatusKey search it.
    ''' </summary>
    Public Class LockStatusDataTable
        Inherits TypedTableBase(Of LockStatusRow)

        Public Sub New()
            TableName = "LockStatus"
            Columns.Add("StatusKey", GetType(String))
            Columns.Add("SourcePath", GetType(String))
            Columns.Add("FileName", GetType(String))
            Columns.Add("LockId", GetType(Guid))
            Columns.Add("LockingUser", GetType(String))
            Columns.Add("BlockedUsers", GetType(String))
            Columns.Add("StartTime", GetType(Date))
            Columns.Add("Duration", GetType(TimeSpan))
            Columns.Add("DurationFormatted", GetType(String))
            ' The key column becomes unique and non-null. With the DataTable default CaseSensitive
            ' of False, keys that differ only in letter case, such as "X" and "x", count as the
            ' same row.
            PrimaryKey = {Columns("StatusKey")}
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As LockStatusRow
            Get
                Return CType(Rows(index), LockStatusRow)
            End Get
        End Property

        Public Function NewLockStatusRow() As LockStatusRow
            Return CType(NewRow(), LockStatusRow)
        End Function

        Public Sub AddLockStatusRow(ByVal row As LockStatusRow)
            ' A row whose StatusKey is already present throws and leaves the table unchanged.
            ' FindByStatusKey returns the existing row, which can then be changed in place.
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Rows.Find uses the primary key set in the constructor and returns Nothing when no row
        ''' has this key, so the result must be checked before it is used.
        ''' </summary>
        Public Function FindByStatusKey(ByVal StatusKey As String) As LockStatusRow
            Return CType(Rows.Find(StatusKey), LockStatusRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New LockStatusRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(LockStatusRow)
        End Function
    End Class

    ''' <summary>
    ''' Same pattern as FileStatusRow: properties index the columns by name, and a getter on a
    ''' column that was never set throws.
    ''' </summary>
    Public Class LockStatusRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property StatusKey As String
            Get
                Return CType(Me("StatusKey"), String)
            End Get
            Set(ByVal value As String)
                Me("StatusKey") = value
            End Set
        End Property
        Public Property SourcePath As String
            Get
                Return CType(Me("SourcePath"), String)
            End Get
            Set(ByVal value As String)
                Me("SourcePath") = value
            End Set
        End Property
        Public Property FileName As String
            Get
                Return CType(Me("FileName"), String)
            End Get
            Set(ByVal value As String)
                Me("FileName") = value
            End Set
        End Property
        ''' <summary>
        ''' LockId is an ordinary column, not the key, so several rows may share one LockId.
        ''' </summary>
        Public Property LockId As Guid
            Get
                Return CType(Me("LockId"), Guid)
            End Get
            Set(ByVal value As Guid)
                Me("LockId") = value
            End Set
        End Property
        Public Property LockingUser As String
            Get
                Return CType(Me("LockingUser"), String)
            End Get
            Set(ByVal value As String)
                Me("LockingUser") = value
            End Set
        End Property
        Public Property BlockedUsers As String
            Get
                Return CType(Me("BlockedUsers"), String)
            End Get
            Set(ByVal value As String)
                Me("BlockedUsers") = value
            End Set
        End Property
        Public Property StartTime As Date
            Get
                Return CType(Me("StartTime"), Date)
            End Get
            Set(ByVal value As Date)
                Me("StartTime") = value
            End Set
        End Property
        ''' <summary>
        ''' As in FileStatusRow, Duration and its formatted text are separate columns that a caller
        ''' updates together.
        ''' </summary>
        Public Property Duration As TimeSpan
            Get
                Return CType(Me("Duration"), TimeSpan)
            End Get
            Set(ByVal value As TimeSpan)
                Me("Duration") = value
            End Set
        End Property
        Public Property DurationFormatted As String
            Get
                Return CType(Me("DurationFormatted"), String)
            End Get
            Set(ByVal value As String)
                Me("DurationFormatted") = value
            End Set
        End Property
    End Class
End Class

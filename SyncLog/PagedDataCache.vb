' Serves job-log rows to a paged view by keeping a fixed number of row pages in memory and
' fetching missing pages on demand from an IDataPageRetriever. PagedDataCache fills its slots from
' row 0 when it is built and answers row and cell requests from a cached page whose bounds contain
' the row. On a miss it asks the retriever for the page-aligned block and stores it in a free
' slot, or in place of the page farthest from the requested row. MELRADEXJobLogDataRetriever
' supplies those pages from the JobLog table through a filtered, sorted query. On SQL Server that
' query is a ROW_NUMBER window; otherwise a kept-open OleDb reader is read forward. The remaining
' classes are one-way WPF value converters that show blank text for marker or zero values.
Imports System.Windows.Data
Imports MELRADEXCommonSource
Imports MELRADEXCommonSource.cMELRADEX
Imports SyncDBLib
Public Class PagedDataCache

    ''' <summary>
    ''' Shared by every instance and by DataPage's boundary functions, so building a cache sets the
    ''' page size that all caches use. It must be set, and nonzero, before any boundary is mapped.
    ''' </summary>
    Private Shared m_RowsPerPage As Integer
    Private dataSupply As IDataPageRetriever
    ''' <summary>
    ''' A slot whose table is Nothing is free.
    ''' </summary>
    Private cachedPages() As DataPage

    Public Sub New(dataSupplier As IDataPageRetriever, rowsPerPage As Integer, pagesToCache As Integer)
        Me.dataSupply = dataSupplier
        PagedDataCache.m_RowsPerPage = rowsPerPage
        ' ReDim takes the upper bound, so the array holds pagesToCache + 1 slots; a value of 3
        ' gives slots 0 through 3.
        ReDim Me.cachedPages(pagesToCache)
        ' Filling runs only after m_RowsPerPage is set, because the page boundaries it computes
        ' divide by that value.
        InitalizeCache()
    End Sub

    Public ReadOnly Property RowCount() As Integer
        Get
            ' The call is forwarded on every read, so each access runs the retriever's count
            ' query.
            Return Me.dataSupply.RowCount
        End Get
    End Property

    Public Function RetrieveRow(rowIndex As Integer) As DataRow
        For pageIndex As Integer = 0 To Me.cachedPages.Length - 1
            ' The table check is needed because an unfilled DataPage has bounds 0..0 and would
            ' otherwise seem to hold row 0.
            If (Not (Me.cachedPages(pageIndex).table Is Nothing)) AndAlso (rowIndex <= Me.cachedPages(pageIndex).HighestIndex) AndAlso (rowIndex >= Me.cachedPages(pageIndex).LowestIndex) Then
                ' The offset inside the page is rowIndex Mod m_RowsPerPage; with 50 rows per page,
                ' row 137 sits in the page covering 100..149 at offset 37.
                Return Me.cachedPages(pageIndex).table.Rows(CInt((rowIndex Mod m_RowsPerPage)))
            End If
        Next pageIndex
        ' On a miss the whole page starting at the aligned boundary is fetched (100 for row 137)
        ' and stored in the slot chosen by GetIndexToUnusedPage. rowIndex is expected to be below
        ' RowCount, since a short page has no row at a larger offset.
        Dim requestedPage As DataTable = Me.dataSupply.SupplyPageOfData(DataPage.MapToLowerBoundary(rowIndex), m_RowsPerPage)
        Me.cachedPages(Me.GetIndexToUnusedPage(rowIndex)) = New DataPage(requestedPage, rowIndex)
        Return requestedPage.Rows(CInt((rowIndex Mod m_RowsPerPage)))
    End Function

    Public Function RetrieveElement(rowIndex As Integer, columnIndex As Integer) As Object
        Dim element As Object = Nothing
        If Me.IfPageCached_ThenSetElement(rowIndex, columnIndex, element) Then
            Return element
        Else
            ' The fetch helper caches the page and then calls RetrieveElement again. The new
            ' page's bounds cover rowIndex whatever rows its table holds, so the second call is
            ' answered from the cache and the recursion goes only one level deep.
            Return Me.RetrieveData_CacheIt_ThenReturnElement(rowIndex, columnIndex)
        End If
    End Function


    Private Sub InitalizeCache()
        For index As Integer = 0 To Me.cachedPages.Length - 1
            ' Slot n is loaded with the page starting at row n*m_RowsPerPage, so the cache starts
            ' with consecutive pages from row 0.
            Me.cachedPages(index) = New DataPage(Me.dataSupply.SupplyPageOfData(DataPage.MapToLowerBoundary(index * m_RowsPerPage), m_RowsPerPage), index * m_RowsPerPage)
            ' A page shorter than m_RowsPerPage means the data has ended, and the remaining slots
            ' stay free. With 120 rows and 50 per page, slots 0 to 2 are filled and the third
            ' holds 20 rows.
            If (Me.cachedPages(index).table.Rows.Count) < m_RowsPerPage Then
                Exit For
            End If
        Next index
    End Sub

    Private Function IfPageCached_ThenSetElement(rowIndex As Integer, columnIndex As Integer, ByRef element As Object) As Boolean
        Dim pageIsCached As Boolean = False
        For pageIndex As Integer = 0 To Me.cachedPages.Length - 1
            If (Not (Me.cachedPages(pageIndex).table Is Nothing)) AndAlso (rowIndex <= Me.cachedPages(pageIndex).HighestIndex) AndAlso (rowIndex >= Me.cachedPages(pageIndex).LowestIndex) Then
                element = Me.cachedPages(pageIndex).table.Rows(CInt((rowIndex Mod m_RowsPerPage)))(columnIndex)
                pageIsCached = True
            End If
        Next pageIndex
        Return pageIsCached
    End Function

    Private Function RetrieveData_CacheIt_ThenReturnElement(rowIndex As Integer, columnIndex As Integer) As Object
        Dim requestedPage As DataTable = Me.dataSupply.SupplyPageOfData(DataPage.MapToLowerBoundary(rowIndex), m_RowsPerPage)
        Me.cachedPages(Me.GetIndexToUnusedPage(rowIndex)) = New DataPage(requestedPage, rowIndex)
        Return Me.RetrieveElement(rowIndex, columnIndex)
    End Function

    Private Function GetIndexToUnusedPage(rowIndex As Integer) As Integer
        Dim indexUnused As Integer = 0
        Dim longestDistance As Integer = 0
        For pageIndex As Integer = 0 To Me.cachedPages.Length - 1
            ' A free slot is taken first.
            If Me.cachedPages(pageIndex).table Is Nothing Then
                indexUnused = pageIndex
                Exit For
            Else
                Dim distanceToPage As Integer
                ' Otherwise the page farthest from rowIndex, measured from its nearer edge, is
                ' evicted. With 50 rows per page and cached pages 0..49, 50..99 and 200..249, a
                ' request for row 120 gives distances 71, 21 and 80, so the last page is replaced.
                If rowIndex > Me.cachedPages(pageIndex).HighestIndex Then
                    distanceToPage = rowIndex - Me.cachedPages(pageIndex).HighestIndex
                Else
                    distanceToPage = Me.cachedPages(pageIndex).LowestIndex - rowIndex
                End If
                ' The strict comparison keeps the earlier slot on a tie; if no distance is above
                ' 0, slot 0 is used.
                If distanceToPage > longestDistance Then
                    longestDistance = distanceToPage
                    indexUnused = pageIndex
                End If
            End If
        Next pageIndex
        ' The evicted page's table is disposed here, before the caller stores the new page in the
        ' same slot.
        If Not Me.cachedPages(indexUnused).table Is Nothing Then Me.cachedPages(indexUnused).table.Dispose()
        Return indexUnused
    End Function

    ''' <summary>
    ''' Holds one page's table with the bounds of the aligned block it covers. A default instance
    ''' has no table and bounds 0..0.
    ''' </summary>
    Structure DataPage

        Public table As DataTable
        Private lowestIndexValue As Integer
        Private highestIndexValue As Integer
        Public Sub New(table As DataTable, rowIndex As Integer)
            Me.table = table
            ' The bounds come from the row that caused the load, not from the table's contents, so
            ' the page claims the full block even when fewer rows came back.
            Me.lowestIndexValue = MapToLowerBoundary(rowIndex)
            Me.highestIndexValue = MapToUpperBoundary(rowIndex)
        End Sub

        ReadOnly Property LowestIndex() As Integer
            Get
                Return Me.lowestIndexValue
            End Get
        End Property

        ReadOnly Property HighestIndex() As Integer
            Get
                Return Me.highestIndexValue
            End Get
        End Property

        Public Shared Function MapToLowerBoundary(rowIndex As Integer) As Integer
            ' Integer division rounds down to a page start: with 50 rows per page, row 137 maps to
            ' 100, and MapToUpperBoundary maps it to 149.
            Return (rowIndex \ m_RowsPerPage) * m_RowsPerPage
        End Function

        Private Shared Function MapToUpperBoundary(rowIndex As Integer) As Integer
            Return MapToLowerBoundary(rowIndex) + m_RowsPerPage - 1
        End Function


    End Structure


End Class

''' <summary>
''' Supplies JobLog pages for PagedDataCache and applies the filter and sort properties to every
''' query it builds. On the OleDb path it keeps a connection, command and reader open between calls,
''' so it needs disposing.
''' </summary>
Friend Class MELRADEXJobLogDataRetriever
    Implements IDataPageRetriever, IDisposable

    Const ModuleName As String = "MELRADEXJobLogDataRetriever"

    ''' <summary>
    ''' A value of -1 leaves ExecId out of the WHERE clause.
    ''' </summary>
    Private currentExecId As Integer = -1
    ''' <summary>
    ''' A value of 0 adds no severity condition.
    ''' </summary>
    Private m_LevelOfDetailFilter As DorleTra.MELRADEXCommon.EventSeverity = 0
    Private m_FileEventFilter As String = ""
    ''' <summary>
    ''' #1/1/1900# marks an unset bound in both date filters, and an unset bound adds no condition.
    ''' </summary>
    Private m_EventsStartDateFilter As Date = #1/1/1900#
    Private m_EventsEndDateFilter As Date = #1/1/1900#
    Private m_FileNameFilter As String = ""
    ''' <summary>
    ''' Set to one less than the EventNum of the first row whenever page 0 is loaded through OleDb.
    ''' </summary>
    Private m_FirstEventNum As Integer = 0
    ''' <summary>
    ''' Counts the rows already read from the open forward-only reader; pages are found by counting
    ''' against it.
    ''' </summary>
    Private m_CurReaderPos As Integer = 0

    Private m_jetConnection As OleDb.OleDbConnection = Nothing
    Private m_jetCommand As OleDb.OleDbCommand = Nothing
    Private m_jetReader As OleDb.OleDbDataReader = Nothing

    ''' <summary>
    ''' A chosen sort column goes into ORDER BY as given, and this default pair follows it as a
    ''' tiebreaker.
    ''' </summary>
    Private m_SortOnColumns As String = "EventTime, EventNum"
    Private m_SortDirection As Telerik.Windows.Controls.SortingState = Telerik.Windows.Controls.SortingState.None
    Private m_DefaultSortColumns As String = "EventTime, EventNum"

    ''' <summary>
    ''' Integer values of the file-event categories, comma-separated, for an EventCategory IN list
    ''' used when no file-event filter is set.
    ''' </summary>
    Private AllFileCatagoriesFilter As String = CInt(DorleTra.MELRADEXCommon.EventCategory.fileRename) & "," & CInt(DorleTra.MELRADEXCommon.EventCategory.fileReplace) & "," &
                                        CInt(DorleTra.MELRADEXCommon.EventCategory.fileSync) & "," & CInt(DorleTra.MELRADEXCommon.EventCategory.fileReplace) & "," &
                                        CInt(DorleTra.MELRADEXCommon.EventCategory.fileCopy) & "," & CInt(DorleTra.MELRADEXCommon.EventCategory.fileMirrorDelete) & "," & CInt(DorleTra.MELRADEXCommon.EventCategory.fileDelete)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="execId">ExecId for the scope of the log file data</param>
    Sub New(execId As Integer, cAdo As SyviRel.MELRADEXAdoNet)
        currentExecId = execId
        adoClass = cAdo
    End Sub

    Public Property LevelOfDetailFilter As DorleTra.MELRADEXCommon.EventSeverity
        Get
            Return m_LevelOfDetailFilter
        End Get
        Set(value As DorleTra.MELRADEXCommon.EventSeverity)
            m_LevelOfDetailFilter = value
        End Set
    End Property

    Public Property FileEventsFilter As String
        Get
            Return m_FileEventFilter
        End Get
        Set(value As String)
            m_FileEventFilter = value
        End Set
    End Property

    Public Property EventsStartDateFilter As Date
        Get
            Return m_EventsStartDateFilter
        End Get
        Set(value As Date)
            m_EventsStartDateFilter = value
        End Set
    End Property

    Public Property EventsEndDateFitler As Date
        Get
            Return m_EventsEndDateFilter
        End Get
        Set(value As Date)
            m_EventsEndDateFilter = value
        End Set
    End Property

    Public Property FileNameFilter As String
        Get
            Return m_FileNameFilter
        End Get
        Set(value As String)
            m_FileNameFilter = value
        End Set
    End Property

    Public Property JobIdInSchedule() As Integer
        Get
            Return _JobIdInSchedule
        End Get
        Set(value As Integer)
            _JobIdInSchedule = value
        End Set
    End Property

    Public Property LoggingMachineName() As String
        Get
            Return _LoggingMachineName
        End Get
        Set(value As String)
            _LoggingMachineName = value
        End Set
    End Property


    Property SortColumn As String
        Get
            Return Me.m_SortOnColumns
        End Get
        Set(value As String)
            Me.m_SortOnColumns = value
        End Set
    End Property

    Property SortDirection As Telerik.Windows.Controls.SortingState
        Get
            Return Me.m_SortDirection
        End Get
        Set(value As Telerik.Windows.Controls.SortingState)
            Me.m_SortDirection = value
        End Set
    End Property


    ''' <summary>
    ''' Gets the number of rows to be retrieved so the data can be paged.
    ''' </summary>
    Public ReadOnly Property RowCount() As Integer Implements IDataPageRetriever.RowCount

        Get
            ' Uses the same WHERE clause as the page queries, so the count matches the filtered
            ' rows. The query is re-run on every read.
            Dim sql = $"SELECT COUNT(*) AS Expr1 FROM JobLog {BuildQueryWhereForDetails()}"
            Dim objValue As Object = Nothing
            adoClass.ExecuteCmd(sql, CommandType.Text, 600, Nothing, Nothing, objValue, True)
            rowCountValue = CInt(objValue)
            Return rowCountValue
        End Get

    End Property

    Dim rowCountValue As Integer = -1

    Private ReadOnly Property CommaSeparatedListOfColumnNames() As String
        Get
            ' Built once from the typed JobLog table's columns and then cached. Queries therefore
            ' select exactly those columns in table order, which lets the reader's positional
            ' values load into the matching columns.
            If Not commaSeparatedListOfColumnNamesValue Is Nothing Then
                Return commaSeparatedListOfColumnNamesValue
            End If
            Dim dt As New DBTables.JobLogDataTable()
            Dim sBuilder As New System.Text.StringBuilder()
            Dim toAppend As Boolean = True
            For Each c As DataColumn In dt.Columns
                If Not toAppend Then
                    sBuilder.Append(", ")
                End If
                sBuilder.Append(c.ColumnName)
                toAppend = False
            Next
            commaSeparatedListOfColumnNamesValue = sBuilder.ToString()
            dt.Dispose() : dt = Nothing
            Return commaSeparatedListOfColumnNamesValue
        End Get
    End Property

    Dim adoClass As SyviRel.MELRADEXAdoNet = Nothing

    Private _JobIdInSchedule As Integer
    Private _LoggingMachineName As String

    Dim commaSeparatedListOfColumnNamesValue As String = Nothing
    Public Function SupplyPageOfData(lowerPageBoundary As Integer, rowsPerPage As Integer) As DataTable Implements IDataPageRetriever.SupplyPageOfData
        Dim sql As String
        Dim RoutineId As Integer
        Dim dtJobLog As DataTable = New DBTables.JobLogDataTable()
        Try
            ' The Pop in Finally pairs with this Push, so the routine stack is popped even when
            ' loading fails.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SupplyPageOfData", -2)

            Dim dt As DBTables.JobLogDataTable = New DBTables.JobLogDataTable()
            sql = ""
            'retrieve the data in order
            dt.EventDescColumn.MaxLength = adoClass.MaxTextLengthNum(False)
            dt.EventDesc2Column.MaxLength = adoClass.MaxTextLengthNum(False)
            dt.EventSourceColumn.MaxLength = adoClass.MaxTextLengthNum(False)
            dt.FileNameColumn.MaxLength = adoClass.MaxTextLengthNum(False)
            dt.FileName2Column.MaxLength = adoClass.MaxTextLengthNum(False)

            ' When cAdoNet.IsSqlServer2005 is false, the page is reached by reading forward
            ' through OleDb and skipping rows; otherwise the server returns only the page.
            If Not cAdoNet.IsSqlServer2005 Then
                'Old JET (Access) data access
                sql = buildJetServerCmd(lowerPageBoundary, rowsPerPage)

                If m_jetConnection Is Nothing Then
                    If cAdoNet.IsJet Then
                        ' The connection is opened once and kept for later pages. A non-Jet
                        ' database gets the SQLOLEDB provider appended to its connection string.
                        m_jetConnection = New OleDb.OleDbConnection(cAdoNet.DBConnString)
                    Else
                        'Not Jet based, presumably SQL Server
                        Dim cs = cAdoNet.DBConnString & "provider=SQLOLEDB;"
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("NewConnectionString=provider=SQLOLEDB;", True, True)
                        m_jetConnection = New OleDb.OleDbConnection(cs)
                    End If

                    m_jetConnection.Open()
                End If

                If m_jetCommand Is Nothing Then
                    m_jetCommand = New OleDb.OleDbCommand(sql, m_jetConnection)
                Else
                    ' The command is reused and only its text is replaced.
                    m_jetCommand.CommandText = sql
                End If

                ' An open reader keeps returning rows of the query it was started with. New
                ' command text runs only when a reader is started here or restarted below.
                If m_jetReader Is Nothing Then
                    m_jetReader = m_jetCommand.ExecuteReader()
                    m_CurReaderPos = 0
                Else
                    'We have a open data reader. See if we are reading from the top (user changed sort order)
                    If (m_CurReaderPos > lowerPageBoundary) Then
                        'Yes reader needs to be reset. DataReader is Forward Reader only
                        m_jetReader.Close()
                        ' Going back means re-running the query. With 50 rows per page, loading
                        ' the pages at 100 and 150 leaves the position at 200, so a later request
                        ' for the page at 50 restarts from row 0.
                        m_jetReader = m_jetCommand.ExecuteReader()
                        m_CurReaderPos = 0
                    End If
                End If

                Dim rowsLeftToRetrieve As Integer = rowsPerPage
                ' Rows up to lowerPageBoundary are read and discarded. For the page at 100 on a
                ' fresh reader, positions 1 to 100 are skipped and 101 to 150 are loaded; the loop
                ' stops early if the reader runs out.
                Do While m_jetReader.Read()
                    m_CurReaderPos += 1
                    If (m_CurReaderPos > lowerPageBoundary) Then
                        'Start at requested row #
                        rowsLeftToRetrieve -= 1
                        Dim cols(m_jetReader.VisibleFieldCount - 1) As Object
                        m_jetReader.GetValues(cols)
                        ' Values match the typed table's columns by position, and passing True
                        ' leaves each loaded row Unchanged.
                        dt.LoadDataRow(cols, True)
                        If rowsLeftToRetrieve = 0 Then
                            'Goto end of file
                            Exit Do
                        End If
                    End If
                Loop

                If lowerPageBoundary = 0 AndAlso dt.Rows.Count <> 0 Then
                    Dim row As DBTables.JobLogRow = CType(dt.Rows(0), DBTables.JobLogRow)
                    m_FirstEventNum = row.EventNum - 1
                End If
            Else
                'Modern SQL Server based data access
                sql = buildSQLServerCmd(lowerPageBoundary, rowsPerPage)
                ' The server query returns only the requested rows, so this path keeps no reader
                ' state.
                cAdoNet.FillDataTable(sql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, dt, 0, Nothing, Nothing, False)
            End If

            dtJobLog = dt

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        ' This returns an empty page when any step throws. The exception is reported, not rethrown.
        Return dtJobLog
    End Function

    Private Function BuildQueryWhereForDetails() As String
        Dim anyWhere As Boolean = False
        Dim sbSQL As New System.Text.StringBuilder("WHERE ")
        ' Everything except digits and commas is stripped before the filter goes into SQL, so "3,
        ' 5;x" becomes "3,5".
        Dim fileEventFilter As String = System.Text.RegularExpressions.Regex.Replace(If(m_FileEventFilter, ""), "[^0-9,]", "")

        ' A clause gets an AND prefix only if anyWhere shows an earlier clause was added. A
        ' JobIdInSchedule of 0 or an empty machine name adds nothing.
        If Me.JobIdInSchedule <> 0 Then
            sbSQL.AppendFormat(" RelationId={0} ", Me.JobIdInSchedule)
            anyWhere = True
        End If

        If currentExecId <> -1 Then
            sbSQL.AppendFormat("{1} ExecId = {0}", currentExecId, IIf(anyWhere, " AND ", ""))
            anyWhere = True
        End If
        If Len(LoggingMachineName) > 0 Then
            ' Single quotes are doubled so the name stays inside its SQL string literal.
            sbSQL.AppendFormat("{0} UserId='{1}' ", IIf(anyWhere, " AND ", ""), Replace(LoggingMachineName, "'", "''"))
            anyWhere = True
        End If

        If Me.m_LevelOfDetailFilter <> 0 Then
            ' Severities above eAction filter by threshold. eNotApply keeps every row not at
            ' eAction, plus eAction rows in the selected categories. Any other nonzero level keeps
            ' rows above eAction, plus those same eAction rows.
            If m_LevelOfDetailFilter > DorleTra.MELRADEXCommon.EventSeverity.eAction Then
                sbSQL.AppendFormat("{0} EventSeverity >= {1}", IIf(anyWhere, " AND ", ""), CInt(Me.m_LevelOfDetailFilter))
            ElseIf m_LevelOfDetailFilter = DorleTra.MELRADEXCommon.EventSeverity.eNotApply Then
                ' With no file-event filter, the eAction rows kept are those NOT IN the file
                ' categories; with a filter, they are those IN the stripped list.
                sbSQL.AppendFormat("{0} ((EventSeverity <> {1}) OR ((EventSeverity = {1}) AND (EventCategory {3} IN ({2}))))",
                                   IIf(anyWhere, " AND ", ""), CInt(DorleTra.MELRADEXCommon.EventSeverity.eAction),
                                   IIf(String.IsNullOrEmpty(m_FileEventFilter), AllFileCatagoriesFilter, fileEventFilter),
                                   IIf(String.IsNullOrEmpty(m_FileEventFilter), "NOT", ""))
            Else
                sbSQL.AppendFormat("{0} ((EventSeverity > {1}) OR ((EventSeverity = {1}) AND (EventCategory {3} IN ({2}))))",
                                   IIf(anyWhere, " AND ", ""), CInt(DorleTra.MELRADEXCommon.EventSeverity.eAction),
                                   IIf(String.IsNullOrEmpty(m_FileEventFilter), AllFileCatagoriesFilter, fileEventFilter),
                                   IIf(String.IsNullOrEmpty(m_FileEventFilter), "NOT", ""))
            End If
            anyWhere = True
        End If

        If Me.m_EventsStartDateFilter <> #1/1/1900# Then
            ' Both date bounds are inclusive and are formatted by cAdoNet.SQLDateTime.
            sbSQL.AppendFormat("{0} (EventTime >= {1})", IIf(anyWhere, " AND ", ""), cAdoNet.SQLDateTime(m_EventsStartDateFilter, False))
            anyWhere = True
        End If
        If Me.m_EventsEndDateFilter <> #1/1/1900# Then
            sbSQL.AppendFormat("{0} (EventTime <= {1})", IIf(anyWhere, " AND ", ""), cAdoNet.SQLDateTime(m_EventsEndDateFilter, False))
            anyWhere = True
        End If
        If Not String.IsNullOrEmpty(m_FileNameFilter) Then
            ' The file name is used as the LIKE pattern as given, so any wildcards come from the
            ' caller.
            sbSQL.AppendFormat("{0} (FileName LIKE '{1}')", IIf(anyWhere, " AND ", ""), Replace(m_FileNameFilter, "'", "''"))
            anyWhere = True
        End If
        ' With no filter at all the WHERE keyword is left out, so the query takes every row.
        Return If(anyWhere, sbSQL.ToString, "")
    End Function

    Private Function buildSQLServerCmd(startRow As Integer, numberOfRows As Integer) As String
        'This routine is only called if the Job Log is being read from SQL Server
        'Build the final sort order for the SELECT statement
        Dim sortOn As String = m_DefaultSortColumns
        ' With no sort direction, the default EventTime, EventNum order is used alone. Otherwise
        ' the chosen column comes first and the default pair follows as a tiebreaker, so FileName
        ' descending gives "FileName DESC, EventTime, EventNum".
        If Me.SortDirection <> Telerik.Windows.Controls.SortingState.None Then
            sortOn = Me.SortColumn
            If Me.SortDirection = Telerik.Windows.Controls.SortingState.Descending Then
                If sortOn = "EventTime, EventNum" Then
                    sortOn = "EventTime desc, EventNum desc"
                Else
                    sortOn = sortOn & " DESC"
                End If
            End If
            sortOn = sortOn & ", " & m_DefaultSortColumns
        End If

        Dim sbSQL As New System.Text.StringBuilder("SELECT ")
        ' ROW_NUMBER counts from 1 while startRow counts from 0, so startRow 100 with 50 rows asks
        ' for RowNum 101 through 150. The outer SELECT lists the columns again so RowNum is not
        ' returned.
        sbSQL.AppendFormat("{0} FROM (SELECT {0}, Row_Number() OVER(ORDER BY {4}) as RowNum FROM JobLog {1}) as JobLogInfo WHERE RowNum BETWEEN {2} AND {3}",
                           Me.CommaSeparatedListOfColumnNames(), BuildQueryWhereForDetails(), startRow + 1, startRow + numberOfRows, sortOn)
        Return sbSQL.ToString
    End Function

    Private Function buildJetServerCmd(startRow As Integer, numberOfRows As Integer) As String
        'This routine is ONLY called if the JobLog is in an Access or other non-SQL Server database (as set in file settings)
        'Build the final sort order for the SELECT statement
        Dim sortOn As String = m_DefaultSortColumns
        If Me.SortDirection <> Telerik.Windows.Controls.SortingState.None Then
            sortOn = Me.SortColumn
            If Me.SortDirection = Telerik.Windows.Controls.SortingState.Descending Then
                ' As on SQL Server, the default pair needs DESC on both columns. Appending it once
                ' would reverse only EventNum.
                If sortOn = "EventTime, EventNum" Then
                    sortOn = "EventTime desc, EventNum desc"
                Else
                    sortOn = sortOn & " DESC"
                End If
            End If
            sortOn = sortOn & ", " & m_DefaultSortColumns
        End If

        Dim sbSQL As New System.Text.StringBuilder("SELECT ")
        ' The whole filtered, sorted set is selected, and SupplyPageOfData reaches the page by
        ' reading forward.
        sbSQL.AppendFormat("{0} FROM JobLog {1}  ORDER BY {2}",
                           Me.CommaSeparatedListOfColumnNames, BuildQueryWhereForDetails(), sortOn)
        Return sbSQL.ToString
    End Function


    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The reader, command and connection are released on a first Dispose(True). disposedValue
        ' is set after any call, so a repeated call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If Not m_jetReader Is Nothing Then m_jetReader.Close()
                If Not m_jetCommand Is Nothing Then m_jetCommand.Dispose()
                If Not m_jetConnection Is Nothing Then
                    m_jetConnection.Close()
                    m_jetConnection.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic Code to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Public Class JobComboConvertDate
    Implements IValueConverter
    ''' <summary>
    ''' #1/1/1900# is the unset marker and shows as blank. Other dates appear in parentheses in the
    ''' current culture's general short format, and ToLocalTime treats a Date of unspecified kind as
    ''' UTC.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim d As Date = CDate(value)
        If d = #1/1/1900# Then Return ""
        Return String.Format("({0:g})", d.ToLocalTime)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Conversion goes one way only, so a two-way binding would throw here.
        Throw New System.NotSupportedException()
    End Function
End Class

Public Class ByteDisplayConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CDec turns Nothing into 0, so a missing value also shows blank. Nonzero counts are
        ' formatted by MELRADEX_ByteCountToString.
        Dim l As Decimal = CDec(value)
        If l = 0 Then Return ""
        Return cMELRADEX.MELRADEX_ByteCountToString(l)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New System.NotSupportedException()
    End Function
End Class

Public Class DurationConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Zero or Nothing shows blank; other values go to MELRADEX_FormatDuration.
        Dim l As Double = CDbl(value)
        If l = 0 Then Return ""
        Return cMELRADEX.MELRADEX_FormatDuration(l, True, True, False)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New System.NotSupportedException()
    End Function
End Class

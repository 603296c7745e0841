Imports System.Reflection
Imports Xunit
Imports DorleTra
Imports SyviRel

''' <summary>
''' 026's log viewer: the paged log of one run, read from the JobLog table through the viewer's
''' retriever (as the window's ItemsLoading asks for pages) and its page cache.
''' </summary>
Public Class SyncLogTests
    Private Shared ReadOnly Program As Assembly = GetType(Global.SyncLog.PagedDataCache).Assembly

    ' One run (ExecId 7): its start line, 20 file actions (adds and deletes) at the detail level,
    ' a warning, an exception, the job counts and a trace line; and 3 lines of another run.
    Private Shared Function LogDatabase() As MELRADEXAdoNet
        Dim ado = NewDatabase("CREATE TABLE JobLog (AgentName nvarchar(max) NULL, BytesCopied decimal(28,4) NULL, Duration float NULL, ErrNum int NOT NULL, EventCategory smallint NOT NULL, EventDesc nvarchar(max) NULL, EventDesc2 nvarchar(max) NULL, EventNum int NOT NULL, EventSeverity smallint NOT NULL, EventSource nvarchar(max) NULL, EventTime datetime NOT NULL, ExecId int NOT NULL, FileName nvarchar(max) NULL, FileName2 nvarchar(max) NULL, Flags int NOT NULL, MsgNum int NULL, RelationId int NOT NULL, ScheduleId int NOT NULL, UserId nvarchar(max) NULL, PRIMARY KEY (RelationId, ExecId, EventTime, EventNum))")
        Dim lines As New List(Of Integer())      ' ExecId, EventNum, EventSeverity, EventCategory
        lines.Add({7, 1, 20, 1})
        For i = 2 To 21
            lines.Add({7, i, 10, If(i Mod 2 = 0, 5, 3)})
        Next
        lines.AddRange(New Integer()() {New Integer() {7, 22, 50, 10}, New Integer() {7, 23, 30, 31}, New Integer() {7, 24, 20, 67}, New Integer() {7, 25, 6, 73}, New Integer() {8, 1, 20, 1}, New Integer() {8, 2, 10, 5}, New Integer() {8, 3, 20, 67}})
        For Each l In lines
            ado.ExecuteCmd("INSERT INTO JobLog (ErrNum, EventCategory, EventDesc, EventNum, EventSeverity, EventTime, ExecId, FileName, Flags, RelationId, ScheduleId) VALUES (0, @Cat, @Desc, @Num, @Sev, @Time, @Exec, @File, 0, 3, 0)",
                           CommandType.Text, 600, New Object() {l(3), "line " & l(1), l(1), l(2), #2026-03-01 10:00:00#.AddSeconds(l(0) * 100 + l(1)), l(0), "f" & l(1) & ".txt"},
                           New String() {"@Cat", "@Desc", "@Num", "@Sev", "@Time", "@Exec", "@File"})
        Next
        SetGlobal(Program, "SyncLog.Globals", "cAdoNet", ado)
        Return ado
    End Function

    Private Shared Function Retriever(ExecId As Integer, ado As MELRADEXAdoNet) As Object
        Return Activator.CreateInstance(Program.GetType("SyncLog.MELRADEXJobLogDataRetriever", True), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {ExecId, ado}, Nothing)
    End Function

    <Fact>
    Public Sub TheViewersProductIdsHaveACategoryAndATracePrefix()
        Init()
        ' The ids the viewer gives its common object (SyncLog.New, SyncLog_Loaded for the migration product).
        Dim Common = MELRADEXCommonSource.cMELRADEX
        Assert.Equal(MELRADEXCommon.ProductCategories.Sync, Common.ProductCategoryFromId(MELRADEXCommon.ProductIds.Sync))
        Assert.Equal("SS9", Common.ProductTracePrefixFromId(MELRADEXCommon.ProductIds.Sync))
        Assert.Equal(MELRADEXCommon.ProductCategories.Migrate, Common.ProductCategoryFromId(MELRADEXCommon.ProductIds.MigratePro))
    End Sub

    <Fact>
    Public Sub PagesThroughOneRunsLogInTimeOrder()
        Using ado = LogDatabase()
            Dim cache As New Global.SyncLog.PagedDataCache(CType(Retriever(7, ado), Global.SyncLog.IDataPageRetriever), 10, 1)
            Assert.Equal(25, cache.RowCount)
            Assert.Equal(1, CInt(cache.RetrieveRow(0)("EventNum")))
            Assert.Equal(15, CInt(cache.RetrieveRow(14)("EventNum")))
            ' The third page is not cached: it is fetched and replaces the page farthest from it.
            Assert.Equal("line 25", cache.RetrieveRow(24)("EventDesc"))
            Assert.Equal(2, CInt(cache.RetrieveElement(1, 7)))
        End Using
    End Sub

    ''' <summary>No run chosen (ExecId -1) and no other filter: the query has no WHERE and takes every
    ''' run's lines.</summary>
    <Fact>
    Public Sub WithoutAnyFilter_CountsAndPagesEveryRunsLines()
        Using ado = LogDatabase()
            Dim r = Retriever(-1, ado)
            Assert.Equal(28, r.RowCount)
            Assert.Equal(10, CType(r.SupplyPageOfData(0, 10), DataTable).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LevelOfDetailKeepsHigherLinesAndTheChosenFileActions()
        Using ado = LogDatabase()
            Dim r = Retriever(7, ado)
            r.LevelOfDetailFilter = DorleTra.MELRADEXCommon.EventSeverity.Success
            Assert.Equal(4, r.RowCount)                 ' job start, warning, exception, job counts
            r.LevelOfDetailFilter = DorleTra.MELRADEXCommon.EventSeverity.General
            Assert.Equal(4, r.RowCount)                 ' the same: no file action when none is chosen
            r.FileEventsFilter = CStr(CInt(DorleTra.MELRADEXCommon.EventCategory.CopyFile))
            Assert.Equal(14, r.RowCount)                ' ... and the 10 adds
            r.LevelOfDetailFilter = DorleTra.MELRADEXCommon.EventSeverity.eNotApply
            Assert.Equal(15, r.RowCount)                ' every line that is not a file action (the trace too), and the adds
        End Using
    End Sub

    <Fact>
    Public Sub SortsOnAColumnDescending()
        Using ado = LogDatabase()
            Dim r = Retriever(7, ado)
            r.SortColumn = "EventNum"
            r.SortDirection = Telerik.Windows.Controls.SortingState.Descending
            Dim page As DataTable = r.SupplyPageOfData(0, 10)
            Assert.Equal(10, page.Rows.Count)
            Assert.Equal(25, CInt(page.Rows(0)("EventNum")))
            Assert.Equal(16, CInt(page.Rows(9)("EventNum")))
        End Using
    End Sub

    ''' <summary>The Jet path's query (its reader needs OLE DB, which is not here, so the query is run on
    ''' the stand-in): descending on the default columns puts the latest line first.</summary>
    <Fact>
    Public Sub JetQuerySortsTheDefaultColumnsDescending()
        Using ado = LogDatabase()
            Dim r = Retriever(7, ado)
            r.SortDirection = Telerik.Windows.Controls.SortingState.Descending
            Dim page As DataTable = Nothing
            ado.FillDataTable(CStr(r.GetType().GetMethod("buildJetServerCmd", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(r, New Object() {0, 10})), page)
            Assert.Equal(25, CInt(page.Rows(0)("EventNum")))
        End Using
    End Sub

    ''' <summary>A database that cannot give the log's pages (it has no JobLog table): the error is
    ''' reported and the page comes back empty, so a cache over it starts.</summary>
    <Fact>
    Public Sub APageThatTheDatabaseCannotGive_ComesBackEmpty()
        Using ado = NewDatabase()
            SetGlobal(Program, "SyncLog.Globals", "cAdoNet", ado)
            SetGlobal(Program, "SyncLog.Globals", "g_WPFThemes", New GalbeTec.WPFTheme(MELRADEXCommonSource.cMELRADEX, Nothing, ""))
            Try
                Dim r = Retriever(7, ado)
                Dim cache As New Global.SyncLog.PagedDataCache(CType(r, Global.SyncLog.IDataPageRetriever), 10, 1)
                Assert.Equal(0, CType(r.SupplyPageOfData(0, 10), DataTable).Rows.Count)
            Finally
                ' The reported error counts as a warning, which sets the process-wide terminate flag.
                MELRADEXCommonSource.cMELRADEX.MELRADEX_TerminateProgram = False
            End Try
        End Using
    End Sub
End Class

Imports Xunit
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MFTEnums
Imports SyncCommonLib
Imports SyncSQLDBLib

''' <summary>022: the job log and its alerts, the log purge and the busy marks, against the stand-in.</summary>
<Collection("cMELRADEX")>
Public Class SyncCommonTests

    ''' <summary>
    ''' Returns the new database's name and hands back, through ByRef, a SyncCommon on it. Its
    ''' ExecId of 41 is stamped on every log row it writes, as the test below checks.
    ''' </summary>
    Private Shared Function NewJobDatabase(ByRef Common As SyncCommon) As String
        Init()
        Dim Name As String = NewModelDatabase()
        Common = New SyncCommon(cMELRADEX, False, NewDBAccess(Name)) With {.ExecId = 41, .ScheduleId = 0}
        Return Name
    End Function

    <Fact>
    Public Sub LogEvent_WritesFromTheFilterLevelUp_OrWhenForced()
        Dim Common As SyncCommon = Nothing
        Dim Name As String = NewJobDatabase(Common)
        ' With the filter at Event_Exception, a Detail entry is refused: LogEvent returns False
        ' and writes no row.
        Common.LogEventFilter = EventSeverity.Event_Exception
        Assert.False(Common.LogEvent(EventSeverity.Event_Detail, EventCategory.JobStart, "below the filter"))
        ' ForceEntry writes the entry despite the filter.
        Assert.True(Common.LogEvent(EventSeverity.Event_Detail, EventCategory.JobStart, "forced", ForceEntry:=True))
        ' The optional FileName and RelationId are stored in the row, as checked below.
        Assert.True(Common.LogEvent(EventSeverity.Event_Exception, EventCategory.JobStart, "an error", FileName:="C:\a.txt", RelationId:=7))
        Using ctx = NewContext(Name)
            ' Ordering by EventNum gives write order, so the forced entry comes first and the
            ' exception entry second.
            Dim Rows = ctx.JobLogs.OrderBy(Function(l) l.EventNum).ToList
            Assert.Equal({"forced", "an error"}, Rows.Select(Function(l) l.EventDesc).ToArray)
            Assert.All(Rows, Sub(l) Assert.Equal(41, l.ExecId))
            Assert.Equal(7, Rows(1).RelationId)
            Assert.Equal("C:\a.txt", Rows(1).FileName)
        End Using
        ' Only the exception entry is counted. The forced Detail entry and the refused one leave
        ' WarnErrors alone.
        Assert.Equal(1, Common.WarnErrors)
    End Sub

    <Fact>
    Public Sub LogEvent_RaisesAnAlert_OnlyFromTheThresholdUpAndThroughAFilter()
        Dim Common As SyncCommon = Nothing
        Dim Name As String = NewJobDatabase(Common)
        Using ctx = NewContext(Name)
            ' One alert definition with a single filter, of type Exception, is written before the
            ' filters are loaded.
            ctx.AlertDefns.Add(New AlertDefn With {.AlertDefnId = "D1", .AlertName = "Ops", .AlertAddress = "ops@example.com", .SMTPProfileId = "", .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.AlertFilters.Add(New AlertFilter With {.AlertFilterId = "F1", .AlertDefnId = "D1", .FilterType = AlertFilter_FilterTypes.Exception, .FilterValue = 30, .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.SaveChanges()
        End Using
        Common.AlertThreshold = EventSeverity.Event_Exception
        ' Loading must follow SaveChanges, or the filter written above would not be known when
        ' LogEvent checks for an alert.
        Common.cAlertMessage.LoadAlertFilters(New List(Of Integer))

        ' Below AlertThreshold: logged or not, it raises no alert.
        Common.LogEvent(EventSeverity.Event_Detail, EventCategory.JobStart, "below the threshold")
        ' It reaches the threshold, but no filter of type Offline exists, so again no alert.
        Common.LogEvent(EventSeverity.Event_Exception, EventCategory.JobStart, "no filter for this type", FilterType:=AlertFilter_FilterTypes.Offline)
        Common.LogEvent(EventSeverity.Event_Exception, EventCategory.JobStart, "passes")

        Using ctx = NewContext(Name)
            ' Exactly one alert row results, carrying the message and the Exception filter type
            ' stored as a Short.
            Dim Alert = Assert.Single(ctx.Alerts.ToList)
            Assert.Equal("passes", Alert.Message)
            Assert.Equal(CShort(AlertFilter_FilterTypes.Exception), Alert.AlertType)
        End Using
        ' AlertMsg gathers the text of each alert raised, each followed by a newline.
        Assert.Equal("passes" & vbNewLine, Common.AlertMsg)
    End Sub

    <Fact>
    Public Sub PurgeLogs_RemovesOnlyEntriesPastTheirAge()
        Dim Common As SyncCommon = Nothing
        Dim Name As String = NewJobDatabase(Common)
        Using ctx = NewContext(Name)
            ' Two entries from other executions, 30 days and one day old. Only their ages differ
            ' in a way the purge cares about.
            ctx.JobLogs.Add(New JobLog With {.ExecId = 1, .EventNum = 1, .EventTime = Date.UtcNow.AddDays(-30), .EventDesc = "old", .EventSeverity = 30, .EventCategory = 2})
            ctx.JobLogs.Add(New JobLog With {.ExecId = 2, .EventNum = 1, .EventTime = Date.UtcNow.AddDays(-1), .EventDesc = "recent", .EventSeverity = 30, .EventCategory = 2})
            ctx.SaveChanges()
        End Using
        ' StartPurgeTask returns a Task, and Wait blocks until the purge is done so that the read
        ' below sees its result. The age limit it applies lies between one and 30 days, as these
        ' rows show.
        PurgeLogs.StartPurgeTask(Common.cSyncDBAccess).Wait()
        Using ctx = NewContext(Name)
            Assert.Equal({"recent"}, ctx.JobLogs.Select(Function(l) l.EventDesc).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub JobMakeBusy_MarksAndFrees_AndRefusesASecondMark()
        Dim Common As SyncCommon = Nothing
        Dim Name As String = NewJobDatabase(Common)
        Using ctx = NewContext(Name)
            ' Only the root row is added. The single RelationJobs row read later is the one the
            ' busy mark writes.
            ctx.RelationRoots.Add(New RelationRoot With {.RelationId = 9, .RelationName = "Job9", .LastExecuted = Date.UtcNow, .ScanSecurDate = Date.UtcNow, .AlterDate = Date.UtcNow})
            ctx.SaveChanges()
        End Using
        Dim dba As SyncDBLib.SyncDBAccess = Common.cSyncDBAccess
        ' The adapter must be initialised before Fill, and the fill puts row 9 into the DataSet
        ' table so FindByRelationId can return it.
        dba.DataAdapterInit(dba.Tables.RelationRoots, True)
        dba.DataAdapterFill(dba.Tables.RelationRoots)
        Dim Busy As New SPISyncBusy(Common)
        Dim Lock As IO.FileStream = Nothing, Second As IO.FileStream = Nothing

        ' Schedule 3 takes the mark, and the lock stream comes back through ByRef Lock.
        Assert.True(Busy.JobMakeBusy(dba.Tables.RelationRoots.FindByRelationId(9), 3, 1, Guid.NewGuid, Lock))
        ' While the first mark holds, schedule 4 is refused and the database keeps schedule 3.
        Assert.False(Busy.JobMakeBusy(dba.Tables.RelationRoots.FindByRelationId(9), 4, 1, Guid.NewGuid, Second))
        Using ctx = NewContext(Name)
            Assert.Equal(3, ctx.RelationJobs.Single.BusyScheduleId)
        End Using

        ' Freeing needs the stream that was returned when the mark was taken. Afterwards
        ' BusyScheduleId is back to 0.
        Assert.True(Busy.JobMakeAvailable(dba.Tables.RelationRoots.FindByRelationId(9), Lock))
        Using ctx = NewContext(Name)
            Assert.Equal(0, ctx.RelationJobs.Single.BusyScheduleId)
        End Using
    End Sub
End Class

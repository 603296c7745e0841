Imports System.Data.Entity
Imports Xunit
Imports DorleTra
Imports WelreRix
Imports SyncSQLDBLib

''' <summary>The entity model and the helpers that save through it, against the stand-in.</summary>
<Collection("cMELRADEX")>
Public Class ModelTests

    ''' <summary>
    ''' Builds an unsaved job with two root paths, where number 1 is the source, and one rule. Every
    ''' date field is set to UtcNow so each date column gets a value. The children are linked only
    ''' through the navigation collections, and the save fills in their RelationId.
    ''' </summary>
    Private Shared Function NewJob(RelationId As Integer) As RelationRoot
        Dim Job As New RelationRoot With {.RelationId = RelationId, .RelationName = "Job" & RelationId, .LastExecuted = Date.UtcNow, .ScanSecurDate = Date.UtcNow, .AlterDate = Date.UtcNow}
        Job.RootPaths.Add(New RootPath With {.RootPathId = Guid.NewGuid, .RootNumber = 1, .Path = "C:\Source", .IsSource = True})
        Job.RootPaths.Add(New RootPath With {.RootPathId = Guid.NewGuid, .RootNumber = 2, .Path = "C:\Dest"})
        Job.RelationRules.Add(New RelationRule With {.RuleNumber = 1, .FileMask = "*.*", .DoSubs = True, .AlterDate = Date.UtcNow, .DateHigh = Date.UtcNow, .DateLow = Date.UtcNow, .RestoreDate = Date.UtcNow})
        Return Job
    End Function

    <Fact>
    Public Sub NewDatabase_HoldsTheInitialRows()
        ' Creates the common instance once; later calls return at once.
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ' These rows come from the DBInitialize script that NewModelDatabase runs. The default
            ' priority id 2 is "Normal".
            Assert.Equal({"Low", "Normal", "High"}, ctx.PriorityDefinitions.OrderBy(Function(p) p.PriorityId).Select(Function(p) p.PriorityName).ToArray)
            ' If the row is missing, FirstOrDefault yields 0, so the assert fails instead of
            ' throwing.
            Assert.Equal(2, ctx.SPI_Controls.Where(Function(c) c.ItemName = "DefaultPriorityId").Select(Function(c) c.IntegerValue).FirstOrDefault)
        End Using
    End Sub

    <Fact>
    Public Sub Context_SavesServerAndJobWithRootsAndRule_ReadsThemBack()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ctx.Servers.Add(New SyncSQLDBLib.Server With {.ServerId = 3, .ServerName = "Server3", .AlterDate = Date.UtcNow, .DateChecked = Date.UtcNow, .IsEnabled = True})
            ctx.RelationRoots.Add(NewJob(7))
            ' 5 rows are written: the server, the job, two root paths and one rule.
            Assert.Equal(5, EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name)))
        End Using
        ' A fresh context reads from the database rather than from the first context's cached
        ' entities.
        Using ctx = NewContext(Name)
            Dim Job As RelationRoot = ctx.RelationJobs.Single(Function(r) r.RelationId = 7)
            Assert.Equal("Job7", Job.RelationName)
            Assert.Equal({"C:\Source", "C:\Dest"}, Job.RootPaths.OrderBy(Function(p) p.RootNumber).Select(Function(p) p.Path).ToArray)
            Assert.Equal("*.*", Job.RelationRules.Single.FileMask)
            Assert.Equal("Server3", ctx.Servers.Single.ServerName)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteSqlCommand_TakesParameters()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ctx.RelationRoots.Add(NewJob(8))
            EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name))
            Dim Id As Guid = ctx.RootPaths.Single(Function(p) p.RootNumber = 2).RootPathId
            ' @P0 to @P3 take the trailing arguments in order. The result is the affected-row
            ' count, 1 here because only the root with number 2 matches.
            Assert.Equal(1, EntityHelper.ExecuteSqlCommand(ctx, "UPDATE RootPaths Set LastVolumeSerial=@P0, LastVolumeName=@P1 WHERE (RootPaths.RelationId = @P2 AND RootPathId = @P3)", ProviderConnectionString(Name), 1234, "Data", 8, Id))
        End Using
        ' A new context is needed, because the old one would return its cached entity, which the
        ' raw SQL did not change.
        Using ctx = NewContext(Name)
            Dim Root As RootPath = ctx.RootPaths.Single(Function(p) p.RootNumber = 2)
            Assert.Equal(1234, Root.LastVolumeSerial)
            Assert.Equal("Data", Root.LastVolumeName)
        End Using
    End Sub

    <Fact>
    Public Sub SaveChanges_InvalidEntity_ReportsTheProperty()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ' Leaving ItemName as Nothing fails entity validation, and the thrown message names
            ' the exception type and the property.
            ctx.MELRADEX_Controls.Add(New MELRADEX_Control With {.ItemName = Nothing, .AlterDate = Date.UtcNow, .DateValue = Date.UtcNow})
            Dim ex = Assert.Throws(Of MELRADEXException)(Sub() EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name)))
            Assert.Contains("DbEntityValidationException", ex.Message)
            Assert.Contains("Property=ItemName", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub SaveChanges_RowGoneMeanwhile_ReportsTheEntity()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ' The job has no roots or rules, so the DELETE below has only this one row to remove.
            ctx.RelationRoots.Add(New RelationRoot With {.RelationId = 9, .RelationName = "Job9", .LastExecuted = Date.UtcNow, .ScanSecurDate = Date.UtcNow, .AlterDate = Date.UtcNow})
            EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name))
            Dim Job As RelationRoot = ctx.RelationJobs.Single
            ' The raw SQL bypasses the context, which still tracks Job as unchanged.
            EntityHelper.ExecuteSqlCommand(ctx, "DELETE FROM RelationRoots WHERE RelationId=@P0", ProviderConnectionString(Name), 9)
            Job.RelationName = "Renamed"
            ' The update then matches no row. The resulting DbUpdateConcurrencyException is
            ' wrapped, and its message lists the entity's type and state.
            Dim ex = Assert.Throws(Of MELRADEXException)(Sub() EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name)))
            Assert.IsAssignableFrom(Of Infrastructure.DbUpdateConcurrencyException)(ex.InnerException)
            Assert.Contains("[SyncSQLDBLib.RelationRoot] State=Modified", ex.Message)
        End Using
    End Sub
End Class

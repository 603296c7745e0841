Imports Xunit
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports QuaroTo
Imports SyncSQLDBLib

''' <summary>019: the servers known to the database.</summary>
<Collection("cMELRADEX")>
Public Class ServerSetTests

    ''' <summary>
    ''' The set as its constructor leaves it: the constructor ends in the assembly-signature check,
    ''' which our build fails by design, after it has registered the instance (g_ServerSet).
    ''' </summary>
    Private Shared Function NewServerSet(Name As String) As MELRADEXServerSet
        ' A fresh default configuration is enough here; the service set is only an argument the
        ' constructor requires.
        Dim Services As New ComServiceSet(cMELRADEX, New MELRADEXComConfigLib.MELRADEXComConfig(cMELRADEX))
        ' If the constructor returns normally, its instance is returned at once. Otherwise the
        ' exception is swallowed and the instance is fetched below.
        Try
            Return New MELRADEXServerSet(cMELRADEX, Services, NewDBAccess(Name).cADONet)
        Catch ex As Exception
        End Try
        ' Reads the private static field by reflection. If that field were renamed, GetField would
        ' return Nothing and GetValue would throw a NullReferenceException.
        Return CType(GetType(MELRADEXServerSet).GetField("g_ServerSet", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), MELRADEXServerSet)
    End Function

    <Fact>
    Public Sub ServerSet_LoadsServers_AddsOneAndWritesItBack_FindsItByName()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ' The row goes straight into the database before the set loads, so
            ' InitializeFromDatabase must pick it up. Every string column is filled, even if only
            ' with empty text.
            ctx.Servers.Add(New Server With {.ServerId = 3, .ServerName = "SERVER3", .AlterDate = Date.UtcNow, .DateChecked = Date.UtcNow, .IsEnabled = True,
                            .AgentReg1 = "", .AgentReg2 = "", .AgentTracePath = "", .AlterUser = "", .CertMatchValue = "", .ClientId = "", .DBReg1 = "", .DBReg2 = "",
                            .DomainName = "", .Provider = "", .Security = "", .SendIPAddress = "", .ServiceVersion = "", .SID = "", .StorageAccessName = "", .LicensedUse = 0, .MonitorId = 0, .ProductUse = 0, .SchedBusyProcessId = 0})
            ctx.SaveChanges()
        End Using
        Dim ServerSet As MELRADEXServerSet = NewServerSet(Name)
        ServerSet.InitializeFromDatabase()
        ' "server3" finds the row saved as "SERVER3", so FindServer ignores case.
        Assert.Equal(3, ServerSet.FindServer("server3").ServerId)

        ' FindOrAddServer adds the server in memory only. The UpdateDatabase below writes it, and
        ' a new context reads it back to compare the id the set assigned.
        Dim Added As MELRADEXServerItem = ServerSet.FindOrAddServer("NEWPC", 0, "")
        Assert.True(ServerSet.UpdateDatabase())
        Using ctx = NewContext(Name)
            Assert.Equal(Added.ServerId, ctx.Servers.Single(Function(s) s.ServerName = "NEWPC").ServerId)
        End Using
        ' Lookup by name, in another case, returns the very same item object rather than a copy.
        Assert.Same(Added, ServerSet.FindServer("newpc"))
    End Sub

    <Fact>
    Public Sub UpdateDatabase_AfterAWriteThatFoundItsRowGone_SavesTheNextWrite()
        Init()
        Dim Name As String = NewModelDatabase()
        Dim ServerSet As MELRADEXServerSet = NewServerSet(Name)
        ServerSet.InitializeFromDatabase()
        Dim Gone As MELRADEXServerItem = ServerSet.FindOrAddServer("GONEPC", 0, "")
        Assert.True(ServerSet.UpdateDatabase())
        ' Another program deletes the row, so this set's change to it updates no row.
        Using ctx = NewContext(Name)
            ctx.Servers.Remove(ctx.Servers.Single(Function(s) s.ServerName = "GONEPC"))
            ctx.SaveChanges()
        End Using
        ' The change is made to a row another context has already deleted. UpdateDatabase reports
        ' False, because the update finds no row.
        Gone.AgentTracePath = "C:\Trace\"
        Assert.False(ServerSet.UpdateDatabase())

        ' After that failed write, a new server must still be saved. So the failure must not leave
        ' the set unable to write.
        ServerSet.FindOrAddServer("NEWPC", 0, "")
        Assert.True(ServerSet.UpdateDatabase())
        Using ctx = NewContext(Name)
            Assert.True(ctx.Servers.Any(Function(s) s.ServerName = "NEWPC"))
        End Using
    End Sub

    <Fact>
    Public Sub ServerItem_FindsTheConnectionItAddedForAConfig_AndKeepsItsSavedConnectionsOnRejectChanges()
        Init()
        Dim ServerSet As MELRADEXServerSet = NewServerSet(NewModelDatabase())
        ServerSet.InitializeFromDatabase()
        Dim Server As MELRADEXServerItem = ServerSet.FindOrAddServer("AGENTPC", 0, "")
        Dim ConfigId As String = Guid.NewGuid.ToString
        Dim ErrorMessage As String = ""
        ' Errors come back through ErrorMessage rather than as an exception, and empty text means
        ' the connection was found or added.
        Dim Connection As ConnectionItem = Server.FindOrAddAgentConnection(Server.ServerId, ConfigId, ErrorMessage)
        Assert.Equal("", ErrorMessage)
        ' A second call with the same config id returns the existing item and adds none, leaving
        ' one connection.
        Assert.Same(Connection, Server.FindOrAddAgentConnection(Server.ServerId, ConfigId, ErrorMessage))
        Assert.Single(Server.ConnectionsFromAgent)

        ' Once written, the connection is the server's own; cancelling later edits keeps it.
        Assert.True(ServerSet.UpdateDatabase())
        ' The connection was written by UpdateDatabase before this call. RejectChanges therefore
        ' keeps it, with its config id, in ConnectionsFromAgent.
        Server.RejectChanges()
        Assert.Equal(ConfigId, Assert.Single(Server.ConnectionsFromAgent).AgentConfigId)
    End Sub
End Class

' Small classes that each hold captured values in public fields and expose one method that either
' tests a row against those values or passes them on to a module routine or object. The copy
' constructors take the fields from another instance, or leave them at their defaults when given
' Nothing. The fields must be set before the method runs, because no method checks them for
' Nothing.
Partial Friend Module SyncEndpointGlobals

  Partial Friend NotInheritable Class PriorityFilter
    Public SourceDBGuid As Guid
    Public KeptPriorityIds As List(Of Integer)

    Friend Function IsPriorityNotKept(ByVal p As SyncDBLib.DBTables.PriorityDefinitionsRow) As Boolean
      ' True drops the priority. Any source other than g_RemoteDBGuid drops every priority.
      ' OrElse means KeptPriorityIds is read only when the GUIDs match, so it can be Nothing otherwise.
      Return SourceDBGuid <> g_RemoteDBGuid OrElse Not KeptPriorityIds.Contains(p.PriorityId)
    End Function

  End Class

  Friend NotInheritable Class IntervalScheduleMatcher
    Public IntervalRec As SyncDBLib.DBTables.MonitorIntervalsRow

    ''' <summary>
    ''' Copies only the row reference, so both instances compare against the same IntervalRec.
    ''' </summary>
    Public Sub New(ByVal other As IntervalScheduleMatcher)
      If other IsNot Nothing Then
        IntervalRec = other.IntervalRec
      End If
    End Sub

    Friend Function MatchesSchedule(ByVal i As SyncDBLib.DBTables.MonitorIntervalsRow) As Boolean
      ' Only ScheduleId is compared, so any two interval rows on the same schedule match whatever
      ' their other columns hold.
      Return i.ScheduleId = IntervalRec.ScheduleId
    End Function

  End Class

  Friend NotInheritable Class ServiceServerMatcher
    Public MyServiceConfig As SPIComConfigLib.ServiceConfig

    Public Sub New(ByVal other As ServiceServerMatcher)
      If other IsNot Nothing Then
        MyServiceConfig = other.MyServiceConfig
      End If
    End Sub

    Friend Function MatchesServer(ByVal a As d(Of SyncDBLib.DBTables.AgentConfigsRow, SyncDBLib.DBTables.ServersRow)) As Boolean
      ' Both names are upper-cased with invariant culture, so the ServerName of a.s "srv01"
      ' matches ComputerName "SRV01".
      Return a.s.ServerName.ToUpperInvariant() = MyServiceConfig.ComputerName.ToUpperInvariant()
    End Function

  End Class

  Friend NotInheritable Class BindingTypeMatcher
    Public Config As SPIComConfigLib.ConnectionConfig

    Public Sub New(ByVal other As BindingTypeMatcher)
      If other IsNot Nothing Then
        Config = other.Config
      End If
    End Sub

    Friend Function MatchesBindingType(ByVal c As SyncDBLib.DBTables.AgentConfigsRow) As Boolean
      ' The config's BindingType is converted to Integer to compare with the row's integer column.
      Return c.BindingType = CInt(Config.BindingType)
    End Function

  End Class

  Friend NotInheritable Class MonitorJobStarter
    Public Job As MonitorJob

    Public Sub New(ByVal other As MonitorJobStarter)
      If other IsNot Nothing Then
        Job = other.Job
      End If
    End Sub

    Friend Sub StartJob()
      StartMonitorJob(Job)
    End Sub

  End Class

  Friend NotInheritable Class RemoteChangeProcessor
    Public Change As SPIFileIOShared.ObjectChange
    Public SourceId As Guid

    ''' <summary>
    ''' Change and SourceId are copied together, so Process later sends ProcessRemoteObjectChange
    ''' the same pair.
    ''' </summary>
    Public Sub New(ByVal other As RemoteChangeProcessor)
      If other IsNot Nothing Then
        Change = other.Change
        SourceId = other.SourceId
      End If
    End Sub

    Friend Sub Process()
      ProcessRemoteObjectChange(Change, SourceId)
    End Sub

  End Class

  Friend NotInheritable Class SchedulerStatusNotifier
    Public Item As SPIClientConfigLib.SchedulerServiceItem

    Public Sub New(ByVal other As SchedulerStatusNotifier)
      If other IsNot Nothing Then
        Item = other.Item
      End If
    End Sub

    Friend Sub NotifyStatusChanged()
      ' Item must be set, since the call goes straight to it.
      Item.ConnectionStatusChanged()
    End Sub

  End Class

End Module

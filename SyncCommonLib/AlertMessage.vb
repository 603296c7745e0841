' Filters incoming alert records, stores them in the Alerts table and routes each one to
' per-definition queues for immediate or delayed delivery, then mails the queued alerts and can
' also write them to the event log. LoadAlertFilters must run first: it caches the filter rows in
' m_AlertFilters and builds m_AlertDestinations, which holds one queue pair per alert definition.
' WriteAlert saves a row and queues it for each matching definition, QueueDelayedAlerts moves due
' items from the delayed list to the send list, and SendPendingAlerts composes one message per
' destination and then empties its queue. AlertSatisfied and VerifiedRootOnline mark stored alerts
' resolved, and AlertSatisfied also drops matching queued items. GetAlertStatistics reloads from
' the database the running counters that WriteAlert and AlertSatisfied adjust call by call.
Imports System.Text
Imports DorleTra.SPICommon
Imports DorleTra
Imports PelneVex.MFTEnums
Imports RalriVia
Imports SPIFileIOShared
Imports SyncDBLib
Imports SyncDBLib.DBTables

Public Class AlertMessage
  ''' <summary>
  ''' Prefix passed to SPI_RoutinePush in every method, so each routine-stack entry reads as
  ''' AlertMessage.MethodName.
  ''' </summary>
  Private ModuleName As String = "AlertMessage"

  ''' <summary>
  ''' Holds the queues for one alert definition. AlertsToSend is what the next SendPendingAlerts
  ''' mails, and DelayedAlerts waits until each item's DelayExpireTime has passed.
  ''' </summary>
  Private Class AlertDestination
    Public Property AlertDefn As AlertDefnsRow
    Public Property AlertsToSend As New List(Of AlertItem)
    Public Property DelayedAlerts As New List(Of AlertItem)
  End Class

  Private m_cSyncCommon As SyncCommon
  ''' <summary>
  ''' Result of GetAlertStatistics: counts for one schedule, split by whether EventTime is before or
  ''' after the given start time.
  ''' </summary>
  Public Class AlertStatistics
    Public Property NumCurrentAlerts As Integer
    Public Property NumCurrentResolvedAlerts As Integer
    Public Property PriorAlerts As Integer
  End Class

  ''' <summary>
  ''' Earliest DelayExpireTime still pending, in UTC. Starting at 1900 makes the first
  ''' QueueDelayedAlerts call scan the queues, and that call then resets the value from what is
  ''' actually pending.
  ''' </summary>
  Private m_NextAlertTimeToCheck As New Date(1900, 1, 1)
  Private m_AlertFilters As List(Of AlertFilterItem)
  ''' <summary>
  ''' Keyed by AlertDefnId. It stays Nothing until LoadAlertFilters runs, and every method that
  ''' walks destinations needs it set.
  ''' </summary>
  Private m_AlertDestinations As Dictionary(Of String, AlertDestination) = Nothing

  Public Sub New(cSyncCommon As SyncCommon)
    m_cSyncCommon = cSyncCommon

  End Sub

  ''' <summary>
  ''' Running totals kept in the auto-property backing fields: WriteAlert and AlertSatisfied change
  ''' them incrementally, and GetAlertStatistics overwrites them with database totals.
  ''' </summary>
  Public ReadOnly Property NumCurrentAlerts As Integer

  Public ReadOnly Property NumCurrentResolvedAlerts As Integer

  ''' <summary>
  ''' Returns True once the row has been stored, and False when filtering rejects the alert or an
  ''' exception is reported. When AlertDefnIds is given, only those definitions are considered and
  ''' the listed immediate types skip the delay.
  ''' </summary>
  Public Function WriteAlert(AlertRow As SyncDBLib.DBTables.AlertsRow, Optional AlertDefnIds As List(Of String) = Nothing) As Boolean
    Dim WriteAlert_Success As Boolean = False
    Dim StackLevel As Integer
    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".WriteAlert")
      If m_AlertFilters Is Nothing Then m_AlertFilters = New List(Of AlertFilterItem)
      Dim NewRelationId As Integer = AlertRow.RelationId
      Dim NewScheduleId As Integer = AlertRow.ScheduleId
      ' A negative schedule id is treated as 0 here, so it can still match schedule-wide filters.
      ' AlertSatisfied matches the stored value instead.
      If NewScheduleId < 0 Then NewScheduleId = 0
      Dim NewAlertType As Short = AlertRow.AlertType
      ' A filter matches a relation-specific id, a global filter where both ids are 0, or a
      ' schedule-specific id, and its type must also match. Within each AlertDefnId the descending
      ' sort puts the most specific filter first. For an alert with schedule 5 and relation 12,
      ' filters (5,0), (0,12) and (0,0) sort in that order.
      Dim MatchingFilters = (From f In m_AlertFilters
                             Where ((f.RelationId = NewRelationId AndAlso f.RelationId <> 0) OrElse
                                    (f.RelationId = 0 AndAlso f.ScheduleId = 0) OrElse
                                    (f.ScheduleId = NewScheduleId AndAlso f.ScheduleId <> 0)) _
                                    And f.FilterType = NewAlertType
                             Order By f.AlertDefnId, f.ScheduleId Descending, f.RelationId Descending
                             Select f).ToList

      If cSPI.cSPILog.LogIsActive Then _
        cSPI.cSPILog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, MatchingFilters.Count={3:n0}",
                                             CType(AlertRow.AlertType, AlertFilter_FilterTypes),
                                             NewScheduleId, NewRelationId, MatchingFilters.Count), True)
      Dim FilteredFilters As New List(Of AlertFilterItem)
      Dim LastAlertDefnId As String = ""
      ' Keeps only the first, most specific filter of each definition. LastAlertDefnId advances
      ' only for definitions that pass the AlertDefnIds check.
      For Each f In MatchingFilters
        With f
          If .AlertDefnId <> LastAlertDefnId Then
            If AlertDefnIds Is Nothing OrElse AlertDefnIds.Contains(.AlertDefnId) Then
              LastAlertDefnId = .AlertDefnId
              ' If the most specific filter has SuppressMostSpecific set, that definition is
              ' dropped entirely. LastAlertDefnId has already moved past it, so its broader
              ' filters are skipped as well.
              If (.Flags And AlertFilter_Flags.SuppressMostSpecific) = 0 Then _
                FilteredFilters.Add(f)
            End If
          End If
        End With
      Next

      ' Alerts below severity 50, or any alert written for explicit definitions, are discarded
      ' when no filter survives. An alert of severity 50 or more with no list is always stored,
      ' even if no definition will send it.
      If AlertRow.EventSeverity < 50 OrElse (Not AlertDefnIds Is Nothing) Then
        If FilteredFilters.Count = 0 Then Return False
      End If
      If AlertRow.IsResolved Then
        _NumCurrentResolvedAlerts += 1
      Else
        _NumCurrentAlerts += 1
      End If
      ' The AlertId is assigned before the row is added, and DataAdapterUpdate writes the new row
      ' to the database before any queuing happens.
      With m_cSyncCommon.cSyncDBAccess
        AlertRow.AlertId = .ControlNumIncrement("AlertId", 1, False, 0, 0)
        .Tables.Alerts.AddAlertsRow(AlertRow)
        .DataAdapterUpdate(.Tables.Alerts)

        If cSPI.cSPILog.LogIsActive Then
          With AlertRow
            cSPI.cSPILog.InsertMsg(String.Format("AlertRow AlertId={0}, AlertType={1}, ScheduleId={2}, RelationId={3}, DestRootId={4}, " &
                                                 "SourceRootId={5}, NodeId={6}",
                                                 .AlertId, CType(.AlertType, AlertFilter_FilterTypes), .ScheduleId, .RelationId, .DestRootId,
                                                 .SourceRootId, .NodeId) & vbCrLf &
                                   String.Format("IsResolved={0}, EventSeverity={1}, EventCategory={2}, EventTime={3}" & vbCrLf &
                                                 "Flags={4}, LastError={5}, FileName={6}",
                                                 .IsResolved, CType(.EventSeverity, EventSeverity), CType(.EventCategory, EventCategory), .EventTime,
                                                 CType(.Flags, Alert_Flags), .LastError, .FileName) & vbCrLf &
                                 "DisplayPath=" & .DisplayPath & vbCrLf &
                                 "Message=" & .Message, True)
          End With
        End If
        WriteAlert_Success = True
        ' Each surviving filter adds its own AlertItem to the destination of its definition.
        ' Filters whose AlertDefnId has no destination are ignored.
        For Each f In FilteredFilters
          Dim AlertsToSend As AlertDestination = Nothing
          If m_AlertDestinations.TryGetValue(f.AlertDefnId, AlertsToSend) Then
            Dim NewAlertItem As New AlertItem(AlertRow)
            ' For these four types, FilterValue 0 or an explicit definition list queues the item
            ' to send at once. Every other case, including other types with FilterValue 0, goes
            ' through the delayed path below.
            Select Case CType(f.FilterType, AlertFilter_FilterTypes)
              Case AlertFilter_FilterTypes.RootOffline, AlertFilter_FilterTypes.JobCompletes, AlertFilter_FilterTypes.JobWarnings, AlertFilter_FilterTypes.JobErrors
                If f.FilterValue = 0 OrElse Not AlertDefnIds Is Nothing Then
                  AlertsToSend.AlertsToSend.Add(NewAlertItem)
                  If cSPI.cSPILog.LogIsActive Then _
                    cSPI.cSPILog.InsertMsg(String.Format("Ready to send AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}",
                                                         AlertsToSend.AlertDefn.AlertName, AlertsToSend.AlertsToSend.Count, AlertsToSend.DelayedAlerts.Count), True)
                  Continue For ' Note: the 'Continue For' is critical for the following code to work because we can't change a DataRow in a for-each loop
                End If
            End Select
            ' If an equivalent alert is already waiting in this destination's delayed list, the
            ' new one is not queued again for that definition.
            If ((From a In AlertsToSend.DelayedAlerts
                 Where a.RelationId = AlertRow.RelationId AndAlso
                   a.ScheduleId = AlertRow.ScheduleId AndAlso
                   a.SourceRootId = AlertRow.SourceRootId AndAlso
                   a.DestRootId = AlertRow.DestRootId AndAlso
                   a.NodeId = AlertRow.NodeId AndAlso
                   a.FileName = AlertRow.FileName AndAlso
                   a.EventSeverity = AlertRow.EventSeverity AndAlso
                   a.AlertType = AlertRow.AlertType
                 Select True).FirstOrDefault) Then Continue For
            ' FilterValue is read as minutes. A value of 15 gives an expiry 15 minutes after now,
            ' and 0 gives an expiry of now, so the next QueueDelayedAlerts call releases it.
            NewAlertItem.DelayExpireTime = Date.UtcNow.AddMinutes(f.FilterValue) ' We store the delay expire time in UTC to reduce differences if time zones and evening facilitate comparision.
            AlertsToSend.DelayedAlerts.Add(NewAlertItem)
            ' Keeps m_NextAlertTimeToCheck at the earliest pending expiry, so QueueDelayedAlerts
            ' can skip its scan until then.
            If NewAlertItem.DelayExpireTime < m_NextAlertTimeToCheck Then m_NextAlertTimeToCheck = NewAlertItem.DelayExpireTime
            If cSPI.cSPILog.LogIsActive Then _
              cSPI.cSPILog.InsertMsg(String.Format("Delaying AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}, DelayExpireTime.ToLocalTime={3}",
                                                   AlertsToSend.AlertDefn.AlertName,
                                                   AlertsToSend.AlertsToSend.Count,
                                                   AlertsToSend.DelayedAlerts.Count,
                                                   NewAlertItem.DelayExpireTime.ToLocalTime), True)
          End If
        Next
        ' The row was already saved by DataAdapterUpdate, so it is removed from the in-memory
        ' Alerts table and the table does not grow with each call.
        .Tables.Alerts.RemoveAlertsRow(AlertRow)
        If cSPI.cSPILog.LogIsActive Then _
          cSPI.cSPILog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}", NumCurrentAlerts, NumCurrentResolvedAlerts), True)
      End With

    Catch ex As Exception
      Call SPI_AssertNotify(ex)
    Finally
      cSPI.SPI_RoutinePop(StackLevel)
    End Try
    Return WriteAlert_Success
  End Function

  ''' <summary>
  ''' An empty RelationIds list loads every filter and rebuilds all destinations. A non-empty list
  ''' loads only the filters that can apply to those relations and keeps the existing destinations
  ''' along with their queued alerts.
  ''' </summary>
  Public Sub LoadAlertFilters(RelationIds As List(Of Integer))
    Dim StackLevel As Integer
    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".LoadAlertFilters", -2)
      With m_cSyncCommon.cSyncDBAccess
        .DataAdapterInit(.Tables.AlertFilters, False)
        Call .DataAdapterFill(.Tables.AlertFilters, False)
        If RelationIds.Count = 0 Then
          m_AlertFilters = (From a In .Tables.AlertFilters
                            Order By a.ScheduleId, a.RelationId
                            Select New AlertFilterItem(a)).ToList
        Else
          Dim ScheduleId As Integer = m_cSyncCommon.ScheduleId
          If ScheduleId < 0 Then ScheduleId = 0
          ' Keeps filters for the given relations, global filters (relation 0 and schedule 0), and
          ' filters for the current schedule when it is positive.
          m_AlertFilters = (From a In .Tables.AlertFilters
                            Where RelationIds.Contains(a.RelationId) OrElse (a.RelationId = 0 And a.ScheduleId = 0) OrElse
                              (a.ScheduleId = ScheduleId AndAlso ScheduleId <> 0)
                            Order By a.RelationId
                            Select New AlertFilterItem(a)).ToList
        End If

        ' The filter rows have been copied into AlertFilterItem objects, so the table is cleared
        ' and its adapter freed.
        .Tables.AlertFilters.Clear()
        .DataAdapterFree(.Tables.AlertFilters)

        ' Rebuilding the destinations discards any alerts still queued in them, which only happens
        ' on the first load or on a full reload.
        If m_AlertDestinations Is Nothing OrElse RelationIds.Count = 0 Then
          m_AlertDestinations = New Dictionary(Of String, AlertDestination)

          .DataAdapterInit(.Tables.AlertDefns, False)
          Call .DataAdapterFill(.Tables.AlertDefns, False)
          .DataAdapterFree(.Tables.AlertDefns)

          ' The Alerts adapter is initialized on the same path that creates the destinations.
          ' WriteAlert later adds rows to .Tables.Alerts and calls DataAdapterUpdate on it.
          .DataAdapterInit(.Tables.Alerts, True)
          m_AlertDestinations.Clear()
          For Each d In .Tables.AlertDefns
            Dim NewDestination As New AlertDestination With {.AlertDefn = d}
            m_AlertDestinations.Add(d.AlertDefnId, NewDestination)
          Next
        End If
      End With

    Catch ex As Exception
      Call SPI_AssertNotify(ex)
    Finally
      cSPI.SPI_RoutinePop(StackLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True if at least one delayed alert was moved to a send queue. QueueAll releases every
  ''' delayed alert regardless of its expiry.
  ''' </summary>
  Public Function QueueDelayedAlerts(QueueAll As Boolean) As Boolean
    Dim QueuedDelayedAlerts As Boolean = False
    Dim StackLevel As Integer
    ' Without QueueAll, nothing is scanned until the earliest known expiry has passed.
    If Date.UtcNow >= m_NextAlertTimeToCheck OrElse QueueAll Then
      Try
        StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".QueueDelayedAlerts")
        Dim CheckTime As Date = Date.UtcNow
        ' Reset to a far-future date so that the loop below can lower it to the earliest expiry
        ' still pending. If nothing stays delayed, later calls skip the scan until WriteAlert or
        ' QueueAll changes that.
        m_NextAlertTimeToCheck = New Date(2078, 12, 31)
        For Each d In m_AlertDestinations.Values
          ' Walks backwards so RemoveAt does not shift the indexes still to be visited.
          For i As Integer = d.DelayedAlerts.Count - 1 To 0 Step -1
            Dim Alert As AlertItem = d.DelayedAlerts(i)
            If QueueAll OrElse CheckTime >= Alert.DelayExpireTime Then
              d.AlertsToSend.Add(Alert)
              QueuedDelayedAlerts = True
              d.DelayedAlerts.RemoveAt(i)
              If cSPI.cSPILog.LogIsActive Then _
                  cSPI.cSPILog.InsertMsg(String.Format("Ready to send AlertName={0}, AlertType={1}",
                                                       d.AlertDefn.AlertName, CType(Alert.AlertType, AlertFilter_FilterTypes)), True)
            Else
              ' Alerts that stay delayed recompute the next check time, taking the minimum of
              ' their expiries.
              If Alert.DelayExpireTime < m_NextAlertTimeToCheck Then m_NextAlertTimeToCheck = Alert.DelayExpireTime
            End If
          Next
        Next
      Catch ex As Exception
        Call SPI_AssertErrAttach(ex)
        Throw
      Finally
        Call cSPI.SPI_RoutinePop(StackLevel)
      End Try
    End If
    Return QueuedDelayedAlerts
  End Function

  ''' <summary>
  ''' Marks matching unresolved alerts as resolved in the database and removes matching items from
  ''' both queues of every destination. It returns RootOffline only when a RootOffline resolution
  ''' updated rows, and otherwise the enum's default value.
  ''' </summary>
  Public Function AlertSatisfied(AlertType As AlertFilter_FilterTypes, ScheduleId As Integer, RelationId As Integer, SourceRootId As Integer, DestRootId As Integer, NodeId As Integer, FileName As String,
                                 ByRef AlertDefnIds As List(Of String)) As AlertFilter_FilterTypes
    Dim SatisfiedType As AlertFilter_FilterTypes = Nothing
    Dim StackLevel As Integer
    ' Replaced on every call, so the caller never sees ids from an earlier call. The list has the
    ' same form as WriteAlert's AlertDefnIds parameter.
    AlertDefnIds = New List(Of String)

    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".AlertSatisfied")

      ' The schedule id is matched as stored, including a negative value.
      If cSPI.cSPILog.LogIsActive Then _
          cSPI.cSPILog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, DestRootId={3}, NodeId={4}", AlertType, ScheduleId, RelationId, DestRootId, NodeId) & vbCrLf &
                                 "FileName=" & FileName, True)
      With m_cSyncCommon.cSyncDBAccess
        Dim NumRowsUpdated As Integer
        ' RootOffline alerts are matched without NodeId and FileName, so one call resolves them
        ' for the whole root pair. Other types must also match the node and the file name.
        If AlertType = AlertFilter_FilterTypes.RootOffline Then
          ' The Jet form uses positional ? markers in the same order as the value array. The other
          ' form binds the same values by the names in the name array.
          If .cADONet.IsJet Then
            NumRowsUpdated = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=? Where IsResolved=0 and " &
                                                 "AlertType=? and ScheduleId=? and RelationId=? and SourceRootId=? and DestRootId=? ",
                                                 CommandType.Text, 600,
                                                 {UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId},
                                                 New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId"})
          Else
            NumRowsUpdated = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=@ResolvedByUser Where IsResolved=0 and " &
                                                 "AlertType=@AlertType and ScheduleId=@ScheduleId and RelationId=@RelationId and SourceRootId=@SourceRootId and DestRootId=@DestRootId ",
                                                 CommandType.Text, 600,
                                                 {UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId},
                                                 New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId"})
          End If
        Else
          If .cADONet.IsJet Then
            NumRowsUpdated = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=? Where IsResolved=0 and " &
                                                 "AlertType=? and ScheduleId=? and RelationId=? and SourceRootId=? and DestRootId=? and NodeId=? and FileName=? ",
                                                 CommandType.Text, 600,
                                                 {UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId, NodeId, FileName},
                                                 New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId", "@NodeId", "@FileName"})
          Else
            NumRowsUpdated = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=@ResolvedByUser Where IsResolved=0 and " &
                                                 "AlertType=@AlertType and ScheduleId=@ScheduleId and RelationId=@RelationId and SourceRootId=@SourceRootId and DestRootId=@DestRootId and NodeId=@NodeId and FileName=@FileName ",
                                                 CommandType.Text, 600,
                                                 {UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId, NodeId, FileName},
                                                 New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId", "@NodeId", "@FileName"})
          End If
        End If
        ' The counters move by the number of rows actually updated, so resolving alerts that were
        ' already resolved leaves them unchanged.
        _NumCurrentResolvedAlerts += NumRowsUpdated
        _NumCurrentAlerts -= NumRowsUpdated

        ' Remove any pending alerts.
        For Each d In m_AlertDestinations.Values
          For i As Integer = d.DelayedAlerts.Count - 1 To 0 Step -1
            Dim Alert As AlertItem = d.DelayedAlerts(i)
            ' Uses the same matching rule as the SQL above, so a resolved alert is not later
            ' delivered from the delayed queue.
            If Alert.AlertType = CType(AlertType, Integer) AndAlso Alert.ScheduleId = ScheduleId AndAlso Alert.RelationId = RelationId AndAlso Alert.SourceRootId = SourceRootId AndAlso
             Alert.DestRootId = DestRootId AndAlso (AlertType = AlertFilter_FilterTypes.RootOffline OrElse
                                                    (Alert.NodeId = NodeId AndAlso Alert.FileName = FileName)) Then
              d.DelayedAlerts.RemoveAt(i)
            End If
          Next
          For i As Integer = d.AlertsToSend.Count - 1 To 0 Step -1
            Dim Alert As AlertItem = d.AlertsToSend(i)
            If Alert.AlertType = CType(AlertType, Integer) AndAlso Alert.ScheduleId = ScheduleId AndAlso Alert.RelationId = RelationId AndAlso Alert.SourceRootId = SourceRootId AndAlso
             Alert.DestRootId = DestRootId AndAlso (AlertType = AlertFilter_FilterTypes.RootOffline OrElse
                                                    (Alert.NodeId = NodeId AndAlso Alert.FileName = FileName)) Then
              d.AlertsToSend.RemoveAt(i)
            End If
          Next
          ' Runs inside the destination loop, so when RootOffline rows were resolved, every
          ' definition's id is added, not only the ids that had queued items.
          If NumRowsUpdated > 0 AndAlso AlertType = AlertFilter_FilterTypes.RootOffline Then
            SatisfiedType = AlertFilter_FilterTypes.RootOffline
            AlertDefnIds.Add(d.AlertDefn.AlertDefnId)
          End If
        Next
      End With
    Catch ex As Exception
      Call SPI_AssertErrAttach(ex)
      Throw
    Finally
      Call cSPI.SPI_RoutinePop(StackLevel)
    End Try
    Return SatisfiedType
  End Function

  ''' <summary>
  ''' First releases due delayed alerts, or all of them when SendDelayedAlso is True. It then sends
  ''' one combined message per destination that has items, using that definition's address and SMTP
  ''' profile.
  ''' </summary>
  Public Sub SendPendingAlerts(SendDelayedAlso As Boolean, PackageName As String, RelationNames As Dictionary(Of Integer, String))
    Dim StackLevel As Integer
    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".SendPendingAlerts")
      QueueDelayedAlerts(SendDelayedAlso)
      ' The subject combines the product name, the package name and the local computer name, and
      ' it is reused for every destination.
      Dim Subject As String = String.Format("{0} Alert: '{1}' on {2}", cSPI.ProductName, PackageName, DorleTra.MachineName.LocalMachine.ComputerName)
      With m_cSyncCommon.cSyncDBAccess
        For Each d In m_AlertDestinations.Values
          If cSPI.cSPILog.LogIsActive Then _
            cSPI.cSPILog.InsertMsg(String.Format("AlertDefnId={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}",
                                                 d.AlertDefn.AlertDefnId, d.AlertsToSend.Count, d.DelayedAlerts.Count), True)
          If d.AlertsToSend.Count = 0 Then Continue For
          ' QuickBody is the mailed text, where each line ends with a tab before CRLF.
          ' DetailedBody is built per alert and used only for the event log entry.
          Dim QuickBody As New StringBuilder(16192)
          With QuickBody
            .Append(Subject)
            .Append(ControlChars.Tab)
            .Append(vbCrLf)
            ' Starting at -1 forces a relation check for the first alert. A job header is written
            ' only when the relation id is not -1 and has an entry in RelationNames, but the
            ' tracker advances either way.
            Dim LastRelationId As Integer = -1
            ' Sorting by EventTime groups consecutive alerts of one job only when their times are
            ' adjacent, so the same job header can appear more than once.
            d.AlertsToSend = (From a In d.AlertsToSend
                              Order By a.EventTime
                              Select a).ToList
            For Each a In d.AlertsToSend
              Dim DetailedBody As New StringBuilder(4096)
              DetailedBody.Append(Subject)
              DetailedBody.Append(vbCrLf)
              DetailedBody.AppendFormat("Alert Type={0}, Resolved={1}, Severity={2}", AlertFilter_FilterTypeName(CType(a.AlertType, AlertFilter_FilterTypes)), a.IsResolved, a.EventSeverity)
              DetailedBody.Append(vbCrLf)
              DetailedBody.Append(vbCrLf)
              If a.RelationId <> LastRelationId Then
                If a.RelationId <> -1 AndAlso RelationNames.ContainsKey(a.RelationId) Then
                  DetailedBody.AppendFormat("Alert from job ""{0}"":", RelationNames(a.RelationId))
                  DetailedBody.Append(vbCrLf)

                  .AppendFormat("Alerts from job ""{0}"":", RelationNames(a.RelationId))
                  .Append(ControlChars.Tab)
                  .Append(vbCrLf)
                  .Append(ControlChars.Tab)
                  .Append(vbCrLf)
                End If
                LastRelationId = a.RelationId
              End If
              .AppendFormat("{0:G}", a.EventTime.ToLocalTime)
              .Append(ControlChars.Tab)
              .Append(vbCrLf)
              .AppendFormat("Alert Type={0}, Resolved={1}, Severity={2}", AlertFilter_FilterTypeName(CType(a.AlertType, AlertFilter_FilterTypes)), a.IsResolved, a.EventSeverity)
              .Append(ControlChars.Tab)
              .Append(vbCrLf)
              Dim LogEntryType As EventLogEntryType = EventLogEntryType.Warning
              ' The severity picks both the line prefix and the event log type. For example, 75
              ' gives "Job Aborted: " with Error, 60 gives "Warning: " with Warning, 35 gives
              ' "Exception: " with Warning, and 10 gives "Information: " with Information.
              If a.EventSeverity >= 70 Then
                .Append("Job Aborted: ")
                LogEntryType = EventLogEntryType.Error
              ElseIf a.EventSeverity >= 50 Then
                .Append("Warning: ")
              ElseIf a.EventSeverity >= 30 Then
                .Append("Exception: ")
              Else
                .Append("Information: ")
                LogEntryType = EventLogEntryType.Information
              End If
              DetailedBody.Append(a.Message)
              ' A single trailing CRLF is dropped before the inner CRLFs get their tab prefix. A
              ' message that is exactly CRLF adds nothing to QuickBody.
              If a.Message.EndsWith(vbCrLf) Then
                If Len(a.Message) > 2 Then
                  .Append(Replace(a.Message.Substring(0, a.Message.Length - 2), vbCrLf, ControlChars.Tab & vbCrLf))
                End If
              Else
                .Append(Replace(a.Message, vbCrLf, ControlChars.Tab & vbCrLf))
              End If
              If Len(a.DisplayPath) > 0 Then
                DetailedBody.Append(vbCrLf)
                DetailedBody.Append("Path: ")
                DetailedBody.Append(a.DisplayPath)
                .Append(ControlChars.Tab)
                .Append(vbCrLf)
                .Append("Path: ")
                .Append(a.DisplayPath)
              End If
              ' The event log entry is written per alert, and only for definitions with
              ' WriteEventLogEntry set, whether or not the mail is suppressed.
              If (d.AlertDefn.Flags And AlertDefns_Flags.WriteEventLogEntry) <> 0 Then cSPI.MELRADEX_LogEvent(DetailedBody.ToString, LogEntryType, a.AlertType)
              .Append(ControlChars.Tab)
              .Append(vbCrLf)
              .Append(vbCrLf)
            Next
            .AppendFormat("See the {0} log for additional details. ", cSPI.ProductName)
          End With
          Try
            Dim EMailAlertRow As AlertDefnsRow = d.AlertDefn
            ' SuppressMessage logs the composed message instead of mailing it.
            If (EMailAlertRow.Flags And AlertDefns_Flags.SuppressMessage) <> 0 Then
              cSPI.cSPILog.InsertMsg("Sending alert suppressed for: " & EMailAlertRow.AlertAddress & ", Subject=" & Subject & vbCrLf & "Msg=" & QuickBody.ToString, True)
            Else
              cSPI.cSPILog.InsertMsg("Sending alert to: " & EMailAlertRow.AlertAddress & ", Subject=" & Subject & vbCrLf & "Msg=" & QuickBody.ToString, True)
              ' SMTP profiles are loaded only when the table is empty, so they are read once and
              ' then reused by later destinations and calls.
              If .Tables.SmtpProfiles.Rows.Count = 0 Then
                .DataAdapterInit(.Tables.SmtpProfiles, False)
                Call .DataAdapterFill(.Tables.SmtpProfiles, False)
              End If

              Dim SmtpProfile As SmtpProfilesRow = .Tables.SmtpProfiles.FindBySMTPProfileId(EMailAlertRow.SMTPProfileId)
              ' A missing profile throws into the catch below. That destination is reported and
              ' skipped, and the loop goes on with the next one.
              If SmtpProfile Is Nothing Then Throw New Exception(String.Format(SPI_Msg(3723), EMailAlertRow.SMTPProfileId))

              Dim SmtpUserId As String = ""
              Dim SmtpPassword As String = ""
              ' Null credential columns leave the user id and password as empty strings.
              If Not SmtpProfile.IsSmtpRegister1Null Then SmtpUserId = SmtpProfile.SmtpRegister1
              If Not SmtpProfile.IsSmtpRegister2Null Then SmtpPassword = SmtpProfile.SmtpRegister2
              Using SendMailObj As New SendEMail(cSPI)

                SendMailObj.CopyToSender = False
                Dim MailStatus As String = ""
                If (SmtpProfile.Flags And SmtpProfiles_Flags.EnableSsl) <> 0 Then SendMailObj.EnableSsl = True

                If Not SendMailObj.SendEmail(MailStatus, QuickBody.ToString, EMailAlertRow.AlertAddress, Nothing, Subject,
                                             SmtpProfile.SenderAddress, SmtpProfile.SenderName, SmtpProfile.ReplyAddress,
                                             SmtpProfile.SmtpAddress, SmtpUserId, SmtpPassword, SmtpProfile.SmtpPort) Then
                  ' A False result from SendEmail becomes an exception, so the failure and the
                  ' mail status are reported through SPI_AssertNotify.
                  Throw New ApplicationException(SPI_Msg(3324) & EMailAlertRow.AlertAddress & vbCrLf & MailStatus)
                End If
              End Using
            End If
          Catch ex As Exception
            Call SPI_AssertNotify(ex, "Unable to send SureSync Alert message. ")
          Finally
            ' The queue is cleared whether sending succeeded, failed or was suppressed, so a
            ' failed message is not kept for a later call.
            d.AlertsToSend.Clear()
          End Try
        Next
      End With
    Catch ex As Exception
      Call SPI_AssertErrAttach(ex)
      Throw
    Finally
      Call cSPI.SPI_RoutinePop(StackLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Returns all zeros unless ScheduleId is positive and the schedule has stored alerts. Otherwise
  ''' it also replaces the class's running counters with the database totals.
  ''' </summary>
  Public Function GetAlertStatistics(ScheduleId As Integer, LastStartTime As Date) As AlertStatistics
    Dim Statistics As New AlertStatistics
    Dim StackLevel As Integer

    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".GetAlertStatistics")
      If ScheduleId > 0 Then
        ' Dates before 1900 are raised to 1900-01-01 before they are passed as a query parameter.
        If LastStartTime < New Date(1900, 1, 1) Then LastStartTime = New Date(1900, 1, 1)
        With m_cSyncCommon.cSyncDBAccess
          Dim dtSummary As New DataTable
          ' Jet markers are positional, so the start time is passed once for each of its three
          ' uses. The named form binds it once. For 3 unresolved and 1 resolved alerts since the
          ' start and 2 unresolved earlier ones, the result is 3, 1 and 2.
          If .cADONet.IsJet Then
            Call .cADONet.FillDataTable("Select sum(IIF(EventTime >= ? and IsResolved=0, 1, 0)) AS NumAlerts, " &
                                        "sum(IIF(EventTime >= ? and IsResolved=1, 1, 0)) AS NumResolvedAlerts, " &
                                        "sum(IIF(EventTime < ? and IsResolved=0, 1, 0)) AS PriorAlerts " &
                                        "from Alerts Where ScheduleId=? ", False, Nothing, CommandType.Text, 600,
                                             {LastStartTime, LastStartTime, LastStartTime, ScheduleId},
                                             New String() {"@LastStartTime1", "@LastStartTime2", "@LastStartTime3", "@ScheduleId"},
                                        False, dtSummary)
          Else
            Call .cADONet.FillDataTable("Select NumAlerts = sum(case when EventTime >= @LastStartTime and IsResolved=0 then 1 else 0 end), " &
                                        "NumResolvedAlerts = sum(case when EventTime >= @LastStartTime and IsResolved=1 then 1 else 0 end), " &
                                        "PriorAlerts = sum(case when EventTime < @LastStartTime and IsResolved=0 then 1 else 0 end) " &
                                        "from Alerts Where ScheduleId=@ScheduleId ", False, Nothing, CommandType.Text, 600,
                                        {ScheduleId, LastStartTime},
                                        New String() {"@ScheduleId", "@LastStartTime"},
                                        False, dtSummary)
          End If
          ' SUM over no matching rows yields NULL, so a schedule without alerts leaves the
          ' statistics at zero and the counters untouched.
          If dtSummary.Rows.Count > 0 AndAlso Not IsDBNull(dtSummary(0).Item("NumAlerts")) Then
            With Statistics
              .NumCurrentAlerts = CInt(dtSummary(0).Item("NumAlerts"))
              .NumCurrentResolvedAlerts = CInt(dtSummary(0).Item("NumResolvedAlerts"))
              .PriorAlerts = CInt(dtSummary(0).Item("PriorAlerts"))
              _NumCurrentAlerts = .NumCurrentAlerts
              _NumCurrentResolvedAlerts = .NumCurrentResolvedAlerts
              If cSPI.cSPILog.LogIsActive Then _
                cSPI.cSPILog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}, PriorAlerts={2:n0}",
                                                     .NumCurrentAlerts, .NumCurrentResolvedAlerts, .PriorAlerts), True)
            End With
          End If
        End With
      End If
    Catch ex As Exception
      Call SPI_AssertErrAttach(ex)
      Throw
    Finally
      Call cSPI.SPI_RoutinePop(StackLevel)
    End Try
    Return Statistics
  End Function

  ''' <summary>
  ''' Resolves all but the newest unresolved RootOffline alert for a relation and destination root.
  ''' When rows change and the local agent and scheduler are active, it refreshes the counts and
  ''' notifies the agent.
  ''' </summary>
  Public Sub VerifiedRootOnline(RelationId As Integer, DestRootId As Integer)
    Dim StackLevel As Integer
    Try
      StackLevel = cSPI.SPI_RoutinePush(ModuleName & ".VerifiedRootOnline")
      With m_cSyncCommon.cSyncDBAccess
        Dim dtAlerts As New AlertsDataTable
        ' Reads the whole Alerts table into a separate table and filters it in memory, so the
        ' cached .Tables.Alerts used by WriteAlert is untouched.
        Call .DataAdapterFill(dtAlerts, False)
        ' Newest first, and Skip(1) leaves the most recent one unresolved. With three unresolved
        ' alerts, the two older ones get resolved.
        Dim ResolveAlerts = (From a In dtAlerts
                             Where a.RelationId = RelationId AndAlso a.DestRootId = DestRootId AndAlso a.AlertType = AlertFilter_FilterTypes.RootOffline AndAlso a.IsResolved = False
                             Order By a.EventTime Descending
                             Select a).Skip(1).ToList
        Dim NumRowsUpdated As Integer = 0
        ' Each alert is resolved by its own update on AlertId, with ResolvedByUser set to
        ' 'System'.
        For Each a In ResolveAlerts
          If .cADONet.IsJet Then
            NumRowsUpdated += .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser='System' Where AlertId=? ",
                                               CommandType.Text, 600,
                                               {a.AlertId},
                                               New String() {"@AlertId"})
          Else
            NumRowsUpdated += .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser='System' Where AlertId=@AlertId ",
                                               CommandType.Text, 600,
                                               {a.AlertId},
                                               New String() {"@AlertId"})
          End If
        Next
        ' The command is sent only when something changed and the agent link and local scheduler
        ' are up. Otherwise the database is updated but no count refresh is sent.
        If NumRowsUpdated > 0 AndAlso (m_cSyncCommon.LocalAgent IsNot Nothing) AndAlso
           m_cSyncCommon.LocalAgent.StatusConnected AndAlso m_cSyncCommon.LocalSchedulerIsActive Then
          ' Resynchronizes the running counters from the database before the agent is told to
          ' update its alert counts.
          GetAlertStatistics(m_cSyncCommon.ScheduleId, m_cSyncCommon.SchedLastStarted)

          Dim cr As New CommandRequest
          cr.CommandType = CommandRequest.CommandTypes.UpdateAlertCounts
          cr.DBGuid = New Guid(m_cSyncCommon.GetDatabaseGUID(False))
          cr.ExData = Nothing
          cr.Flags = CommandRequest.CommandFlags.None
          cr.RequestId = Guid.NewGuid
          cr.ScheduleId = m_cSyncCommon.ScheduleId
          cr.JobKey = m_cSyncCommon.JobKey
          m_cSyncCommon.LocalAgent.StatusSendCommand(cr)
        End If
      End With
    Catch ex As Exception
      Call SPI_AssertErrAttach(ex)
      Throw
    Finally
      Call cSPI.SPI_RoutinePop(StackLevel)
    End Try
  End Sub

End Class

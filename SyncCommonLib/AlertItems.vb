''' <summary>
''' An alert held in AlertMessage's send and delay queues: the values of its saved Alerts row
''' (the row itself leaves the in-memory table once saved) and, when delayed, its expiry time
''' (UTC).
''' </summary>
Public Class AlertItem
  Public Property AlertId As Integer
  Public Property AlertType As Short
  Public Property ScheduleId As Integer
  Public Property RelationId As Integer
  Public Property SourceRootId As Integer
  Public Property DestRootId As Integer
  Public Property NodeId As Integer
  Public Property FileName As String
  Public Property DisplayPath As String
  Public Property Message As String
  Public Property EventSeverity As Byte
  Public Property EventCategory As Short
  Public Property EventTime As Date
  Public Property ReportTime As Date
  Public Property IsResolved As Boolean
  Public Property LastError As Integer
  Public Property Flags As Integer
  Public Property DelayExpireTime As Date

  Public Sub New(Row As SyncDBLib.DBTables.AlertsRow)
    With Row
      AlertId = .AlertId : AlertType = .AlertType : ScheduleId = .ScheduleId : RelationId = .RelationId
      SourceRootId = .SourceRootId : DestRootId = .DestRootId : NodeId = .NodeId
      FileName = .FileName : DisplayPath = .DisplayPath : Message = .Message
      EventSeverity = .EventSeverity : EventCategory = .EventCategory : EventTime = .EventTime : ReportTime = .ReportTime
      IsResolved = .IsResolved : LastError = .LastError : Flags = .Flags
    End With
  End Sub
End Class

''' <summary>One loaded AlertFilters row: which alerts (type, job, schedule) go to which alert definition.</summary>
Public Class AlertFilterItem
  Public Property AlertFilterId As String
  Public Property AlertDefnId As String
  Public Property FilterType As Short
  Public Property FilterValue As Short
  Public Property Flags As Integer
  Public Property RelationId As Integer
  Public Property ScheduleId As Integer

  Public Sub New(Row As SyncDBLib.DBTables.AlertFiltersRow)
    With Row
      AlertFilterId = .AlertFilterId : AlertDefnId = .AlertDefnId : FilterType = .FilterType : FilterValue = .FilterValue
      Flags = .Flags : RelationId = .RelationId : ScheduleId = .ScheduleId
    End With
  End Sub
End Class

''' <summary>A schedule (one run of it) that an alerts window is shown for: the status monitor's (021) ScheduleListItem.</summary>
Public Class ScheduleListItem
    Inherits ObleRen.ScheduleListItem
End Class

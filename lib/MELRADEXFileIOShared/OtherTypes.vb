' Types that the callers name in declarations but whose members no caller in the build uses yet
' (their users, 009, 016 and 017, do not compile yet).



<DataContract()> Public Class MonitorEvent
End Class

<DataContract()> Public Class LogTraceItems
End Class

<DataContract()> Public Class MELRADEXCredentials
End Class



<DataContract()> Public Class JrnlQueueItem
End Class

<DataContract()> Partial Public Class MELRADEXSerialized
End Class

<DataContract()> Public Class FileVersion
End Class

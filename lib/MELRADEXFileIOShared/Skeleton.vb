' Skeleton: types not yet written out (moved to their own files as they are written).







<DataContract()> Public Class DeltaRequest
End Class


<DataContract()> Public Class MonitorEvent
End Class



<DataContract()> Public Class LogTraceItems
End Class












<DataContract()> Public Class MELRADEXCredentials
End Class








<DataContract()> Public Class IOServiceStatus
End Class



<DataContract()> Public Class JrnlQueueItem
End Class

<DataContract()> Public Class FRN
End Class


<DataContract()> Partial Public Class MELRADEXSerialized
End Class





''' <summary>
''' Plain data holder for one priority's settings, with auto-implemented properties and no logic.
''' Every field is read and written directly, so unset numbers stay 0, strings stay Nothing and
''' AlterDate stays at Date.MinValue.
''' </summary>
Public Class PriorityDefinition
    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Property DelayVariation As Integer
    Public Property EventDelay As Double
    Public Property Flags As Integer
    Public Property Latency As Integer
    ''' <summary>
    ''' Byte limits this value to the range 0 through 255, unlike the Integer limits beside it.
    ''' </summary>
    Public Property MaxNetLoad As Byte
    Public Property MaxSduSize As Integer
    Public Property MinPolicedSize As Integer
    Public Property NumThreads As Integer
    Public Property PeakBandwidth As Integer
    Public Property PriorityId As Integer
    Public Property PriorityName As String
    Public Property ServiceType As Integer
    Public Property TaskPriority As Integer
    Public Property TokenBucketSize As Integer
    Public Property TokenRate As Integer
    Public Property UseQOS As Boolean

End Class

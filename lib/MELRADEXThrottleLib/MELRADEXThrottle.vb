''' <summary>
''' The bandwidth book of this process: the limits saved per job and per connection, and the
''' encoded bytes that the services' encoders (CountingEncoderBindingElement) counted per
''' endpoint. One instance per process: cMELRADEXThrottle.
''' </summary>
Public Class MELRADEXThrottle

    Public Shared ReadOnly Property cMELRADEXThrottle As New MELRADEXThrottle

    Private Class EndpointInfo
        Public ReadBytes As Long
        Public WriteBytes As Long
        Public FirstCount As DateTime
        Public LimitBytesPerMS As Double
        Public LimitPercentOfNet As Double = 1.0#
    End Class
    Private Class JobInfo
        Public JobDisplayId As String
        Public BytesSent As Double
        Public LimitPercentOfNet As Double
    End Class

    ''' <summary>The encoded bytes of one file task's messages (StatisticsForTask).</summary>
    Public Class TaskStatistics
        Public JobId As Guid
        Public ReadEncodedBytes As Long
        Public WriteEncodedBytes As Long
    End Class

    Private ReadOnly m_Tasks As New Dictionary(Of Guid, TaskStatistics)
    Private ReadOnly m_Endpoints As New Dictionary(Of String, EndpointInfo)
    Private ReadOnly m_Jobs As New Dictionary(Of Guid, JobInfo)
    Private m_Counters As PerformanceCounter()

    Private Function Endpoint(Name As String) As EndpointInfo
        Dim Key As String = Name.ToUpperInvariant
        Dim Colon As Integer = Key.LastIndexOf(":"c)
        If Colon > 0 AndAlso Not Key.EndsWith("]") Then Key = Key.Substring(0, Colon)
        Dim Info As EndpointInfo = Nothing
        If Not m_Endpoints.TryGetValue(Key, Info) Then
            Info = New EndpointInfo With {.FirstCount = DateTime.UtcNow}
            m_Endpoints.Add(Key, Info)
        End If
        Return Info
    End Function

    Friend Sub AddEndpointBytes(Authority As String, Bytes As Integer, IsRead As Boolean)
        SyncLock m_Endpoints
            With Endpoint(Authority)
                If IsRead Then .ReadBytes += Bytes Else .WriteBytes += Bytes
            End With
        End SyncLock
    End Sub

    Friend Sub AddTaskBytes(TaskId As Guid, JobId As Guid, Bytes As Integer, IsRead As Boolean)
        SyncLock m_Tasks
            Dim Stats As TaskStatistics = Nothing
            If Not m_Tasks.TryGetValue(TaskId, Stats) Then
                Stats = New TaskStatistics With {.JobId = JobId}
                m_Tasks.Add(TaskId, Stats)
            End If
            If IsRead Then Stats.ReadEncodedBytes += Bytes Else Stats.WriteEncodedBytes += Bytes
        End SyncLock
    End Sub

    ''' <summary>
    ''' The encoded bytes that task TaskId of job JobId read and wrote since its last statistics
    ''' (a copy's); the count starts again.
    ''' </summary>
    Public Function StatisticsForTask(TaskId As Guid, JobId As Guid) As TaskStatistics
        SyncLock m_Tasks
            Dim Stats As TaskStatistics = Nothing
            If m_Tasks.TryGetValue(TaskId, Stats) AndAlso Stats.JobId = JobId Then
                m_Tasks.Remove(TaskId)
                Return Stats
            End If
            Return New TaskStatistics With {.JobId = JobId}
        End SyncLock
    End Function

    ''' <summary>
    ''' Saves a job's share of the network (a fraction; 0 for the whole system limit) and the
    ''' bytes it has sent so far.
    ''' </summary>
    Public Sub SaveJobInfo(JobId As Guid, JobDisplayId As String, BytesSent As Double, LimitPercentOfNet As Double)
        SyncLock m_Jobs
            m_Jobs(JobId) = New JobInfo With {.JobDisplayId = JobDisplayId, .BytesSent = BytesSent, .LimitPercentOfNet = LimitPercentOfNet}
        End SyncLock
    End Sub

    ''' <summary>
    ''' Saves the limits of the connection to a computer: bytes per millisecond (0: none) and
    ''' the fraction of the network it may use.
    ''' </summary>
    Public Sub SaveConnectionInfo(ComServerNameUpper As String, LimitBytesPerMS As Double, LimitPercentOfNet As Double)
        SyncLock m_Endpoints
            With Endpoint(ComServerNameUpper)
                .LimitBytesPerMS = LimitBytesPerMS
                .LimitPercentOfNet = LimitPercentOfNet
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' The connection to a computer: its share of the network (Coef) and the bytes per
    ''' millisecond it may carry - the saved limit, or else the rate counted so far times the share.
    ''' </summary>
    Public Sub StatisticsForEndpoint(ComServerNameUpper As String, ByRef Coef As Double, ByRef MaxBytesPerMS As Double)
        SyncLock m_Endpoints
            With Endpoint(ComServerNameUpper)
                Coef = .LimitPercentOfNet
                If .LimitBytesPerMS > 0 Then
                    MaxBytesPerMS = .LimitBytesPerMS
                Else
                    Dim ElapsedMS As Double = (DateTime.UtcNow - .FirstCount).TotalMilliseconds
                    MaxBytesPerMS = If(ElapsedMS > 0, (.ReadBytes + .WriteBytes) / ElapsedMS * .LimitPercentOfNet, 0.0#)
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Opens the network interface counters (bytes total per second of each interface). Where
    ''' the counters do not exist, none are kept.
    ''' </summary>
    Public Sub InitializePerformanceCounters()
        Try
            If PerformanceCounterCategory.Exists("Network Interface") Then
                Dim Category As New PerformanceCounterCategory("Network Interface")
                m_Counters = (From Instance In Category.GetInstanceNames Select New PerformanceCounter("Network Interface", "Bytes Total/sec", Instance, True)).ToArray
            End If
        Catch ex As Exception
            m_Counters = Nothing
        End Try
    End Sub
End Class

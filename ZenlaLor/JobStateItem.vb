Imports System.Collections.Concurrent
Imports System.Security.Principal
Imports PelneVex.MELRADEXEnums

''' <summary>
''' What the file-IO service keeps per job between requests (used by FileIOService, FileTask and
''' ThreadPoolItem): the job's ids and
''' limits, its idle worker threads, the privileges wanted per server, the caller's Windows
''' identity, the copy actions in progress and the cancel that is still to be handed back.
''' </summary>
Friend Class JobStateItem

  Public ReadOnly JobId As Guid
  Public JobDisplayId As String = String.Empty
  Public JobKey As Guid
  Public LastJobReference As DateTime = DateTime.UtcNow
  Public MaxDataBlocksize As Integer
  Public MaxNetLoad As Integer
  Public PeakBandwidth As Integer
  Public LongestPingDuration As Double
  Public MinBytesPerMS As Double
  Public HasUNCConnections As Boolean
  Public UseWindowsCredential As Boolean
  Public TraceRequestReceived As Boolean
  Public WinId As WindowsIdentity
  ''' <summary>The path credentials (Reg1 and Reg2 together) the job's threads logged on with.</summary>
  Public Reg1Reg2 As String
  ''' <summary>Whether the job's requests may be answered before they are processed.</summary>
  Public AllowAsync As Boolean
  Public CancelException As Exception
  ''' <summary>Idle threads of this job: the last one released is re-used first.</summary>
  Public ReadOnly IdleThreadPool As New LinkedList(Of ThreadPoolItem)
  ''' <summary>Privileges to enable, per server name; locked on itself.</summary>
  Public ReadOnly DesiredPrivileges As New Dictionary(Of String, TokenPrivileges)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>Copy actions in progress, keyed by request id.</summary>
  Public ReadOnly BusyCopyActions As New ConcurrentDictionary(Of Guid, String)

  Public ReadOnly Property NumActiveFileIOClasses As Integer
    Get
      Return FileIOItem.CountForJob(Me)
    End Get
  End Property

  Public Sub New(JobId As Guid)
    Me.JobId = JobId
  End Sub

  ''' <summary>Ends what the job holds in the service: its idle threads, its file items, its identity.</summary>
  Public Sub Dispose(Optional LogTaskId As String = Nothing)
    If LogTaskId IsNot Nothing Then cMELRADEX.LogTaskId = LogTaskId
    ThreadPoolItem.ReleaseJobIdThreads(Me)
    FileIOItem.ReleaseFileIOForJob(Me)
    If WinId IsNot Nothing Then WinId.Dispose() : WinId = Nothing
  End Sub

  Public Overrides Function ToString() As String
    Return $"JobId={JobId}, JobDisplayId={JobDisplayId}, MaxDataBlocksize={MaxDataBlocksize:n0}, MaxNetLoad={MaxNetLoad}, PeakBandwidth={PeakBandwidth}, UseWindowsCredential={UseWindowsCredential}, WinId={If(WinId Is Nothing, "(none)", WinId.Name)}"
  End Function
End Class

' Holds the live status of one scheduled job, or of a job group, as a bindable object for a WPF
' status view. Plain setters store raw values (status, times, counters, names) and raise
' PropertyChanged both for the property itself and for every computed property that depends on it,
' such as visibility flags, sort weight, duration and display strings. Each raised change also
' sets HasChanges, which callers can poll instead of subscribing. Group rows reuse the same type
' and link to each other through ParentNode and Children. CompareTo orders rows by JobIconSort,
' then ScheduleName, then SchedulerName.
Imports System.Text
<Serializable()>
Public Class JobStatusItem
  Implements System.ComponentModel.INotifyPropertyChanged, IComparable(Of JobStatusItem)
#Region " Constructors "
  ''' <summary>
  ''' Friend, so only code in this assembly creates instances. Field initializers give each new item
  ''' the 1900-01-01 date marker for "not set", eNotSet as status, and empty strings for most text
  ''' fields.
  ''' </summary>
  Friend Sub New()
  End Sub
#End Region
#Region " Properties "
  Private Shared ModuleName As String = "JobStatusItem"
  Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Central notification point: HasChanges is set before the event is raised, so a handler that
  ''' reads HasChanges already sees True. Nothing in this class sets it back to False, so clearing
  ''' it is left to callers.
  ''' </summary>
  Public Sub OnPropertyChanged(ByVal name As String)
    HasChanges = True
    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
  End Sub
  ''' <summary>
  ''' Becomes True on the first raised change, including changes that only touch derived properties.
  ''' </summary>
  Public Property HasChanges As Boolean
  Public Property ProductId As DorleTra.MELRADEXCommon.ProductIds
  Public Property ComServiceId As System.Guid
  Public Property DBGuid As System.Guid
  Private _JobId As System.Guid
  Public Property JobId As System.Guid
    Get
      Return _JobId
    End Get
    Set(value As Guid)
      ' Every notifying setter follows this pattern: it stores and notifies only when the value
      ' differs, so assigning the same value again raises nothing and leaves HasChanges untouched.
      If value <> _JobId Then
        _JobId = value
        OnPropertyChanged("JobId")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Picks one display text by priority. A busy job shows the server actually running it. Otherwise
  ''' a non-empty preferred scheduler wins, then the single registered scheduler, then all
  ''' registered schedulers one per line. With no schedulers and no preference the result is an
  ''' empty string.
  ''' </summary>
  Public ReadOnly Property SchedulerName As String
    Get
      ' Both upper-case branches use ToUpperInvariant, but the single-key branch returns the key
      ' with its stored casing.
      If IsBusy Then
        Return ServerName.ToUpperInvariant
      ElseIf Len(PreferredSchedulerName) > 0 Then
        Return PreferredSchedulerName.ToUpperInvariant
      ElseIf SchedulerList.Count = 1 Then
        Return SchedulerList.Keys(0)
      Else
        ' Sorts again with the default culture-aware string comparison, which can order keys
        ' differently from the dictionary's ordinal, case-insensitive order used by
        ' SchedulerNameList.
        Dim list As List(Of String) = SchedulerList.Keys.OrderBy(Function(s) s).ToList
        Return String.Join(Environment.NewLine, list)
      End If
    End Get
  End Property
  Public ReadOnly Property SchedulerNameList As String
    Get
      ' Comma-separated keys in the dictionary's own order. For example, keys "b" and "A" give "A,
      ' b", because ordinal ignore-case comparison treats "A" as "a".
      Return String.Join(", ", SchedulerList.Keys.ToArray)
    End Get
  End Property
  ''' <summary>
  ''' Keyed by scheduler name with case-insensitive ordinal comparison, so "SRV1" and "srv1" are the
  ''' same entry. The dictionary raises no change events, so code that edits it must call
  ''' SchedulerListChanged afterwards.
  ''' </summary>
  Public ReadOnly Property SchedulerList As New SortedDictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Re-announces the three properties built from SchedulerList so that bound views re-read them
  ''' after the dictionary was edited.
  ''' </summary>
  Friend Sub SchedulerListChanged()
    OnPropertyChanged("SchedulerName")
    OnPropertyChanged("SchedulerList")
    OnPropertyChanged("SchedulerNameList")
  End Sub
  ''' <summary>
  ''' Used by SchedulerName only while IsBusy is True. It defaults to "" so the ToUpperInvariant
  ''' call there does not fail on a fresh item.
  ''' </summary>
  Public Property ServerName As String = ""
  Public Property PreferredSchedulerName As String
  ''' <summary>
  ''' Plain auto-property with no notification. JobIconSort, the icon caches and the job form of
  ''' EntKey all read it, so a change here is not announced for them.
  ''' </summary>
  Public Property RuleSetId As Guid
  Public Property ScheduleId As Integer
  Public Property JobKey As System.Guid
  Public Property RelationId As Integer
  Private _ErrorMessage As String = ""
  Public Property ErrorMessage As String
    Get
      Return _ErrorMessage
    End Get
    Set(value As String)
      ' VB string <> treats Nothing and "" as equal, so setting Nothing over "" (or the reverse)
      ' counts as no change and raises nothing. NumActiveScansToolTip checks for Nothing
      ' explicitly instead.
      If value <> _ErrorMessage Then
        _ErrorMessage = value
        OnPropertyChanged("ErrorMessage")
      End If
    End Set
  End Property
  Private _ScheduleName As String = ""
  ''' <summary>
  ''' For group rows the getter adds the "Job Group: " prefix to the stored name. The setter
  ''' compares against the stored, unprefixed field, and CompareTo sorts on the prefixed text.
  ''' </summary>
  Public Property ScheduleName As String
    Get
      If IsGroup Then
        Return "Job Group: " & _ScheduleName
      End If
      Return _ScheduleName
    End Get
    Set(value As String)
      If value <> _ScheduleName Then
        _ScheduleName = value
        OnPropertyChanged("ScheduleName")
      End If
    End Set
  End Property
  Private _JobType As PelneVex.MELRADEXEnums.SyncObjectTypes
  Public Property JobType As PelneVex.MELRADEXEnums.SyncObjectTypes
    Get
      Return _JobType
    End Get
    Set(value As PelneVex.MELRADEXEnums.SyncObjectTypes)
      ' Also announces ScheduleInfoVisibility and JobIconSort, the derived properties that read
      ' JobType. StartAndStopTimes reads JobType too but is not re-announced here.
      If value <> _JobType Then
        _JobType = value
        OnPropertyChanged("JobType")
        OnPropertyChanged("ScheduleInfoVisibility")
        OnPropertyChanged("JobIconSort")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Returns the names of the WPF Visibility values as text. A WPF binding converts them to the
  ''' enum, unlike DetailsBusyVisibility, which returns the enum directly.
  ''' </summary>
  Public ReadOnly Property DetailsVisibility As String
    Get
      If IsSyncEndpoint Then
        Return "Collapsed"
      Else
        Return "Visible"
      End If
    End Get
  End Property
  Public ReadOnly Property ScheduleInfoVisibility As String
    Get
      ' AndAlso binds tighter than OrElse, so this reads IsSyncEndpoint OrElse (JobType is neither
      ' eNone nor eRestore). For example, a non-endpoint eRestore job gives "Visible", while any
      ' endpoint gives "Collapsed".
      If IsSyncEndpoint OrElse JobType <> PelneVex.MELRADEXEnums.SyncObjectTypes.eNone AndAlso JobType <> PelneVex.MELRADEXEnums.SyncObjectTypes.eRestore Then
        Return "Collapsed"
      Else
        Return "Visible"
      End If
    End Get
  End Property
  ''' <summary>
  ''' Sort weight used first by CompareTo, where lower values sort first. With a rule set, an eNone
  ''' job scores 15 and any other type scores 10. Without one, eRollupJob scores 20, eNone 30,
  ''' eRestore 40 and any other type 50.
  ''' </summary>
  Public ReadOnly Property JobIconSort As Short
    Get
      Dim retval As Short = 0
      If RuleSetId <> Guid.Empty Then
        If JobType = PelneVex.MELRADEXEnums.SyncObjectTypes.eNone Then
          retval += 15
        Else
          retval += 10
        End If
      Else
        If JobType = PelneVex.MELRADEXEnums.SyncObjectTypes.eRollupJob Then
          retval += 20
        ElseIf JobType = PelneVex.MELRADEXEnums.SyncObjectTypes.eNone Then
          retval += 30
        ElseIf JobType = PelneVex.MELRADEXEnums.SyncObjectTypes.eRestore Then
          retval += 40
        Else
          retval += 50
        End If
      End If
      Return retval
    End Get
  End Property
  ''' <summary>
  ''' The item starts at eNotSet, so the first real status is always seen as a change by the setter
  ''' below.
  ''' </summary>
  Private _JobStatus As PelneVex.MELRADEXEnums.JobObjectStatus = PelneVex.MELRADEXEnums.JobObjectStatus.eNotSet
  Public Property JobStatus As PelneVex.MELRADEXEnums.JobObjectStatus
    Get
      Return _JobStatus
    End Get
    Set(value As PelneVex.MELRADEXEnums.JobObjectStatus)
      If value <> _JobStatus Then
        _JobStatus = value
        ' JobStatusPrior is filled only while it still holds eNotSet. Left alone, it keeps the
        ' first status ever assigned to the item.
        If JobStatusPrior = PelneVex.MELRADEXEnums.JobObjectStatus.eNotSet Then
          JobStatusPrior = _JobStatus
        End If
        ' Clears both icon caches together, because one StatusIconInfo call fills both. The next
        ' read of either property recomputes them from the new status.
        _StatusIconName = Nothing
        _JobIconType = Nothing
        ' Raises changes for every property derived from status, including IsBusy and those built
        ' on it: SchedulerName, Duration, the tooltip and the busy and stopped visibilities.
        OnPropertyChanged("JobStatus")
        OnPropertyChanged("Duration")
        OnPropertyChanged("DisplayBusyTooltip")
        OnPropertyChanged("JobIconType")
        OnPropertyChanged("StatusIconName")
        OnPropertyChanged("JobStatusDisplay")
        OnPropertyChanged("JobIconSort")
        OnPropertyChanged("IsBusy")
        OnPropertyChanged("SchedulerName")
        OnPropertyChanged("DetailsBusyVisibility")
        OnPropertyChanged("DetailsStoppedVisibility")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Never raises a change event. Only the JobStatus setter assigns it inside this class.
  ''' </summary>
  Public Property JobStatusPrior As PelneVex.MELRADEXEnums.JobObjectStatus = PelneVex.MELRADEXEnums.JobObjectStatus.eNotSet
  ''' <summary>
  ''' 1900-01-01 is the "not set" marker. JobStartTimeLocal, Duration and StartAndStopTimes compare
  ''' against this exact value, so an unset time must keep it exactly.
  ''' </summary>
  Private _JobStartTime As New Date(1900, 1, 1)
  Public Property JobStartTime As System.DateTime
    Get
      Return _JobStartTime
    End Get
    Set(value As DateTime)
      If value <> _JobStartTime Then
        _JobStartTime = value
        OnPropertyChanged("JobStartTime")
        OnPropertyChanged("JobStartTimeLocal")
        OnPropertyChanged("Duration")
        OnPropertyChanged("StartAndStopTimes")
      End If
    End Set
  End Property
  Private _RootsStartTime As Date
  Public Property RootsStartTime As Date
    Get
      Return _RootsStartTime
    End Get
    Set(value As Date)
      If value <> _RootsStartTime Then
        _RootsStartTime = value
        OnPropertyChanged("RootsStartTime")
        OnPropertyChanged("StartAndStopTimes")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Passes the marker through unchanged instead of converting it, so an unset time stays easy to
  ''' recognise after time-zone conversion.
  ''' </summary>
  Public ReadOnly Property JobStartTimeLocal As Date
    Get
      If _JobStartTime = New Date(1900, 1, 1) Then
        Return _JobStartTime
      End If
      ' DateTime.ToLocalTime treats a value of Unspecified kind as UTC, which matches Duration
      ' subtracting this field from Date.UtcNow.
      Return _JobStartTime.ToLocalTime
    End Get
  End Property
  Private _JobCompletedTime As New Date(1900, 1, 1)
  Public Property JobCompletedTime As System.DateTime
    Get
      Return _JobCompletedTime
    End Get
    Set(value As DateTime)
      If value <> _JobCompletedTime Then
        _JobCompletedTime = value
        OnPropertyChanged("JobCompletedTime")
        OnPropertyChanged("JobCompletedTimeLocal")
        OnPropertyChanged("Duration")
        OnPropertyChanged("StartAndStopTimes")
      End If
    End Set
  End Property
  Public ReadOnly Property JobCompletedTimeLocal As Date
    Get
      ' Same marker pass-through as JobStartTimeLocal, applied to the completion time.
      If _JobCompletedTime = New Date(1900, 1, 1) Then
        Return _JobCompletedTime
      End If
      Return _JobCompletedTime.ToLocalTime
    End Get
  End Property
  Private _NextExecution As New Date(1900, 1, 1)
  Public Property NextExecution As DateTime
    Get
      Return _NextExecution
    End Get
    Set(value As DateTime)
      If value <> _NextExecution Then
        _NextExecution = value
        OnPropertyChanged("NextExecution")
        OnPropertyChanged("NextExecutionLocal")
      End If
    End Set
  End Property
  Public ReadOnly Property NextExecutionLocal As Date
    Get
      Return _NextExecution
    End Get
  End Property
  Private _NumJrnlEvents As Long
  Public Property NumJrnlEvents As Long
    Get
      Return _NumJrnlEvents
    End Get
    Set(value As Long)
      If value <> _NumJrnlEvents Then
        _NumJrnlEvents = value
        OnPropertyChanged("NumJrnlEvents")
      End If
    End Set
  End Property
  Private _NumJrnlSkipped As Long
  Public Property NumJrnlSkipped As Long
    Get
      Return _NumJrnlSkipped
    End Get
    Set(value As Long)
      If value <> _NumJrnlSkipped Then
        _NumJrnlSkipped = value
        OnPropertyChanged("NumJrnlSkipped")
      End If
    End Set
  End Property
  Private _QueuedFolderItems As Long
  Public Property QueuedFolderItems As Long
    Get
      Return _QueuedFolderItems
    End Get
    Set(value As Long)
      If value <> _QueuedFolderItems Then
        _QueuedFolderItems = value
        OnPropertyChanged("QueuedFolderItems")
      End If
    End Set
  End Property
  Private _QueuedJrnlEvents As Long
  Public Property QueuedJrnlEvents As Long
    Get
      Return _QueuedJrnlEvents
    End Get
    Set(value As Long)
      If value <> _QueuedJrnlEvents Then
        _QueuedJrnlEvents = value
        OnPropertyChanged("QueuedJrnlEvents")
      End If
    End Set
  End Property
  Private _NumActiveTasks As Integer
  Public Property NumActiveTasks As Integer
    Get
      Return _NumActiveTasks
    End Get
    Set(value As Integer)
      If value <> _NumActiveTasks Then
        _NumActiveTasks = value
        OnPropertyChanged("NumActiveTasks")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Computed on every read. Elapsed time while busy grows with the clock, but no event is raised
  ''' for that, so a bound view refreshes only when a related setter re-announces Duration.
  ''' </summary>
  Public ReadOnly Property Duration As TimeSpan
    Get
      ' A busy job with a real start time measures up to the current UTC time.
      If IsBusy AndAlso _JobStartTime > New Date(1900, 1, 1) Then
        Return DorleTra.MELRADEXCommon.RoundSeconds(Date.UtcNow - _JobStartTime, 1)
      End If
      ' Otherwise the completed span is used. For example, a start of 10:00:00 and a completion of
      ' 10:05:30 pass 00:05:30 to RoundSeconds. Two unset markers give zero here, and a real start
      ' with an unset completion falls through to TimeSpan.Zero.
      If _JobCompletedTime >= _JobStartTime Then
        Return DorleTra.MELRADEXCommon.RoundSeconds(_JobCompletedTime - _JobStartTime, 1)
      End If
      Return TimeSpan.Zero
    End Get
  End Property
  Private _StatusLine1 As String = ""
  Public Property StatusLine1 As String
    Get
      Return _StatusLine1
    End Get
    Set(value As String)
      If value <> _StatusLine1 Then
        _StatusLine1 = value
        OnPropertyChanged("StatusLine1")
      End If
    End Set
  End Property
  Private _IsSyncEndpoint As Boolean
  Public Property IsSyncEndpoint As Boolean
    Get
      Return _IsSyncEndpoint
    End Get
    Set(value As Boolean)
      ' An endpoint flag changes IsBusy through its eActivated case, so everything that reads
      ' IsBusy is re-announced together with the visibilities.
      If value <> _IsSyncEndpoint Then
        _IsSyncEndpoint = value
        OnPropertyChanged("IsSyncEndpoint")
        OnPropertyChanged("ScheduleInfoVisibility")
        OnPropertyChanged("DetailsVisibility")
        OnPropertyChanged("DisplayBusyTooltip")
        OnPropertyChanged("IsBusy")
        OnPropertyChanged("SchedulerName")
        OnPropertyChanged("DetailsBusyVisibility")
        OnPropertyChanged("DetailsStoppedVisibility")
      End If
    End Set
  End Property
  Private _IsSQLProtect As Boolean
  Public Property IsSQLProtect As Boolean
    Get
      Return _IsSQLProtect
    End Get
    Set(value As Boolean)
      If value <> _IsSQLProtect Then
        _IsSQLProtect = value
        OnPropertyChanged("IsSQLProtect")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Busy means any status the shared JobObjectStatusIsBusy helper accepts, or eActivated on a sync
  ''' endpoint (AndAlso binds before OrElse).
  ''' </summary>
  Public ReadOnly Property IsBusy As Boolean
    Get
      Return PelneVex.MELRADEXEnums.JobObjectStatusIsBusy(JobStatus) OrElse JobStatus = PelneVex.MELRADEXEnums.JobObjectStatus.eActivated AndAlso IsSyncEndpoint
    End Get
  End Property
  Public ReadOnly Property DisplayBusyTooltip As Boolean
    Get
      Return IsBusy
    End Get
  End Property
  ''' <summary>
  ''' Always the opposite of DetailsStoppedVisibility, so exactly one of the busy and stopped detail
  ''' panels is shown at a time.
  ''' </summary>
  Public ReadOnly Property DetailsBusyVisibility As System.Windows.Visibility
    Get
      If IsBusy Then
        Return Windows.Visibility.Visible
      Else
        Return Windows.Visibility.Collapsed
      End If
    End Get
  End Property
  Public ReadOnly Property DetailsStoppedVisibility As System.Windows.Visibility
    Get
      If IsBusy Then
        Return Windows.Visibility.Collapsed
      Else
        Return Windows.Visibility.Visible
      End If
    End Get
  End Property
  ''' <summary>
  ''' Lazy cache, where Nothing means "not yet computed". It is filled together with _StatusIconName
  ''' by a single StatusIconInfo call, with this field passed as that call's last argument.
  ''' </summary>
  Private _JobIconType As String
  Public ReadOnly Property JobIconType As String
    Get
      If _JobIconType Is Nothing Then
        ' Stores the return value in _StatusIconName, so reading either icon property fills both
        ' caches at once.
        _StatusIconName = PelneVex.MELRADEXEnums.StatusIconInfo(JobType, JobStatus, RuleSetId <> Guid.Empty, IsSQLProtect, IsSyncEndpoint, _JobIconType)
      End If
      Return _JobIconType
    End Get
  End Property
  ''' <summary>
  ''' Returns the same text as JobIconType, so it changes whenever that cache is recomputed.
  ''' </summary>
  Public ReadOnly Property JobStatusDisplay As String
    Get
      Return JobIconType
    End Get
  End Property
  Private _StatusIconName As String
  Public ReadOnly Property StatusIconName As String
    Get
      ' The caches are cleared only in the JobStatus setter. After the first read, they keep
      ' reflecting JobType, RuleSetId, IsSQLProtect and IsSyncEndpoint as they stood at that read,
      ' until the next status change.
      If _StatusIconName Is Nothing Then
        _StatusIconName = PelneVex.MELRADEXEnums.StatusIconInfo(JobType, JobStatus, RuleSetId <> Guid.Empty, IsSQLProtect, IsSyncEndpoint, _JobIconType)
      End If
      Return _StatusIconName
    End Get
  End Property
  ''' <summary>
  ''' Builds one or two lines of text from the local start and completion times. It uses the raw
  ''' busy helper, not IsBusy, so an activated endpoint still takes the not-busy branch.
  ''' </summary>
  Public ReadOnly Property StartAndStopTimes As String
    Get
      Dim retval As String = ""
      If PelneVex.MELRADEXEnums.JobObjectStatusIsBusy(JobStatus) Then
        ' eNone jobs get no start line. A busy eNone job therefore shows an empty string.
        If JobType <> PelneVex.MELRADEXEnums.SyncObjectTypes.eNone Then
          retval = String.Format("Job Enabled: {0:g}", JobStartTimeLocal)
        End If
      Else
        If JobType <> PelneVex.MELRADEXEnums.SyncObjectTypes.eNone Then
          retval = String.Format("Job Last Enabled: {0:g}", JobStartTimeLocal)
        End If
        ' The "Job Disabled" line needs both a real completion time and the eDeactivated status.
        ' For an eNone job the result then starts with a line break, because no start line comes
        ' before it. {0:g} uses the current culture's short date and time.
        If JobCompletedTime <> New Date(1900, 1, 1) AndAlso JobStatus = PelneVex.MELRADEXEnums.JobObjectStatus.eDeactivated Then
          retval = retval & Environment.NewLine & String.Format("Job Disabled: {0:g}", JobCompletedTimeLocal)
        End If
      End If
      Return retval
    End Get
  End Property
  Private _ElapsedTimeDisplay As String
  Public Property ElapsedTimeDisplay As String
    Get
      Return _ElapsedTimeDisplay
    End Get
    Set(value As String)
      If value <> _ElapsedTimeDisplay Then
        _ElapsedTimeDisplay = value
        OnPropertyChanged("ElapsedTimeDisplay")
      End If
    End Set
  End Property
  Private _NumAlerts As Integer
  Public Property NumAlerts As Integer
    Get
      Return _NumAlerts
    End Get
    Set(value As Integer)
      If value <> _NumAlerts Then
        _NumAlerts = value
        OnPropertyChanged("NumAlerts")
      End If
    End Set
  End Property
  Private _TotalAlerts As Integer
  Public Property TotalAlerts As Integer
    Get
      Return _TotalAlerts
    End Get
    Set(value As Integer)
      If value <> _TotalAlerts Then
        _TotalAlerts = value
        OnPropertyChanged("TotalAlerts")
      End If
    End Set
  End Property
  Private _SchedTotalAlerts As Integer
  Public Property SchedTotalAlerts As Integer
    Get
      Return _SchedTotalAlerts
    End Get
    Set(value As Integer)
      If value <> _SchedTotalAlerts Then
        _SchedTotalAlerts = value
        OnPropertyChanged("SchedTotalAlerts")
      End If
    End Set
  End Property
  Private _NumResolvedAlerts As Integer
  Public Property NumResolvedAlerts As Integer
    Get
      Return _NumResolvedAlerts
    End Get
    Set(value As Integer)
      If value <> _NumResolvedAlerts Then
        _NumResolvedAlerts = value
        OnPropertyChanged("NumResolvedAlerts")
      End If
    End Set
  End Property
  Private _NumErrors As Integer
  Public Property NumErrors As Integer
    Get
      Return _NumErrors
    End Get
    Set(value As Integer)
      If value <> _NumErrors Then
        _NumErrors = value
        OnPropertyChanged("NumErrors")
      End If
    End Set
  End Property
  Private _NumErrorsStep As Integer
  Public Property NumErrorsStep As Integer
    Get
      Return _NumErrorsStep
    End Get
    Set(value As Integer)
      If value <> _NumErrorsStep Then
        _NumErrorsStep = value
        OnPropertyChanged("NumErrorsStep")
      End If
    End Set
  End Property
  Private _NumExceptions As Integer
  Public Property NumExceptions As Integer
    Get
      Return _NumExceptions
    End Get
    Set(value As Integer)
      If value <> _NumExceptions Then
        _NumExceptions = value
        OnPropertyChanged("NumExceptions")
      End If
    End Set
  End Property
  Private _NumExceptionsStep As Integer
  Public Property NumExceptionsStep As Integer
    Get
      Return _NumExceptionsStep
    End Get
    Set(value As Integer)
      If value <> _NumExceptionsStep Then
        _NumExceptionsStep = value
        OnPropertyChanged("NumExceptionsStep")
      End If
    End Set
  End Property
  Private _RelationName As String = ""
  Public Property RelationName As String
    Get
      Return _RelationName
    End Get
    Set(value As String)
      If value <> _RelationName Then
        _RelationName = value
        OnPropertyChanged("RelationName")
      End If
    End Set
  End Property
  Private _BytesCopied As Long
  Public Property BytesCopied As Long
    Get
      Return _BytesCopied
    End Get
    Set(value As Long)
      If value <> _BytesCopied Then
        _BytesCopied = value
        OnPropertyChanged("BytesCopied")
        OnPropertyChanged("BytesCopiedFormatted")
      End If
    End Set
  End Property
  Public ReadOnly Property BytesCopiedFormatted As String
    Get
      ' Formatting is delegated to the shared byte-count formatter, and the setter of BytesCopied
      ' re-announces this property.
      Return MELRADEXCommonSource.cMELRADEX.MELRADEX_FormatByteCount(BytesCopied, False, False, False)
    End Get
  End Property
  Private _BytesCopiedStep As Long
  Public Property BytesCopiedStep As Long
    Get
      Return _BytesCopiedStep
    End Get
    Set(value As Long)
      If value <> _BytesCopiedStep Then
        _BytesCopiedStep = value
        OnPropertyChanged("BytesCopiedStep")
      End If
    End Set
  End Property
  Private _NumLocks As Integer
  Public Property NumLocks As Integer
    Get
      Return _NumLocks
    End Get
    Set(value As Integer)
      If value <> _NumLocks Then
        _NumLocks = value
        OnPropertyChanged("NumLocks")
      End If
    End Set
  End Property
  Private _ItemsScanned As Long
  Public Property ItemsScanned As Long
    Get
      Return _ItemsScanned
    End Get
    Set(value As Long)
      If value <> _ItemsScanned Then
        _ItemsScanned = value
        OnPropertyChanged("ItemsScanned")
      End If
    End Set
  End Property
  Private _ItemsScannedStep As Long
  Public Property ItemsScannedStep As Long
    Get
      Return _ItemsScannedStep
    End Get
    Set(value As Long)
      If value <> _ItemsScannedStep Then
        _ItemsScannedStep = value
        OnPropertyChanged("ItemsScannedStep")
      End If
    End Set
  End Property
  Private _ItemsAdded As Long
  Public Property ItemsAdded As Long
    Get
      Return _ItemsAdded
    End Get
    Set(value As Long)
      If value <> _ItemsAdded Then
        _ItemsAdded = value
        OnPropertyChanged("ItemsAdded")
        OnPropertyChanged("NumActions")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Sum of the four item counters. Each of their setters raises NumActions, so this total stays
  ''' current in bound views.
  ''' </summary>
  Public ReadOnly Property NumActions As Long
    Get
      Return ItemsAdded + ItemsAltered + ItemsDeleted + ItemsReplaced
    End Get
  End Property
  Private _ItemsAddedStep As Long
  Public Property ItemsAddedStep As Long
    Get
      Return _ItemsAddedStep
    End Get
    Set(value As Long)
      If value <> _ItemsAddedStep Then
        _ItemsAddedStep = value
        OnPropertyChanged("ItemsAddedStep")
      End If
    End Set
  End Property
  Private _ItemsReplaced As Long
  Public Property ItemsReplaced As Long
    Get
      Return _ItemsReplaced
    End Get
    Set(value As Long)
      If value <> _ItemsReplaced Then
        _ItemsReplaced = value
        OnPropertyChanged("ItemsReplaced")
        OnPropertyChanged("NumActions")
      End If
    End Set
  End Property
  Private _ItemsReplacedStep As Long
  Public Property ItemsReplacedStep As Long
    Get
      Return _ItemsReplacedStep
    End Get
    Set(value As Long)
      If value <> _ItemsReplacedStep Then
        _ItemsReplacedStep = value
        OnPropertyChanged("ItemsReplacedStep")
      End If
    End Set
  End Property
  Private _ItemsDeleted As Long
  Public Property ItemsDeleted As Long
    Get
      Return _ItemsDeleted
    End Get
    Set(value As Long)
      If value <> _ItemsDeleted Then
        _ItemsDeleted = value
        OnPropertyChanged("ItemsDeleted")
        OnPropertyChanged("NumActions")
      End If
    End Set
  End Property
  Private _ItemsDeletedStep As Long
  Public Property ItemsDeletedStep As Long
    Get
      Return _ItemsDeletedStep
    End Get
    Set(value As Long)
      If value <> _ItemsDeletedStep Then
        _ItemsDeletedStep = value
        OnPropertyChanged("ItemsDeletedStep")
      End If
    End Set
  End Property
  Private _ItemsAltered As Long
  Public Property ItemsAltered As Long
    Get
      Return _ItemsAltered
    End Get
    Set(value As Long)
      If value <> _ItemsAltered Then
        _ItemsAltered = value
        OnPropertyChanged("ItemsAltered")
        OnPropertyChanged("NumActions")
      End If
    End Set
  End Property
  Private _ItemsAlteredStep As Long
  Public Property ItemsAlteredStep As Long
    Get
      Return _ItemsAlteredStep
    End Get
    Set(value As Long)
      If value <> _ItemsAlteredStep Then
        _ItemsAlteredStep = value
        OnPropertyChanged("ItemsAlteredStep")
      End If
    End Set
  End Property
  Private _BytesTransmitted As Long
  Public Property BytesTransmitted As Long
    Get
      Return _BytesTransmitted
    End Get
    Set(value As Long)
      If value <> _BytesTransmitted Then
        _BytesTransmitted = value
        OnPropertyChanged("BytesTransmitted")
        OnPropertyChanged("BytesTransmittedFormatted")
      End If
    End Set
  End Property
  Public ReadOnly Property BytesTransmittedFormatted As String
    Get
      Return MELRADEXCommonSource.cMELRADEX.MELRADEX_FormatByteCount(BytesTransmitted, False, False, False)
    End Get
  End Property
  Public ReadOnly Property BytesTransmittedTooltip As String
    Get
      ' Fixed explanatory text. It does not depend on any state of the item.
      Return "Bytes Transmitted reflects bytes sent when copying files and does not include journal reading. " & vbCrLf & _
             "Transmission sizes are increased by network overhead and control messages, which is typically 15%. " & vbCrLf & _
             "Transmission sizes are decreased by delta processing and compression. " & vbCrLf & _
             "Copying to local, FTP, Storage Services, and UNC paths does not increment this counter. "
    End Get
  End Property
  Private _QueuedActions As Long
  Public Property QueuedActions As Long
    Get
      Return _QueuedActions
    End Get
    Set(value As Long)
      If value <> _QueuedActions Then
        _QueuedActions = value
        OnPropertyChanged("QueuedActions")
      End If
    End Set
  End Property
  Private _NumQueuedInDBToolTip As String
  Public Property NumQueuedInDBToolTip As String
    Get
      Return _NumQueuedInDBToolTip
    End Get
    Set(value As String)
      If value <> _NumQueuedInDBToolTip Then
        _NumQueuedInDBToolTip = value
        OnPropertyChanged("NumQueuedInDBToolTip")
      End If
    End Set
  End Property
  Private _QueuedRetries As Integer
  Public Property QueuedRetries As Integer
    Get
      Return _QueuedRetries
    End Get
    Set(value As Integer)
      If value <> _QueuedRetries Then
        _QueuedRetries = value
        OnPropertyChanged("QueuedRetries")
      End If
    End Set
  End Property
  Private _QueuedDestBytes As Long
  Public Property QueuedDestBytes As Long
    Get
      Return _QueuedDestBytes
    End Get
    Set(value As Long)
      If value <> _QueuedDestBytes Then
        _QueuedDestBytes = value
        OnPropertyChanged("QueuedDestBytes")
        OnPropertyChanged("QueuedDestBytesFormatted")
      End If
    End Set
  End Property
  Public ReadOnly Property QueuedDestBytesFormatted As String
    Get
      Return MELRADEXCommonSource.cMELRADEX.MELRADEX_FormatByteCount(QueuedDestBytes, False, False, False)
    End Get
  End Property
  Private _QueuedFolderScans As Long
  Public Property QueuedFolderScans As Long
    Get
      Return _QueuedFolderScans
    End Get
    Set(value As Long)
      If value <> _QueuedFolderScans Then
        _QueuedFolderScans = value
        OnPropertyChanged("QueuedFolderScans")
      End If
    End Set
  End Property
  Private _QueuedFileStateScans As Long
  Public Property QueuedFileStateScans As Long
    Get
      Return _QueuedFileStateScans
    End Get
    Set(value As Long)
      If value <> _QueuedFileStateScans Then
        _QueuedFileStateScans = value
        OnPropertyChanged("QueuedFileStateScans")
      End If
    End Set
  End Property
  Private _FileStateCompares As Long
  Public Property FileStateCompares As Long
    Get
      Return _FileStateCompares
    End Get
    Set(value As Long)
      If value <> _FileStateCompares Then
        _FileStateCompares = value
        OnPropertyChanged("FileStateCompares")
      End If
    End Set
  End Property
  Private _FoldersScanned As Long
  Public Property FoldersScanned As Long
    Get
      Return _FoldersScanned
    End Get
    Set(value As Long)
      If value <> _FoldersScanned Then
        _FoldersScanned = value
        OnPropertyChanged("FoldersScanned")
      End If
    End Set
  End Property
  Public ReadOnly Property NumActiveScans As Integer
    Get
      ' Sum of the two active scan counts. Both of their setters re-announce it.
      Return NumActiveFolderScans + NumActiveFileStateScans
    End Get
  End Property
  Private _NumActiveScansToolTip As String
  Public Property NumActiveScansToolTip As String
    Get
      Return _NumActiveScansToolTip
    End Get
    Set(value As String)
      ' Spelled-out null handling, so that switching between Nothing and "" counts as a change
      ' here, unlike the plain <> test in the other string setters.
      If (value Is Nothing AndAlso _NumActiveScansToolTip IsNot Nothing) OrElse (value IsNot Nothing AndAlso _NumActiveScansToolTip Is Nothing) OrElse (value IsNot Nothing AndAlso value <> _NumActiveScansToolTip) Then
        _NumActiveScansToolTip = value
        OnPropertyChanged("NumActiveScansToolTip")
      End If
    End Set
  End Property
  Private _NumActiveFolderScans As Integer
  Public Property NumActiveFolderScans As Integer
    Get
      Return _NumActiveFolderScans
    End Get
    Set(value As Integer)
      If value <> _NumActiveFolderScans Then
        _NumActiveFolderScans = value
        OnPropertyChanged("NumActiveFolderScans")
        OnPropertyChanged("NumActiveScans")
      End If
    End Set
  End Property
  Private _NumActiveFileStateScans As Integer
  Public Property NumActiveFileStateScans As Integer
    Get
      Return _NumActiveFileStateScans
    End Get
    Set(value As Integer)
      If value <> _NumActiveFileStateScans Then
        _NumActiveFileStateScans = value
        OnPropertyChanged("NumActiveFileStateScans")
        OnPropertyChanged("NumActiveScans")
      End If
    End Set
  End Property
  Private _ExecId As Long
  Public Property ExecId As Long
    Get
      Return _ExecId
    End Get
    Set(value As Long)
      If value <> _ExecId Then
        _ExecId = value
        OnPropertyChanged("ExecId")
      End If
    End Set
  End Property
  Private _DesktopFolderId As Integer
  Public Property DesktopFolderId As Integer
    Get
      Return _DesktopFolderId
    End Get
    Set(value As Integer)
      If value <> _DesktopFolderId Then
        _DesktopFolderId = value
        OnPropertyChanged("DesktopFolderId")
      End If
    End Set
  End Property
  Private _DesktopFolderIdGuid As System.Guid
  Public Property DesktopFolderIdGuid As System.Guid
    Get
      Return _DesktopFolderIdGuid
    End Get
    Set(value As System.Guid)
      If value <> _DesktopFolderIdGuid Then
        _DesktopFolderIdGuid = value
        OnPropertyChanged("DesktopFolderIdGuid")
      End If
    End Set
  End Property
  Private _DesktopFolderName As String
  Public Property DesktopFolderName As String
    Get
      Return _DesktopFolderName
    End Get
    Set(value As String)
      If value <> _DesktopFolderName Then
        _DesktopFolderName = value
        OnPropertyChanged("DesktopFolderName")
      End If
    End Set
  End Property
  Private _NumSteps As Integer
  Public Property NumSteps As Integer
    Get
      Return _NumSteps
    End Get
    Set(value As Integer)
      If value <> _NumSteps Then
        _NumSteps = value
        OnPropertyChanged("NumSteps")
      End If
    End Set
  End Property
  Private _StepNum As Integer
  Public Property StepNum As Integer
    Get
      Return _StepNum
    End Get
    Set(value As Integer)
      If value <> _StepNum Then
        _StepNum = value
        OnPropertyChanged("StepNum")
      End If
    End Set
  End Property
  Private _JetPath As String = ""
  Public Property JetPath As String
    Get
      Return _JetPath
    End Get
    Set(value As String)
      If value <> _JetPath Then
        _JetPath = value
        OnPropertyChanged("JetPath")
      End If
    End Set
  End Property
  Private _SQLDBName As String = ""
  Public Property SQLDBName As String
    Get
      Return _SQLDBName
    End Get
    Set(value As String)
      If value <> _SQLDBName Then
        _SQLDBName = value
        OnPropertyChanged("SQLDBName")
      End If
    End Set
  End Property
  Private _SQLServerName As String = ""
  Public Property SQLServerName As String
    Get
      Return _SQLServerName
    End Get
    Set(value As String)
      If value <> _SQLServerName Then
        _SQLServerName = value
        OnPropertyChanged("SQLServerName")
      End If
    End Set
  End Property
  Private _SQLFailServer As String = ""
  Public Property SQLFailServer As String
    Get
      Return _SQLFailServer
    End Get
    Set(value As String)
      If value <> _SQLFailServer Then
        _SQLFailServer = value
        OnPropertyChanged("SQLFailServer")
      End If
    End Set
  End Property
  Private _Register1 As String = ""
  Public Property Register1 As String
    Get
      Return _Register1
    End Get
    Set(value As String)
      If value <> _Register1 Then
        _Register1 = value
        OnPropertyChanged("Register1")
      End If
    End Set
  End Property
  Private _Register2 As String = ""
  Public Property Register2 As String
    Get
      Return _Register2
    End Get
    Set(value As String)
      If value <> _Register2 Then
        _Register2 = value
        OnPropertyChanged("Register2")
      End If
    End Set
  End Property
  Private _EntKey As String
  ''' <summary>
  ''' Identity key computed on the first read and then kept for the life of the object. It must be
  ''' read only after IsGroup and the ID fields are final, because later changes to them do not
  ''' change the key.
  ''' </summary>
  Public ReadOnly Property EntKey As String
    Get
      If _EntKey Is Nothing Then
        If IsGroup Then
          ' A group key comes from the folder IDs, while a job key comes from ScheduleId, DBGuid
          ' and RuleSetId.
          _EntKey = CreateGroupKey(Me.DBGuid, Me.DesktopFolderId, Me.DesktopFolderIdGuid)
        Else
          _EntKey = CreateJobKey(Me.ScheduleId, Me.DBGuid, Me.RuleSetId)
        End If
      End If
      Return _EntKey
    End Get
  End Property
  ''' <summary>
  ''' Format is "{DBGuid}|{ScheduleId}|{RuleSetId}", for example "{DBGuid}|12|{RuleSetId}". Friend
  ''' and shared, so other code in this assembly can build the same key for lookups without an
  ''' instance.
  ''' </summary>
  Friend Shared Function CreateJobKey(ByVal ScheduleId As Integer, ByVal DBGuid As Guid, ByVal RuleSetId As Guid) As String
    Return DBGuid.ToString & "|" & ScheduleId.ToString & "|" & RuleSetId.ToString
  End Function
  Friend Shared Function CreateGroupKey(ByVal DBGuid As Guid, ByVal GroupId As Integer, ByVal GroupIdGuid As System.Guid) As String
    ' A group ID of 0 means the group is identified only by its Guid, so the key is just that
    ' Guid's text. Otherwise the form is "{DBGuid}|G{GroupId}", for example "{DBGuid}|G5".
    If GroupId = 0 Then
      Return String.Format("{0}", GroupIdGuid)
    End If
    Return String.Format("{0}|G{1}", DBGuid, GroupId)
  End Function
  ''' <summary>
  ''' Maps a group name to its granted permission flags. It may be Nothing, and ToString checks for
  ''' that before listing the entries.
  ''' </summary>
  Public Property GroupPermissions As Dictionary(Of String, PelneVex.MELRADEXEnums.PermissionGrantedFlags)
  Public Property PromptForStartComment As Boolean
  Public Property PromptForStartMessage As String
  Public Property PromptForStopComment As Boolean
  Public Property PromptForStopMessage As String
#End Region
#Region " Public Methods "
  ''' <summary>
  ''' MemberwiseClone makes a shallow copy, so the clone shares the same SchedulerList, Children,
  ''' ParentNode and GroupPermissions instances as the original. It also keeps the cached EntKey and
  ''' icon values.
  ''' </summary>
  Public Function Clone() As JobStatusItem
    Return CType(Me.MemberwiseClone(), JobStatusItem)
  End Function
  ''' <summary>
  ''' Multi-line diagnostic dump of nearly every property. Reading EntKey, JobIconType and
  ''' StatusIconName here fills their caches as a side effect.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim sb As New StringBuilder(4096)
    sb.AppendFormat("JobStatusItem SchedulerNameList={0}", SchedulerNameList)
    sb.AppendFormat(", JobId={0}", JobId)
    sb.AppendFormat(", RuleSetId={0}", RuleSetId)
    sb.AppendFormat(", IsGroup={0}", IsGroup)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    ScheduleName={0}", ScheduleName)
    sb.AppendFormat(", RelationName={0}", RelationName)
    sb.AppendFormat(", EntKey={0}", EntKey)
    sb.AppendFormat(", ComServiceId={0}", ComServiceId)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    ServerName={0}", ServerName)
    sb.AppendFormat(", ScheduleId={0}", ScheduleId)
    sb.AppendFormat(", RelationId={0}", RelationId)
    sb.AppendFormat(", NumSteps={0:n0}", NumSteps)
    sb.AppendFormat(", StepNum={0:n0}", StepNum)
    sb.AppendFormat(", DBGuid={0}", DBGuid)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    JobType={0}", JobType)
    sb.AppendFormat(", JobIconType={0}", JobIconType)
    sb.AppendFormat(", StatusIconName={0}", StatusIconName)
    sb.AppendFormat(", JobIconSort={0}", JobIconSort)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    JobStatus={0}", JobStatus)
    sb.AppendFormat(", JobStatusPrior={0}", JobStatusPrior)
    sb.AppendFormat(", HasChanges={0}", HasChanges)
    sb.AppendFormat(", ExecId={0:n0}", ExecId)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    DesktopFolderName={0}", DesktopFolderName)
    sb.AppendFormat(", DesktopFolderId={0}", DesktopFolderId)
    ' The label text differs from the property name, DesktopFolderIdGuid. Log searches must use
    ' this label.
    sb.AppendFormat(", DesktopFolderIdMFT={0}", DesktopFolderIdGuid)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    StartAndStopTimes={0}", StartAndStopTimes)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    StatusLine1={0}", StatusLine1)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    ErrorMessage={0}", ErrorMessage)
    sb.AppendFormat(", JobStatusDisplay={0}", JobStatusDisplay)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    IsSyncEndpoint={0}", IsSyncEndpoint)
    sb.AppendFormat(", IsSQLProtect={0}", IsSQLProtect)
    sb.AppendFormat(", IsBusy={0}", IsBusy)
    sb.AppendFormat(", PromptForStartComment={0}", PromptForStartComment)
    sb.AppendFormat(", PromptForStopComment={0}", PromptForStopComment)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    PromptForStartMessage={0}", PromptForStartMessage)
    sb.AppendFormat(", PromptForStopMessage={0}", PromptForStopMessage)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    DetailsVisibility={0}", DetailsVisibility)
    sb.AppendFormat(", ScheduleInfoVisibility={0}", ScheduleInfoVisibility)
    sb.AppendFormat(", DetailsBusyVisibility={0}", DetailsBusyVisibility)
    sb.AppendFormat(", DetailsStoppedVisibility={0}", DetailsStoppedVisibility)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    JobStartTimeLocal={0}", JobStartTimeLocal)
    sb.AppendFormat(", JobCompletedTimeLocal={0}", JobCompletedTimeLocal)
    sb.AppendFormat(", Duration={0}", Duration)
    sb.AppendFormat(", NextExecutionLocal={0}", NextExecutionLocal)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    NumLocks={0:n0}", NumLocks)
    sb.AppendFormat(", NumJrnlEvents={0:n0}", NumJrnlEvents)
    sb.AppendFormat(", NumJrnlSkipped={0:n0}", NumJrnlSkipped)
    sb.AppendFormat(", QueuedFolderItems={0:n0}", QueuedFolderItems)
    sb.AppendFormat(", QueuedJrnlEvents={0:n0}", QueuedJrnlEvents)
    sb.AppendFormat(", NumActiveTasks={0:n0}", NumActiveTasks)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    NumAlerts={0:n0}", NumAlerts)
    sb.AppendFormat(", TotalAlerts={0:n0}", TotalAlerts)
    sb.AppendFormat(", SchedTotalAlerts={0:n0}", SchedTotalAlerts)
    sb.AppendFormat(", NumResolvedAlerts={0:n0}", NumResolvedAlerts)
    sb.AppendFormat(", NumErrors={0:n0}", NumErrors)
    sb.AppendFormat(", NumErrorsStep={0:n0}", NumErrorsStep)
    sb.AppendFormat(", NumExceptions={0:n0}", NumExceptions)
    sb.AppendFormat(", NumExceptionsStep={0:n0}", NumExceptionsStep)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    BytesCopied={0:n0}", BytesCopied)
    sb.AppendFormat(", BytesCopiedStep={0:n0}", BytesCopiedStep)
    sb.AppendFormat(", ItemsScanned={0:n0}", ItemsScanned)
    sb.AppendFormat(", ItemsScannedStep={0:n0}", ItemsScannedStep)
    sb.AppendFormat(", ItemsAdded={0:n0}", ItemsAdded)
    sb.AppendFormat(", ItemsAddedStep={0:n0}", ItemsAddedStep)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    ItemsReplaced={0:n0}", ItemsReplaced)
    sb.AppendFormat(", ItemsReplacedStep={0:n0}", ItemsReplacedStep)
    sb.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
    sb.AppendFormat(", ItemsDeletedStep={0:n0}", ItemsDeletedStep)
    sb.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)
    sb.AppendFormat(", ItemsAlteredStep={0:n0}", ItemsAlteredStep)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    BytesTransmitted={0:n0}", BytesTransmitted)
    sb.AppendFormat(", NumActiveFolderScans={0:n0}", NumActiveFolderScans)
    sb.AppendFormat(", NumActiveFileStateScans={0:n0}", NumActiveFileStateScans)
    sb.AppendFormat(", FileStateCompares={0:n0}", FileStateCompares)
    sb.AppendFormat(", FoldersScanned={0:n0}", FoldersScanned)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    QueuedActions={0:n0}", QueuedActions)
    sb.AppendFormat(", QueuedDestBytes={0:n0}", QueuedDestBytes)
    sb.AppendFormat(", QueuedRetries={0:n0}", QueuedRetries)
    sb.AppendFormat(", QueuedFolderScans={0:n0}", QueuedFolderScans)
    sb.AppendFormat(", QueuedFileStateScans={0:n0}", QueuedFileStateScans)
    sb.Append(Environment.NewLine)
    sb.AppendFormat("    JetPath={0}", JetPath)
    sb.AppendFormat(", SQLDBName={0}", SQLDBName)
    sb.AppendFormat(", SQLServerName={0}", SQLServerName)
    sb.AppendFormat(", SQLFailServer={0}", SQLFailServer)
    sb.AppendFormat(", Register1={0}", Register1)
    sb.AppendFormat(", Register2={0}", Register2)
    ' The permissions section is printed only when a dictionary has been assigned, with one line
    ' per group.
    If GroupPermissions IsNot Nothing Then
      sb.Append(Environment.NewLine)
      sb.Append("GroupPermissions:")
      For Each kvp As KeyValuePair(Of String, PelneVex.MELRADEXEnums.PermissionGrantedFlags) In GroupPermissions
        sb.Append(Environment.NewLine)
        sb.AppendFormat("Group={0}, Permissions={1}", kvp.Key, kvp.Value)
      Next
    End If
    sb.Append(Environment.NewLine)
    Return sb.ToString
  End Function
#End Region
#Region " IComparable "
  ''' <summary>
  ''' Orders by JobIconSort, then by the displayed ScheduleName (including the group prefix), then
  ''' by SchedulerName. The two string comparisons use culture-sensitive String.CompareTo.
  ''' </summary>
  Public Function CompareTo(other As JobStatusItem) As Integer Implements IComparable(Of JobStatusItem).CompareTo
    Dim x As Integer
    x = JobIconSort.CompareTo(other.JobIconSort)
    If x = 0 Then
      ' Reached only on an equal sort weight. For example, two eNone jobs without a rule set (30
      ' each) are then ordered by name.
      x = ScheduleName.CompareTo(other.ScheduleName)
      If x = 0 Then
        x = SchedulerName.CompareTo(other.SchedulerName)
      End If
    End If
    Return x
  End Function
#End Region
#Region " Group Properties "
  Public Property RuleSetSeq As Int16
  ''' <summary>
  ''' Plain flag with no notification. It changes the ScheduleName text and decides which form of
  ''' EntKey is built, so it should be set before either is first used.
  ''' </summary>
  Public Property IsGroup As Boolean
    Get
      Return _IsGroup
    End Get
    Set(value As Boolean)
      _IsGroup = value
    End Set
  End Property
  Public Property IsExpanded As Boolean
    Get
      Return Me._IsExpanded
    End Get
    Set(value As Boolean)
      Me._IsExpanded = value
    End Set
  End Property
  Public Property HasGroupSchedule As Boolean
    Get
      Return Me._HasGroupSchedule
    End Get
    Set(value As Boolean)
      Me._HasGroupSchedule = value
    End Set
  End Property
  ''' <summary>
  ''' Back-link to the group row that holds this item in its Children. Setting it does not add the
  ''' item to that collection.
  ''' </summary>
  Public Property ParentNode As JobStatusItem
    Get
      Return Me._ParentNode
    End Get
    Set(value As JobStatusItem)
      Me._ParentNode = value
    End Set
  End Property
  ''' <summary>
  ''' Created empty with each instance and never replaced. The collection raises its own
  ''' CollectionChanged event, but HasChildren is not re-announced by it.
  ''' </summary>
  Public ReadOnly Property Children As ObjectModel.ObservableCollection(Of JobStatusItem)
    Get
      Return Me._Children
    End Get
  End Property
  ''' <summary>
  ''' Computed from the current child count, so bound views see a new value only after
  ''' ChildrenListUpdated is called.
  ''' </summary>
  Public ReadOnly Property HasChildren As Boolean
    Get
      Return Me.Children.Count > 0
    End Get
  End Property
  ''' <summary>
  ''' Callers call this after adding or removing children, so that views bound to HasChildren (for
  ''' example, to show an expand arrow) refresh.
  ''' </summary>
  Friend Sub ChildrenListUpdated()
    OnPropertyChanged("HasChildren")
  End Sub

#End Region
#Region " Group Variables "
  Private _IsGroup As Boolean
  Private _IsExpanded As Boolean
  Private _HasGroupSchedule As Boolean
  Private _ParentNode As JobStatusItem
  Private _Children As New ObjectModel.ObservableCollection(Of JobStatusItem)
#End Region
End Class

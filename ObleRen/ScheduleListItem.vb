Imports System

''' <summary>
''' Only ItemKey holds derived state. Every other member is a plain field-backed property.
''' </summary>
Public Class ScheduleListItem

    Private _DBGUID As Guid
    ''' <summary>
    ''' Gets or sets the unique ID of the schedule (SSIS.MSDB.DBGUID) 
    ''' </summary>
    Public Property DBGUID() As Guid
        Get
            Return _DBGUID
        End Get
        Set(ByVal Value As Guid)
            _DBGUID = Value
        End Set
    End Property

    ''' <summary>
    ''' This list stays Nothing until a caller assigns one.
    ''' </summary>
    Private _DBGUIDList As List(Of Guid)
    ''' <summary>
    ''' Gets or sets the List of DBGUIDs returned for a ServerName, RuleSetId combination (for backwards compatibility reasons)
    ''' </summary>
    Public Property DBGUIDList() As List(Of Guid)
        Get
            Return _DBGUIDList
        End Get
        Set(ByVal value As List(Of Guid))
            _DBGUIDList = value
        End Set
    End Property

    Private _RuleSetId As Guid
    ''' <summary>
    ''' Gets or sets the unique ID of this schedule within the MELRADEX ruleset table.
    ''' </summary>
    Public Property RuleSetId() As Guid
        Get
            Return _RuleSetId
        End Get
        Set(ByVal Value As Guid)
            _RuleSetId = Value
        End Set
    End Property

    Private _ScheduleId As Integer
    ''' <summary>
    ''' Gets or Sets the ScheduleID of this schedule within MSDB.SysSchedules
    ''' </summary>
    ''' <remarks>This property is used when there is no MELRADEX-defined RuleSet ID associated with this schedule - such as non-MELRADEX controled steps and schedules.</remarks>
    Public Property ScheduleId() As Integer
        Get
            Return _ScheduleId
        End Get
        Set(ByVal Value As Integer)
            _ScheduleId = Value
        End Set
    End Property

    Private _JobKey As Guid
    ''' <summary>
    ''' Gets or Sets the unique ID for this schedule within MSDB.SysSchedules.Job_Id 
    ''' </summary>
    ''' <remarks>This property is used when there is no MELRADEX-defined RuleSet ID associated with this job step or schedule, such as non-MELRADEX controlled steps and schedules.</remarks>
    Public Property JobKey() As Guid
        Get
            Return _JobKey
        End Get
        Set(ByVal Value As Guid)
            _JobKey = Value
        End Set
    End Property

    Private _ServerName As String
    ''' <summary>
    ''' Gets or sets the name of the server upon which this schedule resides.
    ''' </summary>
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal Value As String)
            _ServerName = Value
        End Set
    End Property

    Private _ScheduleName As String
    ''' <summary>
    ''' Gets or sets the Name of this schedule
    ''' </summary>
    Public Property ScheduleName() As String
        Get
            Return _ScheduleName
        End Get
        Set(ByVal Value As String)
            _ScheduleName = Value
        End Set
    End Property

    Private _ExecId As Long
    ''' <summary>
    ''' Gets or sets the ExecID of the instance of code execution of this schedule.
    ''' </summary>
    Public Property ExecId As Long
        Get
            Return _ExecId
        End Get
        Set(ByVal Value As Long)
            _ExecId = Value
        End Set
    End Property

    Private _JobStartTime As System.DateTime
    ''' <summary>
    ''' Gets or sets the starttime of the associated job step.
    ''' </summary>
    ''' <remarks>Used as part of the unique key to disambiguate between different executions of the same step on the same server.</remarks>
    Public Property JobStartTime As System.DateTime
        Get
            Return _JobStartTime
        End Get
        Set(ByVal value As System.DateTime)
            _JobStartTime = value
        End Set
    End Property

    Private _ItemKey As String
    ''' <summary>
    ''' Gets a string key that is unique per ServerName, RuleSetID combination 
    ''' </summary>
    ''' <remarks> Calculated expression based on ServerName and RuleSetId - returns "SERVERNAME|RULESETID" unless 
    ''' there is no RuleSetId associated with this schedule (for non-MELRADEX schedules like housekeeping), in which case this
    ''' property uses the ScheduleId instead ("SERVERNAME|SCHEDULEID").  </remarks>
    Public ReadOnly Property ItemKey() As String
        Get
            ' The key is built once, on first read, and then cached, so later changes to
            ' ServerName, RuleSetId or ScheduleId do not change it. Set those before anything
            ' reads ItemKey. A ServerName of Nothing throws here.
            If _ItemKey Is Nothing Then
                ' An empty RuleSetId means there is no ruleset entry, so ScheduleId is used
                ' instead. A real RuleSetId always wins, even if ScheduleId is also set.
                If Me.RuleSetId = Guid.Empty Then
                    ' The server name is upper-cased with invariant rules, so names differing only
                    ' in case give the same key. For example, "sql01" with ScheduleId 42 gives
                    ' "SQL01|42".
                    _ItemKey = Me.ServerName.ToUpperInvariant & "|" & Me.ScheduleId.ToString
                Else
                    _ItemKey = Me.ServerName.ToUpperInvariant & "|" & Me.RuleSetId.ToString
                End If
            End If
            Return _ItemKey
        End Get
    End Property

    ''' <summary>
    ''' Returns a string that describes this schedule for UI Display
    ''' </summary>
    ''' <remarks> Calculated expression based on ServerName and ScheduleName, of the form "[ServerName] ScheduleName" </remarks>
    Public ReadOnly Property DisplayName() As String
        Get
            ' This is recomputed on every read and keeps the server name's original casing. A
            ' Nothing ServerName or ScheduleName formats as empty text, for example "[] Nightly".
            Return String.Format("[{0}] {1}", Me.ServerName, Me.ScheduleName)
        End Get
    End Property

End Class

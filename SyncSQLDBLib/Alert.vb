''' <summary>
''' Holds one alert event record as plain properties covering its type, severity, timing, location,
''' error code and resolution state, with no logic linking any of them.
''' </summary>
Public Class Alert

    Private _AlertId As Integer

    Public Property AlertId() As Integer
        Get
            Return _AlertId
        End Get
        Set
            _AlertId = Value
        End Set
    End Property

    ''' <summary>
    ''' AlertType and EventCategory are Short, and EventSeverity is Byte (0 to 255); no enumeration
    ''' constrains them, so any value in the type's range is accepted.
    ''' </summary>
    Private _AlertType As Short

    Public Property AlertType() As Short
        Get
            Return _AlertType
        End Get
        Set
            _AlertType = Value
        End Set
    End Property

    Private _DestRootId As Integer

    Public Property DestRootId() As Integer
        Get
            Return _DestRootId
        End Get
        Set
            _DestRootId = Value
        End Set
    End Property

    Private _DisplayPath As String

    Public Property DisplayPath() As String
        Get
            Return _DisplayPath
        End Get
        Set
            _DisplayPath = Value
        End Set
    End Property

    Private _EventCategory As Short

    Public Property EventCategory() As Short
        Get
            Return _EventCategory
        End Get
        Set
            _EventCategory = Value
        End Set
    End Property

    Private _EventSeverity As Byte

    Public Property EventSeverity() As Byte
        Get
            Return _EventSeverity
        End Get
        Set
            _EventSeverity = Value
        End Set
    End Property

    ''' <summary>
    ''' EventTime and ReportTime are separate Date values; nothing here requires ReportTime to be at
    ''' or after EventTime, and both return Date's default until set.
    ''' </summary>
    Private _EventTime As Date

    Public Property EventTime() As Date
        Get
            Return _EventTime
        End Get
        Set
            _EventTime = Value
        End Set
    End Property

    ''' <summary>
    ''' FileName and DisplayPath are independent strings that start as Nothing; neither is derived
    ''' from the other.
    ''' </summary>
    Private _FileName As String

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set
            _FileName = Value
        End Set
    End Property

    Private _Flags As Integer

    Public Property Flags() As Integer
        Get
            Return _Flags
        End Get
        Set
            _Flags = Value
        End Set
    End Property

    ''' <summary>
    ''' IsResolved starts False and is not tied to ResolvedByUser, so an alert can be marked
    ''' resolved with no user name, or carry a name while still unresolved.
    ''' </summary>
    Private _IsResolved As Boolean

    Public Property IsResolved() As Boolean
        Get
            Return _IsResolved
        End Get
        Set
            _IsResolved = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a raw Integer; this class does not interpret or format the code.
    ''' </summary>
    Private _LastError As Integer

    Public Property LastError() As Integer
        Get
            Return _LastError
        End Get
        Set
            _LastError = Value
        End Set
    End Property

    Private _Message As String

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set
            _Message = Value
        End Set
    End Property

    ''' <summary>
    ''' NodeId, RelationId, ScheduleId, SourceRootId and DestRootId are bare integer keys with no
    ''' object references; each is 0 on a new instance, and nothing checks that the referenced
    ''' records exist.
    ''' </summary>
    Private _NodeId As Integer

    Public Property NodeId() As Integer
        Get
            Return _NodeId
        End Get
        Set
            _NodeId = Value
        End Set
    End Property

    Private _RelationId As Integer

    Public Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
        Set
            _RelationId = Value
        End Set
    End Property

    Private _ReportTime As Date

    Public Property ReportTime() As Date
        Get
            Return _ReportTime
        End Get
        Set
            _ReportTime = Value
        End Set
    End Property

    Private _ResolvedByUser As String

    Public Property ResolvedByUser() As String
        Get
            Return _ResolvedByUser
        End Get
        Set
            _ResolvedByUser = Value
        End Set
    End Property

    Private _ScheduleId As Integer

    Public Property ScheduleId() As Integer
        Get
            Return _ScheduleId
        End Get
        Set
            _ScheduleId = Value
        End Set
    End Property

    Private _SourceRootId As Integer

    Public Property SourceRootId() As Integer
        Get
            Return _SourceRootId
        End Get
        Set
            _SourceRootId = Value
        End Set
    End Property

End Class

''' <summary>
''' Holds one filter attached to an alert definition, pairing a filter type and value with relation
''' and schedule keys, all as plain stored values.
''' </summary>
Public Class AlertFilter

    ''' <summary>
    ''' Matches AlertDefn.AlertDefnId by type only; there is no AlertDefn reference, so changing a
    ''' definition's id does not update this value on filters already in memory.
    ''' </summary>
    Private _AlertDefnId As String

    Public Property AlertDefnId() As String
        Get
            Return _AlertDefnId
        End Get
        Set
            _AlertDefnId = Value
        End Set
    End Property

    Private _AlertFilterId As String

    Public Property AlertFilterId() As String
        Get
            Return _AlertFilterId
        End Get
        Set
            _AlertFilterId = Value
        End Set
    End Property

    Private _AlterDate As Date

    Public Property AlterDate() As Date
        Get
            Return _AlterDate
        End Get
        Set
            _AlterDate = Value
        End Set
    End Property

    Private _AlterUser As String

    Public Property AlterUser() As String
        Get
            Return _AlterUser
        End Get
        Set
            _AlterUser = Value
        End Set
    End Property

    ''' <summary>
    ''' FilterType and FilterValue are both Short, so each ranges from -32768 to 32767; which
    ''' FilterValue values are meaningful for a given FilterType is not checked here.
    ''' </summary>
    Private _FilterType As Short

    Public Property FilterType() As Short
        Get
            Return _FilterType
        End Get
        Set
            _FilterType = Value
        End Set
    End Property

    Private _FilterValue As Short

    Public Property FilterValue() As Short
        Get
            Return _FilterValue
        End Get
        Set
            _FilterValue = Value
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
    ''' RelationId and ScheduleId are Integer rather than nullable, so "not set" reads as 0 and
    ''' cannot be told apart from a stored 0.
    ''' </summary>
    Private _RelationId As Integer

    Public Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
        Set
            _RelationId = Value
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

End Class

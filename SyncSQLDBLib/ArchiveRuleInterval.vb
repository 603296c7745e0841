''' <summary>
''' Holds one interval of an archive rule, giving an interval end and a maximum version count, and
''' refers back to its rule both by a nullable id and by an object reference.
''' </summary>
Public Class ArchiveRuleInterval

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
    ''' Nullable, unlike the non-nullable ArchiveRule.ArchiveRuleId, so an interval can exist with
    ''' no rule id at all; Nothing here is distinct from every Guid value.
    ''' </summary>
    Private _ArchiveRuleId As Guid?

    Public Property ArchiveRuleId() As Guid?
        Get
            Return _ArchiveRuleId
        End Get
        Set
            _ArchiveRuleId = Value
        End Set
    End Property

    Private _ArchiveRuleIntervalId As String

    Public Property ArchiveRuleIntervalId() As String
        Get
            Return _ArchiveRuleIntervalId
        End Get
        Set
            _ArchiveRuleIntervalId = Value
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
    ''' A Double with no ordering rule across intervals; nothing here keeps the intervals of one
    ''' rule sorted or non-overlapping by IntervalEnd.
    ''' </summary>
    Private _IntervalEnd As Double

    Public Property IntervalEnd() As Double
        Get
            Return _IntervalEnd
        End Get
        Set
            _IntervalEnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including 0 or negative.
    ''' </summary>
    Private _MaxVersions As Integer

    Public Property MaxVersions() As Integer
        Get
            Return _MaxVersions
        End Get
        Set
            _MaxVersions = Value
        End Set
    End Property


    Private _ArchiveRule As ArchiveRule

    ''' <summary>
    ''' Setting this reference does not update ArchiveRuleId or add the interval to the rule's
    ''' ArchiveRuleIntervals, so callers must keep all three in step themselves.
    ''' </summary>
    Public Overridable Property ArchiveRule() As ArchiveRule
        Get
            Return _ArchiveRule
        End Get
        Set
            _ArchiveRule = Value
        End Set
    End Property


End Class

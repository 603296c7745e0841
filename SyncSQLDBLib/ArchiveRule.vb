''' <summary>
''' Holds an archive rule with its retention and recent-version settings, and owns a collection of
''' ArchiveRuleInterval objects that the constructor creates empty.
''' </summary>
Public Class ArchiveRule

    ''' <summary>
    ''' Creating the HashSet here lets callers Add intervals straight away without a null check;
    ''' since ArchiveRuleInterval does not override Equals, the same instance added twice is stored
    ''' once, while two instances with equal fields are both kept.
    ''' </summary>
    Public Sub New()
        Me.ArchiveRuleIntervals = New HashSet(Of ArchiveRuleInterval)
    End Sub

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
    ''' Stored as a Double with no unit conversion or bound check here.
    ''' </summary>
    Private _ArchiveRetention As Double

    Public Property ArchiveRetention() As Double
        Get
            Return _ArchiveRetention
        End Get
        Set
            _ArchiveRetention = Value
        End Set
    End Property

    Private _ArchiveRuleId As Guid

    Public Property ArchiveRuleId() As Guid
        Get
            Return _ArchiveRuleId
        End Get
        Set
            _ArchiveRuleId = Value
        End Set
    End Property

    Private _ArchiveRuleName As String

    Public Property ArchiveRuleName() As String
        Get
            Return _ArchiveRuleName
        End Get
        Set
            _ArchiveRuleName = Value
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
    ''' No lower bound is applied, so 0 or a negative count is stored as given.
    ''' </summary>
    Private _RecentVersions As Integer

    Public Property RecentVersions() As Integer
        Get
            Return _RecentVersions
        End Get
        Set
            _RecentVersions = Value
        End Set
    End Property

    Private _ArchiveRuleIntervals As ICollection(Of ArchiveRuleInterval)

    ''' <summary>
    ''' The setter accepts Nothing, which would replace the constructor's empty set, so later Add
    ''' calls would throw NullReferenceException; adding an interval here also does not set that
    ''' interval's ArchiveRule or ArchiveRuleId.
    ''' </summary>
    Public Overridable Property ArchiveRuleIntervals() As ICollection(Of ArchiveRuleInterval)
        Get
            Return _ArchiveRuleIntervals
        End Get
        Set
            _ArchiveRuleIntervals = Value
        End Set
    End Property

End Class

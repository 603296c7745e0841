''' <summary>
''' Holds a desktop folder record with a name, description and parent link, and owns sets of
''' RelationRoot and Schedule objects that the constructor creates empty.
''' </summary>
Public Class DesktopFolder

    ''' <summary>
    ''' Both sets start empty so callers can add items at once; because they are HashSets of
    ''' references, duplicates are judged by instance identity unless those types define their own
    ''' equality.
    ''' </summary>
    Public Sub New()
        Me.RelationRoots = New HashSet(Of RelationRoot)
        Me.Schedules = New HashSet(Of Schedule)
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

    Private _DesktopFolderId As Integer

    Public Property DesktopFolderId() As Integer
        Get
            Return _DesktopFolderId
        End Get
        Set
            _DesktopFolderId = Value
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

    Private _FolderDescription As String

    Public Property FolderDescription() As String
        Get
            Return _FolderDescription
        End Get
        Set
            _FolderDescription = Value
        End Set
    End Property

    Private _FolderName As String

    Public Property FolderName() As String
        Get
            Return _FolderName
        End Get
        Set
            _FolderName = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; the class never increments or otherwise derives this value.
    ''' </summary>
    Private _NextSecurityId As Integer

    Public Property NextSecurityId() As Integer
        Get
            Return _NextSecurityId
        End Get
        Set
            _NextSecurityId = Value
        End Set
    End Property

    ''' <summary>
    ''' The only auto-implemented property here, and nullable: Nothing means no parent id is set.
    ''' The parent is known only by id, with no folder reference, so nothing here prevents a folder
    ''' from naming itself as its parent.
    ''' </summary>
    Public Property ParentDesktopFolderId() As Integer?

    Private _RelationRoots As ICollection(Of RelationRoot)

    Public Overridable Property RelationRoots() As ICollection(Of RelationRoot)
        Get
            Return _RelationRoots
        End Get
        Set
            _RelationRoots = Value
        End Set
    End Property

    Private _Schedules As ICollection(Of Schedule)

    ''' <summary>
    ''' As with RelationRoots, the setter accepts any collection or Nothing, replacing the set the
    ''' constructor created.
    ''' </summary>
    Public Overridable Property Schedules() As ICollection(Of Schedule)
        Get
            Return _Schedules
        End Get
        Set
            _Schedules = Value
        End Set
    End Property


End Class

' Holds one rule's column values as auto-implemented properties with no validation or logic, so
' each value is stored exactly as assigned. The numeric RelationId and the RelationRoot reference
' are independent, so setting one does not update the other.
Partial Public Class RelationRule

    ''' <summary>
    ''' This Date is not nullable, so if it is never set it reads as Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    public Property AlterDate As Date
    Public Property AlterUser As String
    ''' <summary>
    ''' If never set, this reads as Guid.Empty.
    ''' </summary>
    public Property ArchiveRuleId As Guid
    public Property DateHigh As Date
    public Property DateLow As Date
    public Property DateRelative As Boolean
    public Property DeleteFileSize As Decimal
    public Property DoSubs As Boolean
    public Property ExcludeAttr As Integer
    public Property FileMask As String
    public Property FilterFileSize As Decimal
    public Property Flags As Integer
    public Property Flags2 As Integer
    public Property FolderExcludeAttr As Integer
    public Property FolderForceAttrOff As Integer
    public Property FolderForceAttrOn As Integer
    public Property FolderIncludeAttr As Integer
    public Property ForceAttrOff As Integer
    public Property ForceAttrOn As Integer
    public Property IncludeAttr As Integer
    public Property Method As Short
    public Property MigratedUserPassword As String
    public Property NewGroupName As String
    public Property NewShareName As String
    public Property NewUserName As String
    public Property PriorityAdjust As Short
    public Property RelationId As Integer
    public Property RestoreDate As Date
    public Property RetryBusyCount As Short
    public Property RetryBusyWait As Double
    public Property RuleNumber As Short
    public Property SaveHistory As Boolean
    public Property SubDir As String
    ''' <summary>
    ''' This is the only Overridable member, so a derived class can replace its get and set.
    ''' </summary>
    public Overridable Property RelationRoot As RelationRoot

End Class

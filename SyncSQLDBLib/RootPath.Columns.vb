' Holds one root path's column values as auto-implemented properties with no logic or checks.
' Unlike RelationRule, its date fields and a few others are Nullable, so Nothing can mark an unset
' value apart from a real one. RelationRoot is the only Overridable member and is not kept in step
' with RelationId.
Partial Public Class RootPath

    public Property AgentId As Integer
    public Property AlertDefnId As String
    public Property AlertFilter As Integer
    ''' <summary>
    ''' This is Nothing when unset, so check HasValue before reading Value, which throws
    ''' InvalidOperationException when there is no value.
    ''' </summary>
    public Property AlterDate As Nullable(Of Date)
    public Property AlterUser As String
    public Property AltRootPath As String
    public Property BackupRetention As Integer
    public Property BackupRootPathId As Integer
    public Property ConnectionName As String
    public Property ConnectionName2 As String
    public Property DateChecked As Nullable(Of Date)
    public Property EnableMonitoring As Boolean
    public Property Flags As Integer
    public Property FtpProfileID As Integer
    public Property FtpRegister1 As String
    public Property FtpRegister2 As String
    public Property IsBackupRoot As Boolean
    public Property IsSource As Boolean
    public Property LastBackupPurgeDate As Nullable(Of Date)
    public Property LastVolumeName As String
    public Property LastVolumeSerial As Nullable(Of Integer)
    public Property PriorityAdjust As Short
    public Property RelationId As Integer
    public Property RootNumber As Short
    Public Property RootPathId As Guid
    Public Property Path As String
    public Property Security As Integer
    public Property ServerId As Integer
    Public Property SQLDatabase As String
    Public Property SQLInstance As String
    public Property StorageType As Nullable(Of Short)
    public Property ZoneAdj As Short
    public Overridable Property RelationRoot As RelationRoot

End Class

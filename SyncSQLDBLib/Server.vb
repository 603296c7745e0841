' Holds one server record as plain properties: agent and database settings, certificate lookup
' values, network and storage types, throughput limits, version numbers and audit fields. Its only
' logic is the constructor, which starts AgentConfigs as an empty set so that related AgentConfig
' items can be added at once.
Imports WelreRix

Public Class Server
    Property AgentOptions As Integer
    Property AgentReg1 As String
    Property AgentReg2 As String
    Property AgentTracePath As String
    Property AlterDate As Date
    Property AlterUser As String
    Property CertFindType As Integer
    Property CertMatchValue As String
    Property ClientId As String
    Property DateChecked As Date
    Property DBReg1 As String
    Property DBReg2 As String
    Property DomainName As String
    Property Flags As Integer
    Property HasScheduler As Boolean
    Property IsEnabled As Boolean
    ''' <summary>
    ''' LicensedUse, MonitorId, ProductUse and SchedBusyProcessId are Integer? and can be Nothing,
    ''' while the other numeric properties default to zero.
    ''' </summary>
    Property LicensedUse As Integer?
    Property MaxDiskBusy As Single
    Property MaxFileCopies As Short
    Property MonitorId As Integer?
    Property NetSubType As Integer
    Property NetType As Short
    Property PriorityAdjust As Short
    Property ProductUse As Integer?
    Property Provider As String
    Property SchedBusyProcessId As Integer?
    Property Security As String
    Property Security2 As Integer
    Property SendIPAddress As String
    Property ServerId As Integer
    Property ServerName As String
    Property ServiceConfigFlags As Integer
    Property ServiceVersion As String
    Property SID As String
    Property StorageAccessName As String
    Property StorageType As Short
    Property SV_Flags As Integer
    Property SV_Type As Integer
    Property SystemLimitBytesPerMS As Single
    Property SystemLimitPercentOfNet As Single
    Property VersionMajor As Integer
    Property VersionMinor As Integer
    Property TimeoutSeconds As Short

    Overridable Property AgentConfigs As ICollection(Of AgentConfig)

    Sub New()
        MyBase.New
        ' Starting with an empty HashSet keeps the collection from being Nothing after
        ' construction, and adding an AgentConfig equal to one already held keeps a single entry.
        Me.AgentConfigs = New HashSet(Of AgentConfig)
    End Sub


End Class

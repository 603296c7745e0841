Imports System.Runtime.Serialization

' What an agent reports of a server (019 QuaroTo keeps one
' per server item and refreshes it from the agent): the fields of Windows' SERVER_INFO_101 with
' the account SID and an error code.
<DataContract()> Public Structure ServerInfo
    <Flags> Public Enum MELRADEXServerInfoFlags As Integer
        None = 0
        Server = 1
    End Enum
    <DataMember()> Public ServerName As String
    <DataMember()> Public PlatformID As Integer
    <DataMember()> Public SV_Type As Integer
    <DataMember()> Public VersionMajor As Integer
    <DataMember()> Public VersionMinor As Integer
    <DataMember()> Public Comment As String
    <DataMember()> Public DomainName As String
    <DataMember()> Public Provider As String
    <DataMember()> Public ProviderVersion As String
    <DataMember()> Public NetType As Integer
    <DataMember()> Public SID As String
    <DataMember()> Public SIDNameUse As Integer
    <DataMember()> Public Flags As Integer
    <DataMember()> Public ErrorCode As Integer
End Structure

' Contract types that the services and their callers name (the members of MELRADEXCredentials and
' MELRADEXSerialized lie in the files beside this one), and the file versions of a browse.





<DataContract()> Public Class MELRADEXCredentials
End Class



<DataContract()> Public Class JrnlQueueItem
End Class

<DataContract()> Partial Public Class MELRADEXSerialized
End Class

''' <summary>One version of a file in an archive folder (the worker lists them for a browse).</summary>
<DataContract()> Public Class FileVersion
    <DataMember()> Public FileName As String
    <DataMember()> Public RootPathId As Guid
    <DataMember()> Public VersionNumber As Integer
    <DataMember()> Public ArchiveType As Integer
    <DataMember()> Public FileSize As Long
    <DataMember()> Public FileAttributes As Integer
    <DataMember()> Public CreateDate As DateTime
    <DataMember()> Public ModDate As DateTime
End Class

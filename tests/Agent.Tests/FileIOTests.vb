Imports System.Collections
Imports System.IO
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports Xunit

''' <summary>
''' The agent's file-IO service as the worker uses it: the agent started as its service start runs
''' it (behind the signature check, as AgentTests does), a set of this computer connected to it on
''' the configured 127.0.0.1 port, and file tasks sent through its ComServiceItem. The service
''' reaches files through kernel32 (the Windows API stand-in), so the requests name this machine's
''' folders as Windows paths on drive C:, which the stand-in's rule maps back.
''' </summary>
Public Class FileIOTests
    Implements IDisposable

    Private ReadOnly m_Agent As SyncEndpointAgent.SyncEndpointAgent
    Private ReadOnly m_Client As ComServiceSet
    Private ReadOnly m_Folder As String

    Public Sub New()
        m_Agent = AgentTests.NewAgent()
        AgentTests.WriteConfig()
        Assert.Null(AgentTests.Invoke(m_Agent, "OnStart", New Object() {New String() {}}))
        m_Client = New ComServiceSet(cMELRADEX, New MELRADEXComConfig(cMELRADEX)) With {.MinTimeOutForRequest = 30, .JobId = Guid.NewGuid, .JobDisplayId = "FileIOTests"}
        Dim ex As MELRADEXException = Nothing
        Assert.True(Service.FileIOConnectToService(ex), If(ex Is Nothing, "", ex.ToString))
        UseCallersIdentity()
        m_Folder = Path.Combine(Path.GetTempPath(), "FileIOTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(m_Folder)
    End Sub

    ''' <summary>
    ''' The job's file tasks run as its caller's Windows identity (the service's UseWindowsCredential
    ''' path; logging on with the agent credentials is advapi32's LogonUser, Windows only). The
    ''' service takes that identity from the connection's Windows security, which the NetTcp binding
    ''' without security does not carry: the test gives the job this process's identity, as the
    ''' connect would (Mono impersonates it where the process runs as root).
    ''' </summary>
    Private Sub UseCallersIdentity()
        Dim ServiceType As Type = GetType(SyncEndpointAgent.SyncEndpointAgent).Assembly.GetReferencedAssemblies.
            Where(Function(a) a.Name = "ZenlaLor").Select(Function(a) Reflection.Assembly.Load(a).GetType("ZenlaLor.FileIOService")).First
        Dim Service As Object = ServiceType.GetField("cFileIOService", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim JobStates As IDictionary = CType(ServiceType.GetField("m_JobStates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Service), IDictionary)
        Dim JobState As Object = JobStates(m_Client.JobId)
        JobState.GetType.GetField("UseWindowsCredential").SetValue(JobState, True)
        JobState.GetType.GetField("WinId").SetValue(JobState, Security.Principal.WindowsIdentity.GetCurrent())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.FileIODropConnection()
        AgentTests.Invoke(m_Agent, "OnStop")
    End Sub

    Private ReadOnly Property Service As ComServiceItem
        Get
            Return m_Client.LocalServiceItem
        End Get
    End Property

    ''' <summary>A folder of this machine as a Windows path on drive C:.</summary>
    Private Shared Function WinPath(LocalPath As String) As String
        Return "C:" & LocalPath.Replace("/"c, "\"c)
    End Function

    Private Function NewFolder(Name As String) As String
        Return Directory.CreateDirectory(Path.Combine(m_Folder, Name)).FullName
    End Function

    ''' <summary>A path of a request to this computer's service, in the state the worker sends (Pending).</summary>
    Private Function NewPath(Idx As Integer, Folder As String, FileName As String, IsSource As Boolean) As ActionPath
        Return New ActionPath With {.IdxPath = Idx, .IsSourcePath = IsSource, .RootPath = WinPath(Folder), .FileName = FileName,
                                    .ComServerName = Service.ComServerName, .ComServiceAccessName = Service.AccessName, .ServerName = Service.ComServerName,
                                    .ActionResult = ActionPath.ActionResults.Pending, .SuperOpenParams = New MELRADEXFileRequest2, .CopyStats = New CopyStats}
    End Function

    ''' <summary>A request of this set's job to this computer's service, sent and waited for as the worker does.</summary>
    Private Function Send(Action As FileTaskRequest.ActionRequests, SourcePathIdx As Integer, FileName As String, ParamArray Paths As ActionPath()) As FileTaskRequest
        Dim Request As New FileTaskRequest With {.RequestId = Guid.NewGuid, .FileAction = Action, .JobId = m_Client.JobId, .JobDisplayId = m_Client.JobDisplayId,
                                                 .ComServerName = Service.ComServerName, .ComServiceAccessName = Service.AccessName,
                                                 .PrimaryFileName = FileName, .Subfolder = "", .SourcePathIdx = SourcePathIdx, .ActionPaths = Paths}
        Dim Done As FileTaskRequest = Service.FileIOFileTaskRequest(Request, True, 60000)
        Assert.NotSame(Request, Done)
        Return Done
    End Function

    <Fact>
    Public Sub StatusAndPathInfo()
        Assert.NotNull(Service.GetIOServiceStatus())

        ' The PathInfo request is dispatched to ProcessPathInfo (issue 14).
        Dim IsLocal As Boolean
        Dim ex As MELRADEXException = Nothing
        Dim Info = Service.GetFilePathInfo(WinPath(m_Folder), IsLocal, False, False, 0, 0, "", 0, "", "", ex)
        Assert.True(ex Is Nothing, If(ex Is Nothing, "", ex.ToString))
        Assert.True(IsLocal)
        Assert.False(Info.IsEncrypted)
        Assert.Null(Service.GetFilePathInfo(WinPath(Path.Combine(m_Folder, "missing")), IsLocal, False, False, 0, 0, "", 0, "", "", ex))
        Assert.Contains(ex.ErrNumber, {-2, -3})
    End Sub

    <Fact>
    Public Sub CopiesTwoFilesBetweenTwoFolders()
        Dim Source = NewFolder("src"), Dest = NewFolder("dst")
        Dim Random As New Random(14)
        For Each Name In {"a.bin", "b.txt"}
            Dim Bytes(100000 + Name.Length * 777) As Byte
            Random.NextBytes(Bytes)
            File.WriteAllBytes(Path.Combine(Source, Name), Bytes)
            File.SetLastWriteTimeUtc(Path.Combine(Source, Name), New Date(2020, 5, 17, 8, 30, 12, DateTimeKind.Utc))
            Dim Info As New FileInfo(Path.Combine(Source, Name))
            Dim SourcePath = NewPath(0, Source, Name, True), DestPath = NewPath(1, Dest, Name, False)
            SourcePath.SuperOpenParams.CurFileSize = Info.Length
            SourcePath.SuperOpenParams.CurLastWriteTime = Info.LastWriteTimeUtc.ToFileTimeUtc
            DestPath.SuperOpenParams.NewFileSize = Info.Length
            DestPath.SuperOpenParams.NewLastWriteTime = Info.LastWriteTimeUtc.ToFileTimeUtc
            Dim Done = Send(FileTaskRequest.ActionRequests.CopyFile_Dest, 0, Name, SourcePath, DestPath)
            Assert.True(Done.ex Is Nothing, If(Done.ex Is Nothing, "", Done.ex.ToString))
            ' The copy's own report: the destination added, as an informational event on its path.
            Assert.Equal(ActionPath.ActionResults.Complete_True, Done.ActionPaths(1).ActionResult)
            Assert.Equal(MELRADEXCommon.EventSeverity.Info, Done.ActionPaths(1).ResultEx.EventSeverity)
            Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Dest, Name)))
            Assert.Equal(Info.LastWriteTimeUtc, File.GetLastWriteTimeUtc(Path.Combine(Dest, Name)))
        Next
    End Sub
End Class

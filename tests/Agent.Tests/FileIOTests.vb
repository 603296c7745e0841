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

    ''' <summary>The agent's file-IO service (a Friend class of ZenlaLor), its running instance and its fields, reached by reflection.</summary>
    Private Shared ReadOnly FileIOServiceType As Type = GetType(SyncEndpointAgent.SyncEndpointAgent).Assembly.GetReferencedAssemblies.
        Where(Function(a) a.Name = "ZenlaLor").Select(Function(a) Reflection.Assembly.Load(a).GetType("ZenlaLor.FileIOService")).First

    Private Shared Function FileIOServiceInstance() As Object
        Return FileIOServiceType.GetField("cFileIOService", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Shared Function FileIOServiceField(Name As String) As Object
        Return FileIOServiceType.GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(FileIOServiceInstance())
    End Function

    ''' <summary>
    ''' The job's file tasks run as its caller's Windows identity (the service's UseWindowsCredential
    ''' path; logging on with the agent credentials is advapi32's LogonUser, Windows only). The
    ''' service takes that identity from the connection's Windows security, which the NetTcp binding
    ''' without security does not carry: the test gives the job this process's identity, as the
    ''' connect would (Mono impersonates it where the process runs as root).
    ''' </summary>
    Private Sub UseCallersIdentity()
        Dim JobState As Object = CType(FileIOServiceField("m_JobStates"), IDictionary)(m_Client.JobId)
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
    Private Function Send(Action As FileTaskRequest.ActionRequests, SourcePathIdx As Integer, FileName As String, IsFolder As Boolean, ParamArray Paths As ActionPath()) As FileTaskRequest
        Return Send(Action, 0, SourcePathIdx, FileName, IsFolder, Paths)
    End Function

    Private Function Send(Action As FileTaskRequest.ActionRequests, Flags As FileTaskRequest.RequestFlags, SourcePathIdx As Integer, FileName As String, IsFolder As Boolean, ParamArray Paths As ActionPath()) As FileTaskRequest
        Dim Request As New FileTaskRequest With {.RequestId = Guid.NewGuid, .FileAction = Action, .Flags = Flags, .JobId = m_Client.JobId, .JobDisplayId = m_Client.JobDisplayId,
                                                 .ComServerName = Service.ComServerName, .ComServiceAccessName = Service.AccessName,
                                                 .PrimaryFileName = FileName, .Subfolder = "", .IsFolder = IsFolder, .SourcePathIdx = SourcePathIdx, .ActionPaths = Paths}
        Dim Done As FileTaskRequest = Service.FileIOFileTaskRequest(Request, True, 60000)
        Assert.NotSame(Request, Done)
        Return Done
    End Function

    <Fact>
    Public Sub StatusAndPathInfo()
        Assert.NotNull(Service.GetIOServiceStatus())

        ' The PathInfo request is dispatched to ProcessPathInfo.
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
            Dim Done = Send(FileTaskRequest.ActionRequests.CopyFile_Dest, 0, Name, False, SourcePath, DestPath)
            Assert.True(Done.ex Is Nothing, If(Done.ex Is Nothing, "", Done.ex.ToString))
            ' The copy's own report: the destination added, as an informational event on its path.
            Assert.Equal(ActionPath.ActionResults.Complete_True, Done.ActionPaths(1).ActionResult)
            Assert.Equal(MELRADEXCommon.EventSeverity.Info, Done.ActionPaths(1).ResultEx.EventSeverity)
            Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Dest, Name)))
            Assert.Equal(Info.LastWriteTimeUtc, File.GetLastWriteTimeUtc(Path.Combine(Dest, Name)))
        Next
    End Sub

    <Fact>
    Public Sub CopyToAPathThatMayOverwriteReadOnlyFilesWritesIt()
        Dim Source = NewFolder("src"), Dest = NewFolder("dst")
        Dim Bytes(70000) As Byte
        Call New Random(33).NextBytes(Bytes)
        File.WriteAllBytes(Path.Combine(Source, "c.bin"), Bytes)
        File.WriteAllText(Path.Combine(Dest, "c.bin"), "old")
        Dim SourcePath = NewPath(0, Source, "c.bin", True), DestPath = NewPath(1, Dest, "c.bin", False)
        SourcePath.SuperOpenParams.CurFileSize = Bytes.Length
        DestPath.SuperOpenParams.NewFileSize = Bytes.Length
        ' The destination's own open flags allow read-only files to be overwritten: it is still opened for writing.
        DestPath.OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.Overwrite_Read_Only_Files
        Dim Done = Send(FileTaskRequest.ActionRequests.CopyFile_Dest, 0, "c.bin", False, SourcePath, DestPath)
        Assert.Equal(ActionPath.ActionResults.Complete_True, Done.ActionPaths(1).ActionResult)
        Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Dest, "c.bin")))
    End Sub

    <Fact>
    Public Sub CompareReportsEachDestinationAndLeavesItAsItWas()
        Dim Source = NewFolder("src"), Dest = NewFolder("dst")
        File.WriteAllText(Path.Combine(Source, "report.txt"), "the report of May")
        ' A compare needs the source to itself (SourceFileIsLocked). Its verdict on each destination
        ' is the path's event, and the result that event gives (Info: Complete_True, Warning: Fatal_FTPError).
        For Each Report In {"the report of May", "the report of June"}
            File.WriteAllText(Path.Combine(Dest, "report.txt"), Report)
            Dim SourcePath = NewPath(0, Source, "report.txt", True)
            SourcePath.SuperOpenParams.CurFileSize = New FileInfo(Path.Combine(Source, "report.txt")).Length
            Dim Done = Send(FileTaskRequest.ActionRequests.Compare_File_Dest, FileTaskRequest.RequestFlags.SourceFileIsLocked, 0, "report.txt", False, SourcePath, NewPath(1, Dest, "report.txt", False))
            Assert.True(Done.ex Is Nothing, If(Done.ex Is Nothing, "", Done.ex.ToString))
            Dim Result = Done.ActionPaths(1)
            Assert.NotNull(Result.ResultEx)
            If Report.EndsWith("May") Then
                Assert.Equal(ActionPath.ActionResults.Complete_True, Result.ActionResult)
                Assert.Equal(MELRADEXCommon.EventSeverity.Info, Result.ResultEx.EventSeverity)
                Assert.Contains("Destination matches source.", Result.ResultEx.Message)
            Else
                Assert.Equal(ActionPath.ActionResults.Fatal_FTPError, Result.ActionResult)
                Assert.Equal(MELRADEXCommon.EventSeverity.Warning, Result.ResultEx.EventSeverity)
                Assert.Contains("Destination data does not match source data.", Result.ResultEx.Message)
            End If
            ' The compare only reads its destination.
            Assert.Equal(Report, File.ReadAllText(Path.Combine(Dest, "report.txt")))
        Next
    End Sub

    <Fact>
    Public Sub ListsAFolderReadsItsVolumeMakesAFolderRenamesAndDeletesAFile()
        Dim Folder = NewFolder("work")
        File.WriteAllText(Path.Combine(Folder, "one.txt"), "one")
        File.WriteAllText(Path.Combine(Folder, "two.txt"), "two")
        Dim ex As MELRADEXException = Nothing

        Dim Listing = Service.FindDataRequest(New MELRADEXFindData With {.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.FindFirst,
                                                                        .SearchPath = New MELRADEXPathInfo(WinPath(Folder) & "\*", False, False), .ServerName = Service.ComServerName}, "", "", ex)
        Assert.True(ex Is Nothing, If(ex Is Nothing, "", ex.ToString))
        Assert.Equal({"one.txt", "two.txt"}, Listing.FindDataMembers.Select(Function(m) m.FileName).Where(Function(n) n <> "." AndAlso n <> "..").OrderBy(Function(n) n))

        ' The service asks for a drive path's volume over the computer's admin share (\\computer\C$\...).
        Dim Volume = Service.GetVolumeInfo(New MELRADEXVolumeInfoData With {.Path = WinPath(Folder)}, "", "", ex)
        Assert.True(ex Is Nothing, If(ex Is Nothing, "", ex.ToString))
        Assert.Equal(0, Volume.ErrorCode)
        Assert.True(Volume.TotalNumberOfFreeBytes > 0)
        ' A drive's root is looked up through .NET's file classes, under the same path rule.
        Assert.Equal(ActionPath.ActionResults.Complete_True, Send(FileTaskRequest.ActionRequests.FolderExists, -1, "", True, NewPath(0, "/", "", False)).ActionPaths(0).ActionResult)

        Done(Send(FileTaskRequest.ActionRequests.Create_File_Dest, -1, "made", True, NewPath(0, Folder, "made", False)))
        Assert.True(Directory.Exists(Path.Combine(Folder, "made")))

        Dim RenamePath = NewPath(0, Folder, "one.txt", False)
        RenamePath.RootPath &= "\"
        RenamePath.NewFileName = "three.txt"
        Done(Send(FileTaskRequest.ActionRequests.Rename_File, -1, "one.txt", False, RenamePath))
        Assert.Equal("one", File.ReadAllText(Path.Combine(Folder, "three.txt")))
        Assert.False(File.Exists(Path.Combine(Folder, "one.txt")))

        Done(Send(FileTaskRequest.ActionRequests.Delete_File, -1, "two.txt", False, NewPath(0, Folder, "two.txt", False)))
        Assert.False(File.Exists(Path.Combine(Folder, "two.txt")))
    End Sub

    <Fact>
    Public Sub AlterOfSeveralFilesTimesSetsEachAndKeepsNoFileItem()
        Dim Folder = NewFolder("alter")
        Dim Stamp As New Date(2019, 3, 4, 5, 6, 7, DateTimeKind.Utc)
        Dim Names = {"one.txt", "two.txt", "three.txt"}
        Dim Paths As New List(Of ActionPath)
        For Each Name In Names
            File.WriteAllText(Path.Combine(Folder, Name), Name)
            Dim AlterPath = NewPath(Paths.Count, Folder, Name, False)
            AlterPath.SuperOpenParams.NewModificationDate = Stamp
            Paths.Add(AlterPath)
        Next
        Dim JobState As Object = CType(FileIOServiceField("m_JobStates"), IDictionary)(m_Client.JobId)
        Dim ItemsBefore As Integer = CInt(JobState.NumActiveFileIOClasses)

        Done(Send(FileTaskRequest.ActionRequests.Alter_File_Dest, -1, Names(0), False, Paths.ToArray))
        For Each Name In Names
            Assert.Equal(Stamp, File.GetLastWriteTimeUtc(Path.Combine(Folder, Name)))
        Next
        ' The file item that each path's times were set through is released with the request.
        Assert.Equal(ItemsBefore, CInt(JobState.NumActiveFileIOClasses))
    End Sub

    ''' <summary>A request the service completed without an error of its own or of a path (events at most informational).</summary>
    Private Shared Sub Done(Request As FileTaskRequest)
        Assert.True(Request.ex Is Nothing, If(Request.ex Is Nothing, "", Request.ex.ToString))
        For Each Path In Request.ActionPaths
            Assert.True(Path.ResultEx Is Nothing OrElse Path.ResultEx.EventSeverity <= MELRADEXCommon.EventSeverity.Info, Path.ActionResult.ToString & " " & If(Path.ResultEx Is Nothing, "", Path.ResultEx.ToString))
        Next
    End Sub

    <Fact>
    Public Sub MissingSourceComesBackWithTheServicesError()
        Dim Source = NewFolder("src"), Dest = NewFolder("dst")
        Dim Done = Send(FileTaskRequest.ActionRequests.CopyFile_Dest, 0, "missing.bin", False, NewPath(0, Source, "missing.bin", True), NewPath(1, Dest, "missing.bin", False))
        Dim SourceResult = Done.ActionPaths(0)
        Assert.NotNull(SourceResult.ResultEx)
        Assert.Contains(SourceResult.ResultEx.ErrNumber, {-2, -3})
        Assert.False(File.Exists(Path.Combine(Dest, "missing.bin")))
    End Sub

    <Fact>
    Public Sub ConfigurationOnlyTestOfAComputerWithoutConfigurationIsRefused()
        ' Options flag 1 (TestConfigurationOnly), as a job sends it: only that the configuration for
        ' the other computer is present is checked; this one has none for it.
        Dim Result = CType(FileIOServiceType.GetMethod("TestOutboundConnection").Invoke(FileIOServiceInstance(), New Object() {Guid.NewGuid, m_Client.JobDisplayId, "NOCONFIGHOST", Guid.Empty,
                                                                                                       CInt(PelneVex.MFTEnums.TestConnection_Options.TestConfigurationOnly)}), MELRADEXExceptionData)
        Assert.NotNull(Result)
        Assert.Equal(1010, Result.ErrNumber)
        Assert.Contains("NOCONFIGHOST", Result.Message)
    End Sub

    <Fact>
    Public Sub JobQueuedForUNCReleaseIsDroppedFromItsConnectionsAtTheNextRequest()
        ' A share connection of this job as ConnectToPath records it, and the job queued for the release of its connections.
        Dim Connection As Object = Activator.CreateInstance(FileIOServiceType.GetNestedType("UNCPathConnection", Reflection.BindingFlags.NonPublic))
        Connection.GetType.GetProperty("PathKey").SetValue(Connection, "\\NOSERVER\SHARE")
        CType(Connection.GetType.GetProperty("JobIds").GetValue(Connection), HashSet(Of Guid)).Add(m_Client.JobId)
        Dim Connections = CType(FileIOServiceField("m_UNCPathConnections"), IDictionary)
        Connections.Add("\\NOSERVER\SHARE", Connection)
        CType(FileIOServiceField("m_JobIdsToReleaseUNCConnections"), HashSet(Of Guid)).Add(m_Client.JobId)
        Done(Send(FileTaskRequest.ActionRequests.Create_File_Dest, -1, "made", True, NewPath(0, NewFolder("work"), "made", False)))
        Assert.False(Connections.Contains("\\NOSERVER\SHARE"))
    End Sub

    ' The Agent tests' FTP server (ftp/start-ftp.sh, which .ci/run starts): its one login, and the folder it serves.
    Private Const FtpPort As Integer = 2121
    Private Shared ReadOnly FtpRoot As String = If(Environment.GetEnvironmentVariable("AGENT_FTP_ROOT"), "/tmp/Agent.ftp")

    ''' <summary>A path in a folder of the FTP server, with the login as the database holds a root's FtpRegister1/2 (their stored form).</summary>
    Private Function NewFtpPath(Idx As Integer, Folder As String, FileName As String, IsSource As Boolean, Optional Password As String = "ftppass") As ActionPath
        Dim FtpPath = NewPath(Idx, "", FileName, IsSource)
        FtpPath.RootPath = "ftp://127.0.0.1\" & Path.GetFileName(Folder)
        FtpPath.IsFTP = True
        FtpPath.FtpProperties = New MELRADEXFtpProperties With {.HostName = "127.0.0.1", .PortNumber = FtpPort, .UsePassive = True, .FtpPathIsAbsolute = True,
            .UserName = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("ftpuser", 1), .UserPassword = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)}
        Return FtpPath
    End Function

    ''' <summary>Copies the file of one path to the other as the worker asks for it, with the source's size and time (from its file on this machine).</summary>
    Private Function Copy(SourcePath As ActionPath, DestPath As ActionPath, SourceFile As String) As FileTaskRequest
        Dim Info As New FileInfo(SourceFile)
        SourcePath.SuperOpenParams.CurFileSize = Info.Length
        SourcePath.SuperOpenParams.CurLastWriteTime = Info.LastWriteTimeUtc.ToFileTimeUtc
        DestPath.SuperOpenParams.NewFileSize = Info.Length
        DestPath.SuperOpenParams.NewLastWriteTime = Info.LastWriteTimeUtc.ToFileTimeUtc
        Return Send(FileTaskRequest.ActionRequests.CopyFile_Dest, 0, SourcePath.FileName, False, SourcePath, DestPath)
    End Function

    <Fact>
    Public Sub FtpRootWithStoredLoginCopiesFilesToTheServerAndBack()
        Dim Source = NewFolder("src"), Back = NewFolder("back"), OnServer = Directory.CreateDirectory(Path.Combine(FtpRoot, Guid.NewGuid.ToString("N"))).FullName
        Dim Bytes(70000) As Byte
        Call New Random(27).NextBytes(Bytes)
        ' The last copy is an empty data.bin over the one on the server.
        For Each Name In {"data.bin", "empty.txt", "data.bin"}
            If Name = "empty.txt" Then Bytes = {}
            File.WriteAllBytes(Path.Combine(Source, Name), Bytes)
            Done(Copy(NewPath(0, Source, Name, True), NewFtpPath(1, OnServer, Name, False), Path.Combine(Source, Name)))
            Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(OnServer, Name)))
            Done(Copy(NewFtpPath(0, OnServer, Name, True), NewPath(1, Back, Name, False), Path.Combine(OnServer, Name)))
            Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Back, Name)))
        Next
    End Sub

    <Fact>
    Public Sub FtpLoginWithAWrongPasswordFailsAlsoAfterAGoodOne()
        Dim Source = NewFolder("src"), OnServer = Directory.CreateDirectory(Path.Combine(FtpRoot, Guid.NewGuid.ToString("N"))).FullName
        File.WriteAllText(Path.Combine(Source, "a.txt"), "a")
        Done(Copy(NewPath(0, Source, "a.txt", True), NewFtpPath(1, OnServer, "a.txt", False), Path.Combine(Source, "a.txt")))
        ' Each try with the wrong password is refused by the server's login, the second as the first:
        ' the destination's error, the request's own none.
        For Each Name In {"b.txt", "c.txt"}
            Dim Request = Copy(NewPath(0, Source, "a.txt", True), NewFtpPath(1, OnServer, Name, False, "wrong"), Path.Combine(Source, "a.txt"))
            Assert.True(Request.ex Is Nothing, If(Request.ex Is Nothing, "", Request.ex.Message))
            Dim Refused = Request.ActionPaths(1)
            Assert.NotEqual(ActionPath.ActionResults.Complete_True, Refused.ActionResult)
            Assert.Contains("Authentication failed", Refused.ResultEx.Message)
            Assert.False(File.Exists(Path.Combine(OnServer, Name)))
        Next
    End Sub

    <Fact>
    Public Sub FtpDeleteOfAMissingFileReportsItsFailure()
        Dim OnServer = Directory.CreateDirectory(Path.Combine(FtpRoot, Guid.NewGuid.ToString("N"))).FullName
        Dim Failed = Send(FileTaskRequest.ActionRequests.Delete_File, -1, "missing.txt", False, NewFtpPath(0, OnServer, "missing.txt", False)).ActionPaths(0)
        ' The server's own refusal (550), as an error of the path.
        Assert.True(Failed.ResultEx IsNot Nothing AndAlso Failed.ResultEx.EventSeverity > MELRADEXCommon.EventSeverity.Info, Failed.ActionResult.ToString)
        Assert.Contains("No such file", Failed.ResultEx.Message)
    End Sub

    ''' <summary>data.bin in a bucket's folder (the root's first part is the bucket), with the S3 emulator's login and a region.</summary>
    Private Function NewS3Path(Idx As Integer, Root As String, IsSource As Boolean) As ActionPath
        Dim S3Path = NewPath(Idx, "", "data.bin", IsSource)
        S3Path.RootPath = Root
        S3Path.StorageType = ActionPath.StorageTypes.S3
        S3Path.PathUserId = "S3RVER"
        S3Path.PathPassword = "S3RVER"
        S3Path.AmazonRegionName = "us-east-1"
        Return S3Path
    End Function

    ''' <summary>
    ''' A file copied to an S3 bucket and back: the Agent tests' S3 emulator (s3/start-s3.sh, which
    ''' .ci/run starts), reached by the AWS SDK through its own variables, with its login and a region.
    ''' </summary>
    <Fact>
    Public Sub S3PathCopiesAFileToTheBucketAndBack()
        Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("AGENT_S3_PORT"), "4568"))
        Environment.SetEnvironmentVariable("AWS_REQUEST_CHECKSUM_CALCULATION", "WHEN_REQUIRED")
        Dim Source = NewFolder("src"), Back = NewFolder("back"), Prefix = Guid.NewGuid.ToString("N")
        Dim Bytes(70000) As Byte
        Call New Random(6).NextBytes(Bytes)
        File.WriteAllBytes(Path.Combine(Source, "data.bin"), Bytes)
        Done(Copy(NewPath(0, Source, "data.bin", True), NewS3Path(1, "agent-tests\" & Prefix, False), Path.Combine(Source, "data.bin")))
        Done(Copy(NewS3Path(0, "agent-tests\" & Prefix, True), NewPath(1, Back, "data.bin", False), Path.Combine(Source, "data.bin")))
        Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Back, "data.bin")))
        ' A put the server refuses (a bucket it has not) is the destination's error, in the server's words.
        Dim Refused = Copy(NewPath(0, Source, "data.bin", True), NewS3Path(1, "missing-bucket\" & Prefix, False), Path.Combine(Source, "data.bin")).ActionPaths(1)
        Assert.NotEqual(ActionPath.ActionResults.Complete_True, Refused.ActionResult)
        Assert.Contains("The specified bucket does not exist", Refused.ResultEx.Message)
    End Sub
End Class

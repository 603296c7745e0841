Imports Xunit
Imports ValnoVel

''' <summary>012 ValnoVel: the wrapper of the outside file-transfer command-line client.</summary>
Public Class FileTransferClientTests

    ''' <summary>The client set up as the file-IO service's BuildClient does (upload, TCP/auto mode).</summary>
    Private Shared Function ServiceClient() As FCClient
        Dim c As New FCClient("files.example")
        With c
            .AutoResume = True
            .CompLevel = 6
            .CompStrategy = 1
            .FileToTransfer = "report 1.txt"
            .LocalWorkingDirectory = "C:\in\"
            .LogLocation = "C:/logs"
            .MaintainLastModified = True
            .Mode = 2
            .NumThreads = 10
            .UserName = "user"
            .Password = "p""w"
            .RemoteDirectory = "out/sub"
            .RemotePort = 8021
            .StartRate = 10000
            .TargetRate = 10000
            .TransferWithTempName = True
            .UseCompression = True
            .VerifyMode = 1
        End With
        Return c
    End Function

    <Fact>
    Public Sub CommandLine_FromSettings()
        Assert.Equal("-host ""files.example"" -port 8021 -file ""report 1.txt"" -bandwidth 10000 -user ""user"" -passwd ""p\""w"" " &
                     "-mode AUTO -numencoders 10 -numFTPStreams 1 -blocksize 2048000 -unitsize 1024 -download -remotedir ""out/sub"" " &
                     "-logloc ""C:/logs"" -congestionControl -startRate 10000 -preserve -localdir ""C:\in\\"" -autoresume -useTempName " &
                     "-connecttimeoutsec 30000 -readtimeoutsec 30000 -readextendedtimeoutsec 1800000 -dotnetapi -compression -compLevel 6 ",
                     ServiceClient().CommandLineArgs)
    End Sub
End Class

Public Class FileTransferRunTests
    ''' <summary>
    ''' A run checks its settings first, then starts the outside client on a thread of its own and
    ''' reports through the hook. The client (java) is kept off the search path, so it cannot start.
    ''' </summary>
    <Fact>
    Public Sub Upload_ChecksSettings_AndReportsAClientThatCannotStart()
        Dim c As New FCClient("files.example")
        c.FileToTransfer = "a.txt"
        Dim ex = Assert.Throws(Of Exception)(Sub() c.Upload(New TransferHook()))
        Assert.StartsWith("Username cannot be blank", ex.Message)

        c.UserName = "user"
        Dim hook As New TransferHook()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", IO.Path.GetTempPath())
        Try
            c.Upload(hook)
            Dim until = Date.Now.AddSeconds(20)
            Do While hook.ErrorCode = 0 AndAlso Date.Now < until
                Threading.Thread.Sleep(50)
            Loop
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
        Assert.Equal(99, hook.ErrorCode)
        Assert.True(hook.TransferError)
        Assert.False(hook.TransferComplete)
        Assert.StartsWith("Java was not detected", hook.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Calls run with a stand-in client (a script named java with the given lines, first on the
    ''' search path) in a new folder, which run is given.
    ''' </summary>
    Private Shared Sub WithStandInClient(script As String, run As Action(Of String))
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "fcclient-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim java = IO.Path.Combine(dir, "java")
        IO.File.WriteAllText(java, "#!/bin/sh" & vbLf & script)
        Diagnostics.Process.Start("chmod", "+x " & java).WaitForExit()
        ' The client starts in the folder of the assembly's code base read as a Windows path: here a
        ' path relative to the current folder, made for the run when it is missing.
        Dim codeBase = GetType(FCClient).Assembly.CodeBase.Replace("file:///", String.Empty)
        Dim top = IO.Path.GetFullPath(codeBase.Split("/"c)(0))
        Dim madeTop = Not IO.Directory.Exists(top)
        IO.Directory.CreateDirectory(New IO.FileInfo(codeBase).DirectoryName)
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", dir & IO.Path.PathSeparator & path)
        Try
            run(dir)
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
            If madeTop Then IO.Directory.Delete(top, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs c in debug mode with a stand-in client that reports SUCCESS and ends a second later;
    ''' returns once the run's debug log is written, with its text.
    ''' </summary>
    Private Shared Function RunWithStandInClient(c As FCClient, hook As TransferHook) As String
        Dim logs As String() = {}
        WithStandInClient("echo SUCCESS" & vbLf & "sleep 1" & vbLf,
            Sub(dir)
                c.Debug = True
                c.LogLocation = IO.Directory.CreateDirectory(IO.Path.Combine(dir, "logs")).FullName
                c.Upload(hook)
                Dim until = Date.Now.AddSeconds(20)
                Do While logs.Length = 0 AndAlso Date.Now < until
                    Threading.Thread.Sleep(50)
                    logs = IO.Directory.GetFiles(dir, "*fcapi*", IO.SearchOption.AllDirectories)
                Loop
            End Sub)
        Threading.Thread.Sleep(200)
        Return IO.File.ReadAllText(logs.Single())
    End Function

    ''' <summary>
    ''' Uploads with a stand-in client of the given lines; returns the run's hook once the run has
    ''' completed or failed (at most 20 seconds).
    ''' </summary>
    Private Shared Function UploadWithStandInClient(script As String) As TransferHook
        Dim c As New FCClient("files.example") With {.FileToTransfer = "a.txt", .UserName = "user"}
        Dim hook As New TransferHook()
        WithStandInClient(script,
            Sub(dir)
                c.Upload(hook)
                Dim until = Date.Now.AddSeconds(20)
                Do Until hook.TransferComplete OrElse hook.ErrorCode <> 0 OrElse Date.Now > until
                    Threading.Thread.Sleep(50)
                Loop
            End Sub)
        Return hook
    End Function

    <Fact>
    Public Sub DebugLog_LeavesOutAPasswordWithASpace()
        Dim c As New FCClient("files.example") With {.FileToTransfer = "a.txt", .UserName = "user", .Password = "secret word"}
        Dim log = RunWithStandInClient(c, New TransferHook())
        Assert.Contains("-host ""files.example""", log)
        Assert.DoesNotContain("word", log)
    End Sub

    <Fact>
    Public Sub SuccessfulRun_KeepsErrorCodeZero()
        Dim c As New FCClient("files.example") With {.FileToTransfer = "a.txt", .UserName = "user"}
        Dim hook As New TransferHook()
        RunWithStandInClient(c, hook)
        Assert.True(hook.TransferComplete)
        Assert.False(hook.TransferError)
        Assert.Equal(0, hook.ErrorCode)
    End Sub

    ''' <summary>
    ''' A stand-in client that prints an empty line, then a line of spaces, before SUCCESS: the lines
    ''' without a word are only logged, and the run ends as a success.
    ''' </summary>
    <Fact>
    Public Sub BlankOutputLines_AreOnlyLogged()
        Dim hook = UploadWithStandInClient("echo" & vbLf & "echo '   '" & vbLf & "echo SUCCESS" & vbLf & "sleep 1" & vbLf)
        Assert.True(hook.TransferComplete)
        Assert.False(hook.TransferError)
    End Sub

    ''' <summary>
    ''' A stand-in client that writes some 100 KB to its error stream before SUCCESS (more than a pipe
    ''' holds): it is not held up writing them, and the run ends as a success.
    ''' </summary>
    <Fact>
    Public Sub LongErrorOutput_DoesNotHoldUpTheClient()
        Dim hook = UploadWithStandInClient("i=0; while [ $i -lt 2000 ]; do echo ""warning $i: a line of the client's error output"" >&2; i=$((i+1)); done" & vbLf &
                                           "echo SUCCESS" & vbLf & "sleep 1" & vbLf)
        Assert.True(hook.TransferComplete)
        Assert.False(hook.TransferError)
    End Sub

    ''' <summary>
    ''' Two runs on one client, the second started while the first runs: a stand-in client (java)
    ''' reports SUCCESS, then ends with code 1 a second later on its first run and with code 2 at
    ''' once on the next. Each run reports its own client's code.
    ''' </summary>
    <Fact>
    Public Sub TwoRunsOnOneClient_EachReportsItsOwnClient()
        Dim c As New FCClient("files.example") With {.FileToTransfer = "a.txt", .UserName = "user"}
        Dim first As New TransferHook(), second As New TransferHook()
        WithStandInClient("echo SUCCESS" & vbLf & "[ -e ""$0.ran"" ] && exit 2" & vbLf & "touch ""$0.ran""" & vbLf & "sleep 1" & vbLf & "exit 1" & vbLf,
            Sub(dir)
                c.Upload(first)
                Dim until = Date.Now.AddSeconds(20)
                Do Until first.TransferComplete OrElse Date.Now > until
                    Threading.Thread.Sleep(20)
                Loop
                c.Upload(second)
                Do Until (first.ErrorCode <> 0 AndAlso second.ErrorCode <> 0) OrElse Date.Now > until
                    Threading.Thread.Sleep(50)
                Loop
            End Sub)
        Assert.Equal(1, first.ErrorCode)
        Assert.Equal(2, second.ErrorCode)
    End Sub
End Class

Imports System.IO
Imports System.Threading
Imports Xunit
Imports DorleTra

''' <summary>
''' The library as its callers reach it. Our unsigned build is refused by the signature check in the
''' MELRADEXCommon constructor, which runs after the constructor made the instance the process-wide
''' cMELRADEX; the tests use that instance, as every caller does through cMELRADEX.
''' </summary>
<Collection("cMELRADEX")>
Public Class BaseLibraryTests

    ''' <summary>
    ''' Each test reaches the common instance through here, so the order in which the tests run does
    ''' not matter. The IsMELRADEXCommonInitialized guard keeps the constructor from running a
    ''' second time. The catch swallows the constructor's exception.
    ''' </summary>
    Private Shared Function RefusedCommon() As MELRADEXCommon
        If Not IsMELRADEXCommonInitialized Then
            Try
                ' The local c is never read. Only the constructor's effect on cMELRADEX is wanted
                ' here.
                Dim c As New MELRADEXCommon("BaseTests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False)
            Catch ex As Exception
            End Try
        End If
        ' The global is returned, not c, because c is never assigned when the constructor throws.
        Return cMELRADEX
    End Function

    ''' <summary>A log folder that does not exist yet, named as a program names it: a Windows path on drive C:.</summary>
    Private Shared Function NewLogFolder() As String
        ' A new GUID in format "N" (32 hex digits, no hyphens) on each call keeps one test from
        ' reading another test's log files. The folder is not created here; the log code is left
        ' to create it.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "BaseTests", Guid.NewGuid().ToString("N"), "Traces")
        ' When the separator is "/", a temp path such as /tmp/BaseTests/<guid>/Traces becomes
        ' C:\tmp\BaseTests\<guid>\Traces. Otherwise the path is returned unchanged.
        Return If(Path.DirectorySeparatorChar = "/"c, "C:" & Folder.Replace("/"c, "\"c), Folder)
    End Function

    ''' <summary>The log files of the folder; under Mono by the stand-in's rule (C:\tmp\x is /tmp/x).</summary>
    Private Shared Function LogText(ByVal Folder As String) As String
        ' This reverses NewLogFolder: Substring(2) drops the two-character drive prefix that
        ' NewLogFolder added, and then backslashes turn back into slashes.
        If Path.DirectorySeparatorChar = "/"c Then Folder = Folder.Substring(2).Replace("\"c, "/"c)
        ' The texts of all files directly in the folder are joined with line feeds, so an
        ' assertion can match text without knowing which file the log wrote. Subfolders are not
        ' read.
        Return String.Join(vbLf, Directory.GetFiles(Folder).Select(Function(f) File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub SignatureCheck_RefusesOurBuild()
        ' Even with cMELRADEX already set, a further construction still throws.
        Assert.ThrowsAny(Of Exception)(Function() New MELRADEXCommon("BaseTests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False))
        Assert.NotNull(cMELRADEX)
        ' Unsigned: there is no token to compare, so not even RaiseError:=False returns.
        Assert.ThrowsAny(Of Exception)(Function() MELRADEX_MsgToken(TokenIds.MELRADEXCommonCreate_2, False))
    End Sub

    <Fact>
    Public Sub Exception_TextOfItsOwnOrOfTheInner_CodeAndTextCrossTheServiceBoundary()
        Dim Inner As New IOException("disk gone")
        ' MELRADEX_ExceptionMessage joins the exception's own text and the inner exception's text
        ' with Environment.NewLine. When the own text is empty, as in the next assertion, Message
        ' falls back to the inner text alone.
        Dim ex As New MELRADEXException(RefusedCommon(), Inner, 1005, "Copy failed", MELRADEXCommon.EventSeverity.Event_JobFail, MELRADEXCommon.EventCategory.Path)
        Assert.Equal("Copy failed" & Environment.NewLine & "disk gone", MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Assert.Equal("disk gone", New MELRADEXException("", Inner).Message)
        ' The round trip goes through MELRADEXExceptionData, the form carried between services,
        ' and is rebuilt on cMELRADEX. It keeps the number, the severity and the joined message.
        Dim Back As MELRADEXException = New MELRADEXExceptionData(ex).CreateMELRADEXException(cMELRADEX)
        Assert.Equal(1005, Back.ErrNumber)
        Assert.Equal(MELRADEXCommon.EventSeverity.Event_JobFail, Back.EventSeverity)
        Assert.Equal(MELRADEXException.MELRADEX_ExceptionMessage(ex), Back.Message)
        ' A plain exception goes over as an Exception-category warning, as MELRADEX_ErrAttach records it.
        Dim Plain As New MELRADEXExceptionData(Inner)
        Assert.Equal(MELRADEXCommon.EventSeverity.Event_Warning, Plain.EventSeverity)
        Assert.Equal(MELRADEXCommon.EventCategory.Exception, Plain.EventCategory)
    End Sub

    <Fact>
    Public Sub Msg_WithoutTexts_IsUndefinedWithInsertsAppended()
        ' With no message texts loaded, every number is undefined. Inserts are not substituted but
        ' appended after the number, each after a space.
        Assert.Equal("Undefined Msg: 4107", MELRADEX_Msg(4107))
        Assert.Equal("Undefined Msg: 2353 3 x", MELRADEX_Msg(2353, "3", "x"))
        ' While no texts are loaded, setting MELRADEX_MsgEnabled to True does not stick; reading
        ' it back gives False.
        MELRADEX_MsgEnabled = True
        Assert.False(MELRADEX_MsgEnabled)
    End Sub

    <Fact>
    Public Sub TimeSpanDisplay_LeavesOutSmallUnitsOfLongSpans()
        ' A span of 1 day, 3 hours and 20 minutes shows only days and hours, so the minutes are
        ' dropped.
        Assert.Equal("1 day, 3 hours", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 3, 20, 0)))
        Assert.Equal("1 hour, 5 minutes", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 5, 0)))
        ' With True as the second argument, the 7 seconds are kept alongside the hours and
        ' minutes.
        Assert.Equal("1 hour, 5 minutes, 7 seconds", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 5, 7), True))
    End Sub

    <Fact>
    Public Sub Log_OpensInTheWindowsFolderItIsGiven_HeaderMessageAndRoutineTraceInItsFile()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim Folder As String = NewLogFolder()
        Dim Log As MELRADEXLog = c.cMELRADEXLog
        ' LogFolder is set before LogStart because the folder does not exist yet. LogStart returns
        ' True once it has opened its file there.
        Log.LogFolder = Folder
        Assert.True(Log.LogStart())
        Assert.True(Log.LogIsOpen)
        Log.InsertMsg("hello from the base tests")
        ' MELRADEXEnter returns the id that MELRADEXExit takes back. Entering and leaving at once
        ' writes both an Enter line and an Exit line into the open log.
        c.MELRADEXExit(c.MELRADEXEnter("Tests.Routine"))
        ' The file is closed before LogText reads it.
        Log.LogStop()
        Assert.False(Log.LogIsActive)
        Dim Text As String = LogText(Folder)
        Assert.Contains("TraceLog for ", Text)
        ' The header names the file inside the folder in exactly the Windows form given to
        ' LogFolder, followed by a backslash.
        Assert.Contains("TraceFile='" & Folder & "\", Text)
        Assert.Contains("hello from the base tests", Text)
        Assert.Contains("Enter Tests.Routine", Text)
        Assert.Contains("Exit  Tests.Routine", Text)
    End Sub

    <Fact>
    Public Sub Tracing_ExitOfARoutineAlsoDropsTheRoutinesItCalled()
        Dim c As MELRADEXCommon = RefusedCommon()
        ' The count is taken first because other tests share the instance and may leave entries on
        ' its stack.
        Dim Before As Integer = c.MELRADEX_StackEntries
        Dim Outer As Integer = c.MELRADEXEnter("Tests.Outer")
        Dim Inner As Integer = c.MELRADEXEnter("Tests.Inner")
        Assert.Equal(Before + 2, c.MELRADEX_StackEntries)
        ' Exiting with Outer's id also pops Inner, which was entered after it, so two entries go
        ' at once.
        c.MELRADEXExit(Outer)
        Assert.Equal(Before, c.MELRADEX_StackEntries)
        ' The inner routine's own exit, come late, leaves the stack alone.
        c.MELRADEXExit(Inner)
        Assert.Equal(Before, c.MELRADEX_StackEntries)
    End Sub

    <Fact>
    Public Sub Tracing_TheFileIOServicesArguments_NoTraceLeavesTheRoutineUntraced_DetailBitsAboveInt32TraceIt()
        Dim c As MELRADEXCommon = RefusedCommon()
        ' NoTrace together with NoLogTaskId pushes the routine without switching stack tracing on.
        Dim UntracedRoutineId As Integer = c.MELRADEX_RoutinePush(Module_:="Tests.Untraced", Type:=MELRADEXCommon.LogAttr.NoTrace Or MELRADEXCommon.LogAttr.NoLogTaskId)
        Assert.False(c.MELRADEX_TraceStack)
        ' Passing the detail levels Service Or System as the second argument switches tracing on
        ' for the pushed routine.
        Dim TracedRoutineId As Integer = c.MELRADEX_RoutinePush("Tests.Traced", PelneVex.MELRADEXEnums.LogDetailLevels.Service Or PelneVex.MELRADEXEnums.LogDetailLevels.System)
        Assert.True(c.MELRADEX_TraceStack)
        c.MELRADEX_RoutinePop(UntracedRoutineId)
    End Sub

    <Fact>
    Public Sub ArchiveNames_ABuiltVersionNameGivesBackItsType()
        ' The name is the file name, then "~", then the version padded to four digits (12 gives
        ' 0012), then the Attr file-type marker, then ".~~A".
        Dim Name As String = PelneVex.ArchiveNames.ArchiveBuildName("Report.doc", 12, PelneVex.MELRADEXEnums.ArchInternalTypes.eAttr)
        Assert.Equal("Report.doc~0012" & PelneVex.MFTEnums.ArchFT_Attr & ".~~A", Name)
        Assert.Equal(PelneVex.MELRADEXEnums.ArchInternalTypes.eAttr, PelneVex.ArchiveNames.ArchiveExtractType(Name))
        ' An empty file name is rejected with ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() PelneVex.ArchiveNames.ArchiveBuildName("", 1, PelneVex.MELRADEXEnums.ArchInternalTypes.eFile))
    End Sub

    <Fact>
    Public Sub LogTaskId_ThreadsOfOneTaskShareItsLog_UntilTheTaskIsClosed()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim Own As MELRADEXLog = c.cMELRADEXLog
        ' Setting LogTaskId switches what cMELRADEXLog returns on this thread from the thread's
        ' own log to the task's log.
        c.LogTaskId = "TaskA"
        Dim Task As MELRADEXLog = c.cMELRADEXLog
        Assert.NotSame(Own, Task)
        Dim Other As MELRADEXLog = Nothing
        Dim t As New Thread(Sub()
                                ' On a second thread, the same id in a different case reaches the
                                ' very same log object.
                                c.LogTaskId = "taska" ' task ids match regardless of case
                                Other = c.cMELRADEXLog
                            End Sub)
        t.Start()
        t.Join()
        Assert.Same(Task, Other)
        ' LogTaskIdClose clears the id, and this thread gets its own earlier log back.
        c.LogTaskIdClose()
        Assert.Equal("", c.LogTaskId)
        Assert.Same(Own, c.cMELRADEXLog)
    End Sub

    <Fact>
    Public Sub TracedMutex_TakenAndReleasedAcrossThreads()
        RefusedCommon()
        Dim Mtx As New MELRADEXMutexTraced("BaseTests")
        Dim Holding As New ManualResetEventSlim(False), Release As New ManualResetEventSlim(False)
        Dim Owner As New Thread(Sub()
                                    Mtx.WaitOne()
                                    ' Because the owner takes the mutex twice, it releases it
                                    ' twice below before other threads can take it.
                                    Mtx.WaitOne() ' the owner may take it again
                                    Holding.Set()
                                    Release.Wait()
                                    Mtx.ReleaseMutex()
                                    Mtx.ReleaseMutex()
                                End Sub)
        Owner.Start()
        Holding.Wait()
        ' While the owner holds the mutex, a 100 ms wait from this thread fails.
        Assert.False(Mtx.WaitOne(100))
        Release.Set()
        ' Once Release is set, the owner drops both holds, so a wait of up to 5 seconds succeeds.
        Assert.True(Mtx.WaitOne(5000))
        Mtx.ReleaseMutex()
        Owner.Join()
    End Sub

    <Fact>
    Public Sub TracedMutex_TakenWithAZeroTimeout_IsFreeForOthersOnceReleased()
        RefusedCommon()
        Dim Mtx As New MELRADEXMutexTraced("BaseTestsZero")
        Dim Released As New ManualResetEventSlim(False), Done As New ManualResetEventSlim(False)
        Dim Owner As New Thread(Sub()
                                    ' WaitOne(0) tries without waiting. If it gets the mutex, the
                                    ' owner releases it at once.
                                    If Mtx.WaitOne(0) Then Mtx.ReleaseMutex()
                                    Released.Set()
                                    Done.Wait() ' the owner stays alive, so the mutex is not abandoned
                                End Sub)
        Owner.Start()
        Released.Wait()
        ' After the release, this thread takes the mutex while the first thread is still alive.
        Assert.True(Mtx.WaitOne(2000))
        Mtx.ReleaseMutex()
        Done.Set()
        Owner.Join()
    End Sub

    <Fact>
    Public Sub Sleep_ReturnsAfterItsWholeDuration()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' The sleep must not return early. The upper bound of 10 seconds leaves room for a slow
        ' machine.
        c.MELRADEX_Sleep(1500)
        Assert.InRange(Watch.ElapsedMilliseconds, 1500L, 10000L)
    End Sub

    <Fact>
    Public Sub Exception_CarriesCodeAndText_ErrAttachRaisesIt_AddToSavedAppends()
        Dim c As MELRADEXCommon = RefusedCommon()
        ' RaiseIt:=True makes ErrAttach throw a MELRADEXException with the number and text. The
        ' number is also kept on the instance, as MELRADEXErr_Number shows.
        Dim ex = Assert.Throws(Of MELRADEXException)(Sub() c.MELRADEX_ErrAttach(1234, "first", RaiseIt:=True))
        Assert.Equal(1234, ex.ErrNumber)
        Assert.Equal("first", ex.Message)
        Assert.Equal(1234, c.MELRADEXErr_Number)
        ' AddToSaved with number 0 appends the text to the saved description after
        ' Environment.NewLine.
        c.MELRADEX_ErrAttach(0, "second", AddToSaved:=True)
        Assert.Equal("first" & Environment.NewLine & "second", c.MELRADEXErr_Description)
        ' ErrClear resets the saved number to 0.
        c.MELRADEX_ErrClear()
        Assert.Equal(0, c.MELRADEXErr_Number)
    End Sub

End Class

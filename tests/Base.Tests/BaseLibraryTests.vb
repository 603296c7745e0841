Imports System.IO
Imports System.Threading
Imports Xunit
Imports DorleTra

''' <summary>
''' Runs only on Windows: the log names its file after the computer, which it asks kernel32
''' (GetComputerNameEx); that call stays as written and does not exist elsewhere.
''' </summary>
Public Class WindowsFactAttribute
    Inherits FactAttribute
    Public Sub New()
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Skip = "needs kernel32 GetComputerNameEx (Windows)"
    End Sub
End Class

''' <summary>
''' The library as its callers reach it. Our unsigned build is refused by the signature check in the
''' MELRADEXCommon constructor, which runs after the constructor made the instance the process-wide
''' cMELRADEX; the tests use that instance, as every caller does through cMELRADEX.
''' </summary>
<Collection("cMELRADEX")>
Public Class BaseLibraryTests

    Private Shared Function RefusedCommon() As MELRADEXCommon
        If Not IsMELRADEXCommonInitialized Then
            Try
                Dim c As New MELRADEXCommon("BaseTests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False)
            Catch ex As Exception
            End Try
        End If
        Return cMELRADEX
    End Function

    Private Shared Function NewLogFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "BaseTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        ' The log takes drive-letter or UNC folders only.
        Return If(Folder.StartsWith("/"), "C:" & Folder.Replace("/"c, "\"c), Folder)
    End Function

    Private Shared Function LogText(ByVal Folder As String) As String
        Dim Dir As String = If(Folder.StartsWith("C:\") AndAlso Path.DirectorySeparatorChar = "/"c, Folder.Substring(2).Replace("\"c, "/"c), Folder)
        Return String.Join(vbLf, Directory.GetFiles(Dir).Select(Function(f) File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub SignatureCheck_RefusesOurBuild()
        Assert.ThrowsAny(Of Exception)(Function() New MELRADEXCommon("BaseTests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False))
        Assert.NotNull(cMELRADEX)
        ' Unsigned: there is no token to compare, so not even RaiseError:=False returns.
        Assert.ThrowsAny(Of Exception)(Function() MELRADEX_MsgToken(TokenIds.MELRADEXCommonCreate_2, False))
    End Sub

    <Fact>
    Public Sub Exception_CarriesCodeAndText()
        Dim Inner As New IOException("disk gone")
        Dim ex As MELRADEXException = Nothing
        Try
            Throw New MELRADEXException(RefusedCommon(), Inner, 1005, "Copy failed", MELRADEXCommon.EventSeverity.Event_JobFail, MELRADEXCommon.EventCategory.Path)
        Catch e As MELRADEXException
            ex = e
        End Try
        Assert.Equal(1005, ex.ErrNumber)
        Assert.Equal("Copy failed", ex.Message)
        Assert.Equal(MELRADEXCommon.EventSeverity.Event_JobFail, ex.EventSeverity)
        Assert.Equal(MELRADEXCommon.EventCategory.Path, ex.EventCategory)
        Assert.Equal("Copy failed" & Environment.NewLine & "disk gone", MELRADEXException.MELRADEX_ExceptionMessage(ex))
        ' No text of its own: the inner exception's text.
        Assert.Equal("disk gone", New MELRADEXException("", Inner).Message)
        ' Across a service boundary the code and text survive.
        Dim Back As MELRADEXException = New MELRADEXExceptionData(ex).CreateMELRADEXException(cMELRADEX)
        Assert.Equal(1005, Back.ErrNumber)
        Assert.Equal(MELRADEX_ExceptionText(ex), Back.Message)
        ' A plain exception goes over as an Exception-category warning.
        Dim Plain As New MELRADEXExceptionData(Inner)
        Assert.Equal(MELRADEXCommon.EventSeverity.Event_Warning, Plain.EventSeverity)
        Assert.Equal(MELRADEXCommon.EventCategory.Exception, Plain.EventCategory)
    End Sub

    Private Shared Function MELRADEX_ExceptionText(ex As Exception) As String
        Return MELRADEXException.MELRADEX_ExceptionMessage(ex)
    End Function

    <Fact>
    Public Sub Msg_WithoutTexts_IsUndefinedWithInsertsAppended()
        Assert.Equal("Undefined Msg: 4107", MELRADEX_Msg(4107))
        Assert.Equal("Undefined Msg: 2353 3 x", MELRADEX_Msg(2353, "3", "x"))
        MELRADEX_MsgEnabled = True
        Assert.False(MELRADEX_MsgEnabled)
    End Sub

    <Fact>
    Public Sub TimeSpanDisplay_LeavesOutSmallUnitsOfLongSpans()
        Assert.Equal("1 day, 3 hours", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 3, 20, 0)))
        Assert.Equal("1 hour, 5 minutes", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 5, 0)))
        Assert.Equal("1 hour, 5 minutes, 7 seconds", MELRADEXCommon.TimeSpanDisplay(New TimeSpan(1, 5, 7), True))
    End Sub

    <WindowsFact>
    Public Sub Log_WritesMessageAndRoutineTraceIntoItsFile()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim Folder As String = NewLogFolder()
        Dim Log As MELRADEXLog = c.cMELRADEXLog
        Log.LogFolder = Folder
        Assert.True(Log.LogStart(False, False, 0))
        Assert.True(Log.LogIsActive)
        Log.InsertMsg("hello from the base tests")
        c.MELRADEXExit(c.MELRADEXEnter("Tests.Routine"))
        Log.LogStop()
        Assert.False(Log.LogIsActive)
        Dim Text As String = LogText(Folder)
        Assert.Contains("hello from the base tests", Text)
        Assert.Contains("Enter Tests.Routine", Text)
        Assert.Contains("Exit  Tests.Routine", Text)
    End Sub

    <Fact>
    Public Sub Tracing_ExitOfARoutineAlsoDropsTheRoutinesItCalled()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim Before As Integer = c.MELRADEX_StackEntries
        Dim Outer As Integer = c.MELRADEXEnter("Tests.Outer")
        Dim Inner As Integer = c.MELRADEXEnter("Tests.Inner")
        Assert.Equal(Before + 2, c.MELRADEX_StackEntries)
        c.MELRADEXExit(Outer)
        Assert.Equal(Before, c.MELRADEX_StackEntries)
        ' The inner routine's own exit, come late, leaves the stack alone.
        c.MELRADEXExit(Inner)
        Assert.Equal(Before, c.MELRADEX_StackEntries)
    End Sub

    <Fact>
    Public Sub TracedMutex_TakenAndReleasedAcrossThreads()
        RefusedCommon()
        Dim Mtx As New MELRADEXMutexTraced("BaseTests")
        Dim Holding As New ManualResetEventSlim(False), Release As New ManualResetEventSlim(False)
        Dim Owner As New Thread(Sub()
                                    Mtx.WaitOne()
                                    Mtx.WaitOne() ' the owner may take it again
                                    Holding.Set()
                                    Release.Wait()
                                    Mtx.ReleaseMutex()
                                    Mtx.ReleaseMutex()
                                End Sub)
        Owner.Start()
        Holding.Wait()
        Assert.False(Mtx.WaitOne(100))
        Release.Set()
        Assert.True(Mtx.WaitOne(5000))
        Mtx.ReleaseMutex()
        Owner.Join()
    End Sub

    <Fact>
    Public Sub ErrAttach_RaisesThreadErrorWithCodeAndText_AddToSavedAppends()
        Dim c As MELRADEXCommon = RefusedCommon()
        Dim ex = Assert.Throws(Of MELRADEXException)(Sub() c.MELRADEX_ErrAttach(1234, "first", RaiseIt:=True))
        Assert.Equal(1234, ex.ErrNumber)
        Assert.Equal("first", ex.Message)
        Assert.Equal(1234, c.MELRADEXErr_Number)
        c.MELRADEX_ErrAttach(0, "second", AddToSaved:=True)
        Assert.Equal("first" & Environment.NewLine & "second", c.MELRADEXErr_Description)
        c.MELRADEX_ErrClear()
        Assert.Equal(0, c.MELRADEXErr_Number)
    End Sub

End Class

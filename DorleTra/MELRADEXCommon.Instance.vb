' Holds the per-instance state and services of the shared support object: product and program
' identity, per-thread logging and error state, process-wide exception hooks, and native memory
' buffers that carry guard markers when tracing is on. Per-thread data is reached through
' CurrentThreadStatus, while the task-log table is guarded by the lock on the thread table. The
' constructor records identity and makes itself the default instance if none exists. It installs
' the exception handlers only when running on the foreground thread named "Main Thread". In debug
' or memory-stats mode every allocator wraps the caller's bytes between two copies of a marker and
' records the block in m_MemoryTrace, keyed by the user pointer, so later verification can find
' it.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Threading
Imports PelneVex


Partial Public Class MELRADEXCommon : Implements IDisposable


#Region "DLL and local procedure APIs"

#End Region


#Region " Member Variables "

    Private m_Random As New Random
    Private _MELRADEX_TerminateProgram As Boolean = False
    ''' <summary>
    ''' Reset to None whenever MELRADEX_ProductId is assigned, so a category held here never
    ''' outlives a product id change.
    ''' </summary>
    Private _ProductCategory As MELRADEXCommon.ProductCategories = ProductCategories.None
    Private _MELRADEXProgramId As MELRADEXCommon.MELRADEXProgramIds = MELRADEXProgramIds.Unknown
    Private m_ProductName As String = ""
    Private m_ProgramName As String = ""
    Private m_ProductVersion As String = ""
    Private m_AssemblyVersion As String = ""
    ''' <summary>
    ''' Table of per-thread status records. Besides guarding itself, its lock also guards m_TaskLogs
    ''' in LogTaskIdClose. The 256 is only an initial capacity, not a limit.
    ''' </summary>
    Private m_ThreadList As New Dictionary(Of Int32, MELRADEXCommon.ThreadStatus)(256)
    ''' <summary>
    ''' Task logs keyed by task id without regard to case, matching the OrdinalIgnoreCase comparison
    ''' LogTaskIdClose uses when detaching threads from a task.
    ''' </summary>
    Private m_TaskLogs As New Dictionary(Of String, MELRADEXCommon.TaskLogStatus)(256, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Bounds 0 through 6 give seven entries, one per weekday.
    ''' </summary>
    Private LocaleAbbrWeekdays(6) As String
    ''' <summary>
    ''' Live traced allocations keyed by the user pointer as Int64. Each allocator adds its block
    ''' here under m_MemoryTraceLock.
    ''' </summary>
    Private m_MemoryTrace As New Dictionary(Of Int64, MELRADEXCommon.MemoryTraceEntry)
    Private m_MemoryTraceLock As Object = New Object

#End Region


#Region "Log Task ID Processing"

    ''' <summary>
    ''' Closes a task log: removes it from m_TaskLogs, detaches it from every thread still pointing
    ''' at it, then disposes it. An empty id does nothing beyond ReleaseInactiveThreads.
    ''' </summary>
    Public Sub LogTaskIdClose(ByVal CurLogTaskId As String)
        ReleaseInactiveThreads()
        If Len(CurLogTaskId) > 0 Then
            Dim NewcMELRADEXLog As MELRADEXLog = Nothing
            ' Both the task table and the thread table change under this one lock, so no thread
            ' can pick up a task log after it has been removed.
            SyncLock m_ThreadList
                Dim LogStatus As MELRADEXCommon.TaskLogStatus = Nothing
                If m_TaskLogs.TryGetValue(CurLogTaskId, LogStatus) Then
                    NewcMELRADEXLog = LogStatus.cMELRADEXLog
                    m_TaskLogs.Remove(CurLogTaskId)
                End If

                ' Loop through each thread and clear the log task ID.
                For Each ThreadStatus As MELRADEXCommon.ThreadStatus In m_ThreadList.Values()
                    If String.Equals(ThreadStatus.LogTaskId, CurLogTaskId, StringComparison.OrdinalIgnoreCase) Then
                        ' The thread keeps running but no longer writes to the closed task's log.
                        ThreadStatus.LogTaskId = ""
                        ThreadStatus.cMELRADEXLog = Nothing
                    End If
                Next
            End SyncLock

            ' Disposal happens after the lock is released, so whatever work Dispose does never
            ' blocks other threads waiting on the thread table.
            If NewcMELRADEXLog IsNot Nothing Then
                NewcMELRADEXLog.Dispose()
                NewcMELRADEXLog = Nothing
            End If

        End If
    End Sub

    ' Allow the application to dynamically activate a session log process.
    Public Property ThreadLog() As Boolean
        Get
            Dim ThreadStatus As MELRADEXCommon.ThreadStatus = Me.CurrentThreadStatus
            ' Reports True only for a thread's own session log. A thread writing to a task log has
            ' a non-empty LogTaskId and therefore reads as False even though it has a log object.
            Return ThreadStatus.cMELRADEXLog IsNot Nothing AndAlso Len(ThreadStatus.LogTaskId) = 0
        End Get
        Set(ByVal value As Boolean)

            ' Get the status for the current thread
            Dim ThreadStatus As MELRADEXCommon.ThreadStatus = Me.CurrentThreadStatus

            If value Then

                ' If this thread is logging for a user, then set it to no longer
                ' be in that status
                If Len(ThreadStatus.LogTaskId) > 0 Then
                    ' Only the reference is dropped here; the task log itself stays in m_TaskLogs,
                    ' and LogTaskIdClose disposes it.
                    ThreadStatus.LogTaskId = ""
                    ThreadStatus.cMELRADEXLog = Nothing
                End If

                ' If currently not logging, then create a new default log.  If
                ' already logging, then just exit.
                If ThreadStatus.cMELRADEXLog Is Nothing Then
                    ' A fresh session log is created only when the thread has none, so setting
                    ' True twice keeps the first log.
                    ThreadStatus.cMELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")

                    ' Apply similar settings as the default for this log that was
                    ' specifically set during startup.
                    If m_MELRADEXLog IsNot Nothing Then
                        ' The new log copies the startup log's file extension, prefix and
                        ' date-prefix setting, so per-thread files are named the same way as the
                        ' main log.
                        With ThreadStatus.cMELRADEXLog
                            .LogFileNameExtension = m_MELRADEXLog.LogFileNameExtension
                            .LogFileNamePrefix = m_MELRADEXLog.LogFileNamePrefix
                            .StartFileNameWithDate = m_MELRADEXLog.StartFileNameWithDate

                        End With

                    End If
                End If

            ElseIf ThreadStatus.cMELRADEXLog IsNot Nothing Then
                ' The field is cleared before Dispose runs, so the thread status never holds a
                ' disposed log.
                Dim cMELRADEXLog As MELRADEXLog = ThreadStatus.cMELRADEXLog
                ThreadStatus.cMELRADEXLog = Nothing
                cMELRADEXLog.Dispose()

            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Stores identity first, then derives the program name. It becomes the default instance only
    ''' when none was set earlier. Process-wide exception hooks are attached only from the main
    ''' foreground thread, so constructing further instances elsewhere does not add duplicate
    ''' handlers.
    ''' </summary>
    Public Sub New(ByVal ProductName As String, ByVal ProductId As MELRADEXCommon.ProductIds, ByVal ProductVersion As String, ByVal AssemblyVersion As String, Optional ByVal HasUserInterface As Boolean = True, Optional ByVal ProgramId As MELRADEXCommon.MELRADEXProgramIds = MELRADEXCommon.MELRADEXProgramIds.Unknown)

        ' Save the product name, product version, and enum values
        m_ProductName = ProductName
        _ProductId = ProductId
        _MELRADEXProgramId = ProgramId
        m_ProductVersion = ProductVersion
        m_AssemblyVersion = AssemblyVersion
        m_NoUserInterface = Not HasUserInterface
        MFTEnums.SetMELRADEXCommon(Me)

        Try
            ' Uses the main module's full path. Any failure in getting or trimming it falls back
            ' to "MELRADEX".
            m_ProgramName = MELRADEX_GetFileFromPath(Process.GetCurrentProcess().MainModule.FileName)
            ' The program name is the executable's file name without its extension. A name with no
            ' dot makes Substring throw, and the name falls back to "MELRADEX".
            m_ProgramName = m_ProgramName.Substring(0, m_ProgramName.LastIndexOf("."c))
        Catch Ex As Exception
            m_ProgramName = "MELRADEX"
        End Try

        ' If the default MELRADEXCommon object was not previously assigned, then set it
        ' to this instance.
        If Not IsMELRADEXCommonInitialized Then cMELRADEX = Me

        MELRADEX_MsgToken(TokenIds.MELRADEXCommonCreate_2, True)

        ' We are going to be doing our own unhandled exception processing.
        Try
            ' ThrowException sends Windows Forms UI exceptions on to the AppDomain handler
            ' registered below. The call throws once a window already exists, so its error is
            ' ignored.
            Windows.Forms.Application.SetUnhandledExceptionMode(Windows.Forms.UnhandledExceptionMode.ThrowException)
        Catch ex As Exception
        End Try

        ' This Try also absorbs failures from TraceDLLVersion, so version tracing can never abort
        ' construction.
        Try
            ' Remember whether we have registered to handle unhandled exceptions.
            ' This should eliminate the possibility of multiple MELRADEXCommon objects
            ' each creating unique threads trying to generate exceptions.
            If Thread.CurrentThread.Name = "Main Thread" AndAlso Thread.CurrentThread.IsBackground = False Then
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
                AddHandler Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions
                m_TrappingUnhandledExceptions = True
            End If

            ' Dump the module versions of the executed code
            TraceDLLVersion()

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' These attributes let the handler also receive corrupted-state exceptions, such as access
    ''' violations, which the runtime otherwise withholds from managed handlers.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions, System.Security.SecurityCritical()> _
    Private Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        ' Records the exception first, so the notification and the trace dump that follow can
        ' report it.
        MELRADEX_ErrAttach(0, String.Format("Unhandled Exception, IsTerminating={0}", args.IsTerminating), True, False, -1, False, EventSeverity.Event_AppFail, EventCategory.Exception, CType(args.ExceptionObject, Exception), "")
        ' Uses the Critical icon when the runtime is about to end the process, and Exclamation
        ' otherwise.
        MELRADEX_DebugNotify("", If(args.IsTerminating, MsgBoxStyle.Critical, MsgBoxStyle.Exclamation), False)
        DumpWrapTracesForAllTasks()

    End Sub

    Private Sub HandleUnobserveredTaskExceptions(ByVal sender As Object, ByVal args As Threading.Tasks.UnobservedTaskExceptionEventArgs)
        Try
            ' Marking the exception observed first stops the task escalation policy from tearing
            ' down the process. The logging that follows is wrapped so it cannot throw from the
            ' finalizer-driven event.
            args.SetObserved()
            MELRADEX_ErrAttach(0, "UnobservedTaskException caught. ", True, False, -1, False, EventSeverity.Event_AppFail, EventCategory.Exception, args.Exception, "")
            MELRADEX_LogEvent(MELRADEXErr_LastException.ToString, EventLogEntryType.Error, 0)
            DumpWrapTracesForAllTasks()
        Catch ex As Exception
        End Try
    End Sub

    Private _ProductId As MELRADEXCommon.ProductIds = MELRADEXCommon.ProductIds.None
    ''' <summary>
    ''' A new Guid per object, which tells apart several instances living in one process.
    ''' </summary>
    Public ReadOnly InstanceId As Guid = Guid.NewGuid()

    Public Property MELRADEX_ProductId() As MELRADEXCommon.ProductIds
        Get
            Return _ProductId
        End Get
        Set(ByVal value As MELRADEXCommon.ProductIds)
            _ProductId = value
            _ProductCategory = ProductCategories.None
        End Set
    End Property

    ''' <summary>
    ''' Maps a product id to its display name. Several versioned ids share one name: SureSync5
    ''' through SureSync9 all give "SureSync". An id not listed gives "Unsupported Product Code="
    ''' followed by the enum's ToString.
    ''' </summary>
    Public Function MELRADEX_ProductNameFromId(ByVal ProductId As MELRADEXCommon.ProductIds) As String

        Select Case ProductId
            Case ProductIds.SureSync
                Return "SureSync"
            Case ProductIds.SyncRT3
                Return "SureSync Real-Time Option"
            Case ProductIds.SureSync3
                Return "SureSync"
            Case ProductIds.SureSync4
                Return "SureSync"
            Case ProductIds.Archive
                Return "SureSync ArchiveSync Option"
            Case ProductIds.MELRADEXAgent4
                Return "MELRADEXAgent"
            Case ProductIds.SureSyncOnLine
                Return "SureSync Online Service"
            Case ProductIds.BootBack
                Return "BootBack"
            Case ProductIds.Archive4
                Return "ArchiveSync"
            Case ProductIds.AdvOpenFile
                Return "SureSync Advanced Open File Option"
            Case ProductIds.SureSync5, ProductIds.SureSync6, ProductIds.SureSync7, ProductIds.SureSync8, ProductIds.SureSync9
                Return "SureSync"
            Case ProductIds.MELRADEXAgent5, ProductIds.MELRADEXAgent6
                Return "MELRADEXAgent"
            Case ProductIds.ArchiveOnLine
                Return "ArchiveSync Online Service"
            Case ProductIds.Archive5, ProductIds.Archive6, ProductIds.Archive7, ProductIds.Archive8, ProductIds.Archive9
                Return "ArchiveSync"
            Case ProductIds.MigratePro, ProductIds.MigratePro2, ProductIds.MigratePro7, ProductIds.MigratePro8
                Return "MigratePro"
            Case ProductIds.SysWideLock, ProductIds.SysWideLock6, ProductIds.SysWideLock7, ProductIds.SysWideLock8, ProductIds.SysWideLock9
                Return "File Locking"
            Case ProductIds.ICM
                Return "Image Competition Manager"
            Case ProductIds.SyncLockStatus6, ProductIds.SyncLockStatus7, ProductIds.SyncLockStatus8, ProductIds.SyncLockStatus9
                Return "SyncLockStatus"
            Case ProductIds.MELRADEXComService6, ProductIds.MELRADEXComService7, ProductIds.MELRADEXComService8, ProductIds.MELRADEXComService9
                Return "Communications Agent"
            Case ProductIds.SQLProtect7, ProductIds.SQLProtect8, ProductIds.SQLProtect9
                Return "SQL Protection"
            Case ProductIds.SyncEndpoint7, ProductIds.SyncEndpoint8, ProductIds.SyncEndpoint9
                Return "SureSync Endpoint"
            Case ProductIds.MFTServer
                Return "MFT Server"
            Case ProductIds.MFTClient
                Return "MFT Workstation"
            Case ProductIds.MFTHub
                Return "MFT Hub"
            Case ProductIds.MELRADEXSyncWeb
                Return "SureSync Status Web"
        End Select
        Return "Unsupported Product Code=" & ProductId.ToString

    End Function

    ''' <summary>
    ''' Starts from MELRADEX_ProductNameFromId and appends a version. For example, SureSync7 gives
    ''' "SureSync v7" and MigratePro2 gives "MigratePro v6". SyncRT3 and Archive replace the whole
    ''' name instead. Ids with no case here, such as SureSyncOnLine, and the MFT ids come back with
    ''' the bare name.
    ''' </summary>
    Public Function MELRADEX_ProductNameAndVersionFromId(ByVal ProductId As MELRADEXCommon.ProductIds) As String

        Dim ProductName As String = MELRADEX_ProductNameFromId(ProductId)
        Select Case ProductId
            Case ProductIds.SureSync
                ProductName &= " v2.1"
            Case ProductIds.SyncRT3
                ProductName = "SureSync v3 Real-Time Option"
            Case ProductIds.SureSync3
                ProductName &= " v3"
            Case ProductIds.SureSync4, ProductIds.MELRADEXAgent4, ProductIds.Archive4
                ProductName &= " v4.1"
            Case ProductIds.Archive
                ProductName = "SureSync v4.1 ArchiveSync Option"
            Case ProductIds.ICM
                ProductName &= " v2"
            Case ProductIds.MigratePro
                ProductName &= " v1"
            Case ProductIds.MigratePro2
                ProductName &= " v6"
            Case ProductIds.SureSync5, ProductIds.MELRADEXAgent5, ProductIds.Archive5, ProductIds.SysWideLock
                ProductName &= " v5"
            Case ProductIds.SureSync6, ProductIds.MELRADEXAgent6, ProductIds.Archive6, ProductIds.SysWideLock6, ProductIds.SyncLockStatus6, ProductIds.MELRADEXComService6
                ProductName &= " v6"
            Case ProductIds.SureSync7, ProductIds.Archive7, ProductIds.SysWideLock7, ProductIds.SyncLockStatus7, ProductIds.MELRADEXComService7, ProductIds.MigratePro7, ProductIds.SQLProtect7, ProductIds.SyncEndpoint7
                ProductName &= " v7"
            Case ProductIds.SureSync8, ProductIds.Archive8, ProductIds.SysWideLock8, ProductIds.SyncLockStatus8, ProductIds.MELRADEXComService8, ProductIds.MigratePro8, ProductIds.SQLProtect8, ProductIds.SyncEndpoint8
                ProductName &= " v8"
            Case ProductIds.SureSync9, ProductIds.Archive9, ProductIds.SysWideLock9, ProductIds.SyncLockStatus9, ProductIds.MELRADEXComService9, ProductIds.SQLProtect9, ProductIds.SyncEndpoint9
                ProductName &= " v9"
            Case ProductIds.MFTServer, ProductIds.MFTClient, ProductIds.MFTHub, ProductIds.MELRADEXSyncWeb
                ProductName = If(ProductName, "")
        End Select

        Return ProductName
    End Function

    Public ReadOnly Property ProductVersion() As String
        Get
            Return m_ProductVersion
        End Get
    End Property

    Public ReadOnly Property AssemblyVersion() As String
        Get
            Return m_AssemblyVersion
        End Get
    End Property

    ''' <summary>
    ''' Starts as the inverse of the constructor's HasUserInterface argument.
    ''' </summary>
    Public Property NoUserInterface() As Boolean
        Get
            Return m_NoUserInterface
        End Get
        Set(ByVal Value As Boolean)

            m_NoUserInterface = Value

        End Set
    End Property

    ''' <summary>
    ''' Every MELRADEXErr_ property reads or writes the current thread's exception, so error state
    ''' set on one thread is not visible on another.
    ''' </summary>
    Public Property MELRADEXErr_EventSeverity() As EventSeverity
        Get
            Return MELRADEX_ThreadException.EventSeverity
        End Get
        Set(ByVal value As EventSeverity)

            MELRADEX_ThreadException.EventSeverity = value

        End Set
    End Property

    Public Property MELRADEXErr_EventCategory() As EventCategory
        Get
            Return MELRADEX_ThreadException.EventCategory
        End Get
        Set(ByVal value As EventCategory)

            MELRADEX_ThreadException.EventCategory = value

        End Set
    End Property

    Public Property MELRADEXErr_Number() As Integer
        Get
            Return CurrentThreadStatus.ThreadException.ErrNumber
        End Get
        Set(ByVal value As Integer)

            CurrentThreadStatus.ThreadException.ErrNumber = value

        End Set
    End Property

    Public Property MELRADEXErr_Description() As String
        Get
            ' Builds the text through MELRADEX_ExceptionMessage rather than reading a stored
            ' field, while the setter goes through SetMessage.
            Return MELRADEXException.MELRADEX_ExceptionMessage(CurrentThreadStatus.ThreadException)
        End Get
        Set(ByVal value As String)

            CurrentThreadStatus.ThreadException.SetMessage(value)

        End Set
    End Property

    Public Property MELRADEX_ThreadException() As MELRADEXException
        Get
            Return CurrentThreadStatus.ThreadException
        End Get
        Set(ByVal value As MELRADEXException)

            CurrentThreadStatus.ThreadException = value

        End Set
    End Property

    Public ReadOnly Property MELRADEXErr_Source() As String
        Get
            ' Despite the name, this returns the stack trace of the current thread's exception.
            Return CurrentThreadStatus.ThreadException.StackTrace
        End Get
    End Property

    ''' <summary>
    ''' Same object as MELRADEX_ThreadException; this is a read-only view of it.
    ''' </summary>
    Public ReadOnly Property MELRADEXErr_LastException() As MELRADEXException
        Get
            Return CurrentThreadStatus.ThreadException
        End Get
    End Property

    ''' <summary>
    ''' Turns HTML into plain text. For example, "&lt;p&gt;Hi&lt;br&gt;there&lt;/p&gt;" becomes a
    ''' newline, "Hi", a newline, "there". The literal replacements ignore case, so "&lt;P&gt;" and
    ''' "&lt;BR&gt;" count too. A null or empty input returns "".
    ''' </summary>
    Public Shared Function HTMLStripOutTags(ByVal HTML As String) As String
        If Len(HTML) = 0 Then Return ""

        ' We want to add a new line prior to the paragraphs.
        HTML = Replace(HTML, "<p>", Environment.NewLine, , , vbTextCompare)
        ' Paragraph and break tags become newlines before the general strip, since the regex would
        ' delete them without a trace. Forms like "<br/>" are not matched here and vanish with no
        ' newline.
        HTML = Replace(HTML, "</p>", "", , , vbTextCompare)

        HTML = Replace(HTML, "<br>", Environment.NewLine, , , vbTextCompare)
        HTML = Replace(HTML, "<br />", Environment.NewLine, , , vbTextCompare)

        ' Do not add a new line where we substitute the HTML
        HTML = System.Text.RegularExpressions.Regex.Replace(HTML, "<[^>]*>", "")

        ' We don't want the special characters to be removed coming from html instead substitute them back as text.
        HTML = Replace(HTML, "&lt;", "<", , , vbTextCompare)
        ' Entities are decoded only after tag removal, so "&lt;b&gt;" survives as the text "<b>".
        HTML = Replace(HTML, "&gt;", ">", , , vbTextCompare)
        ' "&amp;" is decoded after "&lt;" and "&gt;", so "&amp;lt;" yields "&lt;" rather than "<".
        HTML = Replace(HTML, "&amp;", "&", , , vbTextCompare)
        ' Non-breaking spaces become ordinary spaces, so the result holds no entities from that
        ' set.
        HTML = Replace(HTML, "&nbsp;", " ", , , vbTextCompare)

        Return HTML

    End Function

    ''' <summary>
    ''' Overwrites the file at Path with NewContent, creating the file if it is missing. The default
    ''' is UTF-8, and GetBytes writes no byte-order mark. The second True makes invalid characters
    ''' throw instead of being replaced. A failure is recorded and rethrown to the caller.
    ''' </summary>
    Public Sub ReplaceFileContents(ByVal Path As String, ByVal NewContent As String, Optional ByVal Encoding As System.Text.Encoding = Nothing)
        Dim SrcFileStream As System.IO.FileStream = Nothing
        Dim EnterLogId As Integer
        Try
            EnterLogId = MELRADEXEnter("MELRADEXCommon.ReplaceFileContents", EnterExitTraceLevels.Normal)

            ' OpenOrCreate keeps an existing file, so the SetLength(0) that follows is what drops
            ' the old bytes. Without it, shorter content would leave stale data at the end.
            SrcFileStream = New System.IO.FileStream(Path, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

            ' Delete the contents of the source file
            SrcFileStream.SetLength(0)
            SrcFileStream.Seek(0, IO.SeekOrigin.Begin)

            ' Use UTF-8 Encoding if not supplied otherwise.
            If Encoding Is Nothing Then Encoding = New System.Text.UTF8Encoding(True, True)
            Dim EncodedNewData As Byte() = Encoding.GetBytes(NewContent)
            SrcFileStream.Write(EncodedNewData, 0, EncodedNewData.Length)

            SrcFileStream.Close()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Covers the exception path. Closing a stream that is already closed has no effect, so
            ' the normal path is unaffected.
            If SrcFileStream IsNot Nothing Then SrcFileStream.Close()
            ' Runs on both success and failure, so every Enter trace gets its matching Exit.
            MELRADEXExit(EnterLogId)
        End Try
    End Sub

    Public Function MELRADEX_PublishedVersion() As String

        ' Set to a default string
        MELRADEX_PublishedVersion = ""

        Try

            ' The result stays empty unless the application runs as a ClickOnce network
            ' deployment. Any detection error is suppressed, also a runtime without ClickOnce
            ' (Mono), whose type-load fails when ClickOnceVersion is compiled, here.
            MELRADEX_PublishedVersion = ClickOnceVersion()
        Catch ex As Exception

            ' Just supress the error, probably cannot detect the application.
        End Try

    End Function

    ''' <summary>
    ''' NoInlining keeps the System.Deployment references in their own method. A load failure then
    ''' surfaces at this call, inside the caller's Try, instead of when the caller itself is
    ''' compiled.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function ClickOnceVersion() As String
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            Return System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Joins the low 15 bits of the process id and the managed thread id with a "0" between them.
    ''' For example, process 4660 and thread 12 give "4660012". When both are 32767 the string is
    ''' "32767032767", which is cut to its last eight digits, "67032767". That cap keeps the value
    ''' within Int32.
    ''' </summary>
    Public Function ProcessAndThreadId() As Integer
        Dim ThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        Dim ProcessId As Integer = GetCurrentProcessId()

        ' Eliminate the negative bit.
        ProcessId = ProcessId And &H7FFF
        ThreadId = ThreadId And &H7FFF
        Dim ProcessThreadId As String = String.Format("{0}0{1}", ProcessId, ThreadId)
        If Len(ProcessThreadId) > 8 Then ProcessThreadId = Right(ProcessThreadId, 8)
        Return CInt(ProcessThreadId)
    End Function

    ''' <summary>
    ''' In traced mode the block is laid out as header marker, then BytesNeeded zeroed bytes, then
    ''' trailer marker, and the middle pointer is returned. For example, with BytesNeeded=100 and
    ''' marker size M, the total is 100+2M, user memory starts at base+M and the trailer at
    ''' base+M+100. Otherwise this is a plain AllocHGlobal: no markers, no trace entry, no zeroing.
    ''' </summary>
    Public Function MELRADEX_MemoryAllocate(ByVal BytesNeeded As Integer) As IntPtr
        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            Dim Marker As New MELRADEXCommon.MemoryMarker
            ' Uses the marshalled size of the marker, which is how many bytes StructureToPtr
            ' writes at each end.
            Dim memorymarkrsize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(Marker)
            Marker.MemoryGUID = Guid.NewGuid
            Marker.ptrUserMemory = IntPtr.Zero
            Marker.UserBuffSize = BytesNeeded
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"
            Dim ptrTotalMemory As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(BytesNeeded + memorymarkrsize + memorymarkrsize)
            Dim ptrUserMemory As IntPtr = ptrTotalMemory + memorymarkrsize
            Marker.ptrUserMemory = ptrUserMemory
            ' The header is written before the block is registered. The trailer is written only
            ' after the user area is zeroed, since zeroing covers exactly BytesNeeded bytes and
            ' would otherwise need to stop short of it.
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            Dim memtrace As New MemoryTraceEntry
            memtrace.Creator = StackFrame(True, 2)
            memtrace.ptrRelease = ptrTotalMemory
            memtrace.ptrUserMemory = ptrUserMemory
            memtrace.ManagedThreadId = Thread.CurrentThread.ManagedThreadId
            memtrace.cMELRADEXLog = cMELRADEXLog
            memtrace.TimeAllocated = DateTime.UtcNow
            memtrace.UserBuffSize = BytesNeeded
            SyncLock m_MemoryTraceLock
                ' The user pointer, not the allocation base, is the key, because callers hand back
                ' the user pointer. The base is kept as ptrRelease for freeing.
                m_MemoryTrace.Add(CType(ptrUserMemory, Int64), memtrace)
            End SyncLock
            ZeroMemory(ptrUserMemory, BytesNeeded)
            ptrTotalMemory = ptrUserMemory + BytesNeeded
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocate Allocated Bytes={0} 0x{1:x}", BytesNeeded, ptrUserMemory.ToInt64), True, True)
            Return ptrUserMemory
        Else
            Return System.Runtime.InteropServices.Marshal.AllocHGlobal(BytesNeeded)
        End If
    End Function

    ''' <summary>
    ''' Copies a string as UTF-16 with a terminator. Traced mode sizes the buffer by GetMaxByteCount
    ''' plus 2: "abc" gives (3+1)*2+2 = 10 bytes, more than the 8 actually needed. A null string is
    ''' copied as "" in traced mode. In untraced mode StringToHGlobalUni handles the null itself.
    ''' </summary>
    Public Function MELRADEX_MemoryAllocateString(ByVal InputString As String) As IntPtr
        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            Dim EnterLogId As Integer = MELRADEXEnter("MELRADEXCommon.MELRADEX_MemoryAllocateString: " & InputString, EnterExitTraceLevels.Normal)
            Dim Marker As New MELRADEXCommon.MemoryMarker
            Dim memorymarkrsize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(Marker)
            Marker.MemoryGUID = Guid.NewGuid
            Marker.ptrUserMemory = IntPtr.Zero
            ' The Encoding.Unicode.GetMaxByteCount of N characters so many bytes per character.  A null terminator is a Unicode character so add two bytes.
            Marker.UserBuffSize = System.Text.Encoding.Unicode.GetMaxByteCount(Len(InputString)) + 2
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"
            Dim ptrTotalMemory As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(Marker.UserBuffSize + memorymarkrsize + memorymarkrsize)
            Dim ptrUserMemory As IntPtr = ptrTotalMemory + memorymarkrsize
            Marker.ptrUserMemory = ptrUserMemory
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            Dim memtrace As New MemoryTraceEntry
            memtrace.Creator = StackFrame(True, 2)
            memtrace.ptrRelease = ptrTotalMemory
            memtrace.ptrUserMemory = ptrUserMemory
            memtrace.ManagedThreadId = Thread.CurrentThread.ManagedThreadId
            memtrace.cMELRADEXLog = cMELRADEXLog
            memtrace.TimeAllocated = DateTime.UtcNow
            memtrace.UserBuffSize = Marker.UserBuffSize
            SyncLock m_MemoryTraceLock
                m_MemoryTrace.Add(CType(ptrUserMemory, Int64), memtrace)
            End SyncLock
            ' The copy is given the full user size, so it has room for the terminator inside the
            ' region that the trailer marker bounds.
            CopyMemoryString(Marker.ptrUserMemory, If(InputString, ""), Marker.UserBuffSize)
            ptrTotalMemory = ptrUserMemory + Marker.UserBuffSize
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocateString Allocated Bytes={0} 0x{1:x}", Marker.UserBuffSize, ptrUserMemory.ToInt64), True, True)
            MELRADEXExit(EnterLogId)
            Return ptrUserMemory
        Else
            Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(InputString)
        End If
    End Function

    ''' <summary>
    ''' Packs the strings one after another, each ending in a 2-byte zero, with an extra 2-byte zero
    ''' after the last. For example, {"ab","c"}: "ab!c" is 8 bytes plus 4 gives 12, laid out as
    ''' "ab\0" (6), "c\0" (4) and the final zero (2). A null or empty array returns IntPtr.Zero and
    ''' leaves DataSize untouched.
    ''' </summary>
    Public Function MELRADEX_MemoryAllocateStringArray(ByVal InputStrings As String(), Optional ByRef DataSize As Integer = 0) As IntPtr

        ' If nothing input, then just return nothing;
        If InputStrings Is Nothing OrElse InputStrings.Length = 0 Then Return IntPtr.Zero

        ' The Encoding.Unicode.GetByteCount of N characters so many bytes per character.  A null terminator is a Unicode character so add two bytes.
        ' A zero byte terminates this string array
        Dim TotalStringSize As Integer = System.Text.Encoding.Unicode.GetByteCount(String.Join("!", InputStrings)) + 4
        ' Set before the mode check, so the caller receives the packed size in both modes.
        DataSize = TotalStringSize

        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            Dim EnterLogId As Integer = MELRADEXEnter("MELRADEXCommon.MELRADEX_MemoryAllocateStringArray", EnterExitTraceLevels.Normal)
            Dim Marker As New MELRADEXCommon.MemoryMarker
            Dim memorymarkrsize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(Marker)
            Marker.MemoryGUID = Guid.NewGuid
            Marker.ptrUserMemory = IntPtr.Zero
            Marker.UserBuffSize = TotalStringSize
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"
            Dim ptrTotalMemory As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(Marker.UserBuffSize + memorymarkrsize + memorymarkrsize)
            Dim ptrUserMemory As IntPtr = ptrTotalMemory + memorymarkrsize
            Marker.ptrUserMemory = ptrUserMemory
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            Dim memtrace As New MemoryTraceEntry
            memtrace.Creator = StackFrame(True, 2)
            memtrace.ptrRelease = ptrTotalMemory
            memtrace.ptrUserMemory = ptrUserMemory
            memtrace.ManagedThreadId = Thread.CurrentThread.ManagedThreadId
            memtrace.cMELRADEXLog = cMELRADEXLog
            memtrace.TimeAllocated = DateTime.UtcNow
            memtrace.UserBuffSize = Marker.UserBuffSize
            SyncLock m_MemoryTraceLock
                m_MemoryTrace.Add(CType(ptrUserMemory, Int64), memtrace)
            End SyncLock

            ' Increment through each string
            Dim NextStringPtr As IntPtr = ptrUserMemory
            For Each s In InputStrings
                ' Each string takes its UTF-16 bytes plus a 2-byte terminator. The "!" separators
                ' counted in the total pay for every terminator but the last, and the +4 covers
                ' that last one and the closing zero.
                Dim SingleStringSize As Integer = System.Text.Encoding.Unicode.GetByteCount(s) + 2
                CopyMemoryString(NextStringPtr, s, SingleStringSize)
                NextStringPtr += SingleStringSize
            Next

            ' Zero terminate this string array
            System.Runtime.InteropServices.Marshal.WriteInt16(NextStringPtr, CShort(0))

            ' UserBuffSize equals the bytes just written, so the trailer sits directly after the
            ' closing zero.
            ptrTotalMemory = ptrUserMemory + Marker.UserBuffSize
            System.Runtime.InteropServices.Marshal.StructureToPtr(Marker, ptrTotalMemory, False)
            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocateStringArray Allocated Bytes={0} 0x{1:x}", Marker.UserBuffSize, ptrUserMemory.ToInt64), True, True)
            MELRADEXExit(EnterLogId)
            Return ptrUserMemory
        Else
            ' Same packing as the traced path, but without markers or a trace entry, into exactly
            ' DataSize bytes.
            Dim ptrUserMemory As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(DataSize)

            ' Increment through each string
            Dim NextStringPtr As IntPtr = ptrUserMemory
            For Each s In InputStrings
                Dim SingleStringSize As Integer = System.Text.Encoding.Unicode.GetByteCount(s) + 2
                CopyMemoryString(NextStringPtr, s, SingleStringSize)
                NextStringPtr += SingleStringSize
            Next

            ' Zero terminate this string array
            System.Runtime.InteropServices.Marshal.WriteInt16(NextStringPtr, CShort(0))

            Return ptrUserMemory
        End If
    End Function

    ''' <summary>
    ''' Checks a buffer only in debug or memory-stats mode, the same condition the allocators use to
    ''' add markers. Otherwise it returns without touching the pointer.
    ''' </summary>
    Public Sub MELRADEX_MemoryVerify(ByVal ptrBuffer As IntPtr)
        Dim EnterLogId As Integer
        Dim UserBuffSize As IntPtr

        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            EnterLogId = MELRADEXEnter("MELRADEXCommon.MELRADEX_MemoryVerify", EnterExitTraceLevels.Normal)
            MemoryVerify(ptrBuffer, UserBuffSize)
            MELRADEXExit(EnterLogId)
        End If
    End Sub

End Class

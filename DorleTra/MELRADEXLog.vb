#Region " Imports "
Option Explicit On
Option Infer Off
Option Strict On

Imports PelneVex
Imports System.IO
Imports System.Threading

Imports System
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
#End Region

''' <summary>
''' Writes through LogWriter or, when no file is open, into a circular string array that
''' DumpWrapTrace can copy into a file. Per-thread state sits in m_ThreadOptionList and shared state
''' is guarded by m_LogLock.
''' </summary>
Public Class MELRADEXLog
    Implements IDisposable

#Region " -Class Variables "
    Private Const ModuleName As String = "MELRADEXLog"

    ' -Public Shared vars/properties
    ''' <summary>Controls if info-level trace lines are buffered until one or more lines are written</summary>
    ''' <remarks>Default = <b>True</b></remarks>
    Public Shared Property AllowBufferedLines As Boolean = True

    ''' <summary>Controls if log should log current number of GDI objects, current Process handles, etc.</summary>
    Public Shared Property LogHandleCount As Boolean
    ''' <summary>Default log folder</summary>
    Private Shared s_DefaultLogFolder As String


    ' -Instance Variables
    Private m_cMELRADEX As MELRADEXCommon
    Private m_LogFolder As String = ""
    Private m_LogFileNamePrefix As String
    Private m_LogFileNameExtension As String
    Private m_LogFullPath As String                       ' full path to log file (for display to user)
    Private m_LogWriter As LogWriter
    ''' <summary>
    ''' A Mutex lets the owning thread take it again, so LogStart, LogStop, DumpWrapTrace and the
    ''' flush methods can call each other while holding it. Every WaitOne must be matched by a
    ''' ReleaseMutex on the same thread; ReleaseMutex on a thread that does not own it throws
    ''' ApplicationException.
    ''' </summary>
    Private m_LogLock As Mutex = New Mutex                ' Mutex held while logging the current thread

    Private m_IncludeTimeStamp As Boolean
    Private m_IncludeDurations As Boolean
    ''' <summary>
    ''' Counts characters plus 2 per line for the line break, not bytes, and only for lines sent
    ''' through WriteLineToOutput; headers written straight to m_LogWriter are not counted.
    ''' </summary>
    Private m_LogFileSize As Decimal

    ''' <summary>
    ''' 100 * 1024 * 1024; InsertMsg splits the file once m_LogFileSize exceeds it.
    ''' </summary>
    Private Const m_MaxLogFileSize As Decimal = 104857600     ' 100 MB
    Private m_TraceMemory As Boolean
    Private m_WrapTrace() As String
    Private m_WrapTraceStart As Integer
    ''' <summary>
    ''' -1 means no wrap trace; otherwise this is the slot for the next line. Start equal to Next
    ''' means empty, and a write that makes them equal pushes Start forward, so an array of N slots
    ''' keeps at most N-1 lines. Example with 3 slots: after A, B and C, Next is 0 and Start moves
    ''' to 1, so a dump shows only B and C.
    ''' </summary>
    Private m_WrapTraceNext As Integer = -1     ' Negative indicates no wrap trace
    Private m_GenerateInfoLines As Boolean = True
    Private m_LastDateDisplayed As Date
    Private m_NumWrapTraces As Integer
    ''' <summary>
    ''' True only while InsertMsg splits an oversized file, so the LogStart and LogStop stack traces
    ''' are left out of both files.
    ''' </summary>
    Private m_SplittingTrace As Boolean

    ''' <summary>
    ''' Nothing until some thread turns logging off; only False entries are stored, and a thread
    ''' with no entry logs.
    ''' </summary>
    Private m_ThreadLogging As Dictionary(Of Integer, Boolean) = Nothing
    Private m_ThreadLoggingLock As New Object

    Private m_Title As String

#End Region

#Region " -Class Properties "

    ''' <summary>Number of buffered lines written, but not flushed yet</summary>
    Friend Property BufferedLineCount As Integer

    Public Property Title As String
        Set(value As String)
            ' Only a change writes a line, and only when the new title is not empty and info lines
            ' are on.
            If value <> m_Title Then
                m_Title = value
                If Len(m_Title) > 0 AndAlso m_GenerateInfoLines Then
                    InsertMsg(Environment.NewLine & "Title=" & Title & Environment.NewLine, True, True)
                End If
            End If
        End Set
        Get
            Return m_Title
        End Get
    End Property

    ''' <summary>Returns the guid of this class</summary>
    Friend ReadOnly Property ClassGuid As Guid = Guid.NewGuid


    ''' <summary>The detail bits the log writes (LogDetailLevels, whose bits reach beyond Int32: the services' trace options set them).</summary>
    Public Property DetailLevel As Long
    ''' <summary>
    ''' The status window's (030) detail levels, its /TTH and /TTB switches; values are ours: the
    ''' bits it tests when it hands its trace on (high: ServiceComm; debug: Trivial as well).
    ''' </summary>
    Public Enum DetailLevels
        G_High = MELRADEXCommon.EventSeverity.ServiceComm
        H_Debug = G_High Or MELRADEXCommon.EventSeverity.Trivial
    End Enum
    Public Property StartFileNameWithDate As Boolean

    ''' <summary>Folder to place log files in.</summary>
    ''' <value>Full folder path.  If value is "\" then will turn off all log messages.</value>
    Public Property LogFolder() As String
        Set(value As String)
            Const ModName As String = "LogFolder"

            ' Appending an empty string turns Nothing into an empty string before Trim.
            value = Trim(value & "")
            If Len(value) < 2 Then Return
            ' Only drive-letter paths (second character a colon) or UNC paths are accepted;
            ' anything else is ignored and the folder stays as it was.
            If value.Substring(1, 1) <> ":" AndAlso Not value.StartsWith("\\") Then Return
            value = m_cMELRADEX.MELRADEX_BackslashAtEnd(value, "\")
            ' A UNC folder is ignored when the user name is SYSTEM.
            If value.StartsWith("\\") AndAlso System.Environment.UserName.ToUpperInvariant = "SYSTEM" Then Return

            ' The first folder accepted by any instance becomes the shared default that the first
            ' constructor uses when no folder is given.
            If Len(s_DefaultLogFolder) = 0 Then s_DefaultLogFolder = value
            ' The compare ignores case, so the same folder in other casing neither changes the
            ' field nor restarts the log.
            If value.ToUpperInvariant = m_LogFolder.ToUpperInvariant Then Return

            ' With no file open, any wrap trace carries on untouched.
            If Not LogIsOpen() Then
                ' -- We are not actively logging.  Just set the folder --
                m_LogFolder = value
                Return
            End If

            ' -- If we are logging, close the current trace and start a new one in the new location --
            InsertMsg("Closing trace to change to new trace folder: " & value)
            LogStop()
            Dim PrevLogFolder As String = m_LogFolder
            m_LogFolder = value
            ' The new log always uses time stamps, durations and info lines, whatever the previous
            ' LogStart chose, and LogStop has cleared every thread's buffer limit.
            LogStart(True, True, 0)
            ' -- Write message at beginning of new trace to let user know why the trace was closed --
            InsertMsg("Trace folder changed from: " & PrevLogFolder)

        End Set
        Get
            If m_LogFolder = "\" Then Return ""
            Return m_LogFolder
        End Get
    End Property

    ''' <summary>prefix for log file name</summary>
    Public Property LogFileNamePrefix() As String
        Set(value As String)
            m_LogFileNamePrefix = m_cMELRADEX.ForceValidFileName(value)
        End Set
        Get
            Return m_LogFileNamePrefix
        End Get
    End Property

    ''' <summary>Extension to use for log file name</summary>
    Public Property LogFileNameExtension() As String
        Set(value As String)
            m_LogFileNameExtension = m_cMELRADEX.ForceValidFileName(value)
            ' A missing dot is added: log becomes .log.
            If Not m_LogFileNameExtension.StartsWith(".") Then m_LogFileNameExtension = "." & m_LogFileNameExtension
        End Set
        Get
            Return m_LogFileNameExtension
        End Get
    End Property

    ''' <summary>
    ''' True while a file is open or a wrap trace exists; InsertMsg drops every message otherwise.
    ''' </summary>
    Public ReadOnly Property LogIsActive As Boolean
        Get
            Return m_LogWriter IsNot Nothing OrElse m_WrapTraceNext >= 0
        End Get
    End Property
#End Region

#Region " -LogStart "
    ''' <summary>Start writing to the log</summary>
    ''' <param name="GenerateInfoLines">True to make info lines (with MELRADEX_AddInfoMsg).</param>
    ''' <param name="WrapTraceSize">Size of wrap trace.  0 for MELRADEXLog trace file</param>
    ''' <remarks>Wrap trace is circular file that is written to without opening, writing, and closing
    ''' MELRADEXLog file.  Wrap trace can be written to MELRADEXLog with MELRADEX_DumpWrapLog.</remarks>
    Public Function LogStart(GenerateInfoLines As Boolean, WrapTraceSize As Integer) As Boolean
        ' Time stamps and durations are off in this form.
        Return LogStart(False, False, GenerateInfoLines, WrapTraceSize)
    End Function

    ''' <summary>Start writing to the log</summary>
    ''' <param name="IncludeTimeStamp">True if date/time stamp is put at start of a line</param>
    ''' <param name="IncludeDurations">True if we should include delta time for each line</param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function LogStart(Optional IncludeTimeStamp As Boolean = True, Optional IncludeDurations As Boolean = True, Optional WrapTraceSize As Integer = 0) As Boolean
        ' Info lines are always on in this form.
        Return LogStart(IncludeTimeStamp, IncludeDurations, True, WrapTraceSize)
    End Function

    ''' <summary>Start writing to the log</summary>
    ''' <param name="IncludeTimeStamp">True if date/time stamp is put at start of a line</param>
    ''' <param name="IncludeDurations">True if we should use lines to separate each method call</param>
    ''' <param name="WrapTraceSize">Size of wrap trace.  0 for MELRADEXLog trace file</param>
    ''' <returns>True=Log started successfully (or was already started), False=not started</returns>
    ''' <remarks>Wrap trace is circular file that is written to without opening, writing, and closing
    ''' MELRADEXLog file.  Wrap trace can be written to MELRADEXLog with MELRADEX_DumpWrapLog.</remarks>
    Public Function LogStart(IncludeTimeStamp As Boolean, IncludeDurations As Boolean, GenerateInfoLines As Boolean, WrapTraceSize As Integer) As Boolean
        ' -Log the function entry
        Const ModName As String = "LogStart"
        Dim Success As Boolean

        Try
            ' -Make sure we have exclusive access to the log
            m_LogLock.WaitOne()

            ' -Already opened by another instance?
            If m_LogWriter IsNot Nothing Then
                ' The Finally below still releases the mutex on this return, and the options
                ' passed in are ignored while a file is open.
                Return True
            End If

            ' -Save options
            m_IncludeTimeStamp = IncludeTimeStamp
            m_IncludeDurations = IncludeDurations
            m_GenerateInfoLines = GenerateInfoLines

            ' -Start the log
            If WrapTraceSize > 0 Then
                ' An existing wrap trace keeps its size and its lines; the new size is used only
                ' when none is active.
                If m_WrapTraceNext = -1 Then
                    ReDim m_WrapTrace(0 To WrapTraceSize - 1)
                    m_WrapTraceStart = 0
                    m_WrapTraceNext = 0
                End If

            Else
                ' The writer is Nothing here, so LogIsActive is true only when a wrap trace
                ' exists; its lines are dumped into a new file that stays open.
                If LogIsActive Then
                    DumpWrapTrace(True)

                Else
                    OpenLogFile()               ' Start logging to file.  Call subroutine so it can raise error handler (WrapTraceNext wouldn't be updated otherwise)
                End If
            End If

            ' OpenLogFile catches its own errors, so reaching this line does not prove a file is
            ' open; LogIsOpen tells.
            Success = True

        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.LogStart. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)

            Try
                LogStop()
                m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(4107), m_LogFullPath) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), vbCritical, "", vbCancel)
            Catch exMsg As Exception
                ' -Error while trying to use an invalid log file name - Just eat the message
            End Try

        Finally
            ' -Release lock on file
            m_LogLock.ReleaseMutex()
        End Try

        ' -Done
        Return Success

    End Function
#End Region
#Region " -OpenLogFile "
    ''' <summary>Opens log file if not already open</summary>
    Private Sub OpenLogFile()

        Const ModName As String = "OpenLogFile"
        Dim MachineNameUpper As String

        Try
            ' -Make sure we have exclusive access to the log
            m_LogLock.WaitOne()

            ' -Already opened by another instance?
            If m_LogWriter IsNot Nothing Then Return

            ' -Verify/create log folder
            If Len(LogFolder) = 0 Then
                If m_cMELRADEX.NoUserInterface Then
                    LogFolder = m_cMELRADEX.SharedDataFolderForProductVersion & "Traces\"
                Else
                    ' Text before the first dot of ProductVersion; TryParse leaves 0 when it is
                    ' not a number, and 0 means no version suffix. A version of 12.3 gives the
                    ' suffix 12.
                    Dim MajorPartString As String = m_cMELRADEX.ProductVersion.Split(New Char() {"."c})(0)
                    Dim MajorPart As Integer
                    Integer.TryParse(MajorPartString, MajorPart)

                    Dim PersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    ' GetFolderPath returns an empty string when the folder is not available, so a
                    ' fixed root is used instead.
                    If Len(PersonalFolder) = 0 Then PersonalFolder = "c:\Traces"
                    If MajorPart = 0 Then
                        LogFolder = PersonalFolder & String.Format("{0}\Traces\", m_cMELRADEX.BaseFolderForProduct)
                    Else
                        LogFolder = PersonalFolder & String.Format("{0}{1}\Traces\", m_cMELRADEX.BaseFolderForProduct, MajorPart)
                    End If
                End If
            End If

            ' -Folder exists?
            If Not Directory.Exists(MELRADEXCommon.MELRADEX_LocalPath(LogFolder)) Then
                ' If creating the folder fails, the unversioned folder under the Personal folder
                ' is tried; a second failure reaches the outer Catch, which closes the log and
                ' shows a message.
                Try
                    ' -Try to create folder
                    Directory.CreateDirectory(MELRADEXCommon.MELRADEX_LocalPath(LogFolder))
                Catch ex As Exception
                    Dim PersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    If Len(PersonalFolder) = 0 Then PersonalFolder = "c:\Traces"
                    ' -Default to using folder under "my documents"
                    LogFolder = PersonalFolder & String.Format("{0}\Traces\", m_cMELRADEX.BaseFolderForProduct)
                    If Not Directory.Exists(MELRADEXCommon.MELRADEX_LocalPath(LogFolder)) Then
                        ' -Try to create folder under my documents
                        Directory.CreateDirectory(MELRADEXCommon.MELRADEX_LocalPath(LogFolder))
                    End If
                End Try
            End If

            ' -Open the file
            MachineNameUpper = m_LogFileNamePrefix
            ' The machine name is appended unless the prefix already holds it in any casing:
            ' prefix AppLog on machine Pc1 gives AppLog Pc1.
            If Not MachineNameUpper.ToUpperInvariant.Contains(MachineName.LocalMachine.ComputerNameUpper) Then
                MachineNameUpper = MachineNameUpper & " " & MachineName.LocalMachine.ComputerName
            End If

            ' -Start the file name with date order?
            If StartFileNameWithDate Then
                ' The stamp has one-second resolution, so a second log in the same second gets -1,
                ' -2 and so on before the extension.
                Dim BaseFileName As String = $"{LogFolder}{Now:yyMMdd HHmmss} {MachineNameUpper}"
                m_LogFullPath = BaseFileName & m_LogFileNameExtension
                Dim Index As Integer
                Do While File.Exists(MELRADEXCommon.MELRADEX_LocalPath(m_LogFullPath))
                    Index += 1
                    m_LogFullPath = BaseFileName & "-" & Index.ToString & m_LogFileNameExtension
                Loop
            Else
                Dim BaseFileName As String = $"{LogFolder}{MachineNameUpper} {Now:yyMMdd HHmmss}"
                m_LogFullPath = BaseFileName & m_LogFileNameExtension
                Dim Index As Integer
                Do While File.Exists(MELRADEXCommon.MELRADEX_LocalPath(m_LogFullPath))
                    Index += 1
                    m_LogFullPath = BaseFileName & "-" & Index.ToString & m_LogFileNameExtension
                Loop
            End If

            m_LogWriter = New LogWriter(MELRADEXCommon.MELRADEX_LocalPath(m_LogFullPath), Me)
            m_LogFileSize = 0

            If m_GenerateInfoLines Then
                ' -Write trace header
                m_LogWriter.WriteLine(Environment.NewLine & String.Format("TraceLog for {0}, {1}, Product={2} {3}", m_cMELRADEX.ProductName, m_cMELRADEX.MELRADEX_ProgramName, m_cMELRADEX.MELRADEX_ProductNameFromId(m_cMELRADEX.MELRADEX_ProductId), m_cMELRADEX.ProductVersion) &
                                      String.Format(", MELRADEXProgramId={0}", m_cMELRADEX.MELRADEXProgramId) &
                                      ", PublishedVersion=" & m_cMELRADEX.MELRADEX_PublishedVersion() &
                                      ", AssemblyVersion=" & m_cMELRADEX.AssemblyVersion & vbNewLine &
                                      "Interactive=" & Environment.UserInteractive & ", Process ID=" & MELRADEXCommon.GetCurrentProcessId() &
                                      ", UserId=" & Environment.UserDomainName & "\" & m_cMELRADEX.MELRADEX_GetLogonId() &
                                      ", Machine=" & MachineName.LocalMachineName &
                                      ", Cluster=" & MachineName.LocalMachineClusterName &
                                      ", DebugMode=" & m_cMELRADEX.DebugMode &
                                      vbNewLine & "TraceFile='" & m_LogFullPath & "'" &
                                      vbNewLine & "OS Version=" & System.Environment.OSVersion.VersionString & ", " & m_cMELRADEX.OperatingSystemName &
                                            ", Processor Count=" & System.Environment.ProcessorCount &
                            ", x64 mode=" & m_cMELRADEX.Is_x64Mode &
                                      ", .Net Ver=" & System.Environment.Version.ToString &
                                      vbNewLine &
                                      String.Format("CurrentCulture={0}, CurrentUICulture={1}, CultureName={2}, UICultureName={3}", Thread.CurrentThread.CurrentCulture.EnglishName, Thread.CurrentThread.CurrentUICulture.EnglishName, Thread.CurrentThread.CurrentCulture.Name, Thread.CurrentThread.CurrentUICulture.Name) &
                            vbNewLine & "CommandLine=" & Environment.CommandLine & vbNewLine &
                            "Local times displayed. ")
                If Len(Title) > 0 Then
                    m_LogWriter.WriteLine(Environment.NewLine & "Title=" & Title)
                End If
                ' Left out when a split reopens the file, so only a real LogStart records its
                ' caller.
                If Not m_SplittingTrace Then
                    m_LogWriter.WriteLine(Environment.NewLine & "LogStart from: " & vbNewLine & MELRADEXCommon.StackTrace(True, 2))
                End If
            End If

            ' A date that never equals today makes the next written line start with the date and
            ' thread header.
            m_LastDateDisplayed = #1/1/1900#

        Catch ex As Exception
            ' -Disable wrap trace
            m_WrapTraceNext = -1
            m_LogFileSize = 0

            ' -Close log file
            CloseLogFile()

            Try
                m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(4107), m_LogFullPath) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), vbCritical, "", vbCancel)
            Catch exMsg As Exception
                ' -Error while trying to use an invalid log file name - Just eat the message
            End Try

        Finally
            ' -Release lock on file
            m_LogLock.ReleaseMutex()
        End Try

    End Sub
#End Region
#Region " -CloseLogFile "
    Private Sub CloseLogFile()
        Const ModName As String = "CloseLogFile"

        Try
            ' -Make sure we have exclusive access to the log
            m_LogLock.WaitOne()

            ' -Overwrite any pending messages
            If m_LogWriter IsNot Nothing Then
                If m_GenerateInfoLines Then
                    m_LogWriter.WriteLine(String.Format("{0:HH:mm:ss.fff} Log Closed. {0:yyyy-MM-dd} ", Now) & New String("="c, 60))
                End If
                m_LogWriter.Dispose()
            End If

        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.CloseLogFile. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)

        Finally
            ' -No log
            m_LogWriter = Nothing
            ' The Finally clears the writer even if Dispose threw, so LogIsOpen is False
            ' afterwards.
            m_LogFileSize = 0

            ' -Release lock on file
            If m_LogLock IsNot Nothing Then m_LogLock.ReleaseMutex()
        End Try

    End Sub
#End Region
#Region " -LogStop "
    ''' <summary>Stop writing to the log</summary>
    Public Sub LogStop()
        Const ModName As String = "LogStop"

        ' Buffered lines are flushed first so they reach the file or wrap trace before either is
        ' closed.
        Try
            ' -Make sure we have exclusive access to the log
            m_LogLock.WaitOne()

            ' -Write any saved buffered lines to log
            FlushBufferedLinesAllThreads()
            ' Affects only the calling thread's entry; the Clear below drops every thread's
            ' options and last time stamps anyway, so each thread's next line shows 0.000.
            BufferedLinesMax = 0

            ' -Remove all thread info
            m_ThreadOptionList.Clear()
            m_LogFileSize = 0

            ' -Disable wrap trace
            If m_WrapTraceNext <> -1 Then
                ' The wrap trace is thrown away here, not written to any file.
                ReDim m_WrapTrace(-1)
                m_WrapTraceStart = 0
                m_WrapTraceNext = -1
            End If

            ' -No log?
            If m_LogWriter Is Nothing Then
                ' -Nothing to do
            Else
                ' -We have a log to write to
                ' -"Stop" message
                If m_GenerateInfoLines AndAlso Not m_SplittingTrace Then
                    Using New MELRADEXMutexWait(m_LogLock)
                        m_LogWriter.WriteLine(Environment.NewLine & "LogStop from: " & vbNewLine & MELRADEXCommon.StackTrace(True, 2))
                    End Using
                End If
                ' CloseLogFile adds the closing line, so it follows the LogStop stack trace.
                CloseLogFile()
            End If

        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.LogStop. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)

            CloseLogFile()

            ' -Disable wrap trace
            ReDim m_WrapTrace(-1)
            m_WrapTraceStart = 0
            m_WrapTraceNext = -1

        Finally
            ' -Release lock on file
            m_LogFileSize = 0
            m_LogLock.ReleaseMutex()
        End Try

    End Sub
#End Region
#Region " -InsertMsg "
    ''' <summary>The calling thread's options, made on its first message. Options are keyed by the
    ''' native thread id; the managed id is kept only for header text. The caller holds m_LogLock.</summary>
    Private Function CurrentThreadOptions() As ThreadOptions
        Dim ThreadOptions As ThreadOptions = Nothing
        If m_ThreadOptionList.TryGetValue(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions) = False Then
            ThreadOptions = New ThreadOptions
            ThreadOptions.ManagedThreadId = Thread.CurrentThread.ManagedThreadId
            m_ThreadOptionList.Add(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions)
        End If
        Return ThreadOptions
    End Function

    ''' <summary>Write a message to the log, along with indented date/time info</summary>
    ''' <param name="Message">Message to put in log</param>
    ''' <param name="AutoIndent">True (default) if we should automatically add enough spaces to indent message based on the current stack depth of PROCEDURE. and PROPERTY. functions.</param>
    ''' <remarks>User can control the time and duration displayed in log with <see cref="LogStart"/> method.</remarks>
    Public Sub InsertMsg(Message As String, Optional AutoIndent As Boolean = True, Optional AllowWrap As Boolean = True)
        Const ModName As String = "InsertMsg"

        ' -Return now if log is not active
        If Not LogIsActive Then Return

        ' -Return now if log is not already active
        If LogIsOpen() AndAlso Not WriteLogForThread Then Return

        ' -Insert messages until error occurs

        Try
            ' -Wait for lock to write to log stream if the member is even defined
            If (m_LogWriter IsNot Nothing) Then
                Try
                    ' This wait comes before m_LogLock is taken, so the thread does not hold the
                    ' log mutex while it waits.
                    m_LogWriter.MsgsCanBeQueued.WaitOne()
                Catch ex As Exception
                    ' -MsgsCanBeQueued can only be called once and the event is disposed after being called once (in the dispose method).
                    '  We must ignore the exception when this occurs and let the next call to WriteLine thrown an ObjectDisposedException
                    '  caught in the ObjectDisposedException handling block.
                End Try
            End If
            ' -Wait for the lock to be acquired
            m_LogLock.WaitOne()

            Dim ThreadOptions As ThreadOptions = CurrentThreadOptions()

            ' The split check runs before the current message is formatted, so the marker line
            ' ends the old file and this message opens the new one. LogStop flushes every thread's
            ' buffer and clears all thread options before the restart; the re-entrant mutex lets
            ' both calls run while this method holds it.
            If m_LogFileSize > m_MaxLogFileSize Then
                Dim ThreadBufferedLinesMax As Integer = ThreadOptions.ThreadBufferedLinesMax
                m_LogWriter.WriteLine(String.Format("{0:HH:mm:ss.fff} {0:yyyy-MM-dd} === Splitting log due to large size ===", Now))
                m_SplittingTrace = True

                LogStop()

                m_LastDateDisplayed = #1/1/1900#
                ' WrapTraceSize 0 makes the split always reopen a file; LogStop has already
                ' discarded any wrap trace.
                LogStart(m_IncludeTimeStamp, m_IncludeDurations, m_GenerateInfoLines, WrapTraceSize:=0)
                m_SplittingTrace = False
                BufferedLinesMax = ThreadBufferedLinesMax
                ThreadOptions = CurrentThreadOptions()

            End If

            ' -Use a shared stringbuilder for efficiency
            Static OutputString As New Text.StringBuilder(8192)
            OutputString.Clear()

            ' These baselines start at 0, so the first traced memory line reports the whole heap
            ' and working set as the change.
            Static OldProcessHandleCount As Integer
            Static OldWorkingSet As Long
            Static OldManagedMemory As Long

            ' -Add memory usage info?
            If m_TraceMemory Then
                Dim NewManagedMemory As Long = GC.GetTotalMemory(False)
                ' Shifting by 10 divides by 1024 and rounds toward minus infinity: a gain of
                ' 40,960 bytes gives 40K, which passes the 32K limit, while a loss of a few bytes
                ' gives -1.
                Dim ManagedMemoryChange As Long = (NewManagedMemory - OldManagedMemory) >> 10
                Dim NewWorkingSet As Long = Environment.WorkingSet
                Dim WorkingSetChange As Long = (NewWorkingSet - OldWorkingSet) >> 10

                ' A full line needs a change of at least 32K managed or 64K working set; at 256K
                ' managed or more a blank line is added first so large jumps stand out.
                If Math.Abs(ManagedMemoryChange) >= 32 OrElse Math.Abs(WorkingSetChange) >= 64 Then
                    ' -Managed memory changed >= 32 KB or working set changed >= 64 KB
                    If Math.Abs(ManagedMemoryChange) >= 256 Then OutputString.Append(Environment.NewLine)
                    ' The format always shows a sign: 1234 prints as +1,234 and zero as +0.
                    OutputString.AppendFormat("---- Managed Memory Change={0:+#,##0;-#,##0}K, Managed Memory={1:n0}K, WorkingSet Change={2:+#,##0;-#,##0}K, WorkingSet={3:n0}K",
                                              ManagedMemoryChange, NewManagedMemory >> 10, WorkingSetChange, NewWorkingSet >> 10)
                    OutputString.Append(Environment.NewLine)
                    OldManagedMemory = NewManagedMemory
                    OldWorkingSet = NewWorkingSet

                ElseIf NewManagedMemory <> OldManagedMemory Then
                    ' -Managed memory changed, but not much - Just trace the change in managed memory
                    If ManagedMemoryChange > 8 Then
                        OutputString.AppendFormat("---- Managed Memory Change={0:+#,##0;-#,##0}K, Managed Memory={1:n0}K", ManagedMemoryChange, NewManagedMemory >> 10)
                        OutputString.Append(Environment.NewLine)
                    End If
                    OldManagedMemory = NewManagedMemory
                    OldWorkingSet = NewWorkingSet
                End If
            End If

            ' -Add process handle count?
            If LogHandleCount Then
                Dim ThisProcess As Process = Process.GetCurrentProcess
                With ThisProcess
                    ' A line is added only when the handle count differs from the last one this
                    ' instance saw; the thread count is shown with it but never triggers a line on
                    ' its own.
                    If .HandleCount <> OldProcessHandleCount Then
                        OldProcessHandleCount = .HandleCount
                        OutputString.AppendFormat("---- HandleCount={0:n0}, Threads.Count={1:n0}", .HandleCount, .Threads.Count)
                        OutputString.Append(Environment.NewLine)
                    End If
                End With
            End If

            Dim SpacesToIndent As Integer = 2
            ' -Indent the message?
            If AutoIndent Then
                ' Four spaces per stack entry plus the base 2: three entries give 14 spaces.
                SpacesToIndent = m_cMELRADEX.MELRADEX_StackEntries * 4 + 2
            End If

            ' -Get the current date for this message
            Dim TimeTaken As Double = MELRADEXCommon.HighResTimer()

            ' -Do we have a date and time stamp?
            Dim MessageTextIndent As Integer
            ' With durations, 21 is 12 characters for HH:mm:ss.fff plus 9 for the duration field
            ' (a space and 8 columns), so continuation lines line up under the message text.
            If m_IncludeTimeStamp Then
                ' -Do we have durations?
                If m_IncludeDurations Then
                    ' -Make sure the DurationNum Format is 0 digit to left of decimal and 3 digits to right
                    MessageTextIndent = 21          ' Indent beyond time and deltaT fields
                    ' - Display deltatime
                    If ThreadOptions.LastTimeStamp = 0.0 Then
                        ' LastTimeStamp 0 marks the first message on this thread since its options
                        ' were created; the padded 0.000 keeps the 9 character field.
                        OutputString.AppendFormat("{0:HH:mm:ss.fff}", Now)
                        OutputString.Append("    0.000")
                    Else
                        ' The timer value is treated as milliseconds here, as FromMilliseconds and
                        ' the ms dur header show.
                        Dim Dur As Double = TimeTaken - ThreadOptions.LastTimeStamp
                        ' -Verify timer math
                        If Dur < 0 Then
                            ' A negative interval gets a warning line before the stamp, and the
                            ' negative value is still printed.
                            OutputString.AppendFormat("** Unexpected timer change ** LastTime={0}, NewTime={1}", ThreadOptions.LastTimeStamp, TimeTaken)
                            OutputString.Append(Environment.NewLine)
                        End If
                        OutputString.AppendFormat("{0:HH:mm:ss.fff}", Now)
                        ' Up to 9000 ms prints with three decimals in 8 columns, 1234.5678 giving
                        ' 1234.568. Longer gaps drop the milliseconds and print as a TimeSpan,
                        ' 12345 ms giving 00:00:12, which also fills 8 columns.
                        If Dur <= 9000.0 Then
                            OutputString.AppendFormat(" {0,8:0.000}", Dur)
                        Else
                            Dim Duration As TimeSpan = TimeSpan.FromMilliseconds(Dur)
                            ' Removing the milliseconds part keeps TimeSpan.ToString from adding a
                            ' fraction.
                            Duration -= TimeSpan.FromMilliseconds(Duration.Milliseconds)

                            OutputString.AppendFormat(" {0,8}", Duration.ToString)
                        End If
                    End If

                Else
                    ' -Time stamps w/o durations
                    MessageTextIndent = 8
                    OutputString.AppendFormat("{0:HH:mm:ss} ", TimeOfDay)
                End If
            Else
                ' -No Timestamp so user indent is right
            End If
            ' Updated even without time stamps and even when the line is only queued, so the next
            ' duration on this thread always counts from this message.
            ThreadOptions.LastTimeStamp = TimeTaken

            ' -Add the message text to the log file, adding the specified indentions from the 2nd line onwards
            If m_GenerateInfoLines Then
                OutputString.Append(Space(SpacesToIndent))
                ' Each embedded line break is followed by SpacesToIndent plus MessageTextIndent
                ' spaces: with 14 and 21 that is 35, so wrapped text lines up with the first line.
                ' Without info lines the message goes out as given, but any time prefix is still
                ' added.
                OutputString.Append(Replace(Message, Environment.NewLine, Environment.NewLine & Space(SpacesToIndent + MessageTextIndent)))
            Else
                OutputString.Append(Message)
            End If

            ' -Done, write it to the message
            WriteLineToOutput(OutputString.ToString, AllowWrap, ThreadOptions, MELRADEXCommon.GetCurrentThreadId(), Thread.CurrentThread.ManagedThreadId, m_cMELRADEX.LogTaskId, m_cMELRADEX.ThreadSessionId)

            ' -Flush buffered lines now if we have a buffered limit and we have reached the limit
            If ThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso
                ThreadOptions.ThreadBufferedLines.Count >= ThreadOptions.ThreadBufferedLinesMax Then
                FlushBufferedLines()
            End If

        Catch ex As ObjectDisposedException
            ' -Object is being disposed.  Turn off log so we don't continue getting errors on every trace call
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.InsertMsg. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Information, 0)
            ' Only the file is closed; the wrap trace and thread options survive.
            CloseLogFile()
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.InsertMsg. " & vbNewLine & ex.ToString, False, EventLogEntryType.Error, 0)

            ' Any other error stops everything, discarding the wrap trace and every thread's
            ' options.
            LogStop()

        Finally
            ' -Release mutex lock
            m_LogLock.ReleaseMutex()
        End Try

    End Sub
#End Region
#Region " -MemoryStatsStart\Stop "
    Public ReadOnly Property MemoryStatsActive As Boolean
        Get
            m_LogLock.WaitOne()
            Dim Active As Boolean = m_TraceMemory
            m_LogLock.ReleaseMutex()
            Return Active
        End Get
    End Property

    ''' <summary>Cause log messages to contain memory and handle count information</summary>
    Public Sub MemoryStatsStart()
        m_LogLock.WaitOne()
        m_TraceMemory = True
        m_LogLock.ReleaseMutex()
    End Sub

    ''' <summary>Cause program to stop logging memory and handle count info</summary>
    Public Sub MemoryStatsStop()
        m_LogLock.WaitOne()
        m_TraceMemory = False
        m_LogLock.ReleaseMutex()
    End Sub
#End Region

#Region " -LogIsOpen "
    ''' <summary>Test to see if the log file is open</summary>
    Public Function LogIsOpen() As Boolean
        ' True only for an open file; LogIsActive is also true while only the wrap trace collects.
        Return m_LogWriter IsNot Nothing
    End Function
#End Region
#Region " -DumpWrapTrace "
    ''' <summary>Add contents of wrap trace to log</summary>
    ''' <param name="ContinueTrace">True if we are starting trace and we should continue it.  Not public.</param>
    ''' <remarks>DumpWrapTrace returns immediately if the log file is already open or if wrap trace is disabled</remarks>
    Public Sub DumpWrapTrace(Optional ContinueTrace As Boolean = False)
        Const ModName As String = "DumpWrapTrace"
        Dim Index As Integer

        ' -Write any buffered lines first
        FlushBufferedLinesAllThreads()
        If LogIsOpen() Then Return
        If m_LogLock Is Nothing Then Return

        Try
            ' -Make sure we have exclusive access to the log
            m_LogLock.WaitOne()
            ' The calling thread's logging switch is turned back on before anything else, even
            ' when no wrap trace exists.
            WriteLogForThread = True

            ' -Wrap trace disabled?
            If m_WrapTraceNext = -1 Then
                Return
            End If

            ' -Open log file
            m_NumWrapTraces += 1
            ' m_NumWrapTraces is reset in WriteLineToOutput when the date changes, so the limit is
            ' 100 dumps per calendar day; after that each dump keeps the file open.
            If m_NumWrapTraces >= 100 Then
                ' Avoid infinite loop of closing wrap trace because the log file got so big
                ContinueTrace = True
            End If
            ' If OpenLogFile fails it shows its own message, sets the wrap index to -1 and leaves
            ' m_LogWriter Nothing, so the writes below then throw NullReferenceException.
            OpenLogFile()

            ' -Add "wrap trace" message
            If m_GenerateInfoLines AndAlso Not ContinueTrace Then
                m_LogWriter.WriteLine("--Wrap trace of saved events--")
                m_LogWriter.WriteLine("DumpWrapTrace celled from: " & MELRADEXCommon.StackTrace(True, 1))
            End If


            ' -Dump the wrap trace
            Index = m_WrapTraceStart
            ' Walks from the oldest line to the newest; an empty trace writes only the blank line.
            Do While Index <> m_WrapTraceNext
                m_LogWriter.WriteLine(m_WrapTrace(Index))
                Index = CalcNextWrapIndex(Index)
            Loop
            m_LogWriter.WriteLine("")

            ' -Empty now
            m_WrapTraceStart = 0
            ' The buffer is emptied but kept, so after the file closes lines collect again from
            ' slot 0.
            m_WrapTraceNext = 0

            ' LogStart passes True: the file stays open and the wrap trace is dropped. Otherwise
            ' the file is closed and collecting goes on.
            If ContinueTrace Then
                ' -Disable wrap trace
                ReDim m_WrapTrace(-1)
                m_WrapTraceStart = 0
                m_WrapTraceNext = -1

            Else
                ' -Close the log file
                CloseLogFile()
            End If

        Catch ex As Exception
            ' -Not open
            CloseLogFile()

            ' -Disable wrap trace
            m_WrapTraceNext = -1
            m_LogFileSize = 0
            ReDim m_WrapTrace(-1)

            ' A failed OpenLogFile above ends here as a NullReferenceException after it has
            ' already shown its own message, so no boxes are shown for this type.
            If TypeOf ex Is NullReferenceException Then
                ' -Not sure why we could have NullReferenceException errors, but after showing just a few error messages to user, we should no longer display them.
            Else
                Try
                    m_cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(4108) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), vbCritical, "", vbCancel)
                    m_cMELRADEX.MELRADEXMsgBox("The following error occurred attempting make an entry into the file: " & vbNewLine & m_LogFullPath & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), vbCritical, "", vbCancel)
                Catch exMsg As Exception
                    ' -Error while trying to use an invalid log file name - Just eat the message
                End Try
            End If

        Finally
            ' -Release lock on file
            If m_LogLock IsNot Nothing Then m_LogLock.ReleaseMutex()
        End Try

    End Sub
#End Region
#Region " -CalcNextWrapIndex "
    ''' <summary>calculate next wrap trace index</summary>
    Private Function CalcNextWrapIndex(CurIndex As Integer) As Integer
        ' -Calc the next point in the wrap trace array
        Dim NewIndex As Integer = CurIndex + 1
        ' Past the last slot the index wraps to 0.
        If NewIndex > UBound(m_WrapTrace) Then NewIndex = 0

        Return NewIndex

    End Function
#End Region
#Region " -Dispose Pattern "

    ''' <summary>Dispose of the MELRADEXLog class</summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Calls the Class Destructor and tell the Garbage Collector
        ' to skip the finalize (Destructor) method when it gets around
        ' to it. Resources released via IDisposable.Dispose don't need to
        ' be released via the Finalize method.
        Dispose(False)
        ' Let the Garbage collector know it doesn't need to run
        ' the Finalize method since Dispose has already run.
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>Class Destructor</summary>
    Protected Overridable Overloads Sub Dispose(FromFinalize As Boolean)

        ' Key class cleanup code
        ' Normally you would test a managed resource to see if it has
        ' a zero value (Is Nothing) before disposing of it and setting
        '  it to zero.
        ' When the Finalize (destructor) method calls  Dispose, all
        ' managed resources must be released by Dispose before they
        ' are garbage collected. Be sure not to do any dynamic variable
        ' procident, create a new instance, or exit a function or even
        ' call a function in a module from inside this dispose
        ' routine. This could result in a memory leak because variables
        ' would remain in the stack after garbage collection.
        ' In a multi-thread or multi-processor environment, be sure
        ' that either Dispose or Finalize replaces destructor code
        ' (never use both).
        Try
            ' The cleanup is skipped once the lock has been released,
            ' to avoid running Dispose twice.
            If FromFinalize = False AndAlso m_LogLock IsNot Nothing Then
                ' Dispose of all managged resources here.
                ' This section contains the class destructor code
                LogStop()
                ' Release locks and objects
                If m_LogLock IsNot Nothing Then
                    ' After this m_LogLock is Nothing, so members that call WaitOne without
                    ' testing for Nothing throw.
                    m_LogLock.WaitOne()
                    m_LogLock.Dispose()
                    m_LogLock = Nothing
                End If
                m_ThreadLogging = Nothing
                m_ThreadOptionList = Nothing
            End If
        Catch ex As Exception
            ' -Just eat any exceptions from here
        End Try
    End Sub
#End Region

#Region " MELRADEXLog constructors/member "

    ''' <summary>Start a log file</summary>
    ''' <param name="cMELRADEX">Parent MELRADEXCommon object</param>
    ''' <param name="Folder">Path to log folder</param>
    ''' <param name="FileNamePrefix">file name prefix</param>
    ''' <param name="FileNameExtension">file name extension</param>
    ''' <remarks>Constructor sets properties to specific user specified values</remarks>
    Public Sub New(cMELRADEX As MELRADEXCommon, Optional Folder As String = "", Optional FileNamePrefix As String = "AppLog", Optional FileNameExtension As String = ".MELRADEX_Log")
        Me.StartFileNameWithDate = True
        ' Must be set before the property setters below, which call into it.
        m_cMELRADEX = cMELRADEX
        If Len(Folder) = 0 Then
            ' If the shared default is still empty the setter ignores it and the folder stays
            ' empty, so OpenLogFile later picks a default folder.
            LogFolder = s_DefaultLogFolder
        Else
            LogFolder = Folder
        End If
        LogFileNamePrefix = FileNamePrefix
        LogFileNameExtension = FileNameExtension
    End Sub

    ''' <summary>Start a log file</summary>
    ''' <param name="cMELRADEX"></param>
    ''' <param name="Folder">Path to log folder</param>
    ''' <param name="FileNamePrefix">file name prefix</param>
    ''' <param name="FileNameExtension">file name extension</param>
    ''' <param name="StartFileNameWithDate">True (default) if filename should start with date, False if date should follow prefix</param>
    ''' <remarks>Constructor sets properties to specific user specified values</remarks>
    Public Sub New(cMELRADEX As MELRADEXCommon, Folder As String, FileNamePrefix As String, FileNameExtension As String, StartFileNameWithDate As Boolean)
        Me.StartFileNameWithDate = True
        m_cMELRADEX = cMELRADEX
        ' This constructor never falls back to the shared default folder.
        LogFolder = Folder
        LogFileNamePrefix = FileNamePrefix
        LogFileNameExtension = FileNameExtension
        Me.StartFileNameWithDate = StartFileNameWithDate
    End Sub
#End Region

#Region " MELRADEXLog "
    ''' <summary>Returns or sets if logging is enabled for the current thread</summary>
    Public Property WriteLogForThread As Boolean
        Set(value As Boolean)
            SyncLock m_ThreadLoggingLock
                ' The dictionary is made only when a thread turns logging off; turning it on just
                ' removes the entry.
                If m_ThreadLogging Is Nothing AndAlso value = False Then
                    m_ThreadLogging = New Dictionary(Of Integer, Boolean)
                End If
                If m_ThreadLogging IsNot Nothing Then
                    Dim ThreadId As Integer = MELRADEXCommon.GetCurrentThreadId()
                    If m_ThreadLogging.ContainsKey(ThreadId) Then m_ThreadLogging.Remove(ThreadId)
                    If value = False Then m_ThreadLogging.Add(ThreadId, value)
                End If
            End SyncLock
        End Set
        Get
            Dim Enabled As Boolean = True
            SyncLock m_ThreadLoggingLock
                If m_ThreadLogging IsNot Nothing Then
                    Dim ItemEnabled As Boolean = True
                    If m_ThreadLogging.TryGetValue(MELRADEXCommon.GetCurrentThreadId(), ItemEnabled) Then
                        Enabled = ItemEnabled
                    End If
                End If
            End SyncLock
            Return Enabled
        End Get
    End Property


#Region " -Buffered lines to a write "

    ''' <summary>Controls how many lines are buffered before writing to log.</summary>
    ''' <value>0 to write all saved info lines to log before returning from MELRADEX_AddInfoMsg (similar to
    '''  older code not using any buffering).<br/>
    ''' &gt;0 to buffer lines and write them once the buffer is full.<br/>
    ''' </value>
    ''' <remarks>Note, buffered lines are only enabled for the current thread (to avoid some other
    '''  thread from writing to the log while we are holding buffered traces))</remarks>
    Public Property BufferedLinesMax As Integer
        Set(value As Integer)
            Const ModName As String = "BufferedLinesMax"
            Try
                ' With AllowBufferedLines False every request becomes 0, which also flushes this
                ' thread's queue.
                m_LogLock.WaitOne()

                ' -Allowing buffered lines?
                If AllowBufferedLines = False Then
                    ' -Don't allow buffering
                    value = 0
                End If

                Dim ThreadOptions As ThreadOptions = Nothing
                ' Applies to the calling thread only. A limit at or below the number already
                ' queued, 0 included, flushes the queue at once; a thread with no options gets
                ' them only for a limit above 0.
                If m_ThreadOptionList.TryGetValue(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions) Then
                    ' -Allocate the linked list is necessary
                    If ThreadOptions.ThreadBufferedLines Is Nothing Then
                        ' When a queue has to be made, a negative value makes the Queue
                        ' constructor throw ArgumentOutOfRangeException, which is rethrown after
                        ' the Finally releases the mutex.
                        ThreadOptions.ThreadBufferedLines = New Queue(Of SavedLine)(value)
                    End If

                    ' -Set new value
                    ThreadOptions.ThreadBufferedLinesMax = value

                    ' -Flush if this hasn't been written yet
                    If value <= ThreadOptions.ThreadBufferedLines.Count Then FlushBufferedLines()

                ElseIf value > 0 Then
                    ' -Add new thread options
                    ThreadOptions = New ThreadOptions
                    ThreadOptions.ManagedThreadId = Thread.CurrentThread.ManagedThreadId
                    ThreadOptions.ThreadBufferedLines = New Queue(Of SavedLine)(value)
                    ThreadOptions.ThreadBufferedLinesMax = value
                    m_ThreadOptionList.Add(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions)
                End If

            Catch ex As Exception
                Throw

            Finally
                m_LogLock.ReleaseMutex()
            End Try

        End Set
        Get
            Try
                m_LogLock.WaitOne()

                Dim ThreadOptions As ThreadOptions = Nothing
                If m_ThreadOptionList.TryGetValue(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions) Then
                    Return ThreadOptions.ThreadBufferedLinesMax
                Else
                    ' A thread with no options reports 0.
                    Return 0
                End If

            Catch ex As Exception
                Throw

            Finally
                m_LogLock.ReleaseMutex()
            End Try

        End Get
    End Property

    Public Sub FlushBufferedLinesAllThreads()
        FlushBufferedLinesSince(Double.MaxValue)
    End Sub

    Friend Sub FlushBufferedLinesSince(OldestWrite As Double)
        Const ModName As String = "FlushBufferedLinceSince"

        Try
            m_LogLock.WaitOne()

            Dim KeyPair As KeyValuePair(Of Integer, ThreadOptions)
            For Each KeyPair In m_ThreadOptionList
                Dim ThreadOptions As ThreadOptions = KeyPair.Value

                ' -Are we buffering lines for this thread?
                With ThreadOptions
                    ' Threads whose last message is newer than OldestWrite are skipped, so only
                    ' idle threads are flushed; Double.MaxValue flushes all.
                    If .ThreadBufferedLines Is Nothing OrElse .ThreadBufferedLines.Count = 0 OrElse .LastTimeStamp > OldestWrite Then Continue For
                    Dim LinesWritten As Integer = 0
                    Dim PrevLogTaskId As String = ""
                    Dim PrevSessionId As String = ""
                    ' -write any buffered lines
                    Do While .ThreadBufferedLines.Count > 0
                        ' -Log now?
                        Dim NextLine As SavedLine = .ThreadBufferedLines.Dequeue
                        BufferedLineCount -= 1
                        LinesWritten += 1
                        ' Lines are dequeued even when no log is active, so they are discarded
                        ' then.
                        If LogIsActive Then
                            PrevLogTaskId = NextLine.LogTaskId
                            PrevSessionId = NextLine.SessionId
                            ' Nothing as ThreadOptions makes WriteLineToOutput write the line
                            ' rather than queue it again, and the saved ids give the producer's
                            ' header.
                            WriteLineToOutput(NextLine.LogLine, True, Nothing, KeyPair.Key, NextLine.ManagedThreadId, NextLine.LogTaskId, NextLine.SessionId)
                        End If
                    Loop

                    ' The summary line appears only in debug mode with info lines on.
                    If LinesWritten > 0 AndAlso LogIsActive AndAlso m_GenerateInfoLines AndAlso m_cMELRADEX.DebugMode Then
                        WriteLineToOutput(String.Format("{0:HH:mm:ss} FlushBufferedLinesSince flushed {1:n0} lines for ThreadId={2}({3})", Now, LinesWritten, KeyPair.Key, .ManagedThreadId), True, Nothing, KeyPair.Key, .ManagedThreadId, PrevLogTaskId, PrevSessionId)
                    End If
                End With
            Next
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.FlushBufferedLinceSince. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)
            CloseLogFile()

        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Write the MELRADEX_AddInfoMsg/_MELRADEX_Progressbar lines to the log if they are someh</summary>
    ''' <remarks>This flushes this threads buffers, but not those of other threads</remarks>
    Public Sub FlushBufferedLines()
        Const ModName As String = "FlushBufferedLines"
        FlushBufferedLines(MELRADEXCommon.GetCurrentThreadId())
    End Sub

    Private Sub FlushBufferedLines(ThreadId As Integer)
        Const ModName As String = "FlushBufferedLines"

        If m_LogLock IsNot Nothing Then
            Try
                m_LogLock.WaitOne()

                Dim ThreadOptions As ThreadOptions = Nothing
                If m_ThreadOptionList.TryGetValue(ThreadId, ThreadOptions) = False Then Return

                With ThreadOptions
                    ' -Something to write?
                    If .ThreadBufferedLines Is Nothing OrElse .ThreadBufferedLines.Count = 0 Then Return

                    ' -Write any buffered lines
                    Do While .ThreadBufferedLines.Count > 0
                        ' -Log now?
                        Dim NextLine As SavedLine = .ThreadBufferedLines.Dequeue
                        BufferedLineCount -= 1
                        If LogIsActive Then
                            WriteLineToOutput(NextLine.LogLine, True, Nothing, NextLine.ThreadId, NextLine.ManagedThreadId, NextLine.LogTaskId, NextLine.SessionId)
                        End If
                    Loop
                End With

            Catch ex As Exception
                m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.FlushBufferedLines. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)
                CloseLogFile()

            Finally
                If m_LogLock IsNot Nothing Then m_LogLock.ReleaseMutex()
            End Try
        End If
    End Sub


    Private m_ThreadOptionList As New Dictionary(Of Integer, ThreadOptions)

    ''' <summary>Lines saved in buffer to be written to MELRADEXLog</summary>
    Private Class SavedLine
        ''' <summary>
        ''' Ids are captured when the line is made, so a later flush by another thread prints the
        ''' producer's header.
        ''' </summary>
        Public Property LogTaskId As String
        Public Property SessionId As String
        Public Property ThreadId As Integer
        Public Property ManagedThreadId As Integer
        Public Property LogLine As String
    End Class


    ''' <summary>Keep track of information that is translated for each thread</summary>
    Private Class ThreadOptions
        ''' <summary>
        ''' Nothing until buffering is set for the thread; lines queue only while
        ''' ThreadBufferedLinesMax is above 0.
        ''' </summary>
        Public Property ThreadBufferedLines As Queue(Of SavedLine)
        Public Property ThreadBufferedLinesMax As Integer
        ''' <summary>
        ''' 0 means no message yet on this thread.
        ''' </summary>
        Public Property LastTimeStamp As Double
        Public Property ManagedThreadId As Integer

    End Class
    Private Sub WriteLineToOutput(OutputString As String, AllowWrap As Boolean, ThreadOptions As ThreadOptions,
                                   ThreadId As Integer, ManagedThreadId As Integer, LogTaskId As String, SessionId As String)

        Const ModName As String = "WriteLineToOutput"

        ' Per-instance statics holding the last thread, session and task printed, so a header is
        ' written only when one changes; callers must hold m_LogLock.
        Static ThreadIdToDisplay As Integer
        Static PrevManagedThreadId As Integer
        Static PrevSessionId As String = ""
        Static PrevLogTaskId As String = ""

        Dim AddDateInfo As Boolean

        Try
            ' 0 means the calling thread; flush paths pass the producer's ids instead.
            If ThreadId = 0 Then
                ThreadId = MELRADEXCommon.GetCurrentThreadId()
            End If
            If ManagedThreadId = 0 Then
                ManagedThreadId = Thread.CurrentThread.ManagedThreadId
            End If

            ' -Write to the log as we generated it, or save it until we have buffered up message
            ' -Saved until each time we have generated x messages, or
            If ThreadOptions IsNot Nothing AndAlso
                ThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso
                ThreadOptions.ThreadBufferedLinesMax > 0 Then
                ' -We are using a linked list to write lines together
                Dim SaveThisLine As New SavedLine With {.LogLine = OutputString, .LogTaskId = LogTaskId, .SessionId = SessionId, .ThreadId = ThreadId, .ManagedThreadId = ManagedThreadId}
                ' Queued lines skip the date check and headers here; both are applied when the
                ' line is flushed.
                ThreadOptions.ThreadBufferedLines.Enqueue(SaveThisLine)
                BufferedLineCount += 1
                ' -Return, the lines will be written via the queue
                Return
            End If

            ' -Write now

            ' -Write the date if it hasn't been written before, and add a "space" after the date
            If Today <> m_LastDateDisplayed Then
                ' A date change forces the header and resets the daily count of wrap dumps.
                m_LastDateDisplayed = Today
                AddDateInfo = True
                m_NumWrapTraces = 0
            End If

            ' -Skip if internal session variables are in use and not logging for any session this thread is processing
            If SessionId = " " AndAlso LogIsOpen() Then Exit Sub

            ' -Add thread info
            If (SessionId = "" AndAlso ThreadId <> ThreadIdToDisplay) OrElse
                SessionId <> PrevSessionId Then
                ' -Mark changes to session and thread
                AddDateInfo = True
                ' With no session a change of thread prints a header, and any session change does
                ' too, so two threads taking turns get a header before every switch.
                ThreadIdToDisplay = ThreadId
                PrevManagedThreadId = ManagedThreadId
                PrevSessionId = SessionId
            End If
            ' -Add Task Id
            If Len(LogTaskId) > 0 AndAlso LogTaskId <> PrevLogTaskId Then
                ' -Mark changes
                AddDateInfo = True
                PrevLogTaskId = LogTaskId
            End If

            ' -Do we need to write the extra info
            ' -Add separater and thread info if needed
            If AddDateInfo AndAlso m_GenerateInfoLines Then

                ' -Make the header
                Static OutputString1 As New Text.StringBuilder(2048)
                OutputString1.Clear()
                ' -Do we have a date and time stamp?
                If m_IncludeDurations Then
                    ' Durations are tested first, so durations without time stamps still get the
                    ' ms dur header; with neither, the header starts at the UTC offset.
                    OutputString1.AppendFormat(Environment.NewLine & "-- Time --     ms dur  --- {0:yyyy-MM-dd} ", m_LastDateDisplayed)
                ElseIf m_IncludeTimeStamp Then
                    OutputString1.AppendFormat(Environment.NewLine & "-- Time --     {0:yyyy-MM-dd} ", m_LastDateDisplayed)
                End If
                ' The offset prints as a TimeSpan, for example -05:00:00.
                OutputString1.AppendFormat("UTC {0} ", TimeZone.CurrentTimeZone.GetUtcOffset(Now))

                ' -LogTaskId is sometimes used to set a small description of what the thread will be doing
                '  initialized to "" in MELRADEX_ThreadInitialize, can also be set with MELRADEX_SetLogTaskId
                If Len(LogTaskId) > 0 Then OutputString1.AppendFormat("LogTaskId={0} ", LogTaskId)

                If Len(SessionId) = 0 Then
                    OutputString1.AppendFormat("ThreadId={0}({1})", ThreadIdToDisplay, PrevManagedThreadId)
                    ' Name and pool flag come from the thread running now, which on a flush may
                    ' not be the thread whose id is shown.
                    Dim CurThread As Thread = Thread.CurrentThread
                    If Len(CurThread.Name) > 0 Then OutputString1.AppendFormat(", {0}", CurThread.Name)
                    If CurThread.IsThreadPoolThread Then OutputString1.Append(", IsThreadPoolThread")
                    CurThread = Nothing
                    OutputString1.Append(" ")
                Else
                    ' -For SessionId
                    OutputString1.AppendFormat("Session={0} ", PrevSessionId)
                End If
                OutputString1.Append(New String("-"c, 30) & Environment.NewLine)

                ' -Write the thread/date/session info but not as info lines
                If LogIsOpen() Then
                    m_LogWriter.WriteLine(OutputString1.ToString)
                    ' Plus 2 for the line break WriteLine adds.
                    m_LogFileSize += Len(OutputString1.ToString) + 2
                Else
                    ' -Update the wrap trace
                    If m_WrapTraceNext > -1 Then
                        ' A header takes its own slot in the wrap trace, whatever AllowWrap says.
                        m_WrapTrace(m_WrapTraceNext) = OutputString1.ToString
                        m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
                        ' The buffer is full, so the oldest line is dropped.
                        If m_WrapTraceNext = m_WrapTraceStart Then
                            m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart)
                        End If
                    End If
                End If

                OutputString1.Length = 0

            End If

            ' -Write the log entry
            If LogIsOpen() Then
                ' -Add to the log stream
                m_LogWriter.WriteLine(OutputString)

                m_LogFileSize += Len(OutputString) + 2
            Else
                ' With AllowWrap False the line is dropped while only the wrap trace collects; the
                ' trace itself stays enabled.
                If m_WrapTraceNext > -1 Then
                    ' -Disable wrap trace if caller doesn't want to write to wrap trace
                    If AllowWrap Then
                        ' -Update the wrap trace
                        m_WrapTrace(m_WrapTraceNext) = OutputString
                        m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
                        If m_WrapTraceNext = m_WrapTraceStart Then
                            m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            m_cMELRADEX.MELRADEX_LogEvent("Error in MELRADEXLog.WriteLineToOutput. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)
            ' Any write error stops the whole log, discarding the wrap trace too.
            LogStop()
        End Try
    End Sub

    ''' <summary>Write any buffered lines in queue and remove thread info</summary>
    ''' <remarks>This is called from the Thread_Destroy procedure to write the buffered trace.</remarks>
    Friend Sub ThreadRelease()
        ' Flushes the calling thread's queue, then forgets its options, so its next message starts
        ' with a 0.000 duration; errors are swallowed.
        Try
            m_LogLock.WaitOne()

            Dim ThreadOptions As ThreadOptions = Nothing
            If m_ThreadOptionList.TryGetValue(MELRADEXCommon.GetCurrentThreadId(), ThreadOptions) Then
                ' -Write out any buffered lines
                FlushBufferedLines()

                ' -Forget about this thread
                m_ThreadOptionList.Remove(MELRADEXCommon.GetCurrentThreadId())
            End If
        Catch
            ' -Just ignore any error here
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Write any buffered lines in queue and remove thread info</summary>
    ''' <remarks>This is called from the Thread_Destroy procedure to write the buffered trace.</remarks>
    Friend Sub ThreadRelease(ThreadId As Integer)
        ' Same as above for another thread, by its native id.
        Try
            m_LogLock.WaitOne()

            Dim ThreadOptions As ThreadOptions = Nothing
            If m_ThreadOptionList.TryGetValue(ThreadId, ThreadOptions) Then
                ' -Write out any buffered lines
                FlushBufferedLines(ThreadId)

                ' -Forget about this thread
                m_ThreadOptionList.Remove(ThreadId)
            End If
        Catch
            ' -Just ignore any error here
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub
#End Region

#End Region
End Class

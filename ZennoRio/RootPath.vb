' Represents one monitored root folder of a request, tied to a job and a volume. The constructor
' makes the request's root path end in a backslash and keeps an uppercased copy without the drive
' prefix. It uppercases every rule's subfolder and file masks, then opens a directory handle on
' the root that stays open until disposal. The journal properties (stop USN, end-passed flag, last
' reported USN) and the lock rule index hold per-root state with no logic of their own. Disposal
' takes this root out of its volume's RootsOnVolume list, closes the handle and clears the volume
' reference.
Option Strict Off
Option Explicit On

Imports PelneVex
Imports MELRADEXCommonSource
Imports DorleTra
Imports MELRADEXFileIOShared
Imports Microsoft.Win32.SafeHandles
Friend Class RootPath
    Implements IDisposable

#Region "Local Vars"
    ''' <summary>
    ''' The constructor appends "[RootKey]" to this name, so trace entries from different roots can
    ''' be told apart.
    ''' </summary>
    Private ModuleName As String = "RootPath"

    Private m_Job As Job
    Private m_Request As RequestMonitor
    Private _RootIsIdle As Boolean
    Private _JobId As System.Guid
    Private _RootPathUpper As String
    Private _RootVolume As Volume
    Private _JobVolJournalIO As JournalIO
    Private _JrnlStopUSN As Long
    Private _JournalEndWasPassed As Boolean
    Private _LastUSNReported As Long
    ''' <summary>
    ''' Stays -1 until something assigns a value.
    ''' </summary>
    Private _LockRuleIndex As Integer = -1
    ''' <summary>
    ''' Opened in the constructor and released only in Dispose.
    ''' </summary>
    Private _FolderLockHandle As SafeFileHandle

#End Region
#Region "Properties"

    Public Property RootIsIdle() As Boolean
        Get
            RootIsIdle = _RootIsIdle
        End Get

        Set(ByVal value As Boolean)
            _RootIsIdle = value
        End Set
    End Property

    Public Property JobId() As System.Guid
        Get
            JobId = _JobId
        End Get
        Set(ByVal value As System.Guid)
            _JobId = value
        End Set
    End Property

    Public ReadOnly Property Request() As RequestMonitor
        Get
            Request = m_Request
        End Get
    End Property

    Public ReadOnly Property RootPathUpper() As String
        Get
            RootPathUpper = _RootPathUpper
        End Get
    End Property

    ''' <summary>
    ''' With DriveLetter "C" and _RootPathUpper "\DATA\", this returns "C:\DATA", dropping the
    ''' trailing backslash the constructor guarantees. It fails if RootVolume is Nothing.
    ''' </summary>
    Public ReadOnly Property FullRootPath() As String
        Get
            'With letter for volume.
            FullRootPath = RootVolume.DriveLetter & ":" & _RootPathUpper.Substring(0, _RootPathUpper.Length - 1)
        End Get
    End Property

    Public Property RootVolume() As Volume
        Get
            RootVolume = _RootVolume
        End Get
        Set(ByVal value As Volume)
            _RootVolume = value
        End Set
    End Property

    Public Property JobVolJournalIO() As JournalIO
        Get
            JobVolJournalIO = _JobVolJournalIO
        End Get
        Set(ByVal value As JournalIO)
            _JobVolJournalIO = value
        End Set
    End Property

    Friend Property JrnlStopUSN() As Long
        Get
            Return _JrnlStopUSN
        End Get
        Set(ByVal value As Long)
            _JrnlStopUSN = value
        End Set
    End Property

    Friend Property JournalEndWasPassed() As Boolean
        Get
            Return _JournalEndWasPassed
        End Get
        Set(ByVal value As Boolean)
            _JournalEndWasPassed = value
        End Set
    End Property

    Friend Property LastUSNReported() As Long
        Get
            Return _LastUSNReported
        End Get
        Set(ByVal value As Long)
            _LastUSNReported = value
        End Set
    End Property

    Public ReadOnly Property Job() As Job
        Get
            Return m_Job
        End Get
    End Property

    Friend Property LockRuleIndex() As Integer
        Get
            Return _LockRuleIndex
        End Get
        Set(ByVal value As Integer)
            _LockRuleIndex = value
        End Set
    End Property

    Private Property FolderLockHandle() As SafeFileHandle
        Get
            Return _FolderLockHandle
        End Get
        Set(ByVal value As SafeFileHandle)
            _FolderLockHandle = value
        End Set
    End Property

#End Region

#Region "New"

    Public Sub New(ByVal Request As RequestMonitor, ByVal Job As Job)
        Dim ProcIdx As Int32
        Try
            m_Job = Job
            m_Request = Request
            ' This changes RootPath on the request object itself, so every reader of that request
            ' sees the trailing backslash. FullRootPath depends on it.
            If Not m_Request.RootPath.EndsWith("\") Then
                m_Request.RootPath &= "\"
            End If
            ModuleName &= "[" & m_Request.RootKey & "]"
            ProcIdx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")

            ' Substring(2) removes the drive letter and colon, so "d:\Logs\" becomes "\LOGS\". The
            ' path must start with a two-character drive prefix.
            _RootPathUpper = m_Request.RootPath.ToUpperInvariant.Substring(2)
            ' Masks are uppercased with the invariant culture so they share the case of
            ' _RootPathUpper.
            For Each Rule As MELRADEXFileIOShared.MonitorRule In Request.Rules
                For Each SubFolder As MELRADEXFileIOShared.MonitorRule.TSubfolder In Rule.Subfolders
                    SubFolder.SubfolderMask = SubFolder.SubfolderMask.ToUpperInvariant
                Next
                For Each FileMask As MELRADEXFileIOShared.MonitorRule.TFileMask In Rule.FileMasks
                    FileMask.Mask = FileMask.Mask.ToUpperInvariant
                Next
            Next


            'Lock the root 
            'This is primarily to prevent the user form deleting the root folder by accident.
            'FILE_FLAG_BACKUP_SEMANTICS (&H2000000) is required to open a handle to a directory.
            FolderLockHandle = WinAPIs.CreateFile(Request.RootPath, MELRADEXEnums.AccessFlags.GENERIC_READ, _
                                        MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, MELRADEXEnums.CreationFlags.OPEN_EXISTING, &H2000000 Or IO.FileAttributes.Directory, IntPtr.Zero)
            ' A failed lock does not stop construction. The exception object carries the negated
            ' Win32 error and is only created, never thrown, and only while logging is active.
            If FolderLockHandle.IsInvalid AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim tmpExcep As New MELRADEXException(cMELRADEX, "Root Folder lock failed. ", Runtime.InteropServices.Marshal.GetLastWin32Error * -1)
            End If

        Catch ex As Exception
            ' The error is attached to the trace and rethrown. Finally pops the routine entry
            ' pushed above even when construction fails.
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcIdx)
        End Try
    End Sub
#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean    ' To detect redundant calls
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim ProcIdx As Integer
                Try
                    ProcIdx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose")
                    If RootVolume IsNot Nothing Then
                        ' The removal happens while holding a lock on the RootsOnVolume list.
                        SyncLock RootVolume.RootsOnVolume
                            RootVolume.RootsOnVolume.Remove(Me)
                        End SyncLock
                    End If
                    ' Only a valid handle is disposed and cleared. An invalid one is left in the
                    ' property.
                    If FolderLockHandle IsNot Nothing AndAlso Not FolderLockHandle.IsInvalid Then
                        FolderLockHandle.Dispose()
                        FolderLockHandle = Nothing
                    End If
                    RootVolume = Nothing
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    Throw
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(ProcIdx)
                End Try
            End If
        End If
        ' The flag is set even when disposing is False, so any later call skips all cleanup.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

' Holds the Win32 resources one Job needs to read a volume's USN change journal with overlapped
' I/O: a volume handle, an unmanaged OVERLAPPED block signalled through a ManualResetEvent, and
' unmanaged buffers for the read request, journal records, FRN enumeration data and MFT data. The
' constructor opens the handle, allocates every buffer and, if the Volume's root folder FRN is
' still zero, resolves it and stores it on the Volume. The buffers are handed out as raw pointers
' and sizes through properties, and no journal read is started in this class. Dispose cancels any
' pending read before it closes the handle or frees a buffer. A failed constructor disposes
' whatever it had already allocated and rethrows.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports DorleTra
Imports DorleTra.MachineName
Imports DorleTra.MELRADEXCommon
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared.MELRADEXFileIOSharedClass
Friend Class JournalIO
    Implements IDisposable

    ''' <summary>
    ''' Base routine label; New appends the job and drive, so job display id 5 on drive C gives
    ''' "JournalIO[5 C:]".
    ''' </summary>
    Private ModuleName As String = "JournalIO"
    Private m_Job As Job
    Private m_Volume As Volume
    Private m_JournalRootHandle As SafeFileHandle
    Private m_ptrJrnlBuffer As IntPtr
    ''' <summary>
    ''' Size in bytes of the block at m_ptrJrnlBuffer; callers get it through JrnlBufferSize and
    ''' pass it together with the pointer.
    ''' </summary>
    Private m_JrnlBufferSize As Integer = 32768
    Private m_Overlap As NativeOverlapped
    Private m_ptrOverlap As IntPtr
    ''' <summary>
    ''' Starts unsignalled; its raw handle goes into the OVERLAPPED block, so it must outlive any
    ''' read still pending on m_JournalRootHandle.
    ''' </summary>
    Private m_OverlapWaitHandle As ManualResetEvent = New ManualResetEvent(False)
    Private m_ptrREAD_USN_JOURNAL_DATA As IntPtr
    Private m_ptrFRNBuffer As IntPtr = IntPtr.Zero
    Private m_ptrMFTBuffer As IntPtr = IntPtr.Zero
    Private m_MFTBufferSize As Integer = 512
    Private m_JournalId As Long
    ''' <summary>
    ''' Managed copy of the read request; MinBlockRead reads this field, not the unmanaged block at
    ''' m_ptrREAD_USN_JOURNAL_DATA.
    ''' </summary>
    Friend READ_USN_JOURNAL_DATA As Volume.READ_USN_JOURNAL_DATA_V1

    Friend Property WhenToTimeout As Date
    Friend Property ForSearching As Boolean
    Friend Property AbortPath As Boolean

    Private disposedValue As Boolean
    ''' <summary>
    ''' Unmanaged blocks are freed whether or not disposing is true; the handle and event are
    ''' released only when disposing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        Dim iRoutineKey As Integer
        If Not Me.disposedValue Then
            Try
                iRoutineKey = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)
                If disposing Then
                    ' Must run first: a pending overlapped read can still write into
                    ' m_ptrJrnlBuffer and m_ptrOverlap, so freeing them or closing the event
                    ' before cancel and completion would leave the kernel writing into released
                    ' memory.
                    CancelJournalIO()
                    If Not (Me.m_JournalRootHandle Is Nothing) Then
                        Me.m_JournalRootHandle.Dispose()
                        Me.m_JournalRootHandle = Nothing
                    End If
                    If Not (m_OverlapWaitHandle Is Nothing) Then
                        m_OverlapWaitHandle.Dispose()
                        m_OverlapWaitHandle = Nothing
                    End If
                End If

                ' Pointers never allocated are still IntPtr.Zero and are skipped, which lets the
                ' failing constructor call Dispose safely.
                If m_ptrOverlap <> IntPtr.Zero Then
                    cMELRADEX.MELRADEX_MemoryFree(m_ptrOverlap)
                End If

                If m_ptrREAD_USN_JOURNAL_DATA <> IntPtr.Zero Then
                    cMELRADEX.MELRADEX_MemoryFree(m_ptrREAD_USN_JOURNAL_DATA)
                End If
                If m_ptrJrnlBuffer <> IntPtr.Zero Then
                    cMELRADEX.MELRADEX_MemoryFree(m_ptrJrnlBuffer)
                End If

                If m_ptrFRNBuffer <> IntPtr.Zero Then
                    cMELRADEX.MELRADEX_MemoryFree(m_ptrFRNBuffer)
                End If

                If m_ptrMFTBuffer <> IntPtr.Zero Then
                    cMELRADEX.MELRADEX_MemoryFree(m_ptrMFTBuffer)
                End If

            Catch ex As Exception
                MELRADEX_AssertNotify(ex)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(iRoutineKey)
            End Try
        End If
        ' Set even when an exception was caught above, so a second Dispose never frees the same
        ' blocks again.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Friend Sub New(Job As Job, Volume As Volume, JournalId As Long, ForSearching As Boolean)
        Dim iRoutineKey As Integer
        Try
            ' Done before the routine push so the log entries for this instance name the job and
            ' drive.
            ModuleName &= "[" & Job.JobDisplayId & " " & Volume.DriveLetter & ":]"
            iRoutineKey = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            m_Job = Job
            m_Volume = Volume
            m_JournalId = JournalId
            Me.ForSearching = ForSearching
            ' Starts at the file time for 1 January 1900 rather than zero.
            LastEventTimestamp = New Date(1900, 1, 1).ToFileTimeUtc()
            ' The "\\.\X:" form opens the volume device itself, which journal control codes need;
            ' OVERLAPPED makes reads on this handle asynchronous, so they go through m_ptrOverlap.
            m_JournalRootHandle = CreateFile("\\.\" & m_Volume.DriveLetter & ":", _
                    AccessFlags.GENERIC_READ, _
                    ShareFlags.FILE_SHARE_READ Or _
                    ShareFlags.FILE_SHARE_WRITE, _
                    IntPtr.Zero, _
                    CreationFlags.OPEN_EXISTING, _
                            FileAttributes.OVERLAPPED Or _
                            FileAttributes.BACKUP_SEMANTICS, _
                    Nothing)

            If m_JournalRootHandle Is Nothing OrElse m_JournalRootHandle.IsInvalid Then
                'Try to get the error message for the last Win32 error.
                Dim i As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
                ' The Win32 error is passed as a non-positive code: error 5 becomes -5, and a
                ' value already negative is kept.
                Throw New DorleTra.MELRADEXException(cMELRADEX, Nothing, If(i < 0, i, i * -1), String.Format(MELRADEX_Msg(eMsgs.UnableToStartMELRADEXFileEventMonitor1s2s), m_Volume.DriveLetter, LocalMachine.DisplayName), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.General_Health)
            End If

            'Get the Max USN from the journal
            m_ptrJrnlBuffer = cMELRADEX.MELRADEX_MemoryAllocate(m_JrnlBufferSize)
            m_Overlap = New NativeOverlapped
            ' Offsets are zero because a device control call on a volume ignores them; only the
            ' event handle matters.
            With m_Overlap
                .EventHandle = m_OverlapWaitHandle.SafeWaitHandle.DangerousGetHandle
                .OffsetHigh = 0
                .OffsetLow = 0
            End With
            ' The structure is copied to unmanaged memory so it stays at one fixed address while a
            ' read is pending; setting Overlap later changes only the managed copy, not this
            ' block.
            m_ptrOverlap = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(m_Overlap))
            Marshal.StructureToPtr(m_Overlap, m_ptrOverlap, False)
            m_ptrREAD_USN_JOURNAL_DATA = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(READ_USN_JOURNAL_DATA) + 8) 'Add for padding
            m_ptrFRNBuffer = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(New Volume.MFT_ENUM_DATA_V1))
            m_ptrMFTBuffer = cMELRADEX.MELRADEX_MemoryAllocate(m_MFTBufferSize)
            ' Both parts zero means the root FRN is still unknown; it is resolved once and kept on
            ' the shared Volume, so later instances for the same Volume skip this step.
            If Volume.RootFolderFRN.FRN1 = 0 _
                   AndAlso Volume.RootFolderFRN.FRN2 = 0 Then
                'We are in the work Root change period
                Using RootHandle = CreateFile(m_Volume.DriveLetter & ":\", _
                    AccessFlags.GENERIC_READ, _
                    ShareFlags.FILE_SHARE_READ Or _
                    ShareFlags.FILE_SHARE_WRITE, _
                    IntPtr.Zero, _
                    CreationFlags.OPEN_EXISTING, _
                            FileAttributes.BACKUP_SEMANTICS, _
                    Nothing)

                    ' BACKUP_SEMANTICS is needed for CreateFile to open a directory; this handle
                    ' has no OVERLAPPED flag, so FRNFromPath works on it synchronously.
                    If RootHandle Is Nothing OrElse RootHandle.IsInvalid Then
                        'Try to get the error message for the last Win32 error.
                        Dim i As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
                        Throw New DorleTra.MELRADEXException(cMELRADEX, Nothing, If(i < 0, i, i * -1), String.Format(MELRADEX_Msg(eMsgs.UnableToOpenRootDir1s2s), m_Volume.DriveLetter, LocalMachine.DisplayName), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.General_Health)
                    End If

                    Volume.RootFolderFRN = Volume.FRNFromPath(m_Volume.DriveLetter & ":\", RootHandle)
                    ' A zero FRN after the lookup is treated as failure and aborts construction
                    ' through the catch below.
                    If Volume.RootFolderFRN.FRN1 = 0 _
                        AndAlso Volume.RootFolderFRN.FRN2 = 0 Then
                        'failed to get FRN
                        Throw New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Failed to get FRN for volume {0}: on {1}. ", m_Volume.DriveLetter, LocalMachine.DisplayName), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.General_Health)
                    End If
                    RootHandle.Close()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"{m_Volume.DriveLetter}: RootFolder{m_Volume.RootFolderFRN}", True, True)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Dispose frees whatever was allocated before the failure, then the original exception
            ' is rethrown to the caller.
            MELRADEX_AssertErrAttach(ex)
            Dispose()
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRoutineKey)
        End Try
    End Sub


    ''' <summary>
    ''' None of these is set here except LastEventTimestamp in New; they hold read progress for code
    ''' that uses this instance.
    ''' </summary>
    Friend Property NextUSN As Long
    Friend Property LastUSNReadRequest As Long
    Friend Property LastEventTimestamp As Long
    ''' <summary>
    ''' Subclasses turn an FRN into a FilePathData; instances are held in Roots.
    ''' </summary>
    MustInherit Class RootPath
        Friend MustOverride Function GetPath(ByVal FRN As FRN) As FilePathData

    End Class

    Friend ReadOnly Property OverlapWaitHandle As ManualResetEvent
        Get
            Return m_OverlapWaitHandle
        End Get
    End Property
    Friend ReadOnly Property ptrOverlap As IntPtr
        Get
            Return m_ptrOverlap
        End Get
    End Property
    ''' <summary>
    ''' The setter replaces only m_Overlap; the unmanaged block at ptrOverlap keeps its old contents
    ''' unless copied again.
    ''' </summary>
    Friend Property Overlap As NativeOverlapped
        Get
            Return m_Overlap
        End Get
        Set(value As NativeOverlapped)
            m_Overlap = value
        End Set
    End Property
    Friend ReadOnly Property JournalRootHandle As SafeFileHandle
        Get
            Return m_JournalRootHandle
        End Get
    End Property
    ''' <summary>
    ''' Returns the READ_USN_JOURNAL_DATA block, sized for the structure plus 8 bytes.
    ''' </summary>
    Friend ReadOnly Property ptrFSCTL_READ_USN_JOURNAL As IntPtr
        Get
            Return m_ptrREAD_USN_JOURNAL_DATA
        End Get
    End Property
    Friend ReadOnly Property ptrJrnlBuffer As IntPtr
        Get
            Return m_ptrJrnlBuffer
        End Get
    End Property
    Friend ReadOnly Property JrnlBufferSize As Integer
        Get
            Return m_JrnlBufferSize
        End Get
    End Property
    Friend ReadOnly Property ptrFRNBuffer As IntPtr
        Get
            Return m_ptrFRNBuffer
        End Get
    End Property
    Friend ReadOnly Property ptrMFTBuffer As IntPtr
        Get
            Return m_ptrMFTBuffer
        End Get
    End Property
    Friend ReadOnly Property MFTBufferSize As Integer
        Get
            Return m_MFTBufferSize
        End Get
    End Property
    Friend ReadOnly Property Volume As Volume
        Get
            Return m_Volume
        End Get
    End Property
    Friend ReadOnly Property Job As Job
        Get
            Return m_Job
        End Get
    End Property
    Friend ReadOnly Property JournalId As Long
        Get
            Return m_JournalId
        End Get
    End Property

    Private _IOBusy As Boolean
    ''' <summary>
    ''' Plain unsynchronised flag; CancelJournalIO acts only while it is True, so a read started
    ''' without setting it is not cancelled on Dispose.
    ''' </summary>
    Friend Property IOBusy As Boolean
        Get
            Return _IOBusy
        End Get
        Set(value As Boolean)
            _IOBusy = value
        End Set
    End Property
    ''' <summary>
    ''' True when BytesToWaitFor is 16 or less: 16 gives True, 17 gives False.
    ''' </summary>
    Friend ReadOnly Property MinBlockRead As Boolean
        Get
            Return READ_USN_JOURNAL_DATA.BytesToWaitFor <= 16
        End Get
    End Property
    ''' <summary>
    ''' CancelIoEx cancels the I/O on this handle that was issued with the given OVERLAPPED block,
    ''' whichever thread issued it.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CancelIoEx", SetLastError:=True)>
    Private Shared Function JournalCancelIoEx(hFile As SafeFileHandle, lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' With bWait True this blocks on the OVERLAPPED event until the operation has finished,
    ''' including one that ended by cancellation.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)>
    Private Shared Function JournalGetOverlappedResult(hFile As SafeFileHandle, lpOverlapped As IntPtr, ByRef lpNumberOfBytesTransferred As Integer, bWait As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Cancels the pending journal read on this handle, whichever thread started it, and waits
    ''' for it to complete; nothing is cancelled unless IOBusy is set.
    ''' </summary>
    Friend Sub CancelJournalIO()
        If Me.IOBusy Then
            Try
                ' A False return means nothing was cancelled, for example when no read is pending,
                ' so there is nothing to wait for.
                If JournalCancelIoEx(Me.JournalRootHandle, m_ptrOverlap) Then
                    Dim iBytes As Integer
                    ' The wait makes sure the kernel has stopped touching the buffer and
                    ' OVERLAPPED block before the caller frees them; the result and byte count are
                    ' not used.
                    JournalGetOverlappedResult(Me.JournalRootHandle, m_ptrOverlap, iBytes, True)
                End If
                Me.IOBusy = False
            Catch ex As Exception
                ' The error is attached and not rethrown, so Dispose goes on with its cleanup;
                ' IOBusy stays True if the exception came before it was cleared.
                cMELRADEX.MELRADEX_ErrAttach(0, , , , , , , , ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts empty; nothing in this class adds to it.
    ''' </summary>
    Friend Property Roots As List(Of RootPath) = New List(Of RootPath)
End Class

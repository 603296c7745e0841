Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared

' One journaled volume, found by its drive letter, with the roots that the jobs watch on it and the
' Win32 structures of the journal reads.
''' <summary>
''' A local NTFS/ReFS volume whose change journal the service reads. MELRADEXFileJrnl keeps one
''' per drive letter; JournalIO instances and RootPath instances of the jobs share it.
''' </summary>
Friend Class Volume
    Implements IDisposable

    ''' <summary>READ_USN_JOURNAL_DATA_V1 (FSCTL_READ_USN_JOURNAL input).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure READ_USN_JOURNAL_DATA_V1
        Public StartUsn As Long
        Public ReasonMask As UInteger
        Public ReturnOnlyOnClose As UInteger
        Public Timeout As Long
        Public BytesToWaitFor As Long
        Public UsnJournalID As Long
        Public MinMajorVersion As UShort
        Public MaxMajorVersion As UShort
    End Structure

    ''' <summary>MFT_ENUM_DATA_V1 (FSCTL_ENUM_USN_DATA input).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure MFT_ENUM_DATA_V1
        Public StartFileReferenceNumber As Long
        Public LowUsn As Long
        Public HighUsn As Long
        Public MinMajorVersion As UShort
        Public MaxMajorVersion As UShort
    End Structure

    ''' <summary>USN_JOURNAL_DATA_V0 (FSCTL_QUERY_USN_JOURNAL output).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure USN_JOURNAL_DATA
        Public UsnJournalID As Long
        Public FirstUsn As Long
        Public NextUsn As Long
        Public LowestValidUsn As Long
        Public MaxUsn As Long
        Public MaximumSize As Long
        Public AllocationDelta As Long
    End Structure

    Private ModuleName As String = "Volume"

    Friend ReadOnly Property DriveLetter As String
    ''' <summary>FRN of the volume's root folder; 0/0 until the first JournalIO looks it up.</summary>
    Friend Property RootFolderFRN As New FRN
    ''' <summary>The roots of all jobs on this volume (lock the list to use it).</summary>
    Friend ReadOnly Property RootsOnVolume As New List(Of RootPath)

    Friend Sub New(DriveLetter As String)
        Me.DriveLetter = DriveLetter.ToUpperInvariant
        ModuleName &= "[" & Me.DriveLetter & ":]"
    End Sub

    ''' <summary>
    ''' The FRN of an open file or folder: its file index (GetFileInformationByHandle). 0/0 when
    ''' Windows does not answer.
    ''' </summary>
    Friend Function FRNFromPath(Path As String, Handle As SafeFileHandle) As FRN
        Dim Info As New PelneVex.WinAPIs.BY_HANDLE_FILE_INFORMATION
        Dim Result As New FRN
        If PelneVex.WinAPIs.GetFileInformationByHandle(Handle, Info) Then
            Result.FRN1 = (CLng(Info.nFileIndexHigh) << 32) Or Info.nFileIndexLow
        ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetFileInformationByHandle failed for {0}, error {1}", Path, Marshal.GetLastWin32Error), True, True)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' The volume's change journal (FSCTL_QUERY_USN_JOURNAL): its id and next USN. A volume
    ''' without an active journal raises the service's NoJournal error with Windows' code.
    ''' </summary>
    Friend Function QueryJournal() As USN_JOURNAL_DATA
        Dim Data As New USN_JOURNAL_DATA
        Dim ptrData As IntPtr = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(Data))
        Try
            Using VolumeHandle As SafeFileHandle = PelneVex.WinAPIs.CreateFile("\\.\" & DriveLetter & ":", PelneVex.MELRADEXEnums.AccessFlags.GENERIC_READ,
                                                                               PelneVex.MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or PelneVex.MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE,
                                                                               IntPtr.Zero, PelneVex.MELRADEXEnums.CreationFlags.OPEN_EXISTING, 0, IntPtr.Zero)
                Dim Returned As Integer
                If VolumeHandle.IsInvalid OrElse Not PelneVex.WinAPIs.DeviceIoControl(VolumeHandle, PelneVex.WinAPIs.FSCTL_QUERY_USN_JOURNAL, IntPtr.Zero, 0,
                                                                                      ptrData, Marshal.SizeOf(Data), Returned, IntPtr.Zero) Then
                    Dim LastDosError As Integer = Marshal.GetLastWin32Error
                    Throw New MELRADEXException(cMELRADEX, Nothing, -LastDosError, String.Format("No change journal on Server={0}, Volume={1}:",
                                                MachineName.LocalMachine.DisplayName, DriveLetter), EventSeverity.Error, EventCategory.NoJournal)
                End If
            End Using
            Data = CType(Marshal.PtrToStructure(ptrData, GetType(USN_JOURNAL_DATA)), USN_JOURNAL_DATA)
        Finally
            cMELRADEX.MELRADEX_MemoryFree(ptrData)
        End Try
        Return Data
    End Function

    Friend Function GetStatistics() As JrnlVolumeStatistics
        SyncLock RootsOnVolume
            Return New JrnlVolumeStatistics With {.DriveLetter = DriveLetter, .RootsOnVolume = RootsOnVolume.Count}
        End SyncLock
    End Function

    Private disposedValue As Boolean
    Friend Sub Dispose() Implements IDisposable.Dispose
        If Not disposedValue Then
            Dim Roots As List(Of RootPath)
            SyncLock RootsOnVolume
                Roots = New List(Of RootPath)(RootsOnVolume)
            End SyncLock
            ' RootPath.Dispose takes itself out of RootsOnVolume.
            For Each Root As RootPath In Roots
                Root.Dispose()
            Next
            disposedValue = True
        End If
    End Sub
End Class

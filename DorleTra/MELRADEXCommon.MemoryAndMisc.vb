Imports System.Threading
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Globalization
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Deployment.Application
Imports System.ComponentModel
Imports Microsoft.Win32.SafeHandles
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Partial Public Class MELRADEXCommon
    Implements IDisposable

#Region "Diagnostic Memory Tracing"
    ''' <summary>
    ''' Returns the user buffer size when both guard markers check out. Returns -1 when the pointer
    ''' is null or not traced. Throws ApplicationException, after logging a hex dump, when either
    ''' marker is damaged. ptrRelease receives the pointer that must be handed to FreeHGlobal.
    ''' </summary>
    Private Function MemoryVerify(ptrBuffer As IntPtr, ByRef ptrRelease As IntPtr) As Integer
        Dim BuffSize As Integer = (-1)
        ptrRelease = IntPtr.Zero
        If ptrBuffer = IntPtr.Zero Then
            cMELRADEXLog.InsertMsg("MemoryVerify ignored due to null pointer.", True, True)
            Return BuffSize
        End If
        Dim TrackingEntry As New MemoryTraceEntry
        Dim Marker As MemoryMarker
        Dim MarkerSize As Integer
        Dim ptrAfterMemory As IntPtr
        Dim suffixMarker As MemoryMarker
        SyncLock m_MemoryTraceLock
            ' An empty trace table means tracing is off, so return -1 quietly. A miss while
            ' entries exist goes on to the logged check below instead.
            If Not m_MemoryTrace.TryGetValue(CType(ptrBuffer, Long), TrackingEntry) AndAlso m_MemoryTrace.Count = 0 Then
                Return BuffSize
            End If
        End SyncLock
        If TrackingEntry.ptrRelease = IntPtr.Zero Then
            cMELRADEXLog.InsertMsg("MemoryVerify ignored because memory pointer is not found in our trace table. Perhaps the memory was allocated before tracing was started. " & String.Format("Pointer=0x{0:x}", CType(ptrBuffer, Long)), True, True)
            Return BuffSize
        End If
        ptrRelease = TrackingEntry.ptrRelease
        Marker = New MemoryMarker() 'Dim Member variables will be zeroed here
        MarkerSize = Marshal.SizeOf(GetType(MemoryMarker))
        ' The caller holds the user pointer, which sits just past the prefix marker. The block is
        ' laid out as prefix marker, then UserBuffSize user bytes, then suffix marker. For user
        ' pointer P and a 100-byte buffer, the prefix starts at P - MarkerSize and the suffix at P
        ' + 100.
        ptrBuffer = CType(ptrBuffer.ToInt64 - MarkerSize, IntPtr)
        Marker = CType(Marshal.PtrToStructure(ptrBuffer, GetType(MemoryMarker)), MemoryMarker)
        ptrAfterMemory = CType(ptrBuffer.ToInt64 + MarkerSize, IntPtr)
        ' A sound prefix carries the fixed marker text, the fixed integer and a pointer back to
        ' the user memory that follows it.
        If Marker.MarkerString <> "MELRADEX_MemoryMarkr" OrElse
           Marker.MarkerInt <> &H12345678 OrElse
           Marker.ptrUserMemory <> ptrAfterMemory Then
            cMELRADEXLog.InsertMsg("Memory prefix is corrupted. " & System.Environment.NewLine & MELRADEX_DumpMemory(ptrBuffer, MarkerSize), True, True)
            Throw New ApplicationException(String.Format("Memory prefix is corrupted at 0x{0:x}", CType(ptrAfterMemory, Long)))
        End If
        BuffSize = Marker.UserBuffSize
        suffixMarker = New MemoryMarker() 'Dim Member variables will be zeroed here
        suffixMarker = CType(Marshal.PtrToStructure(CType(ptrBuffer.ToInt64 + MarkerSize + Marker.UserBuffSize, IntPtr), GetType(MemoryMarker)), MemoryMarker)
        ' The suffix must be a field-for-field copy of the prefix, GUID included, so a write past
        ' the end of the user buffer changes at least one field.
        If suffixMarker.MemoryGUID <> Marker.MemoryGUID OrElse
           suffixMarker.ptrUserMemory <> Marker.ptrUserMemory OrElse
           suffixMarker.MarkerString <> Marker.MarkerString OrElse
           suffixMarker.MarkerInt <> Marker.MarkerInt OrElse
           suffixMarker.UserBuffSize <> Marker.UserBuffSize Then
            cMELRADEXLog.InsertMsg("Memory suffix is corrupted. " & System.Environment.NewLine & MELRADEX_DumpMemory(ptrBuffer, MarkerSize + Marker.UserBuffSize + MarkerSize), True, True)
            Throw New ApplicationException(String.Format("Memory suffix is corrupted at 0x{0:x}", CType(ptrAfterMemory, Long)))
        End If

        Return BuffSize
    End Function
    Public Sub MELRADEX_MemoryFree(ByRef ptrBuffer As IntPtr)
        Dim ptrAllocated As IntPtr
        If ptrBuffer <> IntPtr.Zero Then
            Dim BuffSize As Integer = MemoryVerify(ptrBuffer, ptrAllocated)
            If BuffSize >= 0 Then
                Dim Marker As New MemoryMarker
                Dim MarkerSize As Integer = Marshal.SizeOf(GetType(MemoryMarker)) 'Dim Member variables will be zeroed here
                Dim ptrFront As IntPtr = CType(ptrBuffer.ToInt64 - MarkerSize, IntPtr)
                Marker = CType(Marshal.PtrToStructure(ptrFront, GetType(MemoryMarker)), MemoryMarker)
                ' Wipes both markers and the user bytes before release, so the released memory no
                ' longer carries valid markers.
                ZeroMemory(ptrFront, Marker.UserBuffSize + MarkerSize + MarkerSize)
                SyncLock m_MemoryTraceLock
                    ' Only the traced allocation pointer may be released here, not the user
                    ' pointer. The free and the table removal share the lock so the report never
                    ' lists memory already released.
                    Marshal.FreeHGlobal(ptrAllocated)
                    m_MemoryTrace.Remove(CType(ptrBuffer, Long))
                End SyncLock
                cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryFree Bytes={0} 0x{1:x}", BuffSize, CType(ptrBuffer, Long)))
                ' Clearing the caller's pointer through ByRef stops the same buffer from being
                ' freed twice through this variable.
                ptrBuffer = IntPtr.Zero
            Else
                'Memory tracing is not active in order to find the false guard bytes.
                'We can only free the memory at the provided pointer.
                Marshal.FreeHGlobal(ptrBuffer)
                ptrBuffer = IntPtr.Zero
            End If
        End If
    End Sub

#End Region

#Region "Diagnostic Memory Report"
    Public Function MELRADEX_MemoryReport() As String
        MELRADEX_MemoryReport = ""
        Dim EnterId As Integer
        Dim Result As New StringBuilder(4096)
        Try
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEX_MemoryReport", EnterExitTraceLevels.Normal)
            With Result
                .Append("Unmanaged memory allocations:")
                .Append(System.Environment.NewLine)
                SyncLock m_MemoryTraceLock
                    For Each Entry As MemoryTraceEntry In m_MemoryTrace.Values
                        ' Lists only allocations made under this instance's log.
                        If Entry.cMELRADEXLog Is cMELRADEXLog Then
                            .Append("Active memory allocated by ")
                            .Append(Entry.Creator)
                            .Append(" at local time ")
                            .Append(Entry.TimeAllocated.ToLocalTime().ToString("O"))
                            .Append(System.Environment.NewLine)
                            .Append(String.Format("    ptr=x{0:x}({1}), Bytes={2}, ManagedThreadId={3}", CType(Entry.ptrUserMemory, Long), Entry.ptrUserMemory.ToString, Entry.UserBuffSize, Entry.ManagedThreadId))
                            .Append(System.Environment.NewLine)
                        End If
                    Next
                End SyncLock
            End With
        Catch ex As Exception      'Don't let exceptions out of here!!!
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEX_MemoryReport = Result.ToString
            MELRADEXExit(EnterId)
        End Try
    End Function
#End Region

#Region "Miscellaneous Computer Folder Routines"
    'Ver 6.3.2
    Public Function MELRADEX_BytesInFolder(FolderPath As String, Optional ProcessSubfolders As Boolean = True) As Long
        MELRADEX_BytesInFolder = 0
        Dim EnterId As Integer
        Try
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEX_BytesInFolder", EnterExitTraceLevels.Normal)
            Dim SearchType As SearchOption = SearchOption.AllDirectories
            If Not ProcessSubfolders Then SearchType = SearchOption.TopDirectoryOnly
            Dim NumFiles As Integer = 0
            For Each FilePath As String In IO.Directory.GetFiles(FolderPath, "*", SearchType)
                Dim FileInfo As New System.IO.FileInfo(FilePath)
                MELRADEX_BytesInFolder += FileInfo.Length
                NumFiles += 1
                ' Yields to the message loop every 100 files so the user interface stays
                ' responsive on large folders.
                If NumFiles Mod 100 = 0 Then MELRADEX_DoEvents()
            Next
        Catch ex As IO.DirectoryNotFoundException
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
        Catch ex As Exception      'Don't let exceptions out of here!!!
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXExit(EnterId)
        End Try
    End Function
#End Region

#Region "Locate a culture given its name or display name"
    'Ver 7.0.0
    Public Function MELRADEX_LookupCulture(CultureName As String) As CultureInfo
        MELRADEX_LookupCulture = Nothing
        Dim EnterId As Integer
        Try
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEX_LookupCulture", EnterExitTraceLevels.Normal)
            ' An empty or Nothing name returns Nothing. Any exception returns CurrentCulture
            ' instead.
            If Len(CultureName) = 0 Then Exit Function
            For Each Culture As CultureInfo In System.Globalization.CultureInfo.GetCultures(CultureTypes.AllCultures)
                With Culture
                    ' Matching ignores case, and the first culture in GetCultures order that
                    ' matches wins.
                    Select Case CultureName.ToUpperInvariant
                        Case .DisplayName.ToUpperInvariant, .Name.ToUpperInvariant, .EnglishName.ToUpperInvariant,
                             .TwoLetterISOLanguageName.ToUpperInvariant, .ThreeLetterISOLanguageName.ToUpperInvariant, .ThreeLetterWindowsLanguageName,
                             .NativeName.ToUpperInvariant
                            MELRADEX_LookupCulture = Culture
                            cMELRADEXLog.InsertMsg(String.Format("Found CultureName={0} from Display Name={1}.", .Name, CultureName), True, True)
                            Exit For
                    End Select
                End With
            Next
        Catch ex As Exception      'Don't let exceptions out of here!!!
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
            MELRADEX_LookupCulture = CultureInfo.CurrentCulture
        Finally
            MELRADEXExit(EnterId)
        End Try
    End Function
#End Region

#Region " Recognized Folder Locations "
    Private m_x64Acquired As Boolean    'True if we've acquired our 64-bit OS setting
    Private m_x64OS As Boolean          'The actual 64-bit OS flag
    Public ReadOnly Property Is_x64() As Boolean
        Get
            If Not m_x64Acquired Then
                'System.Environment.Is64BitOperatingSystem does not run on XP or Vista.
                '   It would throw an  exception. We look at an environment variable instead.
                m_x64OS = (Len(Environment.GetEnvironmentVariable("ProgramFiles(x86)")) > 0)
                ' The setting is read once per instance and cached.
                m_x64Acquired = True
            End If
            Return m_x64OS
        End Get
    End Property

    Public ReadOnly Property Is_x64Mode As Boolean
        Get
            ' This reports the bitness of the running process, which can differ from the operating
            ' system's.
            Return (Marshal.SizeOf(GetType(IntPtr)) = 8)
        End Get
    End Property

    'Ver 3.0.9  Return a validated file time
    Public Function ValidFileTime(FileTime As Long, Optional ByRef RangeError As Boolean = Nothing) As Long
        ValidFileTime = FileTime            'Default return is to return the input value
        RangeError = False
        ' Zero passes through unchanged and does not set RangeError. Other values are clamped to
        ' MinFileTime..MaxFileTime.
        If FileTime <> 0 Then
            If FileTime < MinFileTime Then
                ValidFileTime = MinFileTime
                RangeError = True
            ElseIf FileTime > MaxFileTime Then
                ValidFileTime = MaxFileTime
                RangeError = True
            End If
        End If
    End Function

    'Ver 3.0.9
    Public Function DateFromFileTime(FileTime As Long, Optional ByRef RangeError As Boolean = Nothing) As DateTime
        ' FromFileTime returns local time. RangeError reports whether clamping changed the input.
        Return DateTime.FromFileTime(ValidFileTime(FileTime, RangeError))
    End Function
#End Region

    ''' <summary>
    ''' LastName is always included, even when empty. Prefix "Dr", first "Ann", last "Lee", suffix
    ''' "Jr" and honors "PhD" give "Dr Ann Lee, Jr, PhD".
    ''' </summary>
    Public Function MELRADEX_FormalName(ByVal FirstName As String, ByVal LastName As String, Optional ByVal MiddleName As String = "", Optional ByVal NameSuffix As String = "",
                               Optional ByVal Honors As String = "", Optional ByVal NamePrefix As String = "") As String
        Dim Result As New System.Text.StringBuilder(256)
        If Len(NamePrefix) > 0 Then
            Result.Append(NamePrefix)
            Result.Append(" "c)
        End If
        If Len(FirstName) > 0 Then
            Result.Append(FirstName)
            Result.Append(" "c)
        End If
        If Len(MiddleName) > 0 Then
            Result.Append(MiddleName)
            Result.Append(" "c)
        End If
        Result.Append(LastName)
        If Len(NameSuffix) > 0 Then
            Result.Append(", ")
            Result.Append(NameSuffix)
        End If
        If Len(Honors) > 0 Then
            Result.Append(", ")
            Result.Append(Honors)
        End If
        Return Result.ToString
    End Function

    'Regular expression-based email address validator
    Public Function ValidEMailAddress(ByVal EMailAddress As String) As Boolean
        Dim EnterId As Integer
        Try
            EnterId = MELRADEXEnter("MELRADEXCommon.ValidEMailAddress", EnterExitTraceLevels.Normal)
            If Len(EMailAddress) = 0 Then Return False
            Return Regex.IsMatch(EMailAddress, "^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\z")
        Catch ex As Exception
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXExit(EnterId)
        End Try
    End Function

#Region "Recognized Folder Locations"
    Public ReadOnly Property SharedDataFolder() As String
        Get
            'Ver 5.0.1, We had a problem where certain installations of Windows Vista and 7 result in Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            '   returning an empty string. This in turn resulted in some MELRADEX products to throw a Path Too Short exception during startup of any 
            '   or most MELRADEX products.
            Dim Result As String = Environment.GetEnvironmentVariable("PUBLIC")   'Fastest and easy on VS.NET Framework
            If Len(Result) = 0 Then
                Result = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
                If Len(Result) = 0 Then
                    'IF we got to this point, we've found a serious problem with windows security. 
                    Result = "c:\Traces"
                End If
            End If
            ' The result carries no trailing backslash, so callers append "\" themselves.
            Result = MELRADEX_NoBackslashAtEnd(Result, "")
            Return Result
        End Get
    End Property

    'Determine the shared data folder for our product and the product version. For example
    '   c:\Users\Public\BravaDor\VeriTrace2013\
    Public ReadOnly Property SharedDataFolderForProductVersion() As String
        Get
            Dim Result As String
            Dim MajorVersion As Integer
            ' A first version part that is missing or not numeric leaves MajorVersion at 0, and
            ' the folder then has no number. Version "2013.1" with product VeriTrace gives
            ' SharedDataFolder\BravaDor\VeriTrace2013\. The result ends with a backslash.
            Integer.TryParse(m_ProductVersion.Split("."c)(0), MajorVersion)
            If MajorVersion = 0 Then
                Result = SharedDataFolder & "\" & "BravaDor" & "\" & m_ProductName & "\"
            Else
                Result = SharedDataFolder & "\" & "BravaDor" & "\" & m_ProductName & MajorVersion.ToString & "\"
            End If
            Return Result
        End Get
    End Property

    'Constructs a base folder value for our product. Typical value (this is not a function of year version)
    '   \BravaDor\VeriTrace
    Public ReadOnly Property BaseFolderForProduct() As String
        Get
            ' Gives a relative path with a leading backslash, no drive and no trailing backslash.
            Return "\" & "BravaDor" & "\" & m_ProductName
        End Get
    End Property
#End Region

#Region "Get local computer SID. Not directly possible in .NET"
    ''' <summary>
    ''' On failure it returns "" and ErrorCode holds the Win32 error.
    ''' </summary>
    Public Function MELRADEX_GetLocalComputerSID(ByRef ErrorCode As Integer) As String
        Dim UserSIDPtr As IntPtr = IntPtr.Zero
        Dim SIDStringPtr As IntPtr = IntPtr.Zero
        MELRADEX_GetLocalComputerSID = ""
        Dim EnterId As Integer
        Dim SIDSize As Integer
        Dim NameUnused As StringBuilder
        Dim NameSize As Integer
        Dim SIDUse As Integer
        Try
            EnterId = MELRADEXEnter("MELRADEXCommon.GetLocalComputerSID", EnterExitTraceLevels.Normal)
            'Direct .NET says a SID with 2 subauthorities will require 16 characters
            'Our present Windows platforms support up to 15 sub authorities, so
            '   allow for  (15 * 4) + 12  bytes
            SIDSize = 255
            ' This buffer comes from MELRADEX_MemoryAllocate, so the Finally block must free it
            ' with MELRADEX_MemoryFree and not with any other free call.
            UserSIDPtr = MELRADEX_MemoryAllocate(255)
            NameSize = 255
            NameUnused = New StringBuilder(NameSize)
            Dim wszAccName As String = Environment.MachineName
            Dim ReferencedDomainName As String = Environment.MachineName

            'Locates the account name of the provided SID. SID will be a binary object
            If Not LookupAccountName(wszAccName, ReferencedDomainName, UserSIDPtr, SIDSize, NameUnused, NameSize, SIDUse) Then
                ErrorCode = Marshal.GetLastWin32Error
                If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
                ' After a too-small-buffer result, the sizes passed ByRef hold the required
                ' lengths. ErrorCode is reset so that a successful retry returns 0.
                If ErrorCode = 122 OrElse ErrorCode = 1004 Then
                    'Our input or output buffers were too small. Buffers have been updated with needed lengths.
                    NameUnused.EnsureCapacity(NameSize)                         'Ensure StringBuilder has enough space on entry
                    ErrorCode = 0
                    ReferencedDomainName = Nothing                          'Ensure loopup allocates space
                    wszAccName = Environment.MachineName
                    If Not LookupAccountName(ReferencedDomainName, wszAccName, UserSIDPtr, SIDSize, NameUnused, NameSize, SIDUse) Then
                        ErrorCode = Marshal.GetLastWin32Error
                        If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
                        Exit Function
                    End If
                End If
                If ErrorCode = 1332 Then
                    'The account name could not be located. ALso occurs when some older virus scanners have prepared 
                    '   a special replacement for the Advapi32.dll that blocks access (even rading)
                    'an apparently appropriate domain include a trailing dollar sign. Retry using the machine name instead
                    ErrorCode = 0
                    wszAccName = Nothing
                    ReferencedDomainName = Environment.MachineName & "$"
                    If Not LookupAccountName(wszAccName, ReferencedDomainName, UserSIDPtr, SIDSize, NameUnused, NameSize, SIDUse) Then
                        ErrorCode = Marshal.GetLastWin32Error
                        If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
                        Exit Function
                    End If
                End If
            End If

            'Convert the binary SID to a string
            If Not ConvertSidToStringSid(UserSIDPtr, SIDStringPtr) Then
                ErrorCode = GetLastError()
                If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("ConvertSidToStringSid returned error {0}", ErrorCode), True, True)
                Exit Function
            End If

            'Convert the unmanaged string to a managed string
            Return Marshal.PtrToStringUni(SIDStringPtr).Trim
        Catch ex As Exception
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If UserSIDPtr <> IntPtr.Zero Then MELRADEX_MemoryFree(UserSIDPtr)
            If SIDStringPtr <> IntPtr.Zero Then LocalFree(SIDStringPtr)
            MELRADEXExit(EnterId)
        End Try
    End Function
#End Region

#Region " Compare string arrays "
    'Ver 6.1.2  Compare two string arrays. If one is nothing and the other is nothing or an empty array, the entries are considered
    '   equal
    Public Shared Function StringArraysMatch(Array1() As String, Array2() As String, Optional ByVal ComparisonType As StringComparison = StringComparison.Ordinal) As Boolean
        'Handle cases where one or both of the arrays are Nothing
        If Array1 Is Nothing Then
            ' Nothing and an empty array count as equal, and two Nothing arrays match.
            Return (Array2 Is Nothing) OrElse (Array2.Length = 0)
        ElseIf Array2 Is Nothing Then
            Return (Array1.Length = 0)
        End If

        'Do a regular compare with possible length mismatch
        If Array1.Length <> Array2.Length Then Return False

        'At this point, both arrays are not Nothing and are the same length
        Dim AllEntriesMatch As Boolean = True
        If Array1.Length > 10 Then
            ' The parallel branch has no early exit. Every pair is compared, and any mismatch
            ' clears the shared flag.
            Parallel.For(0, Array1.Length, Sub(LoopVariant)
                                               If Not Array1(LoopVariant).Equals(Array2(LoopVariant), ComparisonType) Then AllEntriesMatch = False
                                           End Sub
                         )

        Else
            For LoopVariant As Integer = 0 To Array1.Length - 1
                If Not Array1(LoopVariant).Equals(Array2(LoopVariant), ComparisonType) Then
                    AllEntriesMatch = False
                    Exit For
                End If
            Next
        End If
        Return AllEntriesMatch
    End Function
#End Region

    'Ver 7.0.0
    Public Shared Function MELRADEX_AssemblyFileVersion() As String
        ' GetCallingAssembly reports the assembly of the calling code, not this library.
        Dim FvInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location)
        Return FvInfo.FileVersion
    End Function

    'Ver 7.0.0
    Public Shared Function MELRADEX_ProductVersion() As String
        Dim FvInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location)
        Return FvInfo.ProductVersion
    End Function


    'Ver 7.0.0  Try to determine if there are any active wrap traces that have not been dumped as part of log dumping for
    '   each task.
    Public Sub DumpWrapTracesForAllTasks()
        Dim TasksProcessed As New HashSet(Of String)
        Do
            Dim cLog As MELRADEXLog = Nothing
            SyncLock m_ThreadList
                ' The enumeration restarts on each pass and picks at most one log. TasksProcessed
                ' makes sure each task key is handled once, even when m_TaskLogs changes between
                ' passes.
                For Each TaskLogStatus As KeyValuePair(Of String, TaskLogStatus) In m_TaskLogs
                    If Not TasksProcessed.Contains(TaskLogStatus.Key) Then
                        TasksProcessed.Add(TaskLogStatus.Key)
                        If TaskLogStatus.Value.cMELRADEXLog IsNot Nothing AndAlso TaskLogStatus.Value.cMELRADEXLog.LogIsActive Then
                            cLog = TaskLogStatus.Value.cMELRADEXLog
                            Exit For
                        End If
                    End If
                Next
            End SyncLock
            If cLog Is Nothing Then Exit Do
            ' Dumping runs outside the lock so a slow dump does not hold up other threads using
            ' m_ThreadList.
            cLog.DumpWrapTrace(False)
            cLog.FlushBufferedLinesSince(Double.MaxValue)
        Loop
        'Dump any info from our own cMELRADEXLog
        cMELRADEXLog.DumpWrapTrace(False)
        cMELRADEXLog.FlushBufferedLinesSince(Double.MaxValue)
    End Sub

#Region "Byte Array to Int conversion"
    Public Function ParseVersionString(VersionString As String) As Byte()
        Dim Result(3) As Byte
        If VersionString IsNot Nothing Then
            Dim VersionSection() As String = VersionString.Split(New Char() {"."c})
            For LoopVariant As Integer = 0 To UBound(VersionSection)
                If LoopVariant > 3 Then Exit For
                Byte.TryParse(VersionSection(LoopVariant), Result(LoopVariant))
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Reads the bytes as big-endian, first byte high. On little-endian machines the caller's array
    ''' is reversed in place. The version bytes {1,2,3,4} give &amp;H01020304 = 16909060. A first
    ''' byte of 128 or more gives a negative result.
    ''' </summary>
    Public Function BytesToInt(ByVal bytes() As Byte) As Integer
        ' If the system architecture is little-endian (that is, little end first),
        ' reverse the byte array.
        If BitConverter.IsLittleEndian Then
            Array.Reverse(bytes)
        End If
        Return BitConverter.ToInt32(bytes, 0)
    End Function
#End Region

#Region "High-level File I/O routines"
    'Ver 6.7.6 Enhancement
    Public Shared Sub DeleteFileIfExists(Path As String)
        'Ver 6.9.0  Take possible file creation latency into account. On certain Windows configurations (e.g. Windows 7 in a 
        '   VM on vSphere) we see 1.7 to 2.9 second latencies. 
        Dim FileExpireTime As DateTime = DateTime.UtcNow.AddSeconds(15.0)
        ' The outer loop covers the file disappearing or reappearing between Exists and Delete.
        ' Only IOException is retried. Other exceptions, such as access denied, leave at once.
        Do While File.Exists(Path)          'Some other thread could maybe delete the file between the .Exists check and time we call .Delete method
            Try
                File.Delete(Path)
                Do While File.Exists(Path)  'Makes sure that the file was deleted before we exit
                    ' After the 15-second window the routine returns quietly even if the file
                    ' still shows as present.
                    If DateTime.UtcNow > FileExpireTime Then Exit Sub
                    Threading.Thread.Sleep(250)
                Loop
            Catch ex As IOException
                ' IOException is rethrown only once the 15-second window has run out. Before that,
                ' the delete is retried every 250 ms.
                If DateTime.UtcNow > FileExpireTime Then Throw
                Threading.Thread.Sleep(250)
            End Try
        Loop
    End Sub

    'Ver 3.5.1
    'Perform a file move to another device while allowing for some time for memory flushing. Delete the input file.
    Public Sub MoveFileWithRetry(SourceFileName As String, DestFileName As String)
        ' Retry the complete operation periodically until the 15 second timer runs out
        Dim FileExpireTime As DateTime = DateTime.UtcNow.AddSeconds(15.0)
        If cMELRADEXLog.LogIsActive() Then cMELRADEXLog.InsertMsg(String.Format("Moving '{0}' to '{1}'", SourceFileName, DestFileName), True, True)
        Do
            Try
                ' File.Move also throws IOException when the destination already exists. That case
                ' is retried until the window runs out and then thrown.
                File.Move(SourceFileName, DestFileName)
                Exit Do
            Catch ex As IOException
                If DateTime.UtcNow > FileExpireTime Then Throw
                Thread.Sleep(250)
            End Try
        Loop
    End Sub
#End Region

#Region "Single Space Between Words"
    'Ver 7.0.0 Convert spaces in text to single spaces between words
    Public Function SingleSpaceBetweenWords(SourceText As String) As String
        Dim CleanedString As String = If(SourceText, "").Trim
        ' The text is rebuilt only when a double space is present. Only plain spaces collapse, and
        ' tabs stay as they are. "  a   b " gives "a b", and Nothing gives "".
        If SourceText IsNot Nothing AndAlso SourceText.Contains("  ") Then
            'The input string is at least length 2. Use the trimmed string length to preallocate memory
            Dim Result As New System.Text.StringBuilder(CleanedString.Length)
            Dim SpaceFound As Boolean = False
            For LoopVariant As Integer = 0 To CleanedString.Length - 1
                If CleanedString.Substring(LoopVariant, 1) = " " Then
                    If SpaceFound Then Continue For
                    SpaceFound = True
                Else
                    SpaceFound = False
                End If
                Result.Append(CleanedString.Substring(LoopVariant, 1))
            Next
            CleanedString = Result.ToString
        End If
        Return CleanedString
    End Function
#End Region

    Public Function ConvertToTitleCase(InputString As String) As String
        ' Lowering the text first matters because ToTitleCase leaves words that are entirely upper
        ' case unchanged. InputString must not be Nothing.
        Return Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(InputString.ToLowerInvariant())
    End Function

    Public Shared ReadOnly Property UserAndMachineNames As String
        Get
            Return String.Format("{0}\{1} on {2}", Environment.UserDomainName, Environment.UserName, MachineName.LocalMachine.ComputerName)
        End Get
    End Property

    'Round the minutes and seconds of a duration to a multiple of NumSeconds
    Public Shared Function RoundSeconds(Duration As TimeSpan, Optional NumSeconds As Integer = 1) As TimeSpan
        ' Values outside 1 to 60 fall back to whole-second rounding.
        If NumSeconds < 1 OrElse NumSeconds > 60 Then NumSeconds = 1
        ' Only the minutes and seconds part is rounded, and milliseconds are dropped. CInt rounds
        ' halves to even. For example, 1:02:37 with NumSeconds 5 gives 157 / 5 = 31.4, which
        ' becomes 31 * 5 = 155 s, so the result is 1:02:35.
        Dim TotalSeconds As Integer = CInt((Duration.Minutes * 60 + Duration.Seconds) / NumSeconds) * NumSeconds
        Dim Result As TimeSpan = TimeSpan.FromDays(Duration.Days)
        Result = Result.Add(TimeSpan.FromHours(Duration.Hours))
        Return Result.Add(TimeSpan.FromSeconds(TotalSeconds))
    End Function

#Region "StackTrace"
    'Ver 6.7.5
    Public Shared Function StackTrace(NeedFileInfo As Boolean, Optional SkipFrames As Integer = 1) As String

        Dim traceData As New StringBuilder(2048)

        'The NeedFileInfo parameter indicates if we attempt to locate source code file and line numbers
        '   as a result of executing a pdb file if it is available.
        Dim CurrentTrace As New System.Diagnostics.StackTrace(SkipFrames, NeedFileInfo)

        'Remove any "()" constructs
        Dim stringTrace() As String = Split(MELRADEX_RemoveStringsInParens(CurrentTrace.ToString), Environment.NewLine)

        'Ver 7.0.0 Don't include frames in mscorlib.dll
        For FrameIndex As Integer = 0 To CurrentTrace.FrameCount - 1
            Dim CurrentFrame As System.Diagnostics.StackFrame = CurrentTrace.GetFrame(FrameIndex)
            ' Each line of the trace text lines up with the frame at the same index. After the
            ' first four frames, the first line naming a "System." frame ends the listing.
            If FrameIndex > 3 AndAlso stringTrace(FrameIndex).Contains("System.") Then Exit For
            If FrameIndex = 0 AndAlso stringTrace(FrameIndex).Contains("MELRADEXException..ctor") Then Continue For
            Dim StringFragments() As String = Split(Trim(stringTrace(FrameIndex)), " ", 3)
            If StringFragments.Length < 2 Then Continue For
            If traceData.Length > 0 Then traceData.Append(Environment.NewLine)
            traceData.Append("at ")
            traceData.Append(StringFragments(1))
            If NeedFileInfo AndAlso StringFragments.Length > 2 AndAlso Len(Trim(StringFragments(2))) > 0 Then
                traceData.Append(" in ")
                traceData.Append(System.IO.Path.GetFileName(CurrentFrame.GetFileName))
                traceData.Append(", Line=")
                traceData.Append(CurrentFrame.GetFileLineNumber)
            End If
        Next
        Return traceData.ToString
    End Function

    'Ver 7.0.0 Stack trace frame with file info, if allowed
    Public Shared Function StackFrame(NeedFileInfo As Boolean, Optional SkipFrames As Integer = 1) As String
        'The NeedFileInfo parameter indicates if we attempt to locate source code file and line numbers
        '   as a result of executing a pdb file if it is available.
        Dim CurrentTrace As New System.Diagnostics.StackTrace(SkipFrames, NeedFileInfo)

        'Remove any "()" constructs, break apart into traces, trim and break into words.
        Dim stringTrace() As String = Split(MELRADEX_RemoveStringsInParens(CurrentTrace.ToString), Environment.NewLine, 2)
        ' Only the first remaining frame is formatted, so the split stops after one line break.
        If stringTrace.Length = 0 Then Return ""
        Dim StringFragments() As String = Split(Trim(stringTrace(0)), " ", 3)
        If StringFragments.Length < 2 Then Return ""
        If NeedFileInfo AndAlso StringFragments.Length > 2 AndAlso Len(Trim(StringFragments(2))) > 0 Then
            Dim CurrentFrame As System.Diagnostics.StackFrame = CurrentTrace.GetFrame(0)
            Return String.Format("{0} in {1}, Line={2}", StringFragments(1), System.IO.Path.GetFileName(CurrentFrame.GetFileName), CurrentFrame.GetFileLineNumber)
        Else
            Return StringFragments(1)
        End If
    End Function
#End Region

    'Ver 6.7.4  Convert character string or System.Text.StringBuilder to valid file name
    '   Enhancement for just the StringBuilder version
    ''' <summary>
    ''' Ensures that a provided string does not contain characters that would make the
    ''' string an invalid file name in a File().Create(FileName) method.
    ''' Also replaces illegal XML characters with valid ASCII values. Note that 
    ''' Invalid MS Windows file characters are:  [ \/:*?"<>| ]
    ''' </summary>
    ''' <returns>Sanitized file name string</returns>
    Public Function ForceValidFileName(FileName As String) As String
        'Ver 5.4.7 Remove leading whitespaces from name. At version 5.2.4 (5.2.9) we found that preceding blanks 
        '   were not acceptable for applications that need to rename file names on download. Basically, it becomes 
        '   impossible to delete files that start with a space. We'll also remove training blanks at 4.1.8+
        Dim NewFileName As New StringBuilder(Trim(FileName))
        ForceValidFileName(NewFileName)
        Return NewFileName.ToString
    End Function

    Public Sub ForceValidFileName(FileName As StringBuilder)
        With FileName
            ' Only plain spaces are trimmed here. Tabs and line breaks are turned into underscores
            ' below.
            Do While .Length > 0 AndAlso .Chars(0) = " "c
                .Remove(0, 1)           'Remove any leading blanks
            Loop
            Do While .Length > 0 AndAlso .Chars(.Length - 1) = " "c
                .Remove(.Length - 1, 1)           'Remove any trailing blanks
            Loop
            If .Length > 0 Then
                ' Invalid characters become underscores before the quote replacements, so an
                ' apostrophe is never produced from a character that was invalid.
                For Each c As Char In Path.GetInvalidFileNameChars()
                    .Replace(c, "_"c)
                Next
                .Replace(Chr(34), "_"c)                     'Replace the " symbol
                .Replace(ChrW(&H2018), Chr(&H27))           'Replace the opening single quote smart character with an ASCII apostrophe
                .Replace(ChrW(&H2019), Chr(&H27))           'Replace the closing single quote smart character with an ASCII apostrophe
                .Replace(ChrW(&H201C), Chr(&H27))           'Replace the opening double quote smart character with an ASCII apostrophe
                .Replace(ChrW(&H201D), Chr(&H27))           'Replace the clocing double quote smart character with an ASCII apostrophe
                .Replace(Environment.NewLine, "_")          'We should not get this due to the above replacements
                .Replace(Chr(&H9), "_"c)
                .Replace(Chr(&HD), "_"c)
                .Replace(Chr(&HA), "_"c)
                .Replace("…", "...")                        'Ver 6.4.8
            End If
        End With
    End Sub

#Region "Manage threadpool"
    ''' <summary>
    ''' Used to acquire an array of log task ids that have been inactive for longer than the
    ''' provided ExpireDate. The returned array may have 0 entries, but is never null.
    ''' </summary>
    Public ReadOnly Property InactiveLogTaskIds(ExpireDate As Date) As String()
        Get
            Dim Result As New List(Of String)
            SyncLock m_ThreadList
                For Each TaskLogStatus As KeyValuePair(Of String, TaskLogStatus) In m_TaskLogs
                    ' The comparison is strict, so a task last used exactly at ExpireDate is not
                    ' returned. The same lock guards m_TaskLogs in DumpWrapTracesForAllTasks.
                    If TaskLogStatus.Value.LogTaskId_LastAccess < ExpireDate Then Result.Add(TaskLogStatus.Key)
                Next
            End SyncLock
            Return Result.ToArray
        End Get
    End Property
#End Region

#Region "Random Number Generator"
    'GetRandomNumber() now returns a random double value in the range [0.0, 1.0).   Grab bits out of the statick random number generator
    '   object that we've made visible so we can use it everywhere in the library. We must use locks because, in some versions of the
    '   .NET Framework, this object has thread safety issues.
    Public Function GetRandomNumber() As Double
        SyncLock m_Random
            GetRandomNumber = m_Random.NextDouble
        End SyncLock
    End Function
#End Region

End Class

' Reads the volume facts behind a path through the Windows GetVolumeInformation call when the Path
' property is assigned. It keeps them in fields that the read-only properties and GetVolumeInfo
' hand back. Setting Path is the only step that fills those fields, so it must come first. A
' failed lookup leaves them empty or zero and stores the Win32 code in LastError. CanCopySecurity
' builds on the Persistent_ACLs flag from that lookup. GetVolumeInfo copies the cached facts into
' the caller's structure and adds free-space figures queried at call time for the stored path.
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SPICommonSource
Imports PelneVex.WinAPIs
Imports System.Text
Imports System.Runtime.InteropServices
Imports MELRADEXFileIOShared

Public Class SPIVolumeInfo
    Private Const ModuleName As String = "SPIVolumeInfo"
    Private m_Path As String = String.Empty
    Private m_LastError As Integer = 0
    Private m_VolumeName As String = String.Empty
    Private m_FileSystem As String = String.Empty
    Private m_SerialNumber As Integer
    Private m_MaxNameLength As Integer
    ''' <summary>
    ''' Bit set filled by GetVolumeInformation. The flag properties below each test one bit of it,
    ''' so all of them read False after a failed lookup clears it to 0.
    ''' </summary>
    Private m_Flags As FileSystemFeature
    Private m_DriveType As DriveType
    ''' <summary>
    ''' Set on the first CanCopySecurity call, even on its early-exit paths. The answer is therefore
    ''' worked out once per instance, and later calls return m_CanCopySecurity whatever ServerName
    ''' they pass.
    ''' </summary>
    Private m_RanCCSMethod As Boolean = False
    Private m_CanCopySecurity As Boolean = False

    Public Property Path As String
        Get
            Return m_Path
        End Get
        Set(Value As String)
            Dim iRtn As Integer
            Try
                ' Every push is matched by the pop in Finally, which runs on each exit path,
                ' including Exit Property and the rethrow below.
                iRtn = cSPI.SPI_RoutinePush(ModuleName & ".Path(Set)")

                m_Path = Value
                If String.IsNullOrEmpty(m_Path) Then
                    ' Records 3 in LastError before throwing, so a caller that catches the
                    ' exception can still read a code.
                    m_LastError = 3
                    Throw New ArgumentNullException("Path")
                End If

                ' A path whose second character is a colon is taken as drive-letter form. It is
                ' replaced by the UNC form from SPIPathInfo, with a trailing backslash added when
                ' missing.
                If m_Path.Substring(1, 1) = ":" Then
                    Dim PathInfo As SPIPathInfo = New SPIPathInfo(m_Path, False, False, 0, False, 0, "")
                    m_Path = PathInfo.UNCPath
                    If Not m_Path.EndsWith("\") Then
                        m_Path &= "\"
                    End If
                End If

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"m_VolumePath={m_Path}", True)
                End If

                ' Set other informational values.
                Dim VolNameBuf As New StringBuilder(MAX_PATH)
                Dim FileSysBuf As New StringBuilder(MAX_PATH)
                ' GetVolumeInformation takes only a volume root: the drive or share of the path
                ' ("\\server\C$\data\" asks for "\\server\C$\").
                Dim VolRoot As String = New SPIPathInfo(m_Path).DriveOrShare
                ' When SPIPathInfo finds no drive or share, the whole stored path is passed as the
                ' root instead.
                If VolRoot.Length = 0 Then VolRoot = m_Path Else VolRoot &= "\"

                If GetVolumeInformation(VolRoot,
                                        VolNameBuf, MAX_PATH,
                                        m_SerialNumber,
                                        m_MaxNameLength,
                                        m_Flags, FileSysBuf, MAX_PATH) = False Then

                    ' GetLastWin32Error is read straight after the failed call, before logging can
                    ' run other API calls.
                    m_LastError = Marshal.GetLastWin32Error
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg($"GetVolumeInformation Error=0x{m_LastError:x}, Input path={Value}, Internal path={m_Path}, {DecodeAPIError(m_LastError)}", True)
                    End If
                    ' Each volume fact is reset, so values from an earlier Path assignment do not
                    ' survive a failed lookup. LastError keeps the new code.
                    m_VolumeName = String.Empty
                    m_FileSystem = String.Empty
                    m_SerialNumber = 0
                    m_MaxNameLength = 0
                    m_Flags = 0

                    ' Returns without throwing, so failure is reported only through LastError and
                    ' the zeroed values.
                    Exit Property
                End If
                m_VolumeName = VolNameBuf.ToString
                m_FileSystem = FileSysBuf.ToString

                ' Only a path still in drive-letter form gets GetDriveType on its root; for
                ' example, "D:\data\" queries "D:\". Any other form is recorded as a network drive
                ' without asking Windows.
                If m_Path(1) = ":" Then
                    Dim RootPath As String = m_Path.Substring(0, 2) & "\"
                    m_DriveType = GetDriveType(RootPath)
                Else
                    m_DriveType = DriveType.DRIVE_NETWORK
                End If

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"GetVolumeInformation Volume='{m_VolumeName}', FileSystem='{m_FileSystem}', Serial={m_SerialNumber}, MaxNameLength={m_MaxNameLength:n0}, Flags={m_Flags}", True)
                End If

            Catch ex As Exception
                ' Attaches the error to the shared error record, then rethrows so the caller sees
                ' the original exception.
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.SPI_RoutinePop(iRtn)
            End Try

        End Set
        End Property

        Public ReadOnly Property VolumeName As String
            Get
                Return m_VolumeName
            End Get
        End Property

        Public ReadOnly Property FileSystem As String
            Get
                Return m_FileSystem
            End Get
        End Property

        Public ReadOnly Property SerialNumber As Integer
            Get
                Return m_SerialNumber
            End Get
        End Property

        Public ReadOnly Property MaxNameLength As Integer
            Get
                Return m_MaxNameLength
            End Get
        End Property

        ''' <summary>
        ''' Each flag property here is a bitwise test of m_Flags against one FileSystemFeature
        ''' value.
        ''' </summary>
        Public ReadOnly Property CasePreserved As Boolean
            Get
                Return (m_Flags And FileSystemFeature.File_Case_Preserved_Names) <> 0
            End Get
        End Property

        Public ReadOnly Property UnicodeOnDisk As Boolean
            Get
                Return (m_Flags And FileSystemFeature.Unicode_On_Disk) <> 0
            End Get
        End Property

        Public ReadOnly Property PersistentACLS As Boolean
            Get
                Return (m_Flags And FileSystemFeature.Persistent_ACLs) <> 0
            End Get
        End Property

        Public ReadOnly Property Compression As Boolean
            Get
                Return (m_Flags And FileSystemFeature.FS_FileCompression) <> 0
            End Get
        End Property

        Public ReadOnly Property IsCompressed As Boolean
            Get
                Return (m_Flags And FileSystemFeature.Volume_Files_Compressed) <> 0
            End Get
        End Property


        ''' <summary>
        ''' Holds the Win32 code from the last failed volume lookup, or 3 for an empty path. A later
        ''' successful assignment does not reset it.
        ''' </summary>
        Public ReadOnly Property LastError As Integer
            Get
                Return m_LastError
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when the OS platform is Win32NT, the volume keeps persistent ACLs, and
        ''' SPIServerInfo reports ServerName as NT. The check runs once, and its outcome, including
        ''' the False from either early exit, is kept for the life of the instance.
        ''' </summary>
        Public Function CanCopySecurity(ServerName As String) As Boolean
            Dim iRtn As Integer
            Dim bRetval As Boolean = m_CanCopySecurity
            Try
                iRtn = cSPI.SPI_RoutinePush("SPIVolumeInfo.CanCopySecurity")

                SetLastError(0)
                If Not m_RanCCSMethod Then
                    m_RanCCSMethod = True

                    ' Execute next section only once.
                    If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
                        Return bRetval
                    End If
                    ' Reads m_Flags, so it depends on Path having been set. Without a successful
                    ' lookup the flag is clear and the result stays False.
                    If Not PersistentACLS Then
                        Return bRetval
                    End If

                    Dim cInfo As SPIServerInfo = New SPIServerInfo
                    cInfo.ServerName = ServerName
                    m_CanCopySecurity = cInfo.IsNt
                    bRetval = m_CanCopySecurity

                End If
                Return bRetval

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.SPI_RoutinePop(iRtn)
            End Try


        End Function


        ''' <summary>
        ''' Fills VolumeData from the values cached by the Path setter and adds free-space numbers
        ''' queried now for m_Path. ErrorCode carries the setter's LastError, not any free-space
        ''' failure.
        ''' </summary>
        Public Sub GetVolumeInfo(ByRef VolumeData As MELRADEXFileIOShared.MELRADEXVolumeInfoData)
            Dim iRtn As Integer
            Dim lError As Integer
            Try
                iRtn = cSPI.SPI_RoutinePush("SPIVolumeInfo.GetVolumeInfo")

                With VolumeData
                    .VolumeName = m_VolumeName
                    .FileSystemType = m_FileSystem
                    .SerialNumber = m_SerialNumber
                    .MaxNameLength = m_MaxNameLength
                    .Flags = m_Flags
                    .ErrorCode = m_LastError

                    ' Assume unlimited storage
                    .FreeBytesAvailable = Int64.MaxValue

                    lError = 0
                    ' A GetDiskFreeSpaceEx failure is logged and then cleared, so it never fails
                    ' the call. FreeBytesAvailable was preset to Int64.MaxValue as the fallback.
                    If GetDiskFreeSpaceEx(m_Path,
                                        .FreeBytesAvailable,
                                        .TotalNumberOfBytes,
                                        .TotalNumberOfFreeBytes) = False Then
                        lError = Marshal.GetLastWin32Error
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"GetDiskFreeSpaceEx Error=0x{lError:x} ignored. {DecodeAPIError(lError)}", True)
                        End If
                        lError = 0
                    End If
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg($"GetDiskFreeSpace ErrorCode={lError}, FreeBytesAvailable={.FreeBytesAvailable:n0}, TotalNumberOfBytes={.TotalNumberOfBytes:n0}, TotalNumberOfFreeBytes={.TotalNumberOfFreeBytes:n0}", True)
                    End If

                End With

            Catch ex As Exception
                ' Unexpected exceptions are logged and swallowed rather than rethrown.
                ' FreeBytesAvailable is left at Int64.MaxValue, so callers treat the space as
                ' unlimited.
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"Unexpected error raised from GetDiskFreeSpaceEx. Path={m_Path}, msg={SPIException.SPI_ExceptionMessage(ex)}", True)
                End If
                VolumeData.FreeBytesAvailable = Int64.MaxValue

            Finally
                cSPI.SPI_RoutinePop(iRtn)
            End Try
        End Sub
    End Class

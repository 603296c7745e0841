#Region "Imports"
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Globalization
Imports PelneVex
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ServiceModel
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Principal

#End Region

Partial Public Class MELRADEXCommon
    Implements IDisposable

#Region "Constants"

#End Region


#Region "Public Methods"

#Region "Windows Version Detection Functions"

  Public Function MELRADEX_IsVista() As Boolean
    ' This fuction identifies Windows 2008 as flavor of Vista/Windows 7. 
    With System.Environment.OSVersion()
      ' True for 6.0 and every later version, so Windows 7, 8 and 10 also pass.
      Return (.Platform = System.PlatformID.Win32NT) AndAlso (.Version.Major >= 6)
    End With
  End Function

  '-----*----- Function : MELRADEX_IsWin7() -----*-----
  '
  ' Description: Is this computer running Windows 7 or higher (not Vista)?
  '
  ' Parameters:  (None)
  '
  ' Returns:     True if running Windows 7 or higher 
  '
  '-----*----- Function : MELRADEX_IsWin7() -----*-----
  Public Function MELRADEX_IsWin7() As Boolean
    With System.Environment.OSVersion()
      ' Windows 7 is 6.1. Vista (6.0) gives False, while 6.1, 6.2 and any major version above 6
      ' give True.
      Return (.Platform = System.PlatformID.Win32NT) AndAlso ((.Version.Major > 6) OrElse ((.Version.Major = 6) AndAlso (.Version.Minor >= 1)))
    End With
  End Function

  '-----*----- Function : IsWin8() -----*-----
  '
  ' Description: Is this Windows 8, or higher?
  '
  ' Parameters:  (None)
  '
  ' Returns:     True if running Windows 8 
  '
  '-----*----- Function : IsWin8() -----*-----
  Public Function IsWin8() As Boolean
    With System.Environment.OSVersion()
      Return (.Platform = System.PlatformID.Win32NT) AndAlso ((.Version.Major > 6) OrElse ((.Version.Major = 6) AndAlso (.Version.Minor >= 2)))
    End With
  End Function

  '-----*----- Function : IsWin10() -----*-----
  '
  ' Description: Is this Windows 10, or higher?
  '
  ' Parameters:  (None)
  '
  ' Returns:     True if running Windows 10 
  '
  '-----*----- Function : IsWin10() -----*-----
  Public Function IsWin10() As Boolean
    With System.Environment.OSVersion()
      ' Only the major number is checked, so 6.3 gives False.
      Return (.Platform = System.PlatformID.Win32NT) AndAlso ((.Version.Major >= 10))
    End With
  End Function

  '-----*----- Property : IsWorkstation -----*-----
  '
  ' Description: Is the OS Workstation (or server)?
  '
  ' Returns:     True if the OS is a workstation edition
  '
  '-----*----- Property : IsWorkstation -----*-----
  Public ReadOnly Property IsWorkstation() As Boolean
    Get
      Dim osVerInfo As New OSVERSIONINFOEX()
      ' GetVersionEx reads dwOSVersionInfoSize to learn which structure it was given, so the size
      ' must be set before the call.
      osVerInfo.dwOSVersionInfoSize = Marshal.SizeOf(osVerInfo)    ' set the size of the structure
      GetVersionEx(osVerInfo)         ' call the Windows API.

      Return (osVerInfo.wProductType = OSProductTypes.VER_NT_WORKSTATION)
    End Get
  End Property

  ' Is the running product one of the SureSync 7 products?
  Public ReadOnly Property IsSureSync7() As Boolean
    Get
      Return (MELRADEX_ProductId = ProductIds.MELRADEXComService7) _
             OrElse (MELRADEX_ProductId = ProductIds.SureSync7) _
             OrElse (MELRADEX_ProductId = ProductIds.SQLProtect7) _
             OrElse (MELRADEX_ProductId = ProductIds.SyncLockStatus7) _
             OrElse (MELRADEX_ProductId = ProductIds.SyncEndpoint7)
    End Get
  End Property

  Public ReadOnly Property OperatingSystemName() As String
    Get
      Return GetOperatingSystemName(System.Environment.OSVersion.Version.Major, System.Environment.OSVersion.Version.Minor, System.Environment.OSVersion.Version.Build, IsWorkstation)
    End Get
  End Property

  Public Function GetOperatingSystemName(ByVal VersionMajor As Integer, ByVal VersionMinor As Integer, ByVal IsWorkstation As Boolean) As String
    ' Build 0 is passed, so this overload always names a 10.0 server "Server 2016".
    Return GetOperatingSystemName(VersionMajor, VersionMinor, 0, IsWorkstation)
  End Function

  Public Function GetOperatingSystemName(ByVal VersionMajor As Integer, ByVal VersionMinor As Integer, ByVal Build As Integer, ByVal IsWorkstation As Boolean) As String
    Dim OSName As String
    Select Case VersionMajor
      Case Is > 10
        If IsWorkstation Then
          OSName = "Windows 10+"
        Else
          OSName = "Server 2019+"
        End If

      Case 10
        Select Case VersionMinor
          Case 0
            If IsWorkstation Then
              OSName = "Windows 10"
            ElseIf Build >= 17763 Then
              OSName = "Server 2019"
            Else
              OSName = "Server 2016"
            End If

          Case Else
            If IsWorkstation Then
              OSName = "Windows 10+"
            Else
              OSName = "Server 2016+"
            End If
        End Select

      Case 6 ' vista and up
        Select Case VersionMinor
          Case 0
            If IsWorkstation Then
              OSName = "Vista"
            Else
              OSName = "Server 2008"
            End If
          Case 1
            If IsWorkstation Then
              OSName = "Windows 7"
            Else
              OSName = "Server 2008 R2"
            End If
          Case 2
            If IsWorkstation Then
              OSName = "Windows 8"
            Else
              OSName = "Server 2012"
            End If
          Case 3
            If IsWorkstation Then
              OSName = "Windows 8.1"
            Else
              OSName = "Server 2012 R2"
            End If

          Case Else
            If IsWorkstation Then
              OSName = "Windows 8.1+"
            Else
              OSName = "Server 2012 R2+"
            End If
        End Select

      Case 5
        Select Case VersionMinor
          Case 0
            If IsWorkstation Then
              OSName = "Windows 2000 Workstation"
            Else
              OSName = "Server 2000"
            End If
          Case 1
            If IsWorkstation Then
              OSName = "Windows XP"
            Else
              OSName = MELRADEXCommonSource.MELRADEX_Msg(1851)
            End If
          Case 2
            ' Version 5.2 workstations are named only on x64, where the suffix added below gives
            ' "Windows XP x64". On x86 they get message 1851.
            If IsWorkstation Then
              ' intellisync does not support Win XP x64.
              ' XP x64 is listed as Server 2003
              If Is_x64 Then
                OSName = "Windows XP"
              Else
                OSName = MELRADEXCommonSource.MELRADEX_Msg(1851)
              End If
            Else
              OSName = "Server 2003"
            End If
          Case Else
            OSName = MELRADEXCommonSource.MELRADEX_Msg(1851)
        End Select
      Case Else
        OSName = MELRADEXCommonSource.MELRADEX_Msg(1851)

    End Select

    ' note that x86 is just "regular Windows" over the years.
    If (Is_x64()) Then
      OSName += " x64"
    End If

    Return OSName

  End Function


  Public Function MELRADEX_WinMajor() As Integer
    ' Returns Windows Major Version
    Return System.Environment.OSVersion.Version.Major
  End Function

  Public Function MELRADEX_WinMinor() As Integer
    ' Returns Windows Minor Version
    Return System.Environment.OSVersion.Version.Minor
  End Function
#End Region

#Region "Path Manipulation Functions"
  ''' <summary>
  ''' Environment variables are expanded only when the text contains a "%". Paths containing "://"
  ''' are returned untouched because FileInfo cannot resolve a URL.
  ''' </summary>
  Public Function MELRADEX_FullPath(ByVal Path As String, Optional ByVal Expand As Boolean = True) As String
    Dim fi As FileInfo
    Dim Result As String
    If ((Expand = True) AndAlso (InStr(Path, "%") > 0)) Then
      Path = Environment.ExpandEnvironmentVariables(Path)
    End If
    If (InStr(Path, "://") > 0) Then
      Result = Path
    Else
      fi = New FileInfo(Path)
      Result = fi.FullName
    End If

    Return Result
  End Function

  Private Shared ReadOnly s_RunsOnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

  ''' <summary>
  ''' A Windows path as .NET's file classes take it on this computer: on Windows the path itself;
  ''' under Mono the one rule of the Windows API stand-in (stubs/WinApiStandIn/README.md), so that
  ''' they reach the file that the kernel32 calls reach: \\?\ and \\.\ dropped (\\?\UNC\srv\sh is
  ''' \\srv\sh), backslashes to slashes, a drive X: and this computer's share \\name\X$ are /, a
  ''' doubled slash at the start is one. C:\tmp\a\b.txt is /tmp/a/b.txt.
  ''' </summary>
  Public Shared Function MELRADEX_LocalPath(ByVal Path As String) As String
    If Not s_RunsOnMono OrElse Path Is Nothing Then Return Path
    Path = Path.Replace("\"c, "/"c)
    If Path.StartsWith("//?/UNC/", StringComparison.OrdinalIgnoreCase) Then
      Path = "/" & Path.Substring(7)
    ElseIf Path.StartsWith("//?/") OrElse Path.StartsWith("//./") Then
      Path = Path.Substring(4)
    End If
    Dim Share As String = "//" & Net.Dns.GetHostName() & "/"
    Dim n As Integer = Share.Length
    If Path.StartsWith(Share, StringComparison.OrdinalIgnoreCase) AndAlso Path.Length > n + 1 AndAlso Path(n + 1) = "$"c AndAlso (Path.Length = n + 2 OrElse Path(n + 2) = "/"c) Then Path = Path(n) & ":" & Path.Substring(n + 2)
    Dim Drive As Boolean = Path.Length > 1 AndAlso Path(1) = ":"c AndAlso ((Path(0) >= "A"c AndAlso Path(0) <= "Z"c) OrElse (Path(0) >= "a"c AndAlso Path(0) <= "z"c))
    If Drive Then Path = Path.Substring(2)
    Do While Path.StartsWith("//")
      Path = Path.Substring(1)
    Loop
    Return If(Drive AndAlso Not Path.StartsWith("/"), "/" & Path, Path)
  End Function

  Public Sub MELRADEX_SplitPath(ByVal Path As String, ByRef PathParts As MELRADEXPathParts, Optional ByVal Options As PathPartFlags = PathPartFlags.DontVerify, _
                               Optional ByVal Expand As Boolean = False, Optional ByVal FullPath As Boolean = False, _
                               Optional ByVal ConvertToUNC As Boolean = True, Optional ByVal TestNetWare As Boolean = False, _
                               Optional ByVal TestBanyan As Boolean = False)
    ' Break a file path into all of its component parts
    '
    ' Parameters: Path: path to be split.  Does not have to be a complete path to a file; drive/directory
    '                   path is OK.
    '             SplitPath: MELRADEXPathParts structure to receive subfields of path:  ServerName, ShareName,
    '                        RawFile, Ext, Directory
    '             options:
    '                   DontVerify [0]:  no file system verification will be done on the subfields.  
    '                                    SplitPath.DriveExists, SplitPath.DirectoryExists and SplitPath.FileExists will
    '                                    always be false.
    '                   VerifyDrive [1]: the subfields, excepting SplitPath.FileExists, will be verified in the
    '                                    file system.
    '                   VerifyDir [2]:   the subfields, similar to VerifyDrive, but SplitPath.DirectoryExists may also be
    '                                    configured as true.
    '                   VerifyFile [3]:  all subfields are verified in the file system including the file portion
    '                                    of the path.
    '             expand: optional parameter causes non-UNC paths to have environment variables expanded before
    '                     parsing the path.
    '                     To obtain a fully expanded path and split it into its components with verification of the file,
    '                     use MELRADEX_SplitPath(path, pathparts, true, true, true, true)
    '             fullpath: to convert relative paths to full paths (i.e. c:\epc\.\..\epc becomes c:\epc), specify the 
    '                       fullpath flag.
    '             convert: To convert non-UNC paths into UNC paths, use the convert flag.  For example, convert(path, pathparts, true)
    '                      can be used to determine that c:\program files is also \\<computer>\c$\program files.  If a drive system
    '                      share, such as C$, exists. Specifying ConvertToUNC causes the UNCPath to be populated for all computers in 
    '                      PathParts.
    '
    '             testNetWare: a path which uses the NDS tree _ server . object notation will try to be converted to an \\ notation
    '                          to allow for UNC path support.
    '             testBanyan: a path which uses the mibranch@server notation will try to be converted to \\ notation to allow
    '                         for UNC path support
    Dim iEnter As Integer
    Dim NewDirectory As String = "\"
    Dim intPos1, intPos2 As Integer
    Dim LastPart As String
    Dim tmpNDSTree As Integer
    Dim tmpNDSobj As Integer

    Dim PathLen As Integer
    Dim NewPos As Integer
    Dim EmptyPathParts As New MELRADEXPathParts()


    Try
      iEnter = MELRADEXEnter("MELRADEXCommon.MELRADEX_SplitPath")
      ' Start from an empty structure so that no field survives from an earlier call. Every Exit
      ' Try below returns with only the fields set up to that point.
      PathParts = EmptyPathParts

      ' Blank Input String Handling
      If Len(Path) = 0 Then
        Exit Try
      End If

      ' Use the full path for the test
      If FullPath Then
        PathParts.Path = MELRADEX_FullPath(Path, Expand)
      Else
        ' Expand Environment variables, if applicable
        If Expand Then
          If InStr(Path, "%") > 0 Then
            PathParts.Path = Environment.ExpandEnvironmentVariables(Path)
          Else
            PathParts.Path = Path
          End If
        Else
          PathParts.Path = Path
        End If
      End If


      ' convert possible long filename to UNC
      If Left(PathParts.Path, 8) = "\\?\UNC\" Then
        PathParts.Path = "\" & Mid(PathParts.Path, 8)
      ElseIf Left(PathParts.Path, 4) = "\\?\" Then
        PathParts.Path = Mid(PathParts.Path, 5)
      End If

      ' The conversion runs before parsing, so the form it returns decides which branch below
      ' handles the path.
      If (ConvertToUNC) Then
        PathParts.Path = MELRADEX_UNCPath(PathParts.Path)
      End If

      PathParts.Path = MELRADEX_NoBackslashAtEnd(PathParts.Path)
      PathLen = Len(PathParts.Path)
      ' A path shorter than two characters at this point keeps only Path set.
      If PathLen < 2 Then Exit Try

      NewDirectory = "\"
      PathParts.Directory = NewDirectory
      ' Look for the Drive/Share first, as:
      '     \\Computer\Share
      '     Z:\
      '     ftp://server/path
      '
      If Left(PathParts.Path, 2) = "\\" Then
        ' Must be either a share, or possibly something from a peer-to-peer network,
        ' such as Netware Bindery/NDS, or LANTastic

        PathParts.PathType = MELRADEXPathTypes.PathIsShare
        PathParts.IsUNC = True
        ' For "\\srv\share\dir" this is 6, so ServerName is "srv". With no further backslash the
        ' whole rest is the server, and no drive or share is set.
        NewPos = InStr(3, PathParts.Path, "\")
        If NewPos = 0 Then
          PathParts.ServerName = Mid(PathParts.Path, 3)

        Else
          PathParts.ServerName = Mid(PathParts.Path, 3, NewPos - 3)

          ' find out if a netware bindery or netware NDS is in use in the path
          LastPart = Mid(PathParts.Path, NewPos)
          intPos1 = 1

          ' Each pass resumes at the backslash after the last "_" found, or past the end of
          ' LastPart. The search therefore always moves forward, and the loop ends once no "_"
          ' remains.
          While TestNetWare
            tmpNDSobj = InStr(intPos1, LastPart, "_")
            If tmpNDSobj = 0 Then Exit While

            tmpNDSTree = InStr(tmpNDSobj, LastPart, ".")

            intPos2 = InStrRev(LastPart, "\", tmpNDSobj)
            intPos1 = InStr(tmpNDSobj, LastPart, "\")

            If intPos1 = 0 Then intPos1 = Len(LastPart) + 1

            ' The path counts as NDS notation only when a "." follows the "_" inside the same
            ' component. The text between the nearest earlier "." (or backslash) and the "_"
            ' becomes the server, and the first component becomes the tree.
            If (tmpNDSTree > 0) AndAlso (tmpNDSTree < intPos1) Then
              'This is an NDS Tree
              PathParts.NDSTree = PathParts.ServerName
              intPos1 = InStrRev(LastPart, ".", tmpNDSobj)
              If intPos1 < intPos2 Then intPos1 = intPos2

              PathParts.ServerName = Mid(LastPart, intPos1 + 1, tmpNDSobj - (intPos1 + 1))
              NewPos = InStr(tmpNDSobj, LastPart, "\")
              If NewPos = 0 Then NewPos = Len(LastPart) + 1
              ' NewPos was found in LastPart, which starts after "\\" and the tree name, so adding
              ' the tree length plus 2 maps it back into Path. Example:
              ' "\\TREE\CTX.SRV_VOL.ORG\dir" gives LastPart position 17 and 17 + 4 + 2 = 23, so
              ' Drive is "\\TREE\CTX.SRV_VOL.ORG" and ServerName is "SRV".
              NewPos = NewPos + Len(PathParts.NDSTree) + 2
              PathParts.Drive = Mid(PathParts.Path, 1, NewPos - 1)
              Exit While

            Else
              If intPos1 > 0 Then
                Continue While
              Else
                Exit While
              End If
            End If

          End While

          If Len(PathParts.Drive) = 0 Then
            If TestBanyan Then
              'look for banyan vines
              intPos1 = InStr(PathParts.ServerName, "@")
              ' "\\vol@srv\dir" keeps "vol@srv" as ShareName, sets Drive to "\\vol@srv", and sets
              ' ServerName to the text before "@", which is "vol".
              If intPos1 <> 0 Then
                PathParts.ShareName = PathParts.ServerName
                PathParts.Drive = "\\" & PathParts.ServerName
                PathParts.ServerName = Left(PathParts.ServerName, intPos1 - 1)
              Else
                ' With no "@" in the server name, the second component is tested instead. Example:
                ' "\\grp\vol@srv\dir" gives Drive "\\grp\vol@srv", ShareName "vol@srv" and
                ' ServerName "vol", and NewPos moves to the backslash after the drive.
                intPos1 = InStr(NewPos + 1, PathParts.Path, "@")
                intPos2 = InStr(NewPos + 1, PathParts.Path, "\")
                If intPos2 = 0 Then intPos2 = Len(PathParts.Path) + 1
                If (intPos1 > 0) AndAlso (intPos1 < intPos2) Then
                  NewPos = intPos2
                  PathParts.Drive = Left(PathParts.Path, NewPos - 1)
                  intPos2 = InStrRev(PathParts.Path, "\", intPos1)
                  PathParts.ShareName = Mid(PathParts.Drive, intPos2 + 1)
                  PathParts.ServerName = Mid(PathParts.Path, intPos2 + 1, intPos1 - (intPos2 + 1))
                End If
              End If
            End If
          End If

          ' Plain share: Drive ends before the next backslash, so "\\srv\share\dir" gives Drive
          ' "\\srv\share", ShareName "share" and NewPos 12. With no further backslash, Drive is
          ' the whole path and NewPos is 0, which ends parsing below.
          If Len(PathParts.Drive) = 0 Then
            ' This appears to be a share
            intPos1 = NewPos + 1
            NewPos = InStr(NewPos + 1, PathParts.Path, "\")
            If NewPos = 0 Then
              PathParts.Drive = PathParts.Path
            Else
              PathParts.Drive = Left(PathParts.Path, NewPos - 1)
            End If

            PathParts.ShareName = Mid(PathParts.Drive, intPos1)
          End If
        End If
      Else
        If Mid(PathParts.Path, 2, 1) = ":" Then
          ' This is a Drive 
          ' Is this really necessary?  We have to assume the server name is the current computer
          ' if the path is local.
          PathParts.ServerName = MELRADEX_GetComputerName()
          PathParts.PathType = MELRADEXPathTypes.PathIsDrive
          PathParts.IsUNC = False
          PathParts.Drive = Left(PathParts.Path, 2)
          ' "C:\dir\f.txt" gives Drive "C:", and the rest is read from position 3.
          NewPos = 3
        Else
          ' This is either a URL or a URL substitute (e.g. exchange2k://...)
          Dim PathPartsUp As String = PathParts.Path.ToUpperInvariant
          ' Schemes other than ftp, sftp and ftps, and relative paths, return with only Path and
          ' Directory set.
          NewPos = InStr(PathParts.Path, "://")
          If NewPos > 0 Then
            If PathPartsUp.StartsWith("FTP://") OrElse PathPartsUp.StartsWith("SFTP://") OrElse PathPartsUp.StartsWith("FTPS://") Then
              NewDirectory = "/"

              ' Assume this is an ftp server URL
              PathParts.IsUNC = False
              PathParts.IsFTP = True
              PathParts.PathType = MELRADEXPathTypes.PathIsURL
              PathParts.ProtocolStr = Left(PathParts.Path, NewPos + 2)
              NewPos = InStr(Len(PathParts.ProtocolStr) + 1, PathParts.Path, NewDirectory)
              If NewPos = 0 Then NewPos = Len(PathParts.Path) + 1
              PathParts.ServerName = Mid(PathParts.Path, Len(PathParts.ProtocolStr) + 1, NewPos - (Len(PathParts.ProtocolStr) + 1))

              PathParts.Drive = PathParts.ProtocolStr & PathParts.ServerName

            Else

              ' Is this even considered a valid path at this point?
              Exit Try
            End If
          Else
            Exit Try
          End If
        End If
      End If

      ' At this point, all options other than verify drive have been
      ' exhausted.
      If (Options = PathPartFlags.VerifyDrive) _
      AndAlso (PathParts.PathType <> MELRADEXPathTypes.PathIsURL) Then
        PathParts.DriveExists = Directory.Exists(PathParts.Drive)
      End If

      ' NewPos of 0, or at the end of the path, means nothing follows the drive, so PathType stays
      ' share, drive or URL.
      If (NewPos >= Len(PathParts.Path)) OrElse (NewPos = 0) Then
        Exit Try
      End If

      ' Get the rest of the path
      LastPart = Mid(PathParts.Path, NewPos)
      If Len(LastPart) = 0 Then Exit Try


      ' Find the last directory backslash in the rest of the path
      ' (Search from the right (end) of the string)

      NewPos = InStrRev(LastPart, NewDirectory)
      ' When only one component follows the drive, that component is taken as a directory and
      ' NewPos is cleared, so the method ends below as PathIsDir. "C:\f.txt" therefore never gets
      ' a File part or a file check.
      If NewPos <= 1 Then
        ' There is no directory path preceding the file name
        PathParts.Directory = MELRADEX_BackslashAtEnd(LastPart, NewDirectory)
        NewPos = 0
      Else
        PathParts.Directory = Left(LastPart, NewPos)
      End If

      ' If VerifyDir is chosen, verify that the directory exists.
      If (Options = PathPartFlags.VerifyDir) Then
        PathParts.DirectoryExists = Directory.Exists(PathParts.Drive & PathParts.Directory)
        If PathParts.DirectoryExists Then
          PathParts.DriveExists = True
        Else
          PathParts.DriveExists = Directory.Exists(PathParts.Drive)
        End If
      End If
      ' Check for the file name
      PathParts.PathType = MELRADEXPathTypes.PathIsDir

      If NewPos = 0 Then Exit Try
      ' file name
      LastPart = Mid(LastPart, NewPos + 1)
      PathLen = Len(LastPart)
      If PathLen = 0 Then Exit Try

      'Find the extension (if any) by searching backwards from the end
      NewPos = InStrRev(LastPart, ".", -1)
      ' Requiring NewPos > 1 keeps a leading dot in the name, so ".profile" has no extension. Ext
      ' includes the dot: "f.txt" gives File "f" and Ext ".txt".
      If NewPos > 1 Then
        PathParts.RawFile = LastPart
        PathParts.File = Left(LastPart, NewPos - 1)
        PathParts.Ext = Mid(LastPart, NewPos, PathLen - NewPos + 1)
      Else  ' file has no extention
        ' Is the whole file name the extension? Or is there no extension at all?
        PathParts.RawFile = LastPart
        PathParts.File = LastPart
        PathParts.Ext = ""
      End If

      ' now verify the file
      If (Options = PathPartFlags.VerifyFile) Then
        ' When the whole Path exists as a file, the directory and drive are taken to exist without
        ' further calls.
        PathParts.FileExists = File.Exists(PathParts.Path)
        If PathParts.FileExists Then
          PathParts.DirectoryExists = True
          PathParts.DriveExists = True
        Else
          PathParts.DirectoryExists = Directory.Exists(PathParts.Drive & PathParts.Directory)
          If PathParts.DirectoryExists Then
            PathParts.DriveExists = True
          Else
            PathParts.DriveExists = Directory.Exists(PathParts.Drive)
          End If
        End If
      End If

      ' PathIsFile is set whenever a file name segment exists, whether or not it was verified.
      PathParts.PathType = MELRADEXPathTypes.PathIsFile

    Catch ex As Exception
      ' Any failure is rethrown as MELRADEXException with the original exception inside. The
      ' Finally block still balances the MELRADEXEnter call.
      Throw New MELRADEXException(Me, ex, 0, "", EventSeverity.Event_Warning, EventCategory.Path)
    Finally
      MELRADEXExit(iEnter)
    End Try
  End Sub

#End Region

#Region "Handle Functions"
  Public Function MELRADEX_ValidHandle(ByVal Handle As IntPtr, Optional ByVal RaiseError As Boolean = False, Optional ByVal ErrDesc As String = "") As Boolean
    Dim Result As Boolean = False
    ' Both zero and -1 count as invalid. Comparing as Int64 keeps the test the same for 32-bit and
    ' 64-bit handles.
    Select Case Handle.ToInt64()
      Case IntPtr.Zero.ToInt64(), (-1)
        If (RaiseError) Then
          MELRADEX_ApiRaise(-1, ErrDesc, "", True)
        End If
      Case Else
        Result = True
    End Select

    Return Result
  End Function

  Public Sub MELRADEX_ValidateHandle(ByVal Handle As IntPtr, Optional ByVal ErrDesc As String = "")
    Dim HandleValue As Long = Handle.ToInt64()
  End Sub

#End Region


  ' ----------------------------------------------------------------------
  ' Function:    MELRADEX_HexStringFromString
  ' Arguments:   InputString: A string of characters
  ' Description: Returns a string formatted as a sequence of hex bytes
  ' Returns:     Returns Hexadecimal byte representation
  '
  ' ----------------------------------------------------------------------
  Public Shared Function MELRADEX_HexStringFromString(ByVal InputString As String) As String
    Return DisplayHexFromString(InputString)
  End Function
  Public Shared Function DisplayHexFromString(ByVal InputString As String) As String
    ' Similar to MELRADEX_HexStringFromString, this converts each pair of bytes into
    ' a hex value
    ' Arguments:  InputString: The input to be displayed as a hex string.

    ' Declare variables

    Dim ByteData As Char()
    Dim ShortData As UInt16
    Dim OutString As New System.Text.StringBuilder(512)

    ' Convert each character in input string to its corresponding hex immediate value

    ByteData = InputString.ToCharArray()
    For i As Integer = 0 To ByteData.Length - 1

      CopyShortFromChar(ShortData, ByteData(i), 2)
      ' Each character gives four hex digits, low byte first, so a ShortData of 0x0041 is written
      ' "4100". The output is four times as long as the input.
      OutString.Append(String.Format("{0:x2}", ShortData And &HFF))
      OutString.Append(String.Format("{0:x2}", (ShortData >> 8) And &HFF))


    Next

    Return (OutString.ToString())
  End Function

  ' ----------------------------------------------------------------------
  ' Function:    MELRADEX_HexStringFromBytes
  ' Arguments:   InputBytes: An array of bytes
  ' Description: Returns a string formatted as a sequence of hex bytes
  ' Returns:     Returns Hexadecimal byte representation
  '
  ' ----------------------------------------------------------------------
  Public Shared Function MELRADEX_HexStringFromBytes(ByVal InputBytes As Byte()) As String
    Return DisplayHexFromBytes(InputBytes)
  End Function
  Public Shared Function DisplayHexFromBytes(ByVal InputBytes As Byte()) As String
    ' This converts an array of bytes directly to a string of Hex digits

    ' Declare variables
    Dim OutString As New System.Text.StringBuilder(512)

    ' Convert each character in input string to its corresponding hex immediate value

    For i As Int32 = 0 To InputBytes.Length - 1
      ' NOTE: Some may feel the new line should be added between every byte. Since most applications of this
      ' function presently use it to display a string on a msgbox as one long string, the ability to
      ' add newlines is not presently supported.
      OutString.Append(String.Format("{0:x2}", InputBytes(i)))
    Next
    Return (OutString.ToString())
  End Function

  Public Shared Function DisplayHexFromBytes(ByVal InputBytes As System.ArraySegment(Of Byte), Optional ByVal BytesPerLine As Int32 = 32) As String
    ' This converts an array of bytes directly to a string of Hex digits

    ' Declare variables
    Dim outString As New System.Text.StringBuilder(512)

    ' Only indexes Offset through Offset + Count - 1 of the array are read. Every line, including
    ' the last, ends with a newline, and an empty segment gives an empty string. BytesPerLine must
    ' be at least 1, since i advances only inside the inner loop.
    Dim StopPos As Int32 = InputBytes.Offset + InputBytes.Count - 1
    Dim i As Int32 = InputBytes.Offset
    While i <= StopPos
      Dim BytesToWrite As Int32 = StopPos + 1 - i
      If BytesToWrite > BytesPerLine Then BytesToWrite = BytesPerLine

      For j As Int32 = 1 To BytesToWrite
        outString.Append(String.Format("{0:x2}", InputBytes.Array(i)))
        i = i + 1
      Next
      outString.Append(Environment.NewLine)
    End While
    Return (outString.ToString())
  End Function


  ' ----------------------------------------------------------------------
  ' Function:    MELRADEX_HexStringToString
  ' Arguments:   HexDigits:  String containing an even number of hex digits,
  '                          to be converted to an ordinary string
  ' Description: Converts a sequence of hex digits back into characters
  ' Returns:     Returns an ordinary string
  '
  ' ----------------------------------------------------------------------
  Public Shared Function MELRADEX_HexStringToString(ByVal HexDigits As String) As String
    ' Similar to converting a message to Hex form, this converts each pair of hex
    ' digits into their character equivalents and returns the builds an ordinary
    ' string from it.
    ' This function is much more efficient than calling BytesToString with the result
    ' from TextToBytes.  This is because TextToBytes calls HexTextToByte, which calls
    ' Microsoft.VisualBasic.Strings.Val.  Val is slow.  This version doesn't call Val.

    ' Declare variables
    Dim OutString As String
    ' A wee bit of padding
    Dim i As Integer = 4 - (Len(HexDigits) Mod 4)
    ' Padding goes on the left to reach a multiple of four, so "41" becomes "0041", which decodes
    ' to 0x4100 rather than 0x0041. Empty input gives an empty string.
    If i <> 4 Then
      HexDigits = New String("0"c, i) & HexDigits
    End If

    Dim CharOut(Len(HexDigits) \ 4 - 1) As Char

    Dim LastByte As Byte
    Dim NumBytes As UInt16
    i = 0
    For j As Integer = 0 To CharOut.Length - 1
      LastByte = Byte.Parse(HexDigits.Substring(i, 2), Globalization.NumberStyles.AllowHexSpecifier)
      NumBytes = Byte.Parse(HexDigits.Substring(i + 2, 2), Globalization.NumberStyles.AllowHexSpecifier)
      ' The first pair in each group is the low byte, so "4100" gives 0x0041, matching the order
      ' DisplayHexFromString writes. A non-hex pair makes Byte.Parse throw.
      NumBytes = (NumBytes << 8) Or LastByte
      CopyShortToChar(CharOut(j), NumBytes, 2)

      i = i + 4
    Next

    OutString = New String(CharOut)
    Return OutString
  End Function

  Public Function MELRADEX_HexToInteger(ByVal HexDigits As String) As Integer
    Dim TempDec As Decimal
    Dim PowerValue As Decimal = Decimal.One
    Dim HexVal As Integer
    ' Digits are read from the right, each weighted by the next power of 16: "1F" is 15 + 1 × 16 =
    ' 31. An empty string returns 0.
    For i As Integer = Len(HexDigits) To 1 Step -1
      Dim HexChar As String = UCase(Mid(HexDigits, i, 1))
      Select Case HexChar
        Case "0" To "9"
          HexVal = CType(HexChar, Integer)
        Case "A" To "F"
          HexVal = Asc(HexChar) - 65 + 10
        ' Any character outside 0-9 and A-F after upper-casing attaches error 380 and raises it.
        Case Else
          If (MELRADEXCommonSource.MELRADEX_MsgEnabled) Then
            MELRADEX_ErrAttach(380, MELRADEXCommonSource.MELRADEX_Msg(1905), True, False, -1, False, EventSeverity.Event_None, EventCategory.None, Nothing, "")
          Else
            MELRADEX_ErrAttach(380, "Invalid Hex Digit", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, Nothing, "")
          End If
          MELRADEX_ErrRaise()
      End Select

      TempDec += (HexVal * PowerValue)
      PowerValue *= 16
    Next

    If Convert.ToDouble(TempDec) < 2.147483648E+09 Then ' 2,147,483,648.0
      Return Convert.ToInt32(TempDec)
    Else
      ' Values from 2,147,483,648 up are mapped by two's complement:
      ' "80000000" returns -2,147,483,648 and "FFFFFFFF" returns -1. Anything above "FFFFFFFF",
      ' such as "100000000", is outside the UInt32 range and makes Convert.ToUInt32 throw.
      Return BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToUInt32(TempDec)), 0)
    End If

  End Function

  Function MELRADEX_StringToByteCount(ByVal ByteStr As String, ByRef NumBytes As Decimal) As Boolean
    ' Convert values of the form <number>[KB|MB|GB] to a byte count
    Dim TmpUnits As Integer
    Dim Result As Boolean = False

    ByteStr = Trim(UCase(ByteStr))

    ' Two-letter suffixes are tested before one-letter ones so that "MB" is not read as a bare
    ' "B". "BYTES" ends in "S", so it is reached only through the inner Case Else. Units are
    ' powers of 1024: "10MB" gives 10 × 1024² = 10,485,760.
    Select Case Right(ByteStr, 2)
      Case "GB"
        TmpUnits = 3
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case "MB"
        TmpUnits = 2
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case "KB"
        TmpUnits = 1
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case Else
        Select Case Right(ByteStr, 1)
          Case "G"
            TmpUnits = 3
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "M"
            TmpUnits = 2
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "K"
            TmpUnits = 1
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "B"
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case Else
            If Right(ByteStr, 5) = "BYTES" Then ByteStr = Left(ByteStr, Len(ByteStr) - 5)
        End Select
    End Select
    ByteStr = Trim(ByteStr)
    ' Spaces are trimmed again so that "10 MB" parses. When the remaining text is not numeric,
    ' NumBytes is left unchanged and False is returned.
    If IsNumeric(ByteStr) Then
      NumBytes = CType(ByteStr, Decimal) * CDec(1024 ^ TmpUnits)
      Result = True
    End If

    Return Result
  End Function

  Function MELRADEX_StringToByteCount(ByVal ByteStr As String, ByRef NumBytes As Long) As Boolean
    ' Convert values of the form <number>[KB|MB|GB] to a byte count
    Dim TmpUnits As Integer
    Dim Result As Boolean = False

    ByteStr = Trim(UCase(ByteStr))

    Select Case Right(ByteStr, 2)
      Case "GB"
        TmpUnits = 3
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case "MB"
        TmpUnits = 2
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case "KB"
        TmpUnits = 1
        ByteStr = Left(ByteStr, Len(ByteStr) - 2)
      Case Else
        Select Case Right(ByteStr, 1)
          Case "G"
            TmpUnits = 3
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "M"
            TmpUnits = 2
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "K"
            TmpUnits = 1
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case "B"
            ByteStr = Left(ByteStr, Len(ByteStr) - 1)
          Case Else
            If Right(ByteStr, 5) = "BYTES" Then ByteStr = Left(ByteStr, Len(ByteStr) - 5)
        End Select
    End Select
    ByteStr = Trim(ByteStr)
    If IsNumeric(ByteStr) Then
      ' CLng rounds the product after the unit is applied, and it uses banker's rounding. "1.5K"
      ' gives 1536 here, as the Decimal overload does.
      NumBytes = CLng(CType(ByteStr, Decimal) * CDec(1024 ^ TmpUnits))
      Result = True
    End If

    Return Result
  End Function


#End Region

End Class

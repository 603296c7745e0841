Imports System.Runtime.InteropServices
Imports SPIStdBaseLib.SPIBase.EnterExitTraceLevels
Imports SPIFileIOShared.cSPIFileIO
Namespace SyncFilesRoot
''' <summary>
''' Both mask arrays are 1-based: slot 0 is never filled, and NumMasks and NumDirMasks hold the
''' highest used index. Entry order matters, because the test methods let the last matching mask
''' decide.
''' </summary>
Friend Class RuleMasks
  ' This module is designed to parse a directory tree mask and expand it into 
  ' a single array which contains the specific subfolders to be synchronized.
  ' Wildcards are supported.
  Private Const ModuleName As String = "RuleMasks"
  Public ProcessSubDirs As Boolean
  Private Const MaskChunks As Short = 10
  Private Const DirChunks As Short = 5    ' Number of directories to resize by
  Private pFileMasks() As TFileMask   ' array of file masks to process
  Private NumMasks As Integer         ' Number of masks to process
  Private pDirMasks() As TDirMask     ' array of directories to process
  Private NumDirMasks As Integer      ' Number of directory masks to process
  Private pBadFileMasks As String     ' invalid file masks
  Private NumBadMasks As Integer      ' number of invalid file masks
  Private pBadDirMasks As String      '  invalid subdirectory list masks
  Private NumBadDirMasks As Integer   ' number of invalid subdirectory masks
  '
  Private ApplyToDir As Boolean ' A signal that the entire directory filter should
  '                             be applied to the Directory rather than to 
  '                             the file names within that directory.

  Friend Structure TDirMask
    Public SubDirMask As String
    Public DirPath As String        ' Copy of the path name with mask characters
    '                               '  intact
    Public Exclude As Boolean
  End Structure
  Private Structure TFileMask
    Public mask As String
    Public MaskUppercase As String
    Public Exclude As Boolean
  End Structure
  '
  Public Sub Initialize(ByVal DirList As String,
                        ByVal MaskList As String,
                        ByVal DoSubs As Boolean,
                        ByVal Expand As Boolean,
                        ByVal ApplyToFolders As Boolean)
    '
    ' Sets up file masks or mask from main program.
    ' 
    Dim EnterId As Integer                               ' step enter trap, calls
    Dim DirMask As String                               ' Deconstructed mask being processed
    Dim Delimiter As String                          ' Mask delimiter if any
    Dim i As Integer
    Dim ErrMsg As String
    ' Path separators and drive colons are rejected here, so a file mask can never carry a folder
    ' part.
    Dim badFileMaskChars() As Char = {"\"c, "/"c, ":"c, """"c, "<"c, ">"c, "|"c, ControlChars.Lf, ControlChars.Quote}
    ' The backslash is allowed here because folder masks are paths, unlike file masks.
    Dim badDirMaskChars() As Char = {":"c, """"c, "<"c, ">"c, "|"c, ControlChars.Lf, ControlChars.Quote}

    Try
      '
      EnterId = cSPI.SPIEnter(ModuleName & ".Initialize", Normal)

      '******************  Begin initialization of local structures and variables 
      ProcessSubDirs = DoSubs
      If Expand Then
        If InStr(MaskList, "%") > 0 Then
          ' Expand the environment variables for masks to improve processing speed
          ' do it here, once. The alternative is doing it each time a mask is
          ' checked.
          MaskList = Environment.ExpandEnvironmentVariables(MaskList)
        End If
        If InStr(DirList, "%") > 0 Then
          '
          ' Expand the environment variables for masks to improve processing speed
          ' do it here, once.
          DirList = Environment.ExpandEnvironmentVariables(DirList)
        End If
      End If
      ReDim pFileMasks(MaskChunks)
      ReDim pDirMasks(DirChunks)   ' Redim the arrays used to track masks
      NumMasks = 0                 ' Reset the pointers
      NumDirMasks = 0
      NumBadDirMasks = 0
      NumBadMasks = 0
      pBadDirMasks = ""            ' Reset the strings
      pBadFileMasks = ""
      '******************  End initialization of local structures and variables 

      '
      '*********************   Begin to Decompose the masks into arrays
      '
      While Len(MaskList) > 0                            ' load masks into array
        ' The counter is raised before the entry is checked. A rejected entry lowers it again, so
        ' the next entry overwrites that slot.
        NumMasks = NumMasks + 1      ' Note that NumMasks = 0 is never used
        If NumMasks > UBound(pFileMasks) Then
          ' grow the array if needed
          ReDim Preserve pFileMasks(NumMasks + MaskChunks)
        End If
        ' Nothing else in this loop shortens MaskList, so the loop ends only when this call
        ' removes the parsed entry from it.
        pFileMasks(NumMasks).mask = Trim(cSPI.SPI_ParseDelimitedString(MaskList, "|"))
        pFileMasks(NumMasks).Exclude = False
        If Left(pFileMasks(NumMasks).mask, 1) = "-" Then
          pFileMasks(NumMasks).Exclude = True
          ' The mask is trimmed again after the "-" is removed, so "- *.tmp" becomes the exclude
          ' mask "*.tmp".
          pFileMasks(NumMasks).mask = Trim(Mid(pFileMasks(NumMasks).mask, 2))
        End If
        If pFileMasks(NumMasks).mask.IndexOfAny(badFileMaskChars) >= 0 Then
          ' we did not like this mask so we record it in the list of invalid
          ' masks and ignore it.
          NumBadMasks = NumBadMasks + 1
          If NumBadMasks = 1 Then
            ' first offending mask starts the list
            pBadFileMasks = pFileMasks(NumMasks).mask
          Else
            ' Add the mask to the error list
            pBadFileMasks &= " | " & pFileMasks(NumMasks).mask
          End If
          NumMasks = NumMasks - 1
        Else
          ' Add a period at the end of a mask that has neither a trailing
          '   wildcard nor a period.
          If Right(pFileMasks(NumMasks).mask, 1) <> "*" Then
            If InStr(pFileMasks(NumMasks).mask, ".") = 0 Then
              pFileMasks(NumMasks).mask &= "."
            End If
          End If
          pFileMasks(NumMasks).MaskUppercase = cSPI.SPI_RemoveLikeCharacters(pFileMasks(NumMasks).mask.ToUpperInvariant)

          ' Test the mask against all previous masks to see if there is a match.
          For i = 1 To NumMasks - 1
            If pFileMasks(i).MaskUppercase = pFileMasks(NumMasks).MaskUppercase Then
              ' Disallow duplicate masks
              NumBadMasks = NumBadMasks + 1
              If NumBadMasks = 1 Then
                pBadFileMasks = pFileMasks(NumMasks).mask
              Else
                pBadFileMasks &= " | " & pFileMasks(NumMasks).mask
              End If
              NumMasks = NumMasks - 1
              Exit For
            End If
          Next i
        End If
      End While
      '
      ' If we do not have any subdirectory masks, use the root folder
      '
      If Len(DirList) = 0 Then DirList = "\"
      '
      ' Decompose Directory Masks 
      '
      While Len(DirList) > 0                     ' load directories into pointer arrays
        NumDirMasks = NumDirMasks + 1
        If NumDirMasks > UBound(pDirMasks) Then
          ' grow the array if needed
          ReDim Preserve pDirMasks(NumDirMasks + DirChunks)
        End If
        pDirMasks(NumDirMasks).SubDirMask = Trim(cSPI.SPI_ParseDelimitedString(DirList, "|"))
        pDirMasks(NumDirMasks).Exclude = False
        If Left(pDirMasks(NumDirMasks).SubDirMask, 1) = "-" Then
          ' Remove the exclusion "-" indicator from the mask.
          pDirMasks(NumDirMasks).Exclude = True
          ' As with file masks, the remainder is trimmed after the "-" is removed.
          pDirMasks(NumDirMasks).SubDirMask = Trim(Mid(pDirMasks(NumDirMasks).SubDirMask, 2))
        End If
        '
        ' Test the folder mask for invalid mask characters or other conditions
        '
        If pDirMasks(NumDirMasks).SubDirMask.IndexOfAny(badDirMaskChars) >= 0 Then
          '
          ' Disallow invalid file system characters in a folder name. The * and ? are
          ' invalid in a path name but valid in our masks.
          NumBadDirMasks = NumBadDirMasks + 1
          If NumBadDirMasks = 1 Then
            pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
          Else
            pBadDirMasks &= " | " & pDirMasks(NumDirMasks).SubDirMask
          End If
          NumDirMasks = NumDirMasks - 1
        ElseIf InStr(pDirMasks(NumDirMasks).SubDirMask, ":") + InStr(pDirMasks(NumDirMasks).SubDirMask, "\\") + InStr(pDirMasks(NumDirMasks).SubDirMask, "..") <> 0 Then
          '
          ' Disallow drive letters, network paths and parent folder references
          '
          NumBadDirMasks = NumBadDirMasks + 1
          If NumBadDirMasks = 1 Then
            pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
          Else
            pBadDirMasks &= " | " & pDirMasks(NumDirMasks).SubDirMask
          End If
          NumDirMasks = NumDirMasks - 1
        Else
          ' We have a valid, trimmed mask at this point
          '
          ' Masks that start with anything other than a backslash or a
          '   wildcard are relative to the root folder, so insert
          '   one backslash in front of them.
          Dim CheckFirstChar As String = Left(pDirMasks(NumDirMasks).SubDirMask, 1)
          ' Example: "Docs" becomes "\Docs\" after the next step. "*\bin" and "?ata" are left
          ' unprefixed so they can still match at any depth.
          If CheckFirstChar <> "\" AndAlso CheckFirstChar <> "*" AndAlso CheckFirstChar <> "?" Then
            pDirMasks(NumDirMasks).SubDirMask = "\" & pDirMasks(NumDirMasks).SubDirMask
          End If
          pDirMasks(NumDirMasks).SubDirMask = cSPI.SPI_BackslashAtEnd(pDirMasks(NumDirMasks).SubDirMask, "\")
          ' DirPath keeps the entered case and wildcards, with no appended "*". RemoveFolder,
          ' RemoveChildFolders, AllDirMasks and the parent test in TestDirMasks all rely on this
          ' form.
          pDirMasks(NumDirMasks).DirPath = pDirMasks(NumDirMasks).SubDirMask   ' without wildcard processing
          pDirMasks(NumDirMasks).SubDirMask = cSPI.SPI_RemoveLikeCharacters(pDirMasks(NumDirMasks).SubDirMask.ToUpperInvariant)
          '
          ' Files in subdirectories (at any level) are to be processed if the
          ' Process Subfolders option is enabled.
          '
          If DoSubs Then pDirMasks(NumDirMasks).SubDirMask &= "*"
          '
          ' Now check the directory mask against all previous masks for duplicates
          '
          For i = 1 To NumDirMasks - 1
            If pDirMasks(i).SubDirMask = pDirMasks(NumDirMasks).SubDirMask Then
              '
              ' Delete all Duplicates.
              NumBadDirMasks = NumBadDirMasks + 1
              ' Unlike the earlier rejections, this records the normalised uppercase form and not
              ' the text as entered.
              If NumBadDirMasks = 1 Then
                ' Create the initial list of duplicates or add the duplicate to the end of it.
                pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
              Else
                pBadDirMasks &= " | " & pDirMasks(NumDirMasks).SubDirMask
              End If
              NumDirMasks = NumDirMasks - 1
              Exit For
            End If
          Next i
        End If
      End While
      ApplyToDir = ApplyToFolders
    Catch ex As Exception
      ' Initialize never throws. After a failure, the lists keep whatever was parsed before the
      ' error, and ApplyToDir keeps its previous value.
      AssertDebugNotify(ex, SPI_Msg(2442), "", "", True, MsgBoxStyle.OkOnly)
    End Try
    cSPI.SPIExit(EnterId)
  End Sub
  Public ReadOnly Property ApplyRuleToDir As Boolean
    Get
      Return ApplyToDir
    End Get
  End Property
  '
  Public ReadOnly Property BadFileMasks() As String
    Get
      Return pBadFileMasks
    End Get
  End Property
  Public ReadOnly Property BadDirMasks() As String
    Get
      Return pBadDirMasks
    End Get
  End Property
  Public ReadOnly Property FileMaskCount() As Integer
    Get
      Return NumMasks
    End Get
  End Property
  Public ReadOnly Property SubDirCount() As Integer
    Get
      Return NumDirMasks
    End Get
  End Property
  Public ReadOnly Property AllDirMasks() As String
    ' Lists the entire subdirectory filter mask as a single String. 
    Get
      Dim s As String
      Dim i As Integer

      s = ""
      For i = 1 To NumDirMasks
        If pDirMasks(i).Exclude Then
          s &= " | " & "-" & pDirMasks(i).DirPath
        Else
          s &= " | " & pDirMasks(i).DirPath
        End If
        If Right(s, 1) = "." Then s = Left(s, Len(s) - 1)
      Next i
      ' Mid drops the leading " | ". With no entries, the result is "".
      AllDirMasks = Trim(Mid(s, 4))
    End Get
  End Property
  Public ReadOnly Property AllFileMasks() As String
    Get
      Dim s As String
      Dim i As Integer

      s = ""
      For i = 1 To NumMasks
        If pFileMasks(i).Exclude Then
          s &= " | " & "-" & pFileMasks(i).mask
        Else
          s &= " | " & pFileMasks(i).mask
        End If
      Next i
      AllFileMasks = Trim(Mid(s, 4))
    End Get
  End Property
  ''' <summary>
  ''' Valid Index values are 1 to FileMaskCount.
  ''' </summary>
  Default Public ReadOnly Property FileMask(ByVal Index As Integer) As String
    Get
      If pFileMasks(Index).Exclude Then
        Return "-" & pFileMasks(Index).mask
      Else
        Return pFileMasks(Index).mask
      End If
    End Get
  End Property
  Public ReadOnly Property FileMaskUppercase(ByVal Index As Integer) As String
    Get
      If pFileMasks(Index).Exclude Then
        Return "-" & pFileMasks(Index).MaskUppercase
      Else
        Return pFileMasks(Index).MaskUppercase
      End If
    End Get
  End Property
  Public ReadOnly Property DirMask(ByVal Index As Integer) As TDirMask
    ' simple getter function
    Get
      Return pDirMasks(Index)
    End Get
  End Property
  Public Function SubDir(ByVal Index As Integer,
                         Optional ByRef Absolute As Boolean = False,
                         Optional ByRef StripWildcards As Boolean = False) As String
    '
    ' Extracts a subdirectory mask from the member array of directory masks
    '   
    ' Absolute = True returns exclude masks without the leading "-".
    ' StripWildcards = True returns the path without the trailing "*" that is
    '   otherwise appended when subfolders are processed.
    Dim s As String
    If StripWildcards Then
      If pDirMasks(Index).Exclude AndAlso Not Absolute Then
        s = "-" & pDirMasks(Index).DirPath
      Else
        s = pDirMasks(Index).DirPath
      End If
    Else
      If pDirMasks(Index).Exclude AndAlso Not Absolute Then
        If ProcessSubDirs Then
          s = "-" & pDirMasks(Index).DirPath & "*"
        Else
          s = "-" & pDirMasks(Index).DirPath
        End If
      Else
        If ProcessSubDirs Then
          s = pDirMasks(Index).DirPath & "*"
        Else
          s = pDirMasks(Index).DirPath
        End If
      End If
    End If
    SubDir = s
  End Function
  ''' <summary>
  ''' The last matching mask wins, and no match returns False. Example: "\Docs\*" followed by
  ''' "-\Docs\Tmp\*" includes \Docs\ but excludes \Docs\Tmp\.
  ''' </summary>
  Public Function MaskIncludesSubfolder(SubfolderToTest As String) As Boolean
    '
    ' Tests whether a given folder is part of the folders to be processed.
    SubfolderToTest = cSPI.SPI_BackslashAtEnd(SubfolderToTest, "\")
    Dim i As Integer
    '
    For i = 1 To NumDirMasks
      If SubfolderToTest Like pDirMasks(i).SubDirMask Then MaskIncludesSubfolder = Not pDirMasks(i).Exclude
    Next i
  End Function
  Public Sub RemoveChildFolders(ParentFolder As String)
    Dim i As Integer, j As Integer
    Dim ErrMsg As String
    Dim EnterId As Integer
    Dim IsModified As Boolean
    '
    EnterId = cSPI.SPIEnter(ModuleName & ".RemoveChildFolders", Normal)
    '
    ' Convert mask characters to "real" except for wildcards
    ParentFolder = cSPI.SPI_RemoveLikeCharacters(ParentFolder.ToUpperInvariant) & "*"
    ' Each removal shifts the entries down, and the For bound was fixed on entry. The scan
    ' therefore stops and restarts until a full pass removes nothing.
    Do
      IsModified = False
      For i = 1 To NumDirMasks
        Dim DirPath As String = pDirMasks(i).DirPath.ToUpperInvariant
        '
        ' Only folder masks without environment variables, or whose environment
        '   variables leave the name unchanged, are compared
        If DirPath.IndexOf("%") < 0 OrElse DirPath = Environment.ExpandEnvironmentVariables(DirPath) Then
          If DirPath Like ParentFolder Then
            '
            ' Remove the folder.
            ' Copy from the next element to the current one so the value being removed
            ' is overwritten by the one after it and all others are bubbled up
            For j = i + 1 To NumDirMasks
              pDirMasks(j - 1) = pDirMasks(j)
            Next j
            NumDirMasks -= 1
            IsModified = True
            Exit For
          End If
        End If
      Next i
    Loop While IsModified       ' Continue executing until we have gone through the 
    ' masks with no change
    cSPI.SPIExit(EnterId)
  End Sub
  Public Sub RemoveFolder(ByVal SubFolder As String)
    Dim i As Integer, j As Integer
    Dim EnterId As Integer
    Dim IsModified As Boolean

    EnterId = cSPI.SPIEnter(ModuleName & ".RemoveFolder", Normal)
    ' This is an exact match against DirPath in its normalised form. "\Docs\" matches, but "Docs"
    ' does not. Every copy is removed.
    SubFolder = SubFolder.ToUpperInvariant()
    Do
      IsModified = False
      For i = 1 To NumDirMasks
        Dim DirPath As String = pDirMasks(i).DirPath.ToUpperInvariant
        If SubFolder = DirPath Then
          '
          ' Remove the folder.
          ' Copy from the next element to the current one so the value being removed
          ' is overwritten by the one after it and all others are bubbled up
          For j = i + 1 To NumDirMasks
            pDirMasks(j - 1) = pDirMasks(j)
          Next j
          NumDirMasks -= 1
          IsModified = True
          Exit For
        End If
      Next i
    Loop While IsModified       ' Continue executing until we have gone through the 
    ' masks with no change
    cSPI.SPIExit(EnterId)
  End Sub
  '  
  Public Sub AddFolder(ByVal SubFolder As String,
                       ByVal Exclude As Boolean)
    ' 
    ' This procedure adds a folder mask to the list of folder masks.
    Dim EnterId As Integer

    EnterId = cSPI.SPIEnter(ModuleName & ".AddFolder", Normal)

    ' Unlike Initialize, this does not validate, add the leading or trailing backslash, or check
    ' for duplicates. The caller must pass the normalised "\Folder\" form.
    NumDirMasks += 1     ' Note that NumDirMasks = 0 is never used
    If NumDirMasks > UBound(pDirMasks) Then
      ' grow the array if needed
      ReDim Preserve pDirMasks(NumDirMasks + MaskChunks)
    End If
    With pDirMasks(NumDirMasks)
      .DirPath = SubFolder
      .SubDirMask = SubFolder.ToUpperInvariant
      .SubDirMask = cSPI.SPI_RemoveLikeCharacters(.SubDirMask.ToUpperInvariant)
      If ProcessSubDirs Then .SubDirMask &= "*"
      .Exclude = Exclude
    End With
    cSPI.SPIExit(EnterId)
  End Sub
  '
  Public Function TestSubFolder(ByVal NewDirectory As String) As Boolean
    ' 
    ' This procedure is similar to the file name testing but works on 
    ' directory or folder names rather than file names.
    Dim i As Integer
    Dim s As String

    Try
      ' No trailing backslash is added here, so NewDirectory must already end in "\" to match the
      ' stored masks.
      s = NewDirectory.ToUpperInvariant
      ' The last mask that matches decides whether the folder is included.
      For i = 1 To NumDirMasks
        If s Like pDirMasks(i).SubDirMask Then TestSubFolder = Not pDirMasks(i).Exclude
      Next i
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    End Try
  End Function
  Public Function AnySubfolderMasks(ByVal Folder As String) As Boolean
    ' A root directory may not meet any RuleMasks subdirectory filter criteria
    '   but subdirectories may meet it. This procedure tests whether there are
    '   any include masks that can apply to subfolders of the given folder.
    Dim i As Integer
    Dim s As String
    Dim BadChars() As Char = {"*"c, "?"c}
    '
    s = Folder.ToUpperInvariant
    '
    For i = 1 To NumDirMasks
      If pDirMasks(i).Exclude = False Then                  ' for all include masks
        ' This is a plain prefix comparison, and wildcards in the mask are not interpreted.
        ' Example: Folder "\DOCS\" matches the include mask "\DOCS\A\*".
        If Left(pDirMasks(i).SubDirMask, s.Length) = s Then
          AnySubfolderMasks = True
          Exit For
        End If
      End If
    Next i
  End Function
  Public Function AnySubfolderExclusions(ByVal Folder As String) As Boolean
    ' A root directory may not meet any RuleMasks subdirectory filter criteria
    '   but subdirectories may meet it. This procedure tests whether there are
    '   any exclude masks that exclude specific subfolder masks.
    Dim i As Integer
    Dim s As String
    Dim BadChars() As Char = {"*"c, "?"c}
    '
    s = Folder.ToUpperInvariant
    '
    For i = 1 To NumDirMasks
      If pDirMasks(i).Exclude Then                  ' for exclude masks only
        If Left(pDirMasks(i).SubDirMask, s.Length) = s Then
          AnySubfolderExclusions = True
          Exit For
        End If
      End If
    Next i
  End Function
  Public Function TestDirMasks(ByVal DirectoryName As String, ByRef IsParentDir As Boolean,
                               ByRef RuleIsSkip As Boolean, SubdirUpper As String) As Boolean
    '
    ' This function tests a directory name or partial path name against the directory
    '     name mask or masks.  True is returned if the directory matches at least
    '     any one of the masks given. DirectoryName is a partial path.
    '     IsParentDir can change during the test.
    Dim mysub As String
    Dim i As Integer
    Dim DirList() As String
    Dim idx As Integer
    Dim SlashCnt As Integer
    Dim si As Integer
    '
    mysub = SubdirUpper & DirectoryName.ToUpperInvariant & "\"
    ' This is the starting value. When ApplyToDir is True, the loop below lets the last matching
    ' mask decide. When ApplyToDir is False, the result is always False and only IsParentDir is
    ' updated.
    TestDirMasks = MaskIncludesSubfolder(mysub) AndAlso (ProcessSubDirs OrElse
                                                        (Not RuleIsSkip)) AndAlso ApplyToDir
    '
    ' Even if a subdirectory does not match the mask, a match
    '   somewhere below it might.
    For i = 1 To NumDirMasks
      If ApplyToDir Then
        If mysub Like pDirMasks(i).SubDirMask Then TestDirMasks = Not pDirMasks(i).Exclude
      Else
        ' Matches here can set IsParentDir to False for an exclude mask. The prefix test below can
        ' only set it to True.
        If mysub Like pDirMasks(i).SubDirMask AndAlso (Not RuleIsSkip) Then IsParentDir = Not pDirMasks(i).Exclude
      End If
      '
      ' Is the SubFolder part of the selected folders
      If Not RuleIsSkip AndAlso pDirMasks(i).Exclude = False Then
        ' Example: for mysub "\DOCS\" and DirPath "\Docs\Reports\", the first 6 characters match,
        ' so \DOCS\ is a parent of a selected folder. For "\Docs\*\bin\", only the part before the
        ' first wildcard is compared.
        si = pDirMasks(i).DirPath.IndexOfAny({"*"c, "?"c})
        If si = -1 Then
          ' No wildcard in the mask: compare the folder with the start of the mask
          If mysub Like Left$(pDirMasks(i).DirPath, Len(mysub)).ToUpperInvariant Then IsParentDir = True
        ElseIf Left(mysub, si) Like Left(pDirMasks(i).DirPath, Math.Min(si, Len(mysub))).ToUpperInvariant Then
          IsParentDir = True
        End If
      End If
    Next i
    '
    If ProcessSubDirs Then
      ' If the folder is meant to be processed, it is a parent folder.
      If TestDirMasks AndAlso (Not RuleIsSkip) Then IsParentDir = True
    End If
  End Function
  '
  Public Function TestFileMasks(ByRef FileName As String) As Boolean
    '
    ' This function tests a file name against the file name mask or masks.
    '   The last mask that matches decides the result; True is returned if
    '   it is an include mask.
    Dim i As Integer
    Dim s As String

    ' Example: "Makefile" is tested as "MAKEFILE.". This matches the stored mask "makefile." and
    ' also "*.*", which needs a period.
    If InStr(FileName, ".") = 0 Then
      ' Add a period to the file name so a filename with no period is treated
      ' the same as the filename with a period at the end of the name
      s = FileName.ToUpperInvariant & "."
    Else
      ' Process the filename as-is
      s = FileName.ToUpperInvariant
    End If
    For i = 1 To NumMasks
      ' The last matching mask wins, and no match leaves False. A list of only exclude masks
      ' therefore includes nothing.
      If s Like pFileMasks(i).MaskUppercase Then TestFileMasks = Not pFileMasks(i).Exclude
    Next i
  End Function
End Class
End Namespace

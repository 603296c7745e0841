' Holds a rule's file masks and folder masks and answers whether a given file name or folder
' passes them. Initialize splits "|"-separated lists, strips a leading "-" to mark exclusions,
' rejects malformed and duplicate entries, and stores each entry twice: once as typed, and once as
' a lowercased Like pattern. The Test… and MaskIncludesSubfolder methods compare lowercased input
' against those patterns, and the last matching mask decides the result. The folder list can later
' be edited with RemoveChildFolders, RemoveFolder and AddFolder, but Initialize must run first
' because it allocates both arrays.
Namespace SyncFilesRoot
Friend Class SPIRuleMasks
    Private Const ModuleName As String = "SPIRuleMasks"

    ''' <summary>
    ''' mask keeps the text as entered, minus any "-" prefix, and is used for display; MaskLowercase
    ''' is the Like pattern that TestFileMasks matches against.
    ''' </summary>
    Private Structure TFileMask      'TFileMask - both a file and an extension mask
        Dim mask As String
        Dim MaskLowercase As String
        Dim Exclude As Boolean
    End Structure

    ''' <summary>
    ''' DirPath keeps the case of the entered path and is used for display and prefix checks;
    ''' SubDirMask is the lowercased Like pattern used for matching.
    ''' </summary>
    Private Structure TDirMask
        Dim SubDirMask As String  'alt name, except that if process subdirs is set, has * appended at end
        Dim DirPath As String     'directory path
        Dim Exclude As Boolean
    End Structure

    ''' <summary>
    ''' Set by Initialize; AddFolder and SubDir read it, so changing it afterwards affects only
    ''' folders added later and the text SubDir returns.
    ''' </summary>
    Public ProcessSubDirs As Boolean 'if we will grab subdirectories
    Private Const MaskChunks As Short = 10     'size of chunk of spaces to hold file masks
    Private Const DirChunks As Short = 5      'size of chunk of spaces to hold Dir
    ''' <summary>
    ''' Both mask arrays are used from index 1 up to their counts, and slot 0 stays unused; slots
    ''' past the count may hold stale or rejected entries.
    ''' </summary>
    Private pFileMasks() As TFileMask          'file masks
    Private NumMasks As Integer             'number of file masks
    Private pDirMasks() As TDirMask            'sub directories involved
    Private NumDirMasks As Integer          'number of sub directories
    ''' <summary>
    ''' Rejected entries joined with " | ", for reporting back to the caller; the matching count
    ''' tells whether the list is empty.
    ''' </summary>
    Private pBadFileMasks As String         'Set of masks that are invalid
    Private NumBadMasks As Integer          'Number of masks that are invalid
    Private pBadDirMasks As String          'Set of dirs that are invalid
    Private NumBadDirMasks As Integer       'number of bad dirs
    ''' <summary>
    ''' When True, folder masks alone decide whether a folder is included; when False, a matching
    ''' folder only marks it as a parent in TestDirMasks.
    ''' </summary>
    Private ApplyToDir As Boolean 'if rule should apply to folder itself rather than folder's contents

    ''' <summary>
    ''' Rebuilds every list from scratch, so it can be called again on the same instance. Errors are
    ''' reported rather than rethrown, which can leave the lists partly filled.
    ''' </summary>
    Public Sub Initialize(ByVal DirList As String, ByVal MaskList As String, Optional ByVal DoSubs As Boolean = False, Optional ByVal Expand As Boolean = False, Optional ByVal AllowEmptyList As Boolean = False, Optional ByVal FolderForce As Boolean = False)
        Dim th As Integer
        Dim i As Integer
        Dim Started As Boolean
        ' File masks must not contain path separators or drive/quote/pipe characters; folder masks
        ' may contain slashes, so their set is smaller.
        Dim BadFileChars() As Char = New Char() {"\"c, "/"c, ":"c, """"c, "<"c, ">"c, "|"c, Chr(10), Chr(34)}
        Dim BadDirChars() As Char = New Char() {":"c, """"c, "<"c, ">"c, "|"c, Chr(10), Chr(34)}

        Try
            th = cSPI.SPI_RoutinePush("SPIRuleMasks.Initialize", -2)
            'Save parameter options for future reference
            ProcessSubDirs = DoSubs
            ' Expansion only runs when a "%" is present, so lists without variables pass through
            ' unchanged.
            If Expand = True Then
                If InStr(MaskList, "%") > 0 Then MaskList = Environment.ExpandEnvironmentVariables(MaskList)
                If InStr(DirList, "%") > 0 Then DirList = Environment.ExpandEnvironmentVariables(DirList)
            End If
            'add each file mask
            ReDim pFileMasks(MaskChunks)
            ' Clears counts and bad lists so a repeated call does not keep entries from an earlier
            ' one.
            ReDim pDirMasks(DirChunks)
            NumMasks = 0
            NumDirMasks = 0
            NumBadDirMasks = 0
            NumBadMasks = 0
            pBadDirMasks = ""
            pBadFileMasks = ""
            Do While Len(MaskList) > 0
                NumMasks = NumMasks + 1
                ' Grows in chunks rather than one slot at a time: with 10 slots, the 11th mask
                ' grows the array to 21.
                If NumMasks > UBound(pFileMasks) Then ReDim Preserve pFileMasks(NumMasks + MaskChunks)
                pFileMasks(NumMasks).mask = Trim(cSPI.SPI_ParseDelimitedString(MaskList, "|"))      'pick off a file mask
                'test for exclusion
                pFileMasks(NumMasks).Exclude = False
                ' A leading "-" turns the entry into an exclusion; the rest is trimmed again so "-
                ' *.tmp" becomes "*.tmp".
                If Left(pFileMasks(NumMasks).mask, 1) = "-" Then
                    'ex file masks exclude folders that match the list AND the files selected
                    pFileMasks(NumMasks).Exclude = True
                    pFileMasks(NumMasks).mask = Trim(Mid(pFileMasks(NumMasks).mask, 2))
                End If
                ' A rejected mask is recorded as text, and the count is decremented so the next
                ' mask reuses the same slot.
                If pFileMasks(NumMasks).mask.IndexOfAny(BadFileChars) >= 0 Then
                    NumBadMasks = NumBadMasks + 1
                    If NumBadMasks = 1 Then
                        pBadFileMasks = pFileMasks(NumMasks).mask
                    Else
                        pBadFileMasks = pBadFileMasks & " | " & pFileMasks(NumMasks).mask
                    End If
                    NumMasks = NumMasks - 1
                Else
                    ' A name with no dot and no trailing "*" gets a "." appended, so "readme"
                    ' becomes "readme."; TestFileMasks does the same to dot-less file names so the
                    ' two still match.
                    If Right(pFileMasks(NumMasks).mask, 1) <> "*" Then
                        If InStr(pFileMasks(NumMasks).mask, ".") = 0 Then pFileMasks(NumMasks).mask = pFileMasks(NumMasks).mask & "."
                    End If
                    pFileMasks(NumMasks).MaskLowercase = cSPI.SPI_RemoveLikeCharacters(LCase(pFileMasks(NumMasks).mask))
                    ' The duplicate check compares only the lowercased pattern and ignores the
                    ' exclusion flag, so "*.tmp" followed by "-*.tmp" rejects the second entry.
                    For i = 1 To NumMasks - 1   'don't allow duplicates
                        If pFileMasks(i).MaskLowercase = pFileMasks(NumMasks).MaskLowercase Then
                            NumBadMasks = NumBadMasks + 1
                            If NumBadMasks = 1 Then
                                pBadFileMasks = pFileMasks(NumMasks).mask
                            Else
                                pBadFileMasks = pBadFileMasks & " | " & pFileMasks(NumMasks).mask
                            End If
                            NumMasks = NumMasks - 1
                            Exit For
                        End If
                    Next
                End If
            Loop
            'add each sub-directory if specified
            If Len(DirList) = 0 Then
                ' With AllowEmptyList False, an empty folder list becomes a single root entry;
                ' with it True, no folder masks are stored.
                If Not AllowEmptyList Then
                    DirList = "\" ' empty dir list = allow everything
                End If
            End If
            Do While Len(DirList) > 0
                NumDirMasks = NumDirMasks + 1
                If NumDirMasks > UBound(pDirMasks) Then ReDim Preserve pDirMasks(NumDirMasks + DirChunks)
                pDirMasks(NumDirMasks).SubDirMask = Trim(cSPI.SPI_ParseDelimitedString(DirList, "|"))
                'test for exclusion
                pDirMasks(NumDirMasks).Exclude = False
                If Left(pDirMasks(NumDirMasks).SubDirMask, 1) = "-" Then
                    pDirMasks(NumDirMasks).Exclude = True
                    pDirMasks(NumDirMasks).SubDirMask = Trim(Mid(pDirMasks(NumDirMasks).SubDirMask, 2))
                End If
                ' A folder entry that passes the character check is still rejected if it contains
                ' "\\" or "..", which blocks UNC-style and parent-relative paths.
                If pDirMasks(NumDirMasks).SubDirMask.IndexOfAny(BadDirChars) >= 0 Then
                    NumBadDirMasks = NumBadDirMasks + 1
                    If NumBadDirMasks = 1 Then
                        pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                    Else
                        pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                    End If
                    NumDirMasks = NumDirMasks - 1
                ElseIf InStr(pDirMasks(NumDirMasks).SubDirMask, ":") + InStr(pDirMasks(NumDirMasks).SubDirMask, "\\") + InStr(pDirMasks(NumDirMasks).SubDirMask, "..") <> 0 Then
                    NumBadDirMasks = NumBadDirMasks + 1 'illegal unc or backup directory search
                    If NumBadDirMasks = 1 Then
                        pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                    Else
                        pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                    End If
                    NumDirMasks = NumDirMasks - 1
                Else
                    'if it does not start with a \ or *, assume at beginning of chain; add \ to beginning
                    Select Case Left(pDirMasks(NumDirMasks).SubDirMask, 1)
                        Case "\"
                        Case "*"
                        Case "?"
                        ' A relative entry such as "Docs" becomes "\Docs"; entries that start with
                        ' a wildcard are left as they are so they can match at any depth.
                        Case Else
                            pDirMasks(NumDirMasks).SubDirMask = "\" & pDirMasks(NumDirMasks).SubDirMask
                    End Select
                    pDirMasks(NumDirMasks).SubDirMask = cSPI.SPI_BackslashAtEnd(pDirMasks(NumDirMasks).SubDirMask, "\")
                    ' DirPath is captured before lowercasing, so AllDirMasks and SubDir return the
                    ' user's casing.
                    pDirMasks(NumDirMasks).DirPath = pDirMasks(NumDirMasks).SubDirMask
                    pDirMasks(NumDirMasks).SubDirMask = cSPI.SPI_RemoveLikeCharacters(LCase(pDirMasks(NumDirMasks).SubDirMask))
                    ' With subfolders enabled, the trailing "*" lets the pattern also match every
                    ' path below this folder.
                    If DoSubs = True Then pDirMasks(NumDirMasks).SubDirMask = pDirMasks(NumDirMasks).SubDirMask & "*"
                    ' Duplicates are compared on the final pattern, including the "*", and the bad
                    ' list records that lowercased pattern rather than the entered text.
                    For i = 1 To NumDirMasks - 1   'don't allow duplicates
                        If pDirMasks(i).SubDirMask = pDirMasks(NumDirMasks).SubDirMask Then
                            NumBadDirMasks = NumBadDirMasks + 1
                            If NumBadDirMasks = 1 Then
                                pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                            Else
                                pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                            End If
                            NumDirMasks = NumDirMasks - 1
                            Exit For
                        End If
                    Next
                End If
            Loop
            ' Only the first file slot is checked: an all-files mask there, or FolderForce, makes
            ' the rule apply to folders themselves.
            If pFileMasks(1).mask = "*.*" OrElse pFileMasks(1).mask = "*" OrElse pFileMasks(1).mask = "*." OrElse FolderForce = True Then
                ApplyToDir = True
            Else
                ApplyToDir = False
            End If
        Catch ex As Exception
            ' The exception is reported and not rethrown, so execution continues to the pop below.
            AssertDebugNotify(ex, SPI_Msg(2442), MsgBoxStyle.OkOnly)
        End Try
        ' Runs after both normal completion and a caught exception, which keeps the routine push
        ' and pop balanced.
        cSPI.SPI_RoutinePop(th)
    End Sub

    Public ReadOnly Property ApplyRuleToDir() As Boolean
        Get
            Return ApplyToDir
        End Get
    End Property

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
    ''' <summary>
    ''' Rebuilds a display list from DirPath, prefixing "-" for exclusions; for example, "\a\" and
    ''' an excluded "\b\" give "\a\ | -\b\".
    ''' </summary>
    Public ReadOnly Property AllDirMasks() As String
        Get
            Dim masklist As String, num As Integer
            masklist = ""
            For num = 1 To NumDirMasks
                If pDirMasks(num).Exclude = True Then
                    masklist = masklist & " | -" & pDirMasks(num).DirPath
                Else
                    masklist = masklist & " | " & pDirMasks(num).DirPath
                End If
                ' Only the entry just appended can end the string here, so this drops a trailing
                ' "." from that entry.
                If Right(masklist, 1) = "." Then masklist = Left(masklist, Len(masklist) - 1)
            Next
            ' Skips the leading " | " added before the first entry.
            Return Trim(Mid(masklist, 4))
        End Get
    End Property

    Public ReadOnly Property AllFileMasks() As String
        Get
            Dim masklist As String, num As Integer
            masklist = ""
            For num = 1 To NumMasks
                If pFileMasks(num).Exclude = True Then
                    masklist = masklist & " | -" & pFileMasks(num).mask
                Else
                    masklist = masklist & " | " & pFileMasks(num).mask
                End If
            Next
            Return Trim(Mid(masklist, 4))
        End Get
    End Property

    ''' <summary>
    ''' Index runs from 1 to FileMaskCount; an excluded mask is returned with its "-" restored.
    ''' </summary>
    Default Public ReadOnly Property FileMask(ByVal Index As Integer) As String
        Get
            If pFileMasks(Index).Exclude = True Then
                Return "-" & pFileMasks(Index).mask
            Else
                Return pFileMasks(Index).mask
            End If
        End Get
    End Property
    ''' <summary>
    ''' StripWildcards returns the stored path without the subfolder "*"; Absolute drops the "-"
    ''' exclusion prefix. Neither ByRef argument is modified.
    ''' </summary>
    Public Function SubDir(ByVal Index As Integer, Optional ByRef Absolute As Boolean = False, Optional ByRef StripWildcards As Boolean = False) As String
        If StripWildcards = True Then
            'no wildcards allowed here
            If pDirMasks(Index).Exclude = True AndAlso Absolute = False Then
                Return "-" & pDirMasks(Index).DirPath
            Else
                Return pDirMasks(Index).DirPath
            End If
        Else
            If pDirMasks(Index).Exclude = True AndAlso Absolute = False Then
                If ProcessSubDirs Then 'add additional wildcard
                    Return "-" & pDirMasks(Index).DirPath & "*"
                Else
                    Return "-" & pDirMasks(Index).DirPath
                End If
            End If
            If ProcessSubDirs Then 'add additional wildcard
                Return pDirMasks(Index).DirPath & "*"
            Else
                Return pDirMasks(Index).DirPath
            End If
        End If
    End Function


    ''' <summary>
    ''' The last matching folder mask wins; if none matches, the result stays False.
    ''' </summary>
    Public Function MaskIncludesSubfolder(ByVal SubfolderToTest As String) As Boolean
        Dim i As Integer

        SubfolderToTest = cSPI.SPI_BackslashAtEnd(SubfolderToTest, "\")
        For i = 1 To NumDirMasks
            If SubfolderToTest Like pDirMasks(i).SubDirMask Then MaskIncludesSubfolder = Not pDirMasks(i).Exclude
        Next
    End Function

    ''' <summary>
    ''' Removes every folder mask whose path lies under ParentFolder, including ParentFolder itself.
    ''' </summary>
    Public Sub RemoveChildFolders(ByVal ParentFolder As String)
        Dim i, j As Integer
        Dim RemovedOne As Boolean
        Dim DirList As String

        Dim th As Integer = cSPI.SPI_RoutinePush("SPIRuleMasks.RemoveChildFolders", -2)
        ' Appending "*" turns the parent into a prefix pattern, so "\data\" matches "\data\" and
        ' "\data\old\".
        ParentFolder = cSPI.SPI_RemoveLikeCharacters(ParentFolder.ToLower) & "*"
        'remove all specific folders that start with the given folder
        '(it will provide duplicates if those folders are to be synchronized)
        Do
            RemovedOne = False
            For i = 1 To NumDirMasks
                DirList = pDirMasks(i).DirPath.ToLower()
                'process if no variables are still present in the pathname
                If DirList.IndexOf("%") < 0 OrElse DirList = System.Environment.ExpandEnvironmentVariables(DirList) Then
                    ' After each removal the entries shift down one place, so the scan restarts
                    ' from index 1 until a full pass removes nothing.
                    If DirList Like ParentFolder Then
                        For j = i + 1 To NumDirMasks
                            pDirMasks(j - 1) = pDirMasks(j)
                        Next
                        NumDirMasks -= 1
                        RemovedOne = True
                        Exit For
                    End If
                End If
            Next
        Loop While RemovedOne

        cSPI.SPI_RoutinePop(th)
    End Sub

    ''' <summary>
    ''' Case-insensitive exact match on the stored path; every copy is removed by the same
    ''' shift-and-restart loop as RemoveChildFolders.
    ''' </summary>
    Public Sub RemoveFolder(ByVal SubFolder As String)
        Dim i, j As Integer
        Dim RemovedOne As Boolean
        Dim ThisFolder As String

        Dim th As Integer = cSPI.SPI_RoutinePush("SPIRuleMasks.RemoveFolder", -2)
        'remove all specific folders that match the given folder
        SubFolder = SubFolder.ToLower
        Do
            RemovedOne = False
            For i = 1 To NumDirMasks
                ThisFolder = pDirMasks(i).DirPath.ToLower
                If SubFolder = ThisFolder Then
                    For j = i + 1 To NumDirMasks
                        pDirMasks(j - 1) = pDirMasks(j)
                    Next
                    NumDirMasks -= 1
                    RemovedOne = True
                    Exit For
                End If
            Next
        Loop While RemovedOne

        cSPI.SPI_RoutinePop(th)
    End Sub

    ''' <summary>
    ''' Appends a folder without the validation, "\" prefixing and duplicate check that Initialize
    ''' applies, but builds the match pattern the same way.
    ''' </summary>
    Public Sub AddFolder(ByVal SubFolder As String, ByVal Exclude As Boolean)
        Dim th As Integer

        th = cSPI.SPI_RoutinePush("SPIRuleMasks.AddFolder", -2)
        NumDirMasks += 1
        ' The array grows by 10 here, not by DirChunks.
        If NumDirMasks > UBound(pDirMasks) Then ReDim Preserve pDirMasks(NumDirMasks + 10)

        With pDirMasks(NumDirMasks)
            .DirPath = SubFolder
            .SubDirMask = SubFolder.ToLower
            .SubDirMask = cSPI.SPI_RemoveLikeCharacters(LCase(.SubDirMask))
            If ProcessSubDirs Then .SubDirMask = .SubDirMask & "*"
            .Exclude = Exclude
        End With
        cSPI.SPI_RoutinePop(th)
    End Sub

    ''' <summary>
    ''' Lowercases the folder and lets the last matching mask decide; no match returns False. Errors
    ''' are annotated and rethrown to the caller.
    ''' </summary>
    Public Function TestSubFolder(ByVal NewDirectory As String) As Boolean
        Dim NewDir As String
        Dim i As Integer

        Try
            NewDir = LCase(NewDirectory)
            For i = 1 To NumDirMasks
                If NewDir Like pDirMasks(i).SubDirMask Then
                    TestSubFolder = Not pDirMasks(i).Exclude
                End If
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True if any include mask begins with Folder. For example, "\docs\" matches the
    ''' pattern "\docs\reports\*" because its first 6 characters are equal.
    ''' </summary>
    Public Function AnySubfolderMasks(ByVal Folder As String) As Boolean
        Dim i As Integer
        Dim FolderLowerCase As String
        Dim DirMaskMin As String
        Dim FirstWildChar() As Char = New Char() {"*"c, "?"c}

        FolderLowerCase = LCase(Folder)
        For i = 1 To NumDirMasks
            If pDirMasks(i).Exclude = False Then
                ' This is a plain string comparison, so wildcards in the stored pattern are
                ' compared as literal characters.
                DirMaskMin = Left(pDirMasks(i).SubDirMask, FolderLowerCase.Length)
                If DirMaskMin = FolderLowerCase Then
                    Return True
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Same prefix test as AnySubfolderMasks, but over exclusion masks only.
    ''' </summary>
    Public Function AnySubfolderExclusions(ByVal Folder As String) As Boolean
        Dim i As Integer
        Dim FolderLowerCase As String
        Dim DirMaskMin As String
        Dim FirstWildChar() As Char = New Char() {"*"c, "?"c}

        FolderLowerCase = LCase(Folder)
        For i = 1 To NumDirMasks
            If pDirMasks(i).Exclude = True Then
                DirMaskMin = Left(pDirMasks(i).SubDirMask, FolderLowerCase.Length)
                If DirMaskMin = FolderLowerCase Then
                    Return True
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns whether the folder is itself selected, and sets IsParentDir when the folder must
    ''' still be entered to reach selected subfolders. IsParentDir is not reset on entry and keeps
    ''' the caller's value unless a step below assigns it.
    ''' </summary>
    Public Function TestDirMasks(ByRef DirectoryName As String, ByRef IsParentDir As Boolean, ByRef RuleIsSkip As Boolean, ByVal SubdirLower As String) As Boolean
        Dim i As Integer
        Dim FullDir As String
        Dim FirstWildChar As Integer

        'build full directory name to test first
        FullDir = SubdirLower & LCase(DirectoryName) & "\"

        'if subfolders are not in list, then dir is available only for rules that match entire folder
        TestDirMasks = MaskIncludesSubfolder(FullDir)
        ' The initial match result is kept only when the rule applies to folders and either
        ' subfolders are processed or this is not a skip rule; otherwise it starts as False.
        If TestDirMasks = True _
            AndAlso (ProcessSubDirs = True _
                     OrElse RuleIsSkip = False) _
            AndAlso ApplyToDir = True Then
            'subdirectories are available, or it is a file rule
            'So unless we reject it in masks, default answer to yes
            'because we will continue to search subdirs
        Else : TestDirMasks = False
        End If

        ' Later masks override earlier ones, so the last matching entry wins.
        For i = 1 To NumDirMasks
            If ApplyToDir = True Then
                If FullDir Like pDirMasks(i).SubDirMask Then
                    TestDirMasks = Not pDirMasks(i).Exclude
                End If
            Else
                'directory rule must exactly match to include folder
                If FullDir Like pDirMasks(i).SubDirMask Then
                    ' For file rules, a matching folder does not select the folder itself; it only
                    ' decides whether to descend into it.
                    If RuleIsSkip = False Then
                        IsParentDir = Not pDirMasks(i).Exclude
                    End If
                End If
            End If

            'if we have a list of subfolders and this is a file rule
            'then also set parent dir if any listed subfolders may occur here
            If RuleIsSkip = False AndAlso pDirMasks(i).Exclude = False Then
                ' Checks whether FullDir lies on the way to a listed include folder, so that
                ' folder's files can still be reached.
                FirstWildChar = pDirMasks(i).DirPath.IndexOfAny(New Char() {"*"c, "?"c})
                If FirstWildChar = -1 Then
                    ' Without wildcards, FullDir is compared with the same-length start of the
                    ' path: DirPath "\Docs\Reports\" and FullDir "\docs\" compare "\docs\" with
                    ' "\docs\" and match.
                    If FullDir Like LCase(Left(pDirMasks(i).DirPath, Len(FullDir))) Then
                        'if the directory occurs in rule, assume subfolder may have a file there
                        IsParentDir = True
                    End If
                Else
                    ' With a wildcard, only the text before it is compared: for DirPath "\Docs\*\"
                    ' the wildcard is at index 6, so FullDir "\docs\x\" compares "\docs\" with
                    ' "\docs\".
                    If Left(FullDir, FirstWildChar) Like LCase(Left(pDirMasks(i).DirPath, Math.Min(FirstWildChar, Len(FullDir)))) Then
                        IsParentDir = True
                    End If
                End If
            End If
        Next

        ' Recursive rules always descend into a folder they select, unless the rule is a skip
        ' rule.
        If ProcessSubDirs = True Then
            'always stay in parent directory if we will try subdirs
            If TestDirMasks = True AndAlso RuleIsSkip = False Then IsParentDir = True
        End If
    End Function

    ''' <summary>
    ''' Last matching mask wins, so in "*.txt | -secret.txt" the file "Secret.TXT" first matches as
    ''' included and then as excluded, and returns False; no match returns False.
    ''' </summary>
    Public Function TestFileMasks(ByRef FileName As String) As Boolean
        Dim i As Integer
        Dim newma As String

        ' Adds the same trailing "." that Initialize gives dot-less masks, so "README" becomes
        ' "readme." and matches the mask "readme.".
        If InStr(FileName, ".") = 0 Then newma = LCase(FileName) & "." Else newma = LCase(FileName)
        For i = 1 To NumMasks
            If newma Like pFileMasks(i).MaskLowercase Then TestFileMasks = Not pFileMasks(i).Exclude
        Next
    End Function

End Class
End Namespace

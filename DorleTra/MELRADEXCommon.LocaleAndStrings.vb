Option Strict On
Option Explicit On
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Threading

Partial Public Class MELRADEXCommon
    Implements IDisposable

    ''' <summary>Initialize the locale settings (separators, digits, clock format, weekday names) from the user's locale.</summary>
    Public Sub MELRADEX_LocaleInitialize(Optional ByVal ReInit As Boolean = False)
        ' Check parameters. Any test results in exit or an error.
        ' Check flags to see what's going on.
        If Initialized = True AndAlso ReInit = False Then
            ' Locale values are cached after the first call. Only ReInit reads them again, so
            ' changes to the user's regional settings are seen only after
            ' MELRADEX_LocaleInitialize(True). MELRADEX_MsgEnabled is also refreshed only on
            ' ReInit.
            Exit Sub
        Else
            ' Ensure TimeZone is up to date. Must be done before setting TZDifferential intially or if ReInit.
            TimeZoneInfo.Initialize()
            ' tzDifferential is computed only here, so it is current as of the first call or the
            ' last ReInit, not every call.
            tzDifferential = GetTimeZoneInformation(TimeZoneInfo)
        End If
        ' Update flags to indicate completion in progress.
        Dim Answer As String
        ' Make a buffer of null characters.
        Answer = New String(ControlChars.NullChar, 32)

        ' Get languageID.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_ILANGUAGE, Answer, Len(Answer))
        ' Convert C Style string result to a VB string.
        Answer = Trim$(MELRADEX_CstrToVBstr(Answer))
        ' Convert returned hex string to integer.
        LocaleLangId = MELRADEX_HexToInteger(Answer)
        ' Get primary language ID.
        LocalePrimaryLangId = CInt(LocaleLangId Mod 1024)
        ' Get sub-language ID.
        LocaleSubLangId = CInt(LocaleLangId \ 1024)

        ' Get 24 hr clock flag.          
        Answer = New String(ControlChars.NullChar, 32)
        ' Only the first character is read. It must be a digit, because CDbl of a null character
        ' throws.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_ITIME, Answer, Len(Answer))
        ' LocaleTimeFormat gives "0" for 12 hr clock and "1" for 24 hr clock.
        ' Convert to VB Boolean type.
        Locale24HrClock = CBool(CDbl(Left(Answer, 1)) = 1)

        ' Get Time Separator to use.
        Answer = New String(ControlChars.NullChar, 32)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_STIME, Answer, Len(Answer))
        ' Convert C style string to VB string for more convenient use there after.
        LocaleTimeSeparator = Trim$(MELRADEX_CstrToVBstr(Answer))

        ' Get Thousands Separator to use.       
        Answer = New String(ControlChars.NullChar, 32)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_STHOUSAND, Answer, Len(Answer))
        ' Convert C style string to VB string for more convenient use there after.
        sThousand = Trim$(MELRADEX_CstrToVBstr(Answer))


        ' Get Decimal Separator to use.       
        Answer = Space$(2)
        ' The buffer is two characters: one separator character plus its terminating null.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SDECIMAL, Answer, Len(Answer))
        ' Convert C style string to VB string for more convenient use there after.
        LocaleDecimalSeparator = Trim$(MELRADEX_CstrToVBstr(Answer))

        ' Get number of decimal digits enabled for the current locale.
        Answer = Space$(3)
        ' The buffer is three characters, room for two digits plus the null. Val gives 0 for text
        ' that is not numeric.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_IDIGITS, Answer, Len(Answer))
        ' Convert C style string to an integer.
        iDigits = CType(Val(Trim$(MELRADEX_CstrToVBstr(Answer))), Short)

        ' Get number of curency decimal digits enabled for the current locale.
        Answer = Space$(3)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_ICURRDIGITS, Answer, Len(Answer))
        ' Convert C style string to an integer.
        iCurrDigits = CType(Val(Trim$(MELRADEX_CstrToVBstr(Answer))), Short)

        ' Get leading zeros flag.
        Answer = Space$(2)
        ' Val of an empty or non-numeric result gives 0, which becomes False.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_ILZERO, Answer, Len(Answer))
        ' Convert C style string to VB boolean value.
        fLeadZeros = CBool(Val(Trim$(MELRADEX_CstrToVBstr(Answer))))

        ' Get negative number format code...(while Val() returns a double we keep conversion to Short)
        Answer = Space$(2)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_INEGNUMBER, Answer, Len(Answer))
        iNegNumber = CType(Val(Trim$(MELRADEX_CstrToVBstr(Answer))), Short)
        ' Get negative currency format code.
        Answer = Space$(3)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_INEGCURR, Answer, Len(Answer))
        iNegCurrency = CType(Val(Trim$(MELRADEX_CstrToVBstr(Answer))), Short)

        ' Get the first weekday
        Answer = Space$(4)
        ' CInt of the raw text throws if nothing numeric came back. Locale1stWeekday keeps the
        ' locale's numbering and is not converted to the VB constant numbering described below.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_IFIRSTDAYOFWEEK, Answer, Len(Answer))
        ' IFIRSTDAYOFWEEK: 0= Monday. VB constants for 1stWeekday: 0=Use systems 1st Weekday, 1=vbSunday (=1)
        Locale1stWeekday = CInt(MELRADEX_CstrToVBstr(Answer))

        ' Get abbreviated weekdays.          
        Answer = Space$(4)
        ' Index n receives SABBREVDAYNAME(n+1), from index 0 through 6. Each buffer is four
        ' characters including the terminating null.
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME1, Answer, Len(Answer))
        LocaleAbbrWeekdays(0) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME2, Answer, Len(Answer))
        LocaleAbbrWeekdays(1) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME3, Answer, Len(Answer))
        LocaleAbbrWeekdays(2) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME4, Answer, Len(Answer))
        LocaleAbbrWeekdays(3) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME5, Answer, Len(Answer))
        LocaleAbbrWeekdays(4) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME6, Answer, Len(Answer))
        LocaleAbbrWeekdays(5) = Trim$(MELRADEX_CstrToVBstr(Answer))
        Answer = Space$(4)
        GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LocaleTypes.LOCALE_SABBREVDAYNAME7, Answer, Len(Answer))
        LocaleAbbrWeekdays(6) = Trim$(MELRADEX_CstrToVBstr(Answer))

        ' Setup the resource manager used for localization.
        If ReInit Then MELRADEX_MsgEnabled = InitMsgs()

        ' Set initialized flag.
        Initialized = True

    End Sub

    ''' <summary>
    ''' Date.MinValue and 1/1/1900 midnight are treated as "no date" markers and returned unchanged
    ''' with their Kind as passed. Any other value is relabelled as UTC, whatever its Kind, and
    ''' converted. UTCTime is ByRef but is never written.
    ''' </summary>
    Public Function MELRADEX_UTCtoLocalTime(ByRef UTCTime As DateTime) As DateTime
        ' Asssumes incoming UTCTime has a Kind=DateTimeKind.Unspecified.

        ' Do not attempt this conversion if the time is zero or = 1/1/1900 0:00:00.
        If Date.Compare(UTCTime, Date.MinValue) = 0 OrElse Date.Compare(UTCTime, #1/1/1900#) = 0 Then
            Return UTCTime ' Resulting time is unchanged (unspecified).
        End If
        ' SpecifyKind relabels without shifting the clock value. ToLocalTime then applies the
        ' machine's current time zone rules for that date, including daylight saving.
        Return (Date.SpecifyKind(UTCTime, DateTimeKind.Utc).ToLocalTime)

    End Function

    ''' <summary>
    ''' Same markers as MELRADEX_UTCtoLocalTime: MinValue and 1/1/1900 midnight are returned
    ''' unchanged. Any other value is relabelled as Local, whatever its Kind.
    ''' </summary>
    Public Function MELRADEX_LocalTimeToUTC(ByRef LocalTime As DateTime) As DateTime
        ' Asssumes incoming LocalTime has a Kind=DateTimeKind.Unspecified.

        ' Do not attempt this conversion if the time is zero or = 1/1/1900 0:00:00.
        If Date.Compare(LocalTime, Date.MinValue) = 0 OrElse Date.Compare(LocalTime, #1/1/1900#) = 0 Then
            Return LocalTime ' Resulting time is unchanged (unspecified).
        End If
        ' SpecifyKind does not shift the value. ToUniversalTime applies the offset in force on
        ' that date.
        Return (Date.SpecifyKind(LocalTime, DateTimeKind.Local).ToUniversalTime)

    End Function

    ''' <summary>Localize time formats, including the clock format(12/24 hour).</summary>
    ''' <param name="FormatString">FormatString to localize</param>
    ''' <returns>The format string, converted to the 24 hour clock (without AM/PM designator) if the locale uses it.</returns>
    Public Function LocalizeTimeFormat(ByRef FormatString As String) As String

        ' Locale24HrClock is valid only after initialization. Later calls return at once because
        ' of the Initialized check.
        MELRADEX_LocaleInitialize()
        If Locale24HrClock Then
            ' Convert the hour specifier to the 24 hr clock.
            LocalizeTimeFormat = Replace(FormatString, "h", "H")
            ' Only a trailing designator is removed, and the test is on FormatString, not on the
            ' replaced copy. Example: "h:mm tt" becomes "H:mm". A t elsewhere in the string is
            ' kept.
            If Right(FormatString, 2) = "tt" Or Right(FormatString, 2) = "TT" Then
                ' Replace tt (if on the end) with nothing.
                LocalizeTimeFormat = RTrim$(Mid$(LocalizeTimeFormat, 1, Len(LocalizeTimeFormat) - 2))
            ElseIf Right(FormatString, 1) = "t" Or Right(FormatString, 1) = "T" Then
                ' Replace t (if on the end) with nothing.
                LocalizeTimeFormat = RTrim$(Mid$(LocalizeTimeFormat, 1, Len(LocalizeTimeFormat) - 1))
            End If
        Else
            ' FormatString is ByRef but is never written.
            LocalizeTimeFormat = FormatString
        End If

    End Function

    ''' <summary>
    ''' Duration is in seconds. Example: 90061 with ShowDays gives 1 day, leaving 3661, then 01
    ''' hours, 01 minutes and 01 seconds, which is 1:01:01:01 with a ":" separator. Without ShowDays
    ''' hours are not capped, so the same value gives 25:01:01. Days appear only when Duration is
    ''' above 86400, so exactly 86400 gives 24:00:00. ShowMilliSeconds takes precedence over
    ''' ShowSeconds.
    ''' </summary>
    Public Function MELRADEX_FormatDuration(ByVal Duration As Double, _
                                       Optional ByVal ShowDays As Boolean = False, _
                                       Optional ByVal ShowSeconds As Boolean = True, _
                                       Optional ByVal ShowMilliSeconds As Boolean = False) As String

        ' Routine to take a number representing Seconds and build a string
        ' of the form ddd:hh:mm:ss. Use MELRADEX_LocaleInitialize(True)
        ' to re-initialize locale settings.

        ' Ensure initialization is current.
        MELRADEX_LocaleInitialize()

        ' Initialize
        Dim ResultsSB As New Text.StringBuilder(128)

        ' Days requested and duration is big enough to justify them
        If Duration > 86400 AndAlso ShowDays Then
            ' Calculate days
            Dim dblDays As Double = Fix(Duration / 86400)

            ' Build days string
            ResultsSB.Append(dblDays.ToString("#,##0"))

            ' Add language specific time separator. For German: '00:00:00
            ResultsSB.Append(LocaleTimeSeparator)

            ' Get times left after days are subtracted
            Duration -= dblDays * 86400

            ' Calculate Hours
            Dim dblHours As Double = Fix(Duration / 3600)

            ' Build hours string
            ResultsSB.Append(dblHours.ToString("00"))

            ' Get Time Left done
            Duration -= dblHours * 3600
        Else
            ' Calculate Hours
            Dim dblHours As Double = Fix(Duration / 3600)

            ' Build hours string
            ResultsSB.Append(dblHours.ToString("#,##0"))

            ' Get Time Left done
            Duration -= dblHours * 3600
        End If

        ' Add language specific time separator. For German: '00:00:00
        ResultsSB.Append(LocaleTimeSeparator)

        ' Calculate Minutes
        Dim dblMinutes As Double = Fix(Duration / 60)

        ' Build minutes string
        ResultsSB.Append(dblMinutes.ToString("00"))

        ' Get Time Left done
        Duration -= dblMinutes * 60

        ' Milliseconds displayed
        If ShowMilliSeconds Then
            ' Add language specific time separator. For German: '00:00:00
            ResultsSB.Append(LocaleTimeSeparator)

            ' Build seconds string
            ResultsSB.Append(Duration.ToString("00.000"))
            ' Seconds displayed
        ElseIf ShowSeconds Then
            ' Add language specific time separator. For German: '00:00:00
            ResultsSB.Append(LocaleTimeSeparator)

            ' Build seconds string
            ResultsSB.Append(Duration.ToString("00"))
        End If

        ' Return result
        Return ResultsSB.ToString

    End Function

    ''' <summary>
    ''' Returns the UNC form of a mapped drive path, for example Z:\dir\f.txt as
    ''' \\server\share\dir\f.txt when Z: is mapped to \\server\share. Otherwise it returns the
    ''' trimmed Path.
    ''' </summary>
    Public Function MELRADEX_UNCPath(ByVal Path As String) As String

        ' Routine to retrieve a valid UNC path from a logical drive path
        ' Path = Input path
        ' Return value = UNC if resolved, or trimmed Path otherwise

        Dim EnterId As Integer
        Dim Drive As String
        Dim Rest As String
        Dim PathLen As Integer = CMaxPath
        ' Zero means nothing was allocated, so Finally does not free a pointer when an exception
        ' occurs before the allocation.
        Dim ResultPtr As IntPtr = IntPtr.Zero ' Initialized to 0.

        Try
            ' Indicate routine being entered.
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEX_UNCPath", MELRADEXCommon.EnterExitTraceLevels.Normal)
            ' The return value is set before the early Exit Function statements, so those exits
            ' return the trimmed path.
            MELRADEX_UNCPath = Trim$(Path)

            ' Return trimmed path if already an UNC path or not a drive letter path.
            If Left(Path, 2) = "\\" OrElse Mid$(Path, 2, 1) <> ":" Then Exit Function

            ' Parse drive letter and rest of path from input.
            Drive = UCase$(Left(Path, 2))
            ' Rest keeps its leading backslash, so it is appended straight after the share name.
            Rest = Mid$(Path, 3)

            ' Allocate memory to receive direcory buffer from API call.
            ResultPtr = MELRADEX_MemoryAllocate(PathLen)

            ' Call WNetGetConnection API requesting a UNC for the supplied path.
            If WNetGetConnection(Drive, ResultPtr, PathLen) <> 0 Then Exit Function

            ' Return UNC path since we succeeded
            Return Marshal.PtrToStringUni(ResultPtr) & Rest

        Catch ex As Exception
            ' Logged, then rethrown. Finally still frees the buffer and records the exit.
            MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
            Throw
        Finally
            ' Free any memory allocated.
            If ResultPtr <> IntPtr.Zero Then MELRADEX_MemoryFree(ResultPtr)
            ' Indicate exiting routine.
            MELRADEXExit(EnterId)
        End Try
    End Function

    ''' <summary>Return the drive and directory from a path</summary>
    ''' <param name="Path">A relative or absolute path to a directory or file</param>
    Public Function MELRADEX_GetDirFromPath(ByVal Path As String, _
                                       Optional ByVal BackSlashAtEnd As Boolean = False) As String

        Dim Result As String
        Dim SlashPos As Integer

        ' Trim$ turns Nothing into "", so a Nothing path returns "".
        Dim trimmedPath As String = Trim$(Path)
        ' Check for 0 length.
        If Len(trimmedPath) = 0 Then Return ""

        ' Locate position after device name.
        Dim RootLen As Integer
        ' Networked paths.
        If Left(trimmedPath, 2) = "\\" Then ' begins with \\.
            ' For \\srv\vol\a\b.txt, RootLen ends at the backslash after vol (10). The result is
            ' \\srv\vol\a, and the slashes inside \\srv\vol are never taken as the last separator.
            ' \\srv\vol on its own is returned as is.
            RootLen = InStr(3, trimmedPath, "\") ' find the \ after the network name.
            If RootLen > 0 Then
                ' Find the \ after the volume name.
                RootLen = InStr(RootLen + 1, trimmedPath, "\")
                ' If the path is \\network\volume, return the address with \ at the end.
                If RootLen = 0 Then RootLen = Len(trimmedPath) + 1
            End If
        ElseIf Mid$(trimmedPath, 2, 1) = ":" Then
            ' Without BackSlashAtEnd, only a bare "C:\" keeps its backslash. "C:\f.txt" gives
            ' "C:".
            RootLen = 3
        Else
            RootLen = 1
        End If

        ' Locate last backslash in path.
        SlashPos = InStrRev(trimmedPath, "\")

        ' If no backslash found, check for forward slash.
        If SlashPos = 0 Then
            ' Forward slashes are used only when the path has no backslash at all. A mixed path
            ' splits at the last backslash.
            SlashPos = InStrRev(trimmedPath, "/")
        End If

        ' If found slash is actually the UNC delimiter, ignore it.
        If SlashPos < RootLen Then SlashPos = 0

        If SlashPos > 0 Then
            ' Extract string left of last backslash unless it is "x:\" and a backslash at end is not requested.
            If BackSlashAtEnd OrElse ((Len(trimmedPath) = 3) AndAlso Mid$(trimmedPath, 2, 1) = ":") Then
                Result = Left(trimmedPath, SlashPos)
            Else
                Result = Left(trimmedPath, SlashPos - 1)
            End If
        Else
            ' If BackSlashAtEnd is set add a back slash at the end of the path, otherwise return the path as is.
            If BackSlashAtEnd Then
                ' With no separator the whole path is treated as the directory, so a bare file
                ' name is returned as the directory.
                Result = trimmedPath & "\"
            Else
                Result = trimmedPath
            End If
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Only the last extension is removed. Example: "a.tar.gz" gives "a.tar". A name without a
    ''' period, "" or Nothing is returned as given.
    ''' </summary>
    Public Function MELRADEX_GetFileNameFromFile(ByVal File As String) As String
        ' Function to extract file from a file Name without path (c:\path\file.ext)
        ' Input = File name
        ' Function Value = String with file Name minus extension (and ".").
        ' Find last period in path, part of the extension.
        Dim Position As Integer = InStrRev(File, ".")
        ' If no period then use the whole File Name.
        If Position = 0 Then Return File

        ' Remove extension for the file Name if there is one.
        Return Left(File, Position - 1)

    End Function

    Public Function MELRADEX_GetExtFromFile(ByVal FileName As String) As String
        ' Function to extract Extension from a file Name without the period (file.ext)
        ' Input = File Name
        ' Function Value = String with file extension excluding the period.
        ' Init result to return.
        MELRADEX_GetExtFromFile = ""
        ' Length of file Name
        Dim FileLength As Integer = Len(FileName)
        ' Names shorter than three characters return "". Otherwise "a.tar.gz" gives "gz", and
        ' "file." gives "" because its period is the last character.
        If FileLength < 3 Then Exit Function

        ' Find last period -- must belong to extension.
        Dim Position As Integer = InStrRev(FileName, ".")

        ' If there is a period and it is not the last character in the path, then...
        If ((Position <> FileLength)) AndAlso (Position <> 0) Then
            ' ...extract the text minus the period.
            MELRADEX_GetExtFromFile = Right$(FileName, FileLength - Position)
        End If

    End Function

    ''' <summary>Parse Path to find the Filename at the end of path (with extension)</summary>
    Public Function MELRADEX_GetFileFromPath(ByVal Path As String) As String
        ' Routine to extract filename & extension from any valid path including
        ' UNC paths and mapped network paths
        ' Input = Path
        ' Function Value = String with file Name and extension
        ' Init result to return.
        MELRADEX_GetFileFromPath = ""

        ' Trim any leading or trailing spaces.
        Dim trimmedPath As String = Trim$(Path)

        ' Return Zero Length string (""). Function value already = "" so we're done.
        If Len(trimmedPath) = 0 Then Exit Function

        ' If root directory, return no filename.
        If Mid$(trimmedPath, 2) = ":\" Then Exit Function

        ' Drop last backslash, if any, for convenience
        If Right(trimmedPath, 1) = "\" Then trimmedPath = Left(trimmedPath, Len(trimmedPath) - 1)

        Dim SlashPos As Integer

        ' Find last backslash
        SlashPos = InStrRev(trimmedPath, "\")

        ' If backslash not found, check for forward slash
        If SlashPos = 0 Then SlashPos = InStrRev(trimmedPath, "/")

        ' If backslash or forward slash found, extract string following backslash to right end of path
        If SlashPos > 0 Then
            ' The trailing backslash was dropped above, so "c:\dir\" gives "dir".
            MELRADEX_GetFileFromPath = Mid$(trimmedPath, SlashPos + 1, Len(trimmedPath) - SlashPos)
        Else
            ' If neither backslash nor forward slash found, return the original path,
            ' since the path only contained a filename.
            MELRADEX_GetFileFromPath = trimmedPath
        End If

    End Function

    ''' <summary>Modify Path to have/not have backslash (DirSep) at end</summary>
    ''' <param name="Path">Path to link to directory we want to ensure has a backslash at the end</param>
    Public Function MELRADEX_BackslashAtEnd(ByVal Path As String, _
                                       Optional ByVal DirSep As String = "\") _
                                       As String
        ' Routine to insure that a path ends with a backslash or return a backslash if a "" string is sent to function.
        ' Input - Path to link
        If Len(Path) = 0 Then
            ' Len(Nothing) is 0, so Nothing also returns just DirSep.
            Return DirSep
        Else
            ' Get right most character and determine if '\' is there.
            Dim LastChar As String = Right(Path, 1)

            ' If '/' or '\' or DirSep is there, just return path.
            If (LastChar = "/" OrElse LastChar = "\" OrElse LastChar = DirSep) Then
                ' Either slash counts as already terminated, whatever DirSep is. "a/" stays "a/"
                ' with the default DirSep.
                Return Path
            Else
                ' Otherwise add a back slash and return it.
                Return Path & DirSep
            End If
        End If

    End Function

    ''' <summary>
    ''' Modify path to strip backslash at end. Backwards compatible with VB3.
    ''' </summary>
    ''' <param name="Path">Path to modify</param>
    ''' <param name="RootDelimiter">Extra character to normalize path, e.g. regarding network paths</param>
    Public Function MELRADEX_NoBackslashAtEnd(ByVal Path As String, Optional ByVal RootDelimiter As String = "") As String

        ' Len(Nothing) is 0, so Nothing returns "".
        If Len(Path) = 0 Then
            Return ""
        End If
        ' Get right most character and determine if '\' is there.
        Dim LastChar As String = Right(Path, 1)

        ' If '/' or '\' is there remove it.
        Dim result As String
        ' Only one trailing slash is removed. "a\\" becomes "a\".
        If LastChar = "/" OrElse LastChar = "\" Then
            result = Left(Path, Len(Path) - 1)
        Else
            result = Path
        End If

        ' If RootDelimiter present and passed path is only root directory (e.g. \\SomePath\)...
        If Len(RootDelimiter) > 0 Then
            ' Override RootDelimiter for ftp paths because ftp links would have to be split with "/"
            Dim upper As String = Path.ToUpperInvariant
            ' The scheme test is done on the original Path and ignores case. The RootDelimiter is
            ' appended back only when the result no longer contains it anywhere. Example: "C:\"
            ' with RootDelimiter "\" stays "C:\", while "C:\dir\" becomes "C:\dir".
            If upper.StartsWith("FTP://") OrElse _
               upper.StartsWith("SFTP://") OrElse _
               upper.StartsWith("FTPS://") Then RootDelimiter = "/"
            ' ...do not remove the RootDelimiter from the end of the path (e.g. "\").
            If InStr(result, RootDelimiter) = 0 Then result &= RootDelimiter
        End If
        Return result

    End Function

    ''' <summary>Parse off part of input string up to next delimiter (e.g. ",") and return substring before delimiter. Handles "" grouping.</summary>
    ''' <param name="InputStr">Input a delimeted string to be parsed. May have fields inside "" as well (see above).</param>
    ''' <param name="Delimiter">Delimiter string uses as separator.</param>
    Public Function MELRADEX_ParseDelimitedString(ByRef InputStr As String, _
                                             Optional ByVal Delimiter As String = ",") _
                                             As String
        ' Handles grouping a string to hide delimiter like: string1,"MVC,LLC","John's Stuff"
        ' INPUT: InputStr As String (passed by reference)
        '        Delimiter (as String) OPTIONAL Commas is default
        'OUTPUT: InputStr with the returned field and the Delimiter after it removed.
        '        returns left substring
        'EXAMPLE: String1,String2,String3 -> String1 ,String2, and String3
        'EXAMPLE: John's Stuff,"MVC,LLC",file.exe  -> John's Stuff,MVC,LLC, and file.exe

        Dim InQuote As Boolean      ' True while inside a quoted field.
        ' i is read after the loop. After Exit For it is the position of the delimiter. After a
        ' full pass it is InputStrLen + 1, so the whole input becomes the result and InputStr is
        ' left empty.
        Dim i As Integer
        Dim Result As String
        Dim DelimLen As Integer = Len(Delimiter)

        ' If delimiter is a space
        If Delimiter = " " Then
            ' Trimming first keeps leading and trailing spaces from being read as empty fields.
            ' Because InputStr is ByRef, the caller's string is trimmed too.
            InputStr = Trim$(InputStr)
        End If

        Dim InputStrLen As Integer = Len(InputStr)
        ' An empty InputStr returns "" and stays empty.
        If InputStrLen = 0 Then ' in case they send an empty string.
            Return ""
        End If

        ' Loop thru string locating delimiter.
        For i = 1 To InputStrLen
            ' A delimiter only ends the field outside quotes. Example: for a,"b,c",d the first
            ' call returns a and leaves "b,c",d in InputStr, because InputStr is ByRef.
            If Mid$(InputStr, i, DelimLen) = Delimiter AndAlso InQuote = False Then
                Exit For
                ' If at quote character, toggle InQuote
            ElseIf Mid$(InputStr, i, 1) = """" AndAlso i < Len(InputStr) Then
                ' Skip to prevent ending on this character if start or end of quote.
                ' Do not want to treat this as an end quote below.
                If Mid$(InputStr, i + 1, 1) = """" Then  ' if this and the next characters are quotes
                    ' Two quotes in a row are an escaped quote. Advancing the For counter here
                    ' skips the second one, so InQuote does not change.
                    i = i + 1               '     then Jump past them
                Else
                    ' A quote as the last character is not toggled, since the test above requires
                    ' i < Len(InputStr). No delimiter can follow it anyway.
                    InQuote = Not InQuote
                End If
            End If
        Next i

        ' Pull left side of string.
        Result = Mid$(InputStr, 1, i - 1)

        ' Remove left side of string from input string.
        InputStr = Mid$(InputStr, i + DelimLen)

        ' Remove quotes
        If Left(Result, 1) = """" AndAlso Len(Result) > 1 AndAlso Right(Result, 1) = """" Then
            ' Quotes are removed only when the field both starts and ends with one, and doubled
            ' quotes inside are collapsed. Example: "MVC,LLC" gives MVC,LLC, and "a""b" gives a"b.
            Result = Replace$(Mid$(Result, 2, Len(Result) - 2), """""", """")
        End If

        Return Result

    End Function

    ''' <summary>Convert from VB6 style string (nullchar terminated) to VB.NET syle string (normal string)</summary>
    Public Shared Function MELRADEX_CstrToVBstr(ByVal CString As String) As String
        Dim I As Integer

        ' Search for null character.
        I = InStr(CString, ControlChars.NullChar)
        ' Everything from the first null on is dropped, so padding after the terminator is cut. A
        ' buffer with no null at all, such as a Space$ buffer the call left untouched, is returned
        ' whole, and the callers trim it.
        If I > 0 Then
            ' Return string with null character excluded and all following characters as well.
            Return Left(CString, I - 1)
        Else
            ' Return whole string, since there is no null character terminating the C style string.
            Return CString
        End If
    End Function

    ''' <summary>Round a value to a number of decimal places.</summary>
    Public Function MELRADEX_Round(ByVal Value As Decimal, ByVal Decimals As Integer) As Decimal
        ' Function to round numbers to any # of decimal places.
        ' Handles both negative and positive numbers.
        ' Needed to correct VB string formatting function, which DOES NOT
        ' consistently round the same way Math.Round (or correctly).
        ' ***** PARAMETERS *****
        ' Return = Rounded value
        '  Value = Value to round
        ' Decimals = Number of decimal places
        ' *******************************************************************

        ' Check for positive decimals requested
        If Decimals >= 0 Then
            ' Preprocess value by moving the decimal point we want first to just left of the ones column (shifting right).
            ' Then round off the ones column and move the decimal to its original place (shifting left).
            Return CDec((CLng(CDbl(Value) * 10 ^ Decimals)) / 10 ^ Decimals)
        End If

        ' Preprocess value by moving the decimal point we want to just right of the ones column (shifting left).
        ' Then round off the ones column and move the decimal to its original place (shifting right).
        Return CDec((CInt(CDbl(Value) / 10 ^ (-Decimals))) * 10 ^ (-Decimals))


    End Function

    ''' <summary>
    ''' Get the logon name of the current user
    ''' </summary>
    Public Function MELRADEX_GetLogonId() As String
        ' The name of the user the process runs as, without a domain part.
        Return Environment.UserName
    End Function

    ''' <summary>Combine two integers into one long integer to preserve all bits (handles negative integers).</summary>
    ''' <param name="HighInt">High 32 bits of the long</param>
    ''' <param name="LowInt">Low 32 bits of the long</param>
    Public Shared Function MELRADEX_IntegersToLong(ByVal HighInt As Integer, ByVal LowInt As Integer) As Long
        ' Routine to convert two integers into one LONG value
        ' HighInt goes into the high order 32 bits,
        ' LowInt goes into the low order 32 bits.

        Dim LowULong As Long
        ' A negative LowInt would sign-extend when widened to Long and set every high bit in the
        ' Or below, so only its 31 value bits are kept and bit 31 is put back as a plain unsigned
        ' bit. Example: LowInt -1 gives &H7FFFFFFF Or &H80000000L, which is 4294967295.
        If LowInt < 0 Then
            ' "Undo" sign bit input to the generic "unsigned integer" LowULong.
            LowULong = CUInt(LowInt And &H7FFFFFFF)
            ' Set original sign bit.
            LowULong = LowULong Or &H80000000L
        Else
            LowULong = LowInt
        End If
        ' HighInt is widened with CLng before the shift, so the shift is done on 64 bits and its
        ' bits are not lost.
        Return (CLng(HighInt) << 32) Or LowULong
    End Function


    ''' <summary>Extract two integers from the high and low 32 bits of a long integer, preservings all bits and sign.</summary>
    Public Shared Sub MELRADEX_LongToIntegers(ByRef HighInt As Integer, _
                           ByRef LowInt As Integer, _
                           ByVal LongValue As Long)

        ' Routine to break a Long value into High and Low values

        ' This is *NOT* how they are passed by the API, but
        ' it is usefull for target devices that *don't* have
        ' an appropriate storage type.

        ' High will "stand-in" for the "High-Order" bits
        ' and Low will "stand-in" for the "Low-Order" bits
        ' The restored LongValue will be accurate once re-assmbled

        ' shift over right by 32 bits
        Dim HighULong As Long
        ' Shifting a Long right is arithmetic in VB, so the sign bit of LongValue is copied into
        ' the vacated high bits. The low part below is masked to 0..4294967295 and folded back
        ' into Integer range. Example: LongValue -1 gives a low part of 4294967295, which becomes
        ' LowInt -1 instead of overflowing CInt.
        HighULong = LongValue >> 32

        ' Restore sign bit in high order integer if possible.
        If HighULong > Integer.MaxValue Then
            ' Mask off the sign bit, and restore it using the R.H. operand or with the high order integer.
            HighInt = CInt(HighULong And Integer.MaxValue) Or Integer.MinValue
        Else
            ' Just copy
            HighInt = CInt(HighULong)
        End If

        ' Initialize Low from the passed long, masking (logical AND) with 4294967295 (&HFFFFFFFF, the low 32 bits)
        Dim LowULong As Long = LongValue And &HFFFFFFFFL

        ' Restore sign bit in low order integer.
        If LowULong > Integer.MaxValue Then
            ' Mask off the sign bit, and restore it using the R.H. operand or with the high order integer.
            LowInt = CInt(LowULong And Integer.MaxValue) Or Integer.MinValue
        Else
            ' Just copy
            LowInt = CInt(LowULong)
        End If

    End Sub

    ''' <summary>Custom MELRADEX MsgBox with logging and stack trace added in case of a Critical or Warning type message box</summary>
    ''' <param name="Prompt">Prompt that shows up in message box</param>
    ''' <param name="Buttons">Optional Style of button t be shown ok, yes/no etc.</param>
    ''' <param name="Title">Optional Title shows up in title bar of msgbox</param>
    ''' <param name="DefaultValue">Default message box result in no UI mode or when terminating</param>
    Public Function MELRADEXMsgBox(ByVal Prompt As String, _
                              Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
                              Optional ByVal Title As String = "", _
                              Optional ByVal DefaultValue As MsgBoxResult = MsgBoxResult.Cancel _
                              ) As MsgBoxResult

        ' Routine to show user a visual message and log it. Use MELRADEXMsgBox() instead of "MsgBox()" whenever possible.
        ' ***** PARAMETERS *****
        ' Return = User response, or DefaultValue if no message box could be shown.
        ' Prompt = Message to display to user describing what is happening.
        ' Buttons = A constant that details the buttons and icon to appear on the message box.
        '          If this parameter is ommited, the routine default to OKOnly.
        '  Title = Title for the message window. If this parameter is left off, it defaults to the product name, version
        '          and current program name.

        Dim EnterId As Integer

        Try

            ' trace the code before perfoming possible code executed logic.
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEXMsgBox", MELRADEXCommon.EnterExitTraceLevels.Normal)

            If Len(Title) = 0 Then
                Title = m_ProductName & " " & m_ProductVersion & " - " & m_ProgramName
            End If

            ' Masking Buttons with Exclamation (48) keeps only bits 16 and 32. Critical (16) maps
            ' to Error, Exclamation (48) to Warning, and Question (32), Information (64) or no
            ' icon to Information.
            Dim MsgType As EventLogEntryType

            ' if there is no user interface or the program is terminating then
            If NoUserInterface OrElse MELRADEX_TerminateProgram Then
                ' bypass the message box and use the default specified
                MELRADEXMsgBox = DefaultValue

            Else
                ' Any failure to show the box falls back to DefaultValue instead of ending the
                ' call. The prompt and reply are still logged below.
                Try
                    ' Call routine that displays messages
                    MELRADEXMsgBox = MsgBox(Prompt, Buttons, Title)
                Catch ex As Exception
                    ' Use the default if the message box could not be shown
                    MELRADEXMsgBox = DefaultValue
                    cMELRADEXLog.InsertMsg("Not executing on the UI thread. ", True, True)
                End Try

            End If

            ' Insert the message into the log, to ensure that it appears as we see it.
            cMELRADEXLog.InsertMsg("MELRADEXMsgBox: " & Prompt & System.Environment.NewLine & _
                              "Reply: " & MELRADEXMsgBox.ToString, True, True)

            ' Log the message into the event log with the appropriate event type
            If (Buttons And MsgBoxStyle.Exclamation) = MsgBoxStyle.Critical Then      ' Critical icon (16)
                ' Set the event log message type
                MsgType = EventLogEntryType.Error
                ' then add the stack trace
                If Not MELRADEX_MsgEnabled Then
                    ' The stack trace is appended only if the prompt does not already carry the
                    ' marker. It is added after the box was shown and the reply logged, so only
                    ' the event log sees it, not the user.
                    If InStr(Prompt, "Error StackTrace: ") <= 0 Then _
                        Prompt &= System.Environment.NewLine & System.Environment.NewLine & "Error StackTrace: " & StackTrace(DebugMode, 2) ' 2 to Start at this routines level.
                Else
                    ' With messages enabled the marker text is message 3873. Otherwise it is the
                    ' fixed text used above.
                    If InStr(Prompt, MELRADEX_Msg(3873)) <= 0 Then _
                            Prompt &= System.Environment.NewLine & System.Environment.NewLine & MELRADEX_Msg(3873) & StackTrace(DebugMode, 2) ' 2 to Start at this routines level.
                End If

            ElseIf ((Buttons And MsgBoxStyle.Exclamation) = MsgBoxStyle.Exclamation) Then  ' Exclamation icon (48)
                ' Set the event log message type
                MsgType = EventLogEntryType.Warning
                ' then add the stack trace
                If Not MELRADEX_MsgEnabled Then
                    If InStr(Prompt, "Error StackTrace: ") <= 0 Then _
                        Prompt &= System.Environment.NewLine & System.Environment.NewLine & "Error StackTrace: " & StackTrace(DebugMode, 2) ' 2 to Start at this routines level.
                Else
                    If InStr(Prompt, MELRADEX_Msg(3873)) <= 0 Then _
                            Prompt &= System.Environment.NewLine & System.Environment.NewLine & MELRADEX_Msg(3873) & StackTrace(DebugMode, 2) ' 2 to Start at this routines level.
                End If

            Else
                ' Set the event log message type
                MsgType = EventLogEntryType.Information
            End If


            ' Log the MSG if NoUserInterface is enabled, or the message type is not informational
            If NoUserInterface OrElse MsgType <> EventLogEntryType.Information Then
                ' Informational messages reach the event log only when there is no user interface.
                MELRADEX_LogEvent(Prompt, MsgType, 0)
            End If

        Catch ex As Exception
            ' The error is attached and rethrown. Finally still records the exit.
            MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
            Throw
        Finally
            ' Indicate exiting routine
            MELRADEXExit(EnterId)
        End Try

    End Function

    ''' <summary>
    ''' Unlike MELRADEXMsgBox, this always shows the box, with no bypass for NoUserInterface.
    ''' InputBox returns "" when the user cancels, the same as an empty entry. XPos and YPos of -1
    ''' leave the position to InputBox.
    ''' </summary>
    Public Function MELRADEX_InputBox(ByVal Prompt As String, _
                                 Optional ByVal Title As String = "", _
                                 Optional ByVal DefaultResponse As String = "", _
                                 Optional ByVal XPos As Integer = -1, _
                                 Optional ByVal YPos As Integer = -1) As String
        ' Routine to return a response from entry box to the user.
        ' PARAMETERS ACCEPTED THE SAME AS InputBox () (see below)
        ' Returns the value from the input box.
        ' InputBox Usage Information:
        '
        ' InputBox ( Prompt[, Title][, Default][, xpos][, ypos] )
        ' Prompt    Required. String expression displayed as the message in the dialog box. The maximum length of Prompt is approximately 1024 characters, depending on the width of the characters used. If Prompt consists of more than one line, you can separate the lines using a carriage return character (Chr(13)), a linefeed character (Chr(10)), or carriage return – linefeed character combination (Chr(13 ) & Chr(10)) between each line.
        ' Title    Optional. String expression displayed in the title bar of the dialog box. If you omit Title, the application name is placed in the title bar.
        ' Default    Optional. String expression displayed in the text box as the default response if no other input is provided. If you omit Default, the text box is displayed empty.
        ' xpos    Optional. Numeric expression that specifies, in twips, the distance of the left edge of the dialog box from the left edge of the screen. If xpos is omitted, the dialog box is centered horizontally.
        ' ypos    Optional. Numeric expression that specifies, in twips, the distance of the upper edge of the dialog box from the top of the screen. If ypos is omitted, the dialog is vertically positioned approximately one-third of the way down the screen.
        ' Remarks
        ' When both xpos and ypos are provided, the dialog is displayed in the specified location. When only one of them is supplied, then the missing coordinates will use the screen's default location.

        Dim EnterId As Integer = 0
        MELRADEX_InputBox = DefaultResponse

        Try
            ' trace the code before perfoming possible code executed logic.
            EnterId = MELRADEXEnter("MELRADEXCommon.MELRADEX_InputBox", MELRADEXCommon.EnterExitTraceLevels.Normal)

            ' Get response from user.
            MELRADEX_InputBox = InputBox(Prompt, Title, DefaultResponse, XPos, YPos)
            ' The prompt and response are logged only while the log is active.
            If cMELRADEXLog.LogIsActive Then
                cMELRADEXLog.InsertMsg("MELRADEX_InputBox Prompt=" & Prompt & System.Environment.NewLine & _
                          "Response=" & MELRADEX_InputBox, True, True)
            End If


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' Rethrown after attaching. Finally still records the exit.
            Throw
        Finally
            ' Indicate exiting routine
            MELRADEXExit(EnterId)
        End Try

    End Function
    ''' <summary>Convert byte counts into KB, MB, GB strings</summary>
    ''' <param name="NumBytes">Bytes to convert</param>
    ''' <param name="IsDir">If true: return an empty string, since sizes don't apply to directories</param>
    ''' <param name="IsDrive">Tweak value to account for Floppy drive capacity</param>
    ''' <param name="ExplorerRules">If true: Use rules that Windows explorer uses when displaying files</param>
    Public Function MELRADEX_FormatByteCount(ByVal NumBytes As Long, _
                                        Optional ByVal IsDir As Boolean = False, _
                                        Optional ByVal IsDrive As Boolean = False, _
                                        Optional ByVal ExplorerRules As Boolean = False) As String

        ' Instance wrapper over the Shared FormatByteCount.
        Return FormatByteCount(NumBytes, IsDir, IsDrive, ExplorerRules)
    End Function
    ''' <summary>Convert byte counts into KB, MB, GB strings (static)</summary>
    ''' <param name="NumBytes">Bytes to convert</param>
    ''' <param name="IsDir">If true: return an empty string, since sizes don't apply to directories</param>
    ''' <param name="IsDrive">Tweak value to account for Floppy drive capacity</param>
    ''' <param name="ExplorerRules">If true: Use rules that Windows explorer uses when displaying files</param>
    Public Shared Function FormatByteCount(ByVal NumBytes As Long, _
                                           Optional ByVal IsDir As Boolean = False, _
                                           Optional ByVal IsDrive As Boolean = False, _
                                           Optional ByVal ExplorerRules As Boolean = False) As String

        ' Routine to convert bytes into human readable values for easy review. KB = 1024 bytes. MB = 1,048,576 bytes.

        Dim StrSize As String = ""

        ' Perform only when not a directory and sizes don't apply to subdirs.
        If IsDir = False Then
            ' Drive sizes
            If IsDrive Then
                ' file displayed as GB's of space
                If NumBytes >= 1073741824 Then
                    ' Drive sizes ignore ExplorerRules. Example: 1610612736 gives 1.5GB.
                    ' Separators follow the current culture.
                    StrSize = String.Format("{0:n1}GB", NumBytes / 1073741824.0#)

                    ' file displayed as MB's of space
                ElseIf NumBytes >= 4194304 Then
                    ' From 4 MB up, whole MB are shown. Between 1 and 4 MB one decimal is kept, so
                    ' 1572864 gives 1.5MB.
                    StrSize = String.Format("{0:n0}MB", NumBytes / 1048576.0#)

                ElseIf NumBytes >= 1048576 Then
                    StrSize = String.Format("{0:n1}MB", NumBytes / 1048576.0#)
                    ' file displayed as KB's of space
                ElseIf NumBytes >= 1024 Then
                    ' n0 rounds to the nearest KB here, unlike the round-up used for files.
                    StrSize = String.Format("{0:n0}KB", NumBytes / 1024.0#)

                Else
                    ' file displayed as Bytes
                    StrSize = String.Format("{0:n0}B", NumBytes)
                End If
            Else
                ' If GB's of space
                If NumBytes >= 1073741824 AndAlso Not ExplorerRules Then
                    StrSize = String.Format("{0:n1}GB", NumBytes / 1073741824.0#)

                ElseIf NumBytes >= 1048576 AndAlso Not ExplorerRules Then
                    StrSize = String.Format("{0:n1}MB", NumBytes / 1048576.0#)
                Else
                    ' Without ExplorerRules this branch covers sizes below 1 MB. With
                    ' ExplorerRules every size lands here. The value is rounded up to whole KB: 1
                    ' gives 1KB, 1025 gives 2KB, and 0 gives 0KB.
                    StrSize = String.Format("{0:n0}KB", Fix((NumBytes + 1023) / 1024.0#))
                End If
            End If
        End If
        ' IsDir returns "" whatever NumBytes is.
        Return StrSize
    End Function

    ''' <summary>
    ''' True for NT-family version 5.1 and every later major version. Only 5.0 and non-NT platforms
    ''' give False.
    ''' </summary>
    Public Function MELRADEX_IsWinXP() As Boolean
        With Environment.OSVersion
            MELRADEX_IsWinXP = (.Platform = PlatformID.Win32NT AndAlso .Version.Major >= 5)
            If MELRADEX_IsWinXP AndAlso .Version.Major = 5 AndAlso .Version.Minor = 0 Then MELRADEX_IsWinXP = False
        End With
    End Function

    ''' <summary>
    ''' True for 5.2 and every later major version, so version 6 and above also give True.
    ''' </summary>
    Public Function MELRADEX_IsWin2003() As Boolean
        With Environment.OSVersion
            MELRADEX_IsWin2003 = (.Platform = PlatformID.Win32NT AndAlso .Version.Major >= 5)
            If MELRADEX_IsWin2003 AndAlso .Version.Major = 5 AndAlso .Version.Minor < 2 Then MELRADEX_IsWin2003 = False
        End With
    End Function

End Class

' Formats values for diagnostics and manages per-thread logging state. The display helpers turn
' string arrays, dictionaries, collections, time spans, duration estimates and raw memory into
' text. DisplayByteArray copies managed bytes into allocated memory so the memory dumper can read
' them, and DisplayHexFromPtr formats each group of bytes for that dumper. Per-thread state lives
' in m_ThreadList, a dictionary from the current thread id to a ThreadStatus that
' CurrentThreadStatus creates on first access, while m_TaskLogs holds one log per LogTaskId,
' shared by every thread that set that id. cMELRADEXLog picks the thread's own log or falls back
' to a shared default log; ThreadRelease and ReleaseInactiveThreads remove entries and release or
' dispose their logs, and Dispose clears both dictionaries and disposes the remaining logs, the
' default one last.
Imports PelneVex
Imports DorleTra.MultipleProcesses

Imports System.Windows.Forms
Imports System.Text
Imports System.Math
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Diagnostics


Partial Public Class MELRADEXCommon
    Implements IDisposable


    '----------------------------------------------------------------------------
    ' - Helpful hex routines that use my knowledge and access to C++ style pointers 
    '----------------------------------------------------------------------------
    Public Shared Function DisplayArray(ByVal StringArray() As String, _
                                        Optional ByVal SingleLine As Boolean = False) As String
        ' Joins the array's elements, separated by ", " when SingleLine is True and by new lines
        ' otherwise, with no separator before the first element. A Nothing array gives "", and so
        ' does an empty array, because UBound returns -1 and the loop does not run.
        Dim sb As New StringBuilder(512)
        Dim IdxStrNum As Integer
        If Not (StringArray Is Nothing) Then
            For IdxStrNum = 0 To UBound(StringArray)
                If IdxStrNum > 0 Then
                    If SingleLine = True Then
                        sb.Append(", ")
                    Else
                        sb.Append(Environment.NewLine)
                    End If
                End If
                sb.Append(StringArray(IdxStrNum))
            Next
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Copies InputStr one character at a time, wrapping each '[' and '#' in square brackets and
    ''' passing every other character through, so "a#b" becomes "a[#]b". In a Visual Basic Like
    ''' pattern a bracketed character matches itself literally. An empty or Nothing string yields ""
    ''' because Len returns 0.
    ''' </summary>
    Public Function SPI_RemoveLikeCharacters(ByVal InputStr As String) As String
        'Catches error that Msoft can't be bothered to fix (in their on-line Help, at least)
        Dim sb As New System.Text.StringBuilder(256)
        Dim IdxOldChar As Integer
        For IdxOldChar = 1 To Len(InputStr)
            Select Case Mid(InputStr, IdxOldChar, 1)
                Case "["
                    sb.Append("[" & Mid(InputStr, IdxOldChar, 1) & "]")
                Case "#"
                    sb.Append("[" & Mid(InputStr, IdxOldChar, 1) & "]")
                Case Else
                    sb.Append(Mid(InputStr, IdxOldChar, 1))
            End Select
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Instance wrapper that always dumps with absolute addresses.
    ''' </summary>
    Public Function MELRADEX_DumpMemory(ByVal ptrMemory As IntPtr,
                                   ByVal NumBytes As Integer) As String
        Return DisplayMemory(ptrMemory, NumBytes, False)
    End Function
    ''' <summary>
    ''' Shared form of the absolute-address dump, with RelativeAddr fixed at False.
    ''' </summary>
    Public Shared Function DisplayMemory(ByVal ptrMemory As IntPtr,
                                         ByVal NumBytes As Integer) As String
        Return DisplayMemory(ptrMemory, NumBytes, False)
    End Function
    ''' <summary>
    ''' Produces a hex dump of NumBytes bytes starting at ptrMemory, one row per 16 bytes: an
    ''' address, four groups of eight hex digits, then the bytes as characters between asterisks. A
    ''' full row whose four Int32 values equal those of the last printed row is skipped, and a run
    ''' of skipped rows appears as one "--Same--" line before the next printed row. NumBytes of zero
    ''' or less returns "". All NumBytes bytes must be readable, since the reads go straight to
    ''' unmanaged memory.
    ''' </summary>
    Public Shared Function DisplayMemory(ByVal ptrMemory As IntPtr, _
                                         ByVal NumBytes As Integer, _
                                         ByVal RelativeAddr As Boolean) As String

        Dim sb As New System.Text.StringBuilder(1024)
        Dim sbChars As New System.Text.StringBuilder(18)
        Dim NumByte As Integer
        Dim LastFourInts(3) As Int32
        Dim LastFourIntHit(3) As Int32
        Dim BytesLeft As Integer, BytesDone As Integer
        Dim InMatchSequence As Boolean
        Dim FinishThisCode As Boolean

        '--Trivial case--
        BytesLeft = NumBytes
        ' Each pass either skips one repeated 16-byte row or prints one row; the loop ends once
        ' BytesLeft reaches zero or below.
        Do While BytesLeft > 0
            FinishThisCode = False
            ' A tail of 16 bytes or fewer is always printed and never compared, so the last bytes
            ' of the block always appear even when they repeat the previous row; LastFourInts
            ' keeps the previous row's values in that case.
            If BytesLeft <= 16 Then
                FinishThisCode = True
            Else
                ' The row is read as four Int32 values only to compare it with the last printed
                ' row; the bytes actually printed are read again by DisplayHexFromPtr.
                LastFourInts(0) = System.Runtime.InteropServices.Marshal.ReadInt32(ptrMemory, 0)
                LastFourInts(1) = System.Runtime.InteropServices.Marshal.ReadInt32(ptrMemory, 4)
                LastFourInts(2) = System.Runtime.InteropServices.Marshal.ReadInt32(ptrMemory, 8)
                LastFourInts(3) = System.Runtime.InteropServices.Marshal.ReadInt32(ptrMemory, 12)
                ' The sb.Length > 0 test keeps the very first row from being skipped when it
                ' happens to equal the initial, never-assigned LastFourIntHit values.
                If LastFourInts(0) = LastFourIntHit(0) AndAlso LastFourInts(1) = LastFourIntHit(1) AndAlso _
                           LastFourInts(2) = LastFourIntHit(2) AndAlso LastFourInts(3) = LastFourIntHit(3) AndAlso _
                           sb.Length > 0 Then
                    InMatchSequence = True
                    ' The skipped row is consumed whole here. LastFourIntHit is left unchanged, so
                    ' later identical rows keep matching the last printed one.
                    ptrMemory = CType(ptrMemory.ToInt64 + 16, IntPtr)
                    BytesDone += 16
                    BytesLeft -= 16
                    Continue Do
                Else

                    FinishThisCode = True
                End If
            End If

            ' FinishThisCode is True whenever control reaches this point, so a pending match run
            ' always writes its "--Same--" marker before the row that ends it.
            If InMatchSequence Then
                If FinishThisCode Then
                    InMatchSequence = False
                    sb.Append(Environment.NewLine)
                    sb.Append("          --Same--")
                End If
            End If
            '-First collect the match values-
            LastFourIntHit(0) = LastFourInts(0)
            LastFourIntHit(1) = LastFourInts(1)
            LastFourIntHit(2) = LastFourInts(2)
            LastFourIntHit(3) = LastFourInts(3)

            '-Now do hex display
            sb.Append(Environment.NewLine)
            ' Relative mode prints the offset from the start in decimal and in hex, for example
            ' BytesDone = 32 gives "+0032 0x0020"; otherwise the absolute address is printed with
            ' at least eight hex digits.
            If RelativeAddr Then
                sb.AppendFormat("+{0:d4} 0x{0:x4}", BytesDone)
            Else
                sb.Append(ptrMemory.ToInt64.ToString("x8"))
            End If
            sb.Append("  ")
            ' sbChars collects this row's character column and starts with the opening asterisk,
            ' so a complete row holds 17 characters before the closing asterisk is added.
            If sbChars.Length > 0 Then sbChars.Remove(0, sbChars.Length)
            sbChars.Append("*")
            ' Each group prints four bytes as eight hex digits plus a space, nine columns in all,
            ' which is the unit the padding below is computed in.
            For NumByte = 1 To 4 '--one int32 at a time
                If BytesLeft >= 4 Then
                    DisplayHexFromPtr(ptrMemory, 4, sb, sbChars)
                    sb.Append(" "c)
                Else
                    DisplayHexFromPtr(ptrMemory, BytesLeft, sb, sbChars)
                    ' Pads the partial group and the groups after it so the character column stays
                    ' aligned. With 2 bytes left at group 3, four hex digits are written and
                    ' (2*2)+1+9*1 = 14 spaces follow, filling the two nine-column groups; the
                    ' character column is padded to 17 characters.
                    sb.Append(New String(" "c, ((4 - BytesLeft) * 2) + 1 + (9 * (4 - NumByte))))
                    sbChars.Append(New String(" "c, 17 - sbChars.Length))
                End If
                '-Let loop pointer know what we've done--
                ptrMemory = CType(ptrMemory.ToInt64 + 4, IntPtr) 'bumps by one int32 == bumps by 4-bytes
                BytesDone += 4
                BytesLeft -= 4
                '-Also must finish up and return if we've done string/string-array--
                If BytesLeft <= 0 Then
                    ' If the partial-group branch already padded the character column, the row is
                    ' complete. Otherwise the data ended exactly on a group boundary before group
                    ' 4: with 8 bytes left the row ends after group 2, and the remaining 9*2 = 18
                    ' hex columns and the character column are padded here.
                    If sbChars.Length >= 17 Then Exit For
                    sb.Append(New String(" "c, 9 * (4 - NumByte)))
                    sbChars.Append(New String(" "c, 17 - sbChars.Length))
                    Exit For
                End If

            Next NumByte
            sb.Append(sbChars)
            sb.Append("*"c)
        Loop

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Dumps part of a managed byte array by copying it into a block from MELRADEX_MemoryAllocate
    ''' and passing that block to DisplayMemory with relative offsets. NumBytes of zero or less
    ''' means the rest of the array from StartIndex, and a larger count is cut to what remains: a
    ''' 10-byte array with StartIndex 4 gives NumBytes 6 either way.
    ''' </summary>
    Public Function DisplayByteArray(ByVal Bytes() As Byte,
                                     Optional ByVal StartIndex As Integer = 0,
                                     Optional ByVal NumBytes As Integer = -1) As String

        Dim sb As String

        If NumBytes <= 0 Then NumBytes = Bytes.Length - StartIndex
        If NumBytes > Bytes.Length - StartIndex Then NumBytes = Bytes.Length - StartIndex
        sb = String.Format("Displaying byte array, StartIndex={0}, NumBytes={1}", StartIndex, NumBytes) & Environment.NewLine
        ' With nothing to dump, only the header line is returned and no memory is allocated.
        If NumBytes = 0 Then Return sb

        Dim ptrMemory As IntPtr = IntPtr.Zero

        ' Any failure in allocating, copying or formatting is passed to MELRADEX_ErrAttach and the
        ' header is still returned. Finally frees the block whenever one was obtained, including
        ' after an error.
        Try
            ptrMemory = MELRADEX_MemoryAllocate(NumBytes)
            System.Runtime.InteropServices.Marshal.Copy(Bytes, StartIndex, ptrMemory, NumBytes)
            sb &= DisplayMemory(ptrMemory, NumBytes, True)
        Catch ex As Exception
            MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
        Finally
            If ptrMemory <> IntPtr.Zero Then MELRADEX_MemoryFree(ptrMemory)
        End Try
        Return sb

    End Function

    ''' <summary>
    ''' Appends DataLen bytes starting at Pointer as uppercase hex digit pairs to HexString and as
    ''' characters to CharString. A byte is shown as itself only when its character appears in the
    ''' list of allowed characters, otherwise as '.', so control codes and any byte above 127 appear
    ''' as dots.
    ''' </summary>
    Private Shared Sub DisplayHexFromPtr(ByVal Pointer As IntPtr, _
                                         ByVal DataLen As Integer, _
                                         ByRef HexString As System.Text.StringBuilder, _
                                         ByRef CharString As System.Text.StringBuilder)
        Dim IdxByte As Integer, VarByte As Byte
        Dim FirstHex As Integer, SecondHex As Integer
        Dim VarChar As Char

        For IdxByte = 1 To DataLen Step 1
            ' Reads the current byte through CopyByte. Pointer is advanced at the end of each
            ' pass, and because it is passed ByVal the caller's pointer does not move.
            CopyByte(VarByte, Pointer, 1)
            VarChar = ChrW(VarByte)
            If " 01234567890abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ~!@#$%^&*()_+`{}[]:;""'<>,.?/|\".IndexOf(VarChar) >= 0 Then
                CharString.Append(VarChar) '-printable
            Else
                CharString.Append("."c)
            End If
            ' Splits the byte into its high and low nibbles to index the hex digit string: 0x4F
            ' gives (0x4F And 240) >> 4 = 4 and 0x4F And 15 = 15, appended as "4F".
            FirstHex = (VarByte And 240) >> 4
            SecondHex = VarByte And 15
            HexString.Append("0123456789ABCDEF".Substring(FirstHex, 1))
            HexString.Append("0123456789ABCDEF".Substring(SecondHex, 1))
            Pointer = CType(Pointer.ToInt64 + 1, IntPtr) 'bumps by one byte
        Next IdxByte

    End Sub

    ''' <summary>
    ''' Instance wrapper that always shows seconds, so hours and minutes are included however long
    ''' the interval is.
    ''' </summary>
    Public Function SPI_TimeSpanDisplay(ByVal Interval As TimeSpan, _
                                        Optional ByVal FractionalSeconds As Boolean = False) As String
        Return TimeSpanDisplay(Interval, True, FractionalSeconds)
    End Function
    ''' <summary>
    ''' Builds a comma-separated description of Interval from the largest unit down. Each unit's
    ''' text comes from an English literal, or from the numbered message returned by MELRADEX_Msg
    ''' when MELRADEX_MsgEnabled is True. Without ShowSeconds, detail shrinks as the interval grows:
    ''' hours appear only below two days and minutes only below four hours, so 1 day 3 hours gives
    ''' "1 day, 3 hours".
    ''' </summary>
    Public Shared Function TimeSpanDisplay(ByVal Interval As TimeSpan, _
                                           Optional ByVal ShowSeconds As Boolean = False, _
                                           Optional ByVal FractionalSeconds As Boolean = False) As String
        Dim FractSeconds As Double
        Dim sb As New System.Text.StringBuilder(128)

        ' The sign is dropped, so a negative interval reads the same as its positive counterpart.
        If Interval.Ticks < 0 Then Interval = New TimeSpan(-Interval.Ticks)

        ' A zero interval always comes from message 5719, whatever MELRADEX_MsgEnabled is.
        If Interval.TotalSeconds <= 0 Then
            Return MELRADEX_Msg(5719)
        Else
            ' Integer components used as conditions are True when nonzero, so each unit is skipped
            ' when it is zero.
            If Interval.Days Then
                If MELRADEX_MsgEnabled = False Then
                    If Interval.Days > 1 Then
                        sb.AppendFormat("{0:n0} days", Interval.Days)
                    Else
                        sb.Append("1 day")
                    End If
                Else
                    If Interval.Days > 1 Then
                        sb.AppendFormat(MELRADEX_Msg(6964), Interval.Days) 'ff " & Interval.Days & " days"
                    Else
                        sb.Append(MELRADEX_Msg(6965))
                    End If
                End If
            End If

            If Interval.TotalDays < 2 OrElse ShowSeconds Then
                If Interval.Hours Then
                    ' sb.Length > 1 shows that an earlier unit was written, so the separator only
                    ' goes between units.
                    If sb.Length > 1 Then sb = sb.Append(", ")
                    If MELRADEX_MsgEnabled = False Then
                        If Interval.Hours <> 1 Then
                            sb = sb.AppendFormat("{0:n0} hours", Interval.Hours)
                        Else
                            sb = sb.Append("1 hour")
                        End If
                    Else
                        If Interval.Hours <> 1 Then
                            sb = sb.AppendFormat(MELRADEX_Msg(6966), Interval.Hours) 'ff " & Interval.Hours & " hours "
                        Else
                            sb = sb.Append(MELRADEX_Msg(6967))
                        End If
                    End If
                End If
            End If
            If Interval.TotalHours < 4 OrElse ShowSeconds Then
                ' AndAlso binds tighter than OrElse, so minutes are written when nonzero, and also
                ' when zero if ShowSeconds is False. A short interval therefore still gets a
                ' value: 30 seconds without ShowSeconds has TotalMinutes below 5 and becomes 0 +
                ' 30/60 = "0.5 minutes".
                If Interval.Minutes <> 0 OrElse Interval.Minutes = 0 AndAlso ShowSeconds = False Then
                    If sb.Length > 1 Then sb = sb.Append(", ")
                    If MELRADEX_MsgEnabled = False Then
                        ' Below five minutes and without seconds, the seconds are folded into the
                        ' minutes with one decimal place; otherwise whole minutes are shown.
                        If ShowSeconds = False AndAlso Interval.TotalMinutes < 5 Then
                            FractSeconds = Interval.Minutes + (Interval.Seconds / 60)
                            sb = sb.AppendFormat("{0:n1} minutes", FractSeconds)
                        ElseIf Interval.Minutes <> 1 Then
                            sb = sb.AppendFormat("{0:n0} minutes", Interval.Minutes)
                        Else
                            sb = sb.Append("1 minute")
                        End If
                    Else
                        If ShowSeconds = False AndAlso Interval.TotalMinutes < 5 Then
                            FractSeconds = Interval.Minutes + (Interval.Seconds / 60)
                            sb = sb.AppendFormat(MELRADEX_Msg(6968), FractSeconds)
                        ElseIf Interval.Minutes <> 1 Then
                            sb = sb.AppendFormat(MELRADEX_Msg(6969), Interval.Minutes) 'ff " & Interval.Minutes & " minutes"
                        Else
                            sb = sb.Append(MELRADEX_Msg(6970))
                        End If
                    End If
                End If
            End If
            If ShowSeconds Then
                If FractionalSeconds Then
                    ' Seconds and milliseconds are combined and shown with three decimals, so 2 s
                    ' 500 ms gives "2.500 seconds". A result of zero is False as a condition and
                    ' writes nothing.
                    FractSeconds = Interval.Seconds + (Interval.Milliseconds / 1000)
                    If FractSeconds Then
                        If sb.Length > 1 Then sb.Append(", ")
                        sb.Append(FractSeconds.ToString("0.000"))
                        If MELRADEX_MsgEnabled = False Then
                            If FractSeconds <> 1.0 Then
                                sb.Append(" seconds")
                            Else
                                sb.Append(" second")
                            End If
                        Else
                            If FractSeconds <> 1.0 Then
                                sb.Append(MELRADEX_Msg(3880)) 'ff " seconds"
                            Else
                                sb.Append(MELRADEX_Msg(3881)) 'ff " second"
                            End If
                        End If
                    End If
                Else
                    ' Whole seconds only: the sub-second part is dropped, and zero seconds writes
                    ' nothing.
                    If Interval.Seconds Then
                        If sb.Length > 1 Then sb.Append(", ")
                        sb.Append(Interval.Seconds.ToString)
                        If MELRADEX_MsgEnabled = False Then
                            If Interval.Seconds <> 1 Then
                                sb.Append(" seconds")
                            Else
                                sb.Append(" second")
                            End If
                        Else
                            If Interval.Seconds <> 1 Then
                                sb.Append(MELRADEX_Msg(3880)) 'ff " seconds"
                            Else
                                sb.Append(MELRADEX_Msg(3881)) 'ff " second"
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Reports the estimate in the largest unit whose count exceeds one, with larger units carried
    ''' down into it. For example, 1 day 5 hours has Days = 1, so it becomes 29 hours. Estimates at
    ''' or below MELRADEX_MinimumEstimate give "".
    ''' </summary>
    Public Function SPI_DescribeEstimate(ByRef Estimate As TimeSpan) As String
        ' Estimate is only read, never changed, although it is passed ByRef. Each step carries the
        ' previous total down: 1 hour 30 minutes has Days 0 and Hours 1, neither above one, so
        ' Minutes = 30 + 1*60 = 90.
        Dim Days As Integer, Hours As Integer
        Dim Minutes As Integer, Seconds As Integer

        If Estimate <= MELRADEX_MinimumEstimate Then Return ""
        ' Both branches yield the same kind of text. The first formats the message string here;
        ' the second passes the value to MELRADEX_Msg.
        If MELRADEX_MsgEnabled = False Then
            Days = Estimate.Days
            If Days > 1 Then Return String.Format(MELRADEX_Msg(2353), Days)
            Hours = Estimate.Hours + (Days * 24)
            If Hours > 1 Then Return String.Format(MELRADEX_Msg(2354), Hours)
            Minutes = Estimate.Minutes + (Hours * 60)
            If Minutes > 1 Then Return String.Format(MELRADEX_Msg(2355), Minutes)
            Seconds = Estimate.Seconds + (Minutes * 60) '--poised at eminent system crash? ;)
            ' Adding 5 before the integer division rounds to the nearest 10, with halves going up:
            ' 44 gives 49 \ 10 * 10 = 40, and 45 gives 50.
            Seconds = ((Seconds + 5) \ 10) * 10 '--Round to nearest 10
            Return String.Format(MELRADEX_Msg(2356), Seconds)
        Else
            Days = Estimate.Days
            If Days > 1 Then Return MELRADEX_Msg(2353, Days)
            Hours = Estimate.Hours + (Days * 24)
            If Hours > 1 Then Return MELRADEX_Msg(2354, Hours)
            Minutes = Estimate.Minutes + (Hours * 60)
            If Minutes > 1 Then Return MELRADEX_Msg(2355, Minutes)
            Seconds = Estimate.Seconds + (Minutes * 60) '--poised at eminent system crash? ;)
            Seconds = ((Seconds + 5) \ 10) * 10 '--Round to nearest 10
            Return MELRADEX_Msg(2356, Seconds)
        End If
    End Function
    ''' <summary>
    ''' Removes the text between each '(' and the next ')' while keeping both parentheses, so
    ''' "a(bc)d" gives "a()d". The scan copies everything up to and including each '(', then jumps
    ''' to the next ')', which is copied along with whatever follows it. An empty or Nothing string
    ''' gives "".
    ''' </summary>
    Public Shared Function MELRADEX_RemoveStringsInParens(ByVal InString As String) As String

        If Len(InString) = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder(256)
        Dim PreviousIdx As Integer, CurrentIdx As Integer
        Dim Done As Boolean

        PreviousIdx = 0
        CurrentIdx = 0
        Do While Done = False
            CurrentIdx = InString.IndexOf("("c, CurrentIdx)
            If CurrentIdx < 0 Then
                Exit Do
            End If
            CurrentIdx += 1
            sb.Append(InString.Substring(PreviousIdx, CurrentIdx - PreviousIdx))
            PreviousIdx = CurrentIdx
            CurrentIdx = InString.IndexOf(")"c, CurrentIdx)
            ' With no closing parenthesis the loop ends with PreviousIdx just after the '(', so
            ' the rest is kept and "a(bc" comes back unchanged.
            If CurrentIdx < 0 Then
                Exit Do
            End If
            ' PreviousIdx now points at the ')', so the next copy, in the loop or after it, starts
            ' with that parenthesis.
            PreviousIdx = CurrentIdx
        Loop
        '-Kick out whatever left-
        If PreviousIdx < InString.Length Then
            sb.Append(InString.Substring(PreviousIdx))
        End If
        Return sb.ToString

    End Function
    Public Function SPI_DisplayObject(ByVal Obj As Object) As String
        Return DisplayObject(Obj)
    End Function
    ''' <summary>
    ''' Gives a printable form of any value, using the "&lt;Nothing&gt;" and "&lt;DBNull&gt;"
    ''' markers so those two cases differ from an object whose ToString returns "".
    ''' </summary>
    Public Shared Function DisplayObject(ByVal Obj As Object) As String
        Dim txt As String
        If Obj Is Nothing Then
            txt = "<Nothing>"
        ElseIf IsDBNull(Obj) Then
            txt = "<DBNull>"
        Else
            txt = Obj.ToString
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Reads and writes the SessionId of the calling thread's ThreadStatus, so each thread sees its
    ''' own value; assigning Nothing stores "".
    ''' </summary>
    Public Property ThreadSessionId As String
        Get
            Return CurrentThreadStatus.SessionId
        End Get
        Set(value As String)
            CurrentThreadStatus.SessionId = If(value, "")
        End Set
    End Property
    ''' <summary>
    ''' Returns the calling thread's ThreadStatus from m_ThreadList, keyed by GetCurrentThreadId,
    ''' and creates and adds one with empty values on first access. A new entry has no log of its
    ''' own, so cMELRADEXLog falls back to the shared default log for it. A ThreadAbortException
    ''' caught during the lookup or add clears Status, and the lookup is tried again until an entry
    ''' is returned.
    ''' </summary>
    Private ReadOnly Property CurrentThreadStatus As ThreadStatus
        Get
            Dim Status As ThreadStatus = Nothing

            While Status Is Nothing
                Try
                    Status = Nothing

                    ' Every access to m_ThreadList and m_TaskLogs here locks m_ThreadList. Monitor
                    ' locks are reentrant, so code that already holds the lock, such as LogTaskId,
                    ' can still call this property.
                    SyncLock m_ThreadList
                        'NOTE: this may fail due to a thread abort.
                        '- This is very, very rare, but becomes common when a program
                        '- is exiting and the application Domain is about to get unloaded.
                        '- If this happens at a point where this code is trapped within a 'lock' statement,
                        '- the next time the lock is executed (may be in a different thread), that thread
                        '- will get an OutOfMemory exception.
                        If Not m_ThreadList.TryGetValue(GetCurrentThreadId, Status) Then
                            ' Each new entry gets its own MELRADEXException and a ProgFlow list
                            ' with room for 30 entries before it has to grow.
                            Status = New ThreadStatus
                            With Status
                                .cMELRADEXLog = Nothing
                                .LogTaskId = ""
                                .ProgFlow = New List(Of ProgFlowStackEntry)
                                .ProgFlow.Capacity = 30
                                .SessionId = ""
                                .ThreadException = New MELRADEXException(Me, "", False, 0)
                            End With
                            m_ThreadList.Add(GetCurrentThreadId, Status)
                        End If
                    End SyncLock

                Catch exThreadAbort As System.Threading.ThreadAbortException
                    Status = Nothing
                End Try
            End While

            Return Status
        End Get
    End Property
    ''' <summary>
    ''' Removes the calling thread's entry, then settles its log outside the lock. A private log
    ''' with no LogTaskId is detached and disposed; a task log shared through a LogTaskId is only
    ''' told to release the thread; for a thread with no log of its own, the release goes to the log
    ''' that cMELRADEXLog returns. With no entry for the thread, nothing else happens.
    ''' </summary>
    Public Sub ThreadRelease()
        '---------------------------------------------------------------------------
        '- Delete's the current thread from the thread list Dictionary
        '---------------------------------------------------------------------------
        Dim Status As ThreadStatus = Nothing

        Try
            SyncLock m_ThreadList
                If m_ThreadList.TryGetValue(GetCurrentThreadId, Status) Then
                    m_ThreadList.Remove(GetCurrentThreadId)
                End If
            End SyncLock
        Catch exThreadAbort As System.Threading.ThreadAbortException
            '-ignore-
        End Try

        If Status Is Nothing Then Exit Sub

        If Status.cMELRADEXLog IsNot Nothing Then
            If Len(Status.LogTaskId) = 0 Then
                Dim cLog As MELRADEXLog = Status.cMELRADEXLog
                ' The reference is cleared before Dispose so the status no longer points at a
                ' disposed log.
                Status.cMELRADEXLog = Nothing
                cLog.Dispose()
            Else
                Status.cMELRADEXLog.ThreadRelease()
            End If
        Else
            cMELRADEXLog.ThreadRelease()
        End If

    End Sub

    ''' <summary>
    ''' Drops entries for threads that no longer exist in the process, found by checking
    ''' m_ThreadList keys against the ProcessThread.Id values of the current process. Logs are
    ''' gathered while the lock is held and are released or disposed only after it is left, so no
    ''' log call runs under that lock. Logs owned by a single dead thread are disposed; shared task
    ''' logs and the default log get ThreadRelease with that thread's id. Any exception ends the
    ''' sweep silently.
    ''' </summary>
    Public Sub ReleaseInactiveThreads()
        Try
            Dim CurrentProcess As Process = Process.GetCurrentProcess
            Dim KnownThreads As New HashSet(Of Int32)
            For Each ProcThread As System.Diagnostics.ProcessThread In CurrentProcess.Threads
                KnownThreads.Add(ProcThread.Id)
            Next
            Dim lstCMELRADEXLogToClose As New List(Of MELRADEXLog)
            Dim lstLogTaskIds As New List(Of Tuple(Of Int32, MELRADEXLog))
            SyncLock m_ThreadList
                Dim lstToRemove As New List(Of Int32)
                For Each kvp As KeyValuePair(Of Int32, ThreadStatus) In m_ThreadList
                    If Not KnownThreads.Contains(kvp.Key) Then
                        lstToRemove.Add(kvp.Key)
                        If kvp.Value.cMELRADEXLog IsNot Nothing Then
                            If Len(kvp.Value.LogTaskId) = 0 Then
                                lstCMELRADEXLogToClose.Add(kvp.Value.cMELRADEXLog)
                            Else
                                '-When we release MELRADEXLog with a LogTaskId, the MELRADEXLog ThreadRelease marks
                                '- it as eligible for later termination and being released from memory when
                                '- no longer being accessed by other threads.
                                lstLogTaskIds.Add(New Tuple(Of Int32, MELRADEXLog)(kvp.Key, kvp.Value.cMELRADEXLog))
                            End If
                        Else
                            ' A thread with no log of its own used the default m_MELRADEXLog, which is
                            ' told that the thread is gone.
                            If m_MELRADEXLog IsNot Nothing Then
                                '-This represents the default MELRADEXLog that gets used for unassigned threads
                                lstLogTaskIds.Add(New Tuple(Of Int32, MELRADEXLog)(kvp.Key, m_MELRADEXLog))
                            End If
                        End If
                    End If
                Next
                ' Removal waits until the enumeration has finished, since a Dictionary cannot be
                ' changed while it is being enumerated.
                For Each ThreadId As Int32 In lstToRemove
                    m_ThreadList.Remove(ThreadId)
                Next
            End SyncLock
            For Each tplTaskId As Tuple(Of Int32, MELRADEXLog) In lstLogTaskIds
                tplTaskId.Item2.ThreadRelease(tplTaskId.Item1)
            Next
            For Each cMELRADEXLog As MELRADEXLog In lstCMELRADEXLogToClose
                cMELRADEXLog.Dispose()
            Next
        Catch ex As Exception
            '-Should never happen
        End Try
    End Sub
    Public Function SPI_DisplayDictionary(ByVal Dictionary As IDictionary, Optional ByVal SingleLine As Boolean = False) As String
        Return DisplayDictionary(Dictionary, SingleLine)
    End Function
    ''' <summary>
    ''' Writes each entry as key=value, separated by ", " or by new lines. A Nothing value shows
    ''' "(Nothing)" in multi-line form but leaves just "key=" on a single line. Because every entry
    ''' writes at least its key and '=', the sb.Length test puts a separator before every entry
    ''' except the first.
    ''' </summary>
    Public Shared Function DisplayDictionary(ByVal Dictionary As IDictionary,
                                         Optional ByVal SingleLine As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder(512)
        With sb
            For Each kvp As DictionaryEntry In Dictionary
                If sb.Length > 0 Then
                    If SingleLine Then
                        .Append(", ")
                    Else
                        .Append(Environment.NewLine)
                    End If
                End If
                .Append(kvp.Key.ToString)
                .Append("="c)
                If kvp.Value Is Nothing Then
                    If SingleLine = False Then .Append("(Nothing)")
                Else
                    .Append(kvp.Value.ToString)
                End If
            Next kvp
        End With
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Same layout for a NameValueCollection. The indexer returns all of a key's values joined by
    ''' commas, and a key with no value leaves only "key=".
    ''' </summary>
    Public Shared Function DisplayNameValueCollection(ByVal NVCollection As NameValueCollection,
                                                      Optional ByVal SingleLine As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder(512)
        With sb
            For Each KeyName As String In NVCollection.AllKeys
                If sb.Length > 0 Then
                    If SingleLine Then
                        .Append(", ")
                    Else
                        .Append(Environment.NewLine)
                    End If
                End If
                .Append(KeyName)
                .Append("="c)
                .Append(NVCollection(KeyName))
            Next KeyName
        End With
        Return sb.ToString
    End Function
    Public Function SPI_DisplayCollection(ByVal Collection As ICollection,
                                          Optional ByVal SingleLine As Boolean = False) As String
        Return DisplayCollection(Collection, SingleLine)
    End Function
    ''' <summary>
    ''' Lists each element's ToString with the same separators, writing "(Nothing)" for null
    ''' elements in multi-line form. On a single line a null first element writes one space, so sb
    ''' is no longer empty and the next element still gets its separator: {Nothing, "a"} gives " ,
    ''' a". A first element whose ToString is "" leaves sb empty, so the next element gets no
    ''' separator.
    ''' </summary>
    Public Shared Function DisplayCollection(ByVal Collection As ICollection,
                                              Optional ByVal SingleLine As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder(512)
        With sb
            For Each obj As Object In Collection
                If sb.Length > 0 Then
                    If SingleLine Then
                        .Append(", ")
                    Else
                        .Append(Environment.NewLine)
                    End If
                End If
                If obj Is Nothing Then
                    If SingleLine = False Then
                        .Append("(Nothing)")
                    Else
                        If .Length = 0 Then .Append(" "c)
                    End If
                Else
                    .Append(obj.ToString)

                End If
            Next obj
        End With
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Generic form of DisplayCollection with the same output. For a value-type T no element is
    ''' Nothing, so every element goes through ToString.
    ''' </summary>
    Public Shared Function DisplayIEnumerable(Of T)(ByVal Collection As IEnumerable(Of T),
                                              Optional ByVal SingleLine As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder(512)
        With sb
            For Each obj As T In Collection
                If sb.Length > 0 Then
                    If SingleLine Then
                        .Append(", ")
                    Else
                        .Append(Environment.NewLine)
                    End If
                End If
                If obj Is Nothing Then
                    If SingleLine = False Then
                        .Append("(Nothing)")
                    Else
                        If .Length = 0 Then .Append(" "c)
                    End If
                Else
                    .Append(obj.ToString)

                End If
            Next obj
        End With
        Return sb.ToString
    End Function
    Public Function MELRADEX_GetComputerName() As String
        Return MachineName.LocalMachine.ComputerName
    End Function

    '-----------------------ProductName functions
    Public Property ProductName() As String
        Get
            ' The name is computed once and cached in m_ProductName. It is a fixed default while
            ' MELRADEX_ProductId is still NotInitialized, a fixed name for the two listed product
            ' categories, and otherwise the result of MELRADEX_ProductNameFromId. Once cached it
            ' is not recomputed when MELRADEX_ProductId changes; a value given to the setter is
            ' returned as is, and setting "" makes the next read compute the name again.
            If Len(m_ProductName) = 0 Then
                If (MELRADEX_ProductId = ProductIds.NotInitialized) Then
                    m_ProductName = "SPI"
                ElseIf (ProductCategory = ProductCategories.MFTHub) OrElse _
                    (ProductCategory = ProductCategories.MFTServer) Then
                    m_ProductName = "SureSync MFT"
                Else
                    m_ProductName = MELRADEX_ProductNameFromId(MELRADEX_ProductId)
                End If
            End If
            Return m_ProductName
        End Get
        Set(ByVal value As String)
            m_ProductName = value
        End Set
    End Property
    '---ProgramName functions---
    Public ReadOnly Property MELRADEX_ProgramName() As String
        Get
            Return m_ProgramName
        End Get
    End Property

    ''' <summary>
    ''' Runs the full cleanup path (FromFinalize False) and then suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Only the FromFinalize = False path does any work; with True the method returns having done
    ''' nothing. Order matters: the memory report is written while logs are still open, dead threads
    ''' are swept, every remaining thread entry is removed as the task logs it references are
    ''' disposed, orphaned task logs follow, the exception handlers are unhooked, and the default
    ''' log is disposed last. Every exception is swallowed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        '-Whatever can be done from the finalizer method (also called by this method-
        Try
            If FromFinalize = False Then
                ' Records an enter and an exit through MELRADEXEnter and MELRADEXExit before any
                ' log is disposed.
                Dim CallDepth As Integer = MELRADEXEnter("MELRADEXCommon.Dispose",
                                                      EnterExitTraceLevels.Normal)
                MELRADEXExit(CallDepth)
                '-Do stuff here (And don't throw unhandled exceptions)-
                If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
                    cMELRADEXLog.InsertMsg(MELRADEX_MemoryReport(), True, True)
                End If
                '-Also release any thread that were spawned but for various reasons did not get released-

                ReleaseInactiveThreads()

                '-Release all MELRADEXLog files with ThreadTaskId (Multi-process Task ID)-
                Dim cLog As MELRADEXLog

                ' Each pass removes thread entries from the end of m_ThreadList until one points
                ' to a registered task log, takes that log out of m_TaskLogs, and disposes it
                ' after the lock is released. Passes repeat until a full scan finds none, which
                ' leaves m_ThreadList empty. Because the log is removed from m_TaskLogs, neither a
                ' later entry with the same id nor the next loop disposes it again.
                While True
                    cLog = Nothing
                    SyncLock m_ThreadList
                        For IdxThread As Int32 = m_ThreadList.Count - 1 To 0 Step -1
                            Dim status As ThreadStatus
                            status = m_ThreadList.Values(IdxThread)
                            m_ThreadList.Remove(m_ThreadList.Keys(IdxThread))
                            If status.cMELRADEXLog IsNot Nothing AndAlso
                               Len(status.LogTaskId) > 0 AndAlso
                               m_TaskLogs.ContainsKey(status.LogTaskId) Then
                                cLog = status.cMELRADEXLog
                                m_TaskLogs.Remove(status.LogTaskId)
                                Exit For
                            End If
                        Next IdxThread
                    End SyncLock
                    If cLog Is Nothing Then Exit While
                    cLog.Dispose()
                End While

                '-Release any orphaned MELRADEXLogs w/o thread status held (Task Logs)
                '- Threads may all be  completed and released but within those threads, the Dispose method
                '- may not have been done. Apparently, when it comes to classes that implement IDisposable,
                '- quite a few programmers take shortcuts. Results in potential (and sometimes prolonged)
                '- resource leaks.
                While True
                    ' Disposes task logs that no thread entry still pointed to. Clearing m_MELRADEXLog
                    ' when it is the same object keeps it from being disposed a second time below.
                    cLog = Nothing
                    SyncLock m_ThreadList
                        ' Pulls the remaining m_TaskLogs entries one at a time; entries that hold
                        ' no log are removed and skipped.
                        For IdxThread As Int32 = m_TaskLogs.Count - 1 To 0 Step -1
                            cLog = m_TaskLogs.Values(IdxThread).cMELRADEXLog
                            m_TaskLogs.Remove(m_TaskLogs.Keys(IdxThread))
                            If cLog IsNot Nothing Then Exit For
                        Next IdxThread
                    End SyncLock
                    If cLog Is Nothing Then Exit While
                    If cLog Is m_MELRADEXLog Then m_MELRADEXLog = Nothing
                    cLog.Dispose()
                End While

                ' The flag is cleared only after both handlers have been removed, so a failure
                ' leaves it set.
                If m_TrappingUnhandledExceptions Then
                    Try
                        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
                        RemoveHandler TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions
                        m_TrappingUnhandledExceptions = False
                    Catch ex As Exception
                        '--Just ignore--
                    End Try
                End If
                ' The field is copied and cleared before Dispose, so cMELRADEXLog never returns
                ' the disposed default log; a later read creates a new one instead.
                If m_MELRADEXLog IsNot Nothing Then
                    Dim cLogToClose As MELRADEXLog = m_MELRADEXLog
                    m_MELRADEXLog = Nothing
                    cLogToClose.Dispose()
                End If

                '--END of disposible objs cleanup--

                If IsMELRADEXCommonInitialized AndAlso Me Is cMELRADEX Then
                    ' Clears the shared cMELRADEX reference only when it points to this instance.
                    cMELRADEX = Nothing
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub
#Region "Per-thread data management"
    ''' <summary>
    ''' Returns the calling thread's own log when it has one, otherwise the shared default
    ''' m_MELRADEXLog, which is created on first use. Reading this property also creates a
    ''' ThreadStatus entry for the thread through CurrentThreadStatus.
    ''' </summary>
    Public ReadOnly Property cMELRADEXLog() As MELRADEXLog
        Get
            Dim Status As ThreadStatus = CurrentThreadStatus
            Dim CloseLog As MELRADEXLog
            If Status.cMELRADEXLog Is Nothing Then
                If m_MELRADEXLog Is Nothing Then
                    m_MELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")
                End If
                CloseLog = m_MELRADEXLog
            Else
                CloseLog = Status.cMELRADEXLog
            End If
            Return CloseLog
        End Get
    End Property
    Public Property LogTaskId() As String
        Get
            ' Reading the id also sets the task log's LogTaskId_LastAccess to the current UTC
            ' time; this happens under the lock, together with the lookup in m_TaskLogs.
            Dim Status As ThreadStatus
            SyncLock m_ThreadList
                Status = CurrentThreadStatus
                If Len(Status.LogTaskId) > 0 AndAlso m_TaskLogs.ContainsKey(Status.LogTaskId) Then
                    m_TaskLogs(Status.LogTaskId).LogTaskId_LastAccess = DateTime.UtcNow
                End If
            End SyncLock
            Return Status.LogTaskId
        End Get
        Set(ByVal value As String)
            '-Thread-safe routine for managing the multi-threaded aspect of this
            '- solves problem of multiple threads using the same threadontext (thread)
            '- variables to store thread-specific values. Old one did not account for
            '- multiple threads using the same thread context id.
            Dim Status As ThreadStatus = CurrentThreadStatus

            ' Threads that set the same non-empty id share one MELRADEXLog, created on first use with
            ' the id as its file-name prefix. Clearing the id only detaches this thread; the
            ' setter does not dispose the task log, and it stays in m_TaskLogs.
            If Len(value) > 0 Then
                SyncLock m_ThreadList
                    Dim cLogInfo As TaskLogStatus = Nothing
                    ' The first thread to set an id creates and registers the log; later threads
                    ' reuse the same TaskLogStatus, and every setting refreshes
                    ' LogTaskId_LastAccess.
                    If Not m_TaskLogs.TryGetValue(value, cLogInfo) Then
                        cLogInfo = New TaskLogStatus()
                        cLogInfo.cMELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")
                        cLogInfo.cMELRADEXLog.LogFileNamePrefix = value
                        m_TaskLogs.Add(value, cLogInfo)
                    End If
                    Status.cMELRADEXLog = cLogInfo.cMELRADEXLog
                    cLogInfo.LogTaskId_LastAccess = DateTime.UtcNow
                End SyncLock
            ElseIf Len(Status.LogTaskId) > 0 Then
                ' Only a thread that had a task id loses its log reference; clearing the id on a
                ' thread without one changes nothing.
                Status.cMELRADEXLog = Nothing
            End If

            ' Nothing is stored as "". Switching from one id to another replaces the log reference
            ' without releasing the previous task log.
            Status.LogTaskId = If(value, "") ' NOTE: this framework is for per thread usage. CAREFUL MANAGENT OF THIS LogId object is REQUIRED!
        End Set
    End Property
    ''' <summary>
    ''' Passes the calling thread's current task id to the LogTaskIdClose overload; this method does
    ''' not change the thread's own LogTaskId.
    ''' </summary>
    Public Sub LogTaskIdClose()
        Dim theseDetails As ThreadStatus = CurrentThreadStatus
        LogTaskIdClose(theseDetails.LogTaskId)
    End Sub

#End Region 'Per-thread data management

End Class

' Wraps one stored archive rule interval row and reads it back as a count of day, week, month or
' year groups, as a length in seconds, and as display text. The stored IntervalEnd seconds and the
' unit bits in Flags feed IntervalGroupType and IntervalEndNumGroups. IntervalEnd turns that count
' back into seconds, using the calendar for months and years. DisplayText and ToString combine
' these values with MaxVersions, and stored values above 50 years are treated as 50 years. The row
' is set once in the constructor and only read after that.
Imports SyncSQLDBLib
Imports System.Text
Imports MELRADEXStdEnumLib.MFTEnums

Namespace SyncFilesRoot
Public Class ArchiveRuleInterval : Implements IDisposable

#Region "Private/Friend Data"
  Private Const ModuleName As String = "ArchiveRuleInterval"
  ''' <summary>
  ''' Fixed lengths in seconds, used only to turn a stored IntervalEnd into a group count; a month
  ''' is taken as 30 days and a year as 365 days, with no calendar adjustment.
  ''' </summary>
  Friend Const Seconds1Week As Double = SecondsPerDay * 7
  Friend Const Seconds1Month As Double = SecondsPerDay * 30
  Friend Const Seconds1Year As Double = SecondsPerDay * 365
  ''' <summary>
  ''' Ceiling for stored intervals: any IntervalEnd above this is clamped to 50 years by
  ''' IntervalEndNumGroups and reported as Years by IntervalGroupType.
  ''' </summary>
  Private Const Seconds50Years As Double = SecondsPerDay * 365 * 50

  ''' <summary>
  ''' The database row that every property reads from; it is assigned only in the constructor.
  ''' </summary>
  Private m_RuleIntervalRow As SyncSQLDBLib.ArchiveRuleInterval
  ''' <summary>
  ''' Built lazily by IntervalUnitList on first read and kept for the life of the object.
  ''' </summary>
  Private _IntervalUnitList As List(Of IntervalUnit)

#End Region

#Region "Constructors"
  '----------------------------------------------------------------------
  Friend Sub New(RuleIntervalRow As SyncSQLDBLib.ArchiveRuleInterval)
    Dim EnterId As Integer

    Try
      EnterId = cMELRADEX.MELRADEXEnter("ArchiveRuleInterval.New")
      ' LockTables is held for the rest of the constructor and released in Finally. When
      ' ArchiveRuleSet.LoadRules already holds it on this thread, this nested wait returns at once
      ' because a Mutex can be re-entered by its owner, and the matching ReleaseMutex undoes only
      ' this wait.
      cSyncCommon.LockTables.WaitOne() 'suspend other threads until done

      m_RuleIntervalRow = RuleIntervalRow

      'To get value checked for consistency
      Dim NumGroups = IntervalEndNumGroups

    Catch ex As Exception
      ' Errors, such as a Nothing row, are reported here and not passed to the caller, so the
      ' object is still created.
      cSyncCommon.DebugNotify(ex)
    Finally
      cMELRADEX.MELRADEXExit(EnterId)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub
#End Region

#Region "Read-Only properties"

  '----------------------------------------------------------------------
  Public ReadOnly Property ArchiveRuleIntervalId As Guid
    Get
      ' Builds a new Guid from the row's stored id value on each read.
      Return New Guid(m_RuleIntervalRow.ArchiveRuleIntervalId)
    End Get
  End Property

  '----------------------------------------------------------------------
  Public ReadOnly Property IntervalEnd As Double
    Get
      ' Months and years are measured from the current UTC time, so the result moves with the
      ' calendar. For example, one month from 15 March is 31 days, or 2,678,400 seconds. Months
      ' are tested before Years, except that a Months row stored above 50 years counts as 50
      ' years, and Days or Weeks return the stored value.
      If (Flags And ArchiveRuleInterval_Flags.IG_Months) <> 0 AndAlso m_RuleIntervalRow.IntervalEnd <= Seconds50Years Then
        'Use number of months past, regardless of leap years or leap seconds
        Dim [When] = Date.UtcNow : [When] = [When].AddMonths(IntervalEndNumGroups)
        Return [When].Subtract(Date.UtcNow).TotalSeconds
      ElseIf (Flags And ArchiveRuleInterval_Flags.IG_Years) <> 0 OrElse (Flags And ArchiveRuleInterval_Flags.IG_Months) <> 0 Then
        Dim [When] = Date.UtcNow : [When] = [When].AddYears(IntervalEndNumGroups)
        Return [When].Subtract(Date.UtcNow).TotalSeconds
      Else
        Return m_RuleIntervalRow.IntervalEnd
      End If
    End Get
  End Property

  '----------------------------------------------------------------------
  Public ReadOnly Property MaxVersions As Integer
    Get
      Return m_RuleIntervalRow.MaxVersions
    End Get
  End Property

  '----------------------------------------------------------------------
  Public ReadOnly Property Flags As ArchiveRuleInterval_Flags
    Get
      ' Casts the row's raw flags value to the enum; any bits besides the unit bits are kept as
      ' they are.
      Return CType(m_RuleIntervalRow.Flags, ArchiveRuleInterval_Flags)
    End Get
  End Property

#End Region

#Region "Public Properties"

  '----------------------------------------------------------------------
  Public ReadOnly Property IntervalGroupType As ArchiveRuleInterval_Flags
    Get
      ' Stored values above 50 years count as Years. Otherwise the first matching bit wins, in the
      ' order Days, Weeks, Months, Years, and no unit bit
      ' means Days. IntervalEnd tests Months first, so a row with both Days and Months set counts
      ' in days here but in months there.
      If m_RuleIntervalRow.IntervalEnd > Seconds50Years Then
        Return ArchiveRuleInterval_Flags.IG_Years
      ElseIf (Flags And ArchiveRuleInterval_Flags.IG_Days) <> 0 Then
        Return ArchiveRuleInterval_Flags.IG_Days
      ElseIf (Flags And ArchiveRuleInterval_Flags.IG_Weeks) <> 0 Then
        Return ArchiveRuleInterval_Flags.IG_Weeks
      ElseIf (Flags And ArchiveRuleInterval_Flags.IG_Months) <> 0 Then
        Return ArchiveRuleInterval_Flags.IG_Months
      ElseIf (Flags And ArchiveRuleInterval_Flags.IG_Years) <> 0 Then
        Return ArchiveRuleInterval_Flags.IG_Years
      Else
        Return ArchiveRuleInterval_Flags.IG_Days
      End If
    End Get
  End Property

  '----------------------------------------------------------------------
  Public ReadOnly Property IntervalEndNumGroups As Integer
    Get
      ' Divides the stored seconds by the fixed length of the first unit bit found, in the same
      ' order as IntervalGroupType, and rounds with CInt, which sends halves to the even number.
      ' For example, 21 × SecondsPerDay with IG_Weeks gives 21 / 7 = 3, and 45 × SecondsPerDay
      ' with IG_Months gives 1.5, which rounds to 2.
      Dim IvlEnd As Double = m_RuleIntervalRow.IntervalEnd
      Dim IvlFlags = Flags
      ' Anything longer than 50 years becomes exactly 50 years in Years units, which gives a count
      ' of 50. No count can exceed 18,250 (50 years of days), so the conversion to Integer stays
      ' in range.
      If m_RuleIntervalRow.IntervalEnd > Seconds50Years Then
        IvlEnd = Seconds50Years
        IvlFlags = ArchiveRuleInterval_Flags.IG_Years
      End If

      If (IvlFlags And ArchiveRuleInterval_Flags.IG_Days) <> 0 Then
        Return CInt(IvlEnd / SecondsPerDay)
      ElseIf (IvlFlags And ArchiveRuleInterval_Flags.IG_Weeks) <> 0 Then
        Return CInt(IvlEnd / Seconds1Week)
      ElseIf (IvlFlags And ArchiveRuleInterval_Flags.IG_Months) <> 0 Then
        Return CInt(IvlEnd / Seconds1Month)
      ElseIf (IvlFlags And ArchiveRuleInterval_Flags.IG_Years) <> 0 Then
        Return CInt(IvlEnd / Seconds1Year)
      Else
        Return CInt(IvlEnd / SecondsPerDay)
      End If
    End Get
  End Property

#End Region

#Region "General Properties"

  '----------------------------------------------------------------------
  Public Class IntervalUnit
    ''' <summary>
    ''' One choice in the unit list, pairing the text shown with the flag bit that choice stands
    ''' for; ToString returns the name, so the object prints as its name.
    ''' </summary>
    Public ReadOnly Property IntervalUnitName As String
    Public ReadOnly Property IntervalFlags As ArchiveRuleInterval_Flags
    Public Overrides Function ToString() As String
      Return IntervalUnitName
    End Function

    Public Sub New(UnitName As String, Flags As ArchiveRuleInterval_Flags)
      IntervalUnitName = UnitName
      IntervalFlags = Flags
    End Sub
  End Class


  '----------------------------------------------------------------------
  Public Property IntervalUnitList As List(Of IntervalUnit)
    Get
      ' Built on first read with four entries in the fixed order Days, Weeks, Months, Years. Two
      ' names come from the message table and two are literal text, and the setter ignores any
      ' value assigned.
      If _IntervalUnitList Is Nothing Then
        _IntervalUnitList = New List(Of IntervalUnit)
        With _IntervalUnitList
          .Add(New IntervalUnit("Days", ArchiveRuleInterval_Flags.IG_Days)) '"Days" left in English on purpose
          .Add(New IntervalUnit(MELRADEX_Msg(2429), ArchiveRuleInterval_Flags.IG_Weeks))
          .Add(New IntervalUnit("Months", ArchiveRuleInterval_Flags.IG_Months))
          .Add(New IntervalUnit(MELRADEX_Msg(2411), ArchiveRuleInterval_Flags.IG_Years))
        End With
      End If

      Return _IntervalUnitList
    End Get
    Set(value As List(Of IntervalUnit))
      'Not used
    End Set
  End Property

  '----------------------------------------------------------------------
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Passes False, so the finalize log message in Dispose(FromFinalize) is never written on this
    ' path; the class holds nothing else to release.
    Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub

  '----------------------------------------------------------------------
  Protected Overridable Sub Dispose(FromFinalize As Boolean)
    If FromFinalize AndAlso IsMELRADEXCommonInitialized Then cMELRADEX.cMELRADEXLog.InsertMsg("ArchiveRuleInterval.Finalize called", True)
  End Sub

  '----------------------------------------------------------------------
  Public ReadOnly Property DisplayText As String
    Get
      Dim Value As String
      ' A count of exactly 1 selects the single-unit message. Any other count, including 0, fills
      ' the count into a format message: 3 groups of IG_Weeks formats message 4588 with 3.
      If IntervalEndNumGroups = 1 Then
        'single interval
        Select Case IntervalGroupType
          Case ArchiveRuleInterval_Flags.IG_Days
            Value = MELRADEX_Msg(4583) 'days
          Case ArchiveRuleInterval_Flags.IG_Weeks
            Value = MELRADEX_Msg(4584) 'weeks
          Case ArchiveRuleInterval_Flags.IG_Months
            Value = MELRADEX_Msg(4585) 'months
          Case ArchiveRuleInterval_Flags.IG_Years
            Value = MELRADEX_Msg(4586) 'years
          Case Else
            Value = MELRADEX_Msg(4583) 'days
        End Select
      Else
        'Multiple intervals
        Select Case IntervalGroupType
          Case ArchiveRuleInterval_Flags.IG_Days
            Value = String.Format(MELRADEX_Msg(4587), IntervalEndNumGroups) 'daily
          Case ArchiveRuleInterval_Flags.IG_Weeks
            Value = String.Format(MELRADEX_Msg(4588), IntervalEndNumGroups) 'weekly
          Case ArchiveRuleInterval_Flags.IG_Months
            Value = String.Format(MELRADEX_Msg(4589), IntervalEndNumGroups) 'monthly
          Case ArchiveRuleInterval_Flags.IG_Years
            Value = String.Format(MELRADEX_Msg(4590), IntervalEndNumGroups) 'yearly
          Case Else
            Value = String.Format(MELRADEX_Msg(4587), IntervalEndNumGroups) 'daily
        End Select
      End If
      ' The versions part is appended after the unit part. Exactly one version uses a fixed
      ' message, and any other MaxVersions value is formatted into message 4591.
      If MaxVersions = 1 Then
        Value += MELRADEX_Msg(5065)
      Else
        Value += String.Format(MELRADEX_Msg(4591), MaxVersions)
      End If
      Return Value
    End Get
  End Property

#End Region

#Region "ToString"

  '----------------------------------------------------------------------
  Public Overrides Function ToString() As String
    Dim Trace As New StringBuilder(2048)
    Trace.Append("ArchiveRuleInterval ")

    Trace.AppendFormat("ArchiveRuleId={0}", m_RuleIntervalRow.ArchiveRuleId.ToString)
    Trace.AppendFormat(", ArchiveRuleIntervalId={0}", m_RuleIntervalRow.ArchiveRuleIntervalId.ToString)
    Trace.AppendFormat(", Flags={0}", Flags.ToString)
    Trace.Append(ControlChars.NewLine)
    ' IntervalEnd is computed at call time, so for month or year rows two calls can print
    ' different seconds.
    Trace.AppendFormat("IntervalEnd={0}", IntervalEnd)
    Trace.AppendFormat(", MaxVersions={0}", MaxVersions)
    Trace.AppendFormat(", IntervalEndNumGroups={0}", IntervalEndNumGroups)
    Trace.AppendFormat(", IntervalGroupType={0}", IntervalGroupType)

    Return Trace.ToString
  End Function

#End Region

End Class
End Namespace

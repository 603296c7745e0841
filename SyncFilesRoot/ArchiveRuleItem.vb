' Holds one archive rule row together with its intervals, which are loaded when the object is
' built. The constructor uses a context supplied by the caller to query the interval rows whose
' ArchiveRuleId matches the rule. It wraps each row in an ArchiveRuleInterval and logs the result,
' while the other properties read straight from the rule row. Dispose disposes every interval and
' empties the list, and repeat calls do nothing.
Imports SyncSQLDBLib
Imports System.Text
Imports WelreRix.EntityHelper

Namespace SyncFilesRoot
Public Class ArchiveRuleItem : Implements IDisposable

#Region "Private Data"
  Private Const ModuleName As String = "ArchiveRuleItem"
  ''' <summary>
  ''' Created before the query runs, so Intervals is never Nothing; the list stays empty if loading
  ''' fails.
  ''' </summary>
  Private m_Intervals As List(Of ArchiveRuleInterval)
  Private m_ArchiveRuleRow As ArchiveRule
#End Region

#Region "Public Properties"

  '----------------------------------------------------------------------
  Public ReadOnly Property Intervals As List(Of ArchiveRuleInterval)
    Get
      Return m_Intervals
    End Get
  End Property

#End Region


#Region "Constructor/Destructor"
  '----------------------------------------------------------------------
  Friend Sub New(ByVal RuleRow As ArchiveRule, ByVal EntitiesContext As SureSyncEntities)
    Dim EnterId As Integer

    m_Intervals = New List(Of ArchiveRuleInterval)

    Try
      EnterId = cMELRADEX.MELRADEXEnter("ArchiveRuleItem.New")

      m_ArchiveRuleRow = RuleRow

      ' AsNoTracking returns rows the context does not track, so the interval wrappers keep
      ' working after the caller disposes the context. The context belongs to the caller and is
      ' not disposed here.
      Dim Intervals = ExecuteLinqQuery(Function() (From r In EntitiesContext.ArchiveRuleIntervals.AsNoTracking
                                                   Where r.ArchiveRuleId = m_ArchiveRuleRow.ArchiveRuleId
                                                  Select r).ToList, "RelationJobsRow")
      ' Each ArchiveRuleInterval constructor takes LockTables for its own body, so building the
      ' list waits for any other thread that holds it.
      For Each I In Intervals
        Dim N As New ArchiveRuleInterval(I)
        m_Intervals.Add(N)
      Next

      ' ToString walks every interval, so it is built only when logging is on.
      If cMELRADEX.cMELRADEXLog.LogIsActive = True Then cMELRADEX.cMELRADEXLog.InsertMsg(Me.ToString)
    Catch ex As Exception
      ' Failures are reported and swallowed, and the caller gets an item holding whatever
      ' intervals were added before the error.
      cSyncCommon.DebugNotify(ex)
    Finally
      cMELRADEX.MELRADEXExit(EnterId)
    End Try
  End Sub

#End Region

#Region "ReadOnly MemberVariables"
  '----------------------------------------------------------------------
  Public ReadOnly Property ArchiveRuleId As Guid
    Get
      Return m_ArchiveRuleRow.ArchiveRuleId
    End Get
  End Property

  Public ReadOnly Property RecentVersions As Integer
    Get
      Return m_ArchiveRuleRow.RecentVersions
    End Get
  End Property

  Public ReadOnly Property ArchiveRuleName As String
    Get
      Return m_ArchiveRuleRow.ArchiveRuleName
    End Get
  End Property

  Public ReadOnly Property ArchiveRetention As Double
    Get
      Return m_ArchiveRuleRow.ArchiveRetention
    End Get
  End Property
  Public ReadOnly Property ArchiveRetentionDays As Integer
    Get
      ' Gives whole days, rounded by CInt with halves going to the even number: 45.5 days of
      ' seconds gives 46, and 44.5 gives 44.
      Return CInt(m_ArchiveRuleRow.ArchiveRetention / SecondsPerDay) 'end of interval in days
    End Get
  End Property
#End Region

#Region "Methods"

  '----------------------------------------------------------------------
  Private Function GetIntervalByKey(ArchiveRuleIntervalId As Guid) As ArchiveRuleInterval
    'Find Archive rule Interval
    Dim Value As ArchiveRuleInterval = Nothing
    ' Linear scan that returns the first match, or Nothing when no interval has that id.
    For Each Lst In m_Intervals
      If Lst.ArchiveRuleIntervalId = ArchiveRuleIntervalId Then
        Value = Lst
        Exit For
      End If
    Next
    Return Value
  End Function

  '----------------------------------------------------------------------
  Public Overrides Function ToString() As String
    Dim Trace As New StringBuilder(2048)
    Trace.Append("ArchiveRuleItem ")

    Trace.AppendFormat("ArchiveRuleId={0}", m_ArchiveRuleRow.ArchiveRuleId)
    Trace.AppendFormat(", ArchiveRuleName={0}", m_ArchiveRuleRow.ArchiveRuleName)
    Trace.AppendFormat(", Flags={0}", m_ArchiveRuleRow.Flags)
    Trace.Append(ControlChars.NewLine)
    Trace.AppendFormat("RecentVersions={0}", m_ArchiveRuleRow.RecentVersions)
    Trace.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", m_ArchiveRuleRow.AlterDate)
    Trace.AppendFormat(", AlterUser={0}", m_ArchiveRuleRow.AlterUser)
    Trace.Append(ControlChars.NewLine)

    For Each Entry In m_Intervals
      ' Nothing entries are skipped so that one missing entry does not stop the trace.
      If Not Entry Is Nothing Then
        Trace.Append(ControlChars.NewLine)
        Trace.Append(Entry.ToString)
        Trace.Append(ControlChars.NewLine)
      End If
    Next

    Return Trace.ToString
  End Function

#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  Protected Overridable Sub Dispose(disposing As Boolean)
    Dim EnterId As Integer
    ' disposedValue makes second and later calls do nothing, whatever the argument.
    If Not Me.disposedValue Then
      If disposing Then
        Try
          EnterId = cMELRADEX.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

          For Each Entry In m_Intervals
            ' Each interval is disposed before the list is cleared. If one throws, the error is
            ' reported and disposedValue is still set afterwards.
            Entry.Dispose()
          Next
          m_Intervals.Clear()

        Catch ex As Exception
          MELRADEX_AssertNotify(ex)
        Finally
          cMELRADEX.MELRADEXExit(EnterId)
        End Try
      End If

      Me.disposedValue = True
    End If
  End Sub


  '----------------------------------------------------------------------
  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


End Class
End Namespace

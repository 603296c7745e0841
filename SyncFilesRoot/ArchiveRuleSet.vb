' Loads every archive rule, sorted by name, into memory when constructed and offers lookup by rule
' id. LoadRules opens one read-committed context and builds an ArchiveRuleItem for each rule,
' which loads its own intervals through that same context. It then drops rules that ended up with
' no intervals, and all of this runs while LockTables is held. Dispose disposes each rule item,
' which in turn disposes its intervals.
Imports SyncSQLDBLib
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity
Imports WelreRix.EntityHelper

Namespace SyncFilesRoot
Public Class ArchiveRuleSet : Implements IDisposable

#Region "Private Data"
  Private Const ModuleName As String = "ArchiveRuleSet"

  ''' <summary>
  ''' Initialised at declaration, so ArchiveRules is never Nothing even if loading fails.
  ''' </summary>
  Private m_Rules As New List(Of ArchiveRuleItem)

#End Region

#Region "Public Properties"

  '----------------------------------------------------------------------
  Public ReadOnly Property ArchiveRules As List(Of ArchiveRuleItem)
    Get
      Return m_Rules
    End Get
  End Property

#End Region

#Region "Methods"

  '----------------------------------------------------------------------
  Private Sub LoadRules()
    Dim EnterId As Integer

    Try
      EnterId = cMELRADEX.MELRADEXEnter("ArchiveRuleSet.LoadRules")
      ' Held until Finally. The ArchiveRuleInterval constructors called below wait on the same
      ' Mutex, which succeeds because this thread already owns it.
      cSyncCommon.LockTables.WaitOne() 'suspend other threads until done
      ' The Using block disposes the context after all items are built; the items keep untracked
      ' rows and do not need the context afterwards.
      Using EntitiesContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        Dim RuleList = ExecuteLinqQuery(Function() (From r In EntitiesContext.ArchiveRules.AsNoTracking
                                                    Order By r.ArchiveRuleName Ascending
                                                    Select r).ToList, "ArchiveRulesList")

        For Each AR In RuleList
          Dim ARI As New ArchiveRuleItem(AR, EntitiesContext)
          m_Rules.Add(ARI)
        Next

        'Trim empty rules (should not happen)
        For i = m_Rules.Count - 1 To 0 Step -1
          ' Walks backwards so RemoveAt does not shift indexes still to be visited, and each
          ' removed item is disposed first.
          If m_Rules(i).Intervals.Count = 0 Then
            m_Rules(i).Dispose()
            m_Rules.RemoveAt(i)
          End If
        Next
      End Using

    Catch ex As Exception
      ' Errors are reported, not thrown, so the constructor finishes with whatever rules were
      ' added.
      cSyncCommon.DebugNotify(ex)
    Finally
      cMELRADEX.MELRADEXExit(EnterId)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub

#End Region

#Region "Indexer"
  Default Public ReadOnly Property Item(ArchiveRuleId As Guid) As ArchiveRuleItem
    Get
      Dim Rule As ArchiveRuleItem = Nothing
      ' Linear scan that returns Nothing, not an exception, when no rule has that id.
      For Each AR In m_Rules
        If AR.ArchiveRuleId = ArchiveRuleId Then
          Rule = AR
          Exit For
        End If
      Next

      Return Rule
    End Get
  End Property
#End Region

#Region "Constructor/Destructor"
  '----------------------------------------------------------------------
  Public Sub New()
    LoadRules()
  End Sub
#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  Protected Overridable Sub Dispose(disposing As Boolean)
    Dim EnterId As Integer
    ' Once disposedValue is set, repeat calls do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        Try
          EnterId = cMELRADEX.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

          'Clean up
          For Each AR In m_Rules
            AR.Dispose()
          Next
          m_Rules.Clear()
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
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


End Class
End Namespace

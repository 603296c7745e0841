' Keeps the priority definitions from the database in memory and serves their fields by list
' position. Initialize holds the shared table lock while it loads the rows ordered by PriorityId,
' replaces unusable load and delay values, and then puts a default entry at index 0. That entry is
' swapped for the database row named by the DefaultPriorityId control value when one matches.
' Callers turn an id into a position with IdToIndex and pass that position to the read-only
' properties, and Initialize must run before any of them is read.
Imports System.Threading
Imports SPIStdBaseLib.modMaskFuncs
Imports WelreRix
Imports SyncCommonLib


Namespace SyncFilesRoot

''' <summary>
''' contains a list of the current priority definitions
''' </summary>
Friend Class PriorityDefinitions
   Private Const ModuleName As String = "PriorityDefinitions"
   ''' <summary>
   ''' One priority record, filled field by field from a database row or from the built-in default
   ''' values.
   ''' </summary>
   Private Class TPriorityDefs

      Public PriorityID As Integer
      Public PriorityName As String
      Public MaxNetLoad As Byte
      Public EventDelay As Double
      Public TaskPriority As ThreadPriority
      Public NumThreads As Integer
      Public PeakBandwidth As Integer
      Public AlterDate As Date
      Public AlterUser As String
      Public Flags As Integer
      Public PriorityMaxBlockSize As Integer

      Public Sub New()

      End Sub

      Public Overrides Function ToString() As String
         Return String.Format("TPriorityDefs PriorityID={0}, PriorityName={1}, MaxNetLoad={2}, EventDelay={3:n0}secs, TaskPriority={4}",
                              PriorityID, PriorityName, MaxNetLoad, EventDelay, TaskPriority.ToString()) & vbCrLf &
                String.Format("NumThreads={0:n0}, PeakBandwidth={1:n0}, PriorityMaxBlockSize={2:n0}", NumThreads, PeakBandwidth, PriorityMaxBlockSize)
      End Function

   End Class
   Private m_PriorityDefs As List(Of TPriorityDefs)

   Public Sub New()
      m_PriorityDefs = New List(Of TPriorityDefs)
   End Sub

   ''' <summary>
   ''' Default property that returns a two-line summary of the record for logging; an index outside
   ''' the list throws.
   ''' </summary>
   Default Friend ReadOnly Property Display(Index As Integer) As String
      Get
         Return m_PriorityDefs(Index).ToString
      End Get
   End Property

   Friend Sub Initialize()
      Dim lEnter As Integer
      Dim lDefaultPriorityId As Integer
      Dim lIndex As Integer
      Const cFn As String = "PriorityDefinitions.Initialize"

      Try
         ' The exit handle from SPIEnter is handed back to SPIExit in Finally, so the exit is
         ' recorded on both success and error.
         lEnter = cSPI.SPIEnter(cFn)

         'lock tables while initializing
         cSyncCommon.LockTables.WaitOne()
         'Read in the Priority Definitions
         lDefaultPriorityId = cSyncDBAccess.ControlValueGet("DefaultPriorityId", 0)
         Using lt = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
            Dim lPriorityDefinitions = EntityHelper.ExecuteLinqQuery(Function() (From prd In lt.PriorityDefinitions.AsNoTracking
                                                                                 Order By prd.PriorityId
                                                                                 Select prd).ToList, "PriorityDefList")
            For Each lrow In lPriorityDefinitions
               Dim lrec = New TPriorityDefs
               m_PriorityDefs.Add(lrec)
               With lrec
                  .PriorityID = lrow.PriorityId
                  .PriorityName = lrow.PriorityName
                  .MaxNetLoad = lrow.MaxNetLoad
                  ' A stored MaxNetLoad of zero counts as unset and becomes 100.
                  If .MaxNetLoad = 0 Then
                     .MaxNetLoad = 100
                  End If
                  .EventDelay = lrow.EventDelay
                  ' Delays below one second are raised to one, so 0.5 becomes 1 and a negative
                  ' value also becomes 1.
                  If .EventDelay < 1 Then .EventDelay = 1
                  .TaskPriority = lrow.TaskPriority
                  .NumThreads = lrow.NumThreads
                  .PeakBandwidth = lrow.PeakBandwidth
                  .PriorityMaxBlockSize = lrow.MaxBlockSize
                  .AlterDate = lrow.AlterDate
                  .AlterUser = lrow.AlterUser
                  .Flags = lrow.Flags
               End With
            Next lrow
            'always insert an entry at the beginning of the list that
            ' contains the values of the system DefaultPriority in 
            ' the system settings.
            Dim lFirstrec As New TPriorityDefs 'Index=0
            ' Inserting at 0 moves every loaded row up by one, so database rows start at index 1.
            m_PriorityDefs.Insert(0, lFirstrec)
            With lFirstrec
               .PriorityID = 0
               .PriorityName = "(Default)"
               .MaxNetLoad = 100
               .PriorityMaxBlockSize = 0
               .PeakBandwidth = 0
               .EventDelay = 5
               .TaskPriority = ThreadPriority.Normal
               .NumThreads = 0
               .Flags = 0
            End With

            ' With rows 3, 5 and 7 and a DefaultPriorityId of 5, the list is [Default, 3, 5, 7]
            ' and IdToIndex returns 2. Slot 0 then refers to the same record as slot 2, so Id(0)
            ' returns 5. A default id with no matching row returns 0, and the built-in entry stays
            ' in place.
            lIndex = IdToIndex(lDefaultPriorityId)
            If lIndex > 0 Then
               m_PriorityDefs(0) = m_PriorityDefs(lIndex)
            End If
         End Using
      Catch ex As Exception
         ' Errors are reported and then rethrown, so callers do not go on with a partial list.
         AssertDebugNotify(ex)
         Throw
      Finally
         cSPI.SPIExit(lEnter)
         ' The lock is given back even when loading throws, so other users of the tables are not
         ' left waiting.
         cSyncCommon.LockTables.ReleaseMutex()
      End Try
   End Sub

   ''' <summary>
   ''' A linear scan that returns the first matching position. An unknown id returns 0, the same as
   ''' a match at index 0, so unknown priorities fall back to the default entry.
   ''' </summary>
   Public Function IdToIndex(PriorityID As Integer) As Integer
      For lIndex = 0 To m_PriorityDefs.Count - 1
         If m_PriorityDefs(lIndex).PriorityID = PriorityID Then
            Return lIndex
         End If
      Next
      Return 0
   End Function

   ''' <summary>
   ''' These getters read the record at the given position without checking it, so callers should
   ''' use an index from IdToIndex.
   ''' </summary>
   Public ReadOnly Property Id(Index As Integer) As Integer
      Get
         Return m_PriorityDefs(Index).PriorityID
      End Get
   End Property

   Public ReadOnly Property Name(Index As Integer) As String
      Get
         Return m_PriorityDefs(Index).PriorityName
      End Get
   End Property

   Public ReadOnly Property MaxNetLoad(Index As Integer) As Byte
      Get
         Return m_PriorityDefs(Index).MaxNetLoad
      End Get
   End Property

   Public ReadOnly Property EventDelay(Index As Integer) As Double
      Get
         Return m_PriorityDefs(Index).EventDelay
      End Get

   End Property
   Public ReadOnly Property TaskPriority(Index As Integer) As ThreadPriority
      Get
         Return m_PriorityDefs(Index).TaskPriority
      End Get
   End Property

   Public ReadOnly Property NumThreads(Index As Integer) As Integer
      Get
         Return m_PriorityDefs(Index).NumThreads
      End Get
   End Property

   Public ReadOnly Property Flags(Index As Integer) As Integer
      Get
         Return m_PriorityDefs(Index).Flags
      End Get
   End Property

   Public ReadOnly Property PriorityMaxBlockSize(Index As Integer) As Integer
      Get
         Return m_PriorityDefs(Index).PriorityMaxBlockSize
      End Get
   End Property

   Public ReadOnly Property PeakBandwidth(Index As Integer) As Integer
      Get
         Return m_PriorityDefs(Index).PeakBandwidth
      End Get
   End Property


End Class

End Namespace

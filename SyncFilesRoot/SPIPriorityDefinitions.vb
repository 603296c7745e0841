' Loads the priority definitions table into an in-memory array and exposes each stored value
' through read-only properties indexed by array slot. Initialize must run before anything else: it
' fills the table, copies each row into slots 1 to N with floors applied, and then sets up slot 0
' as the default priority. IdToIndex and NameToIndex turn a priority ID or name into a slot
' number. They return 0, the default slot, when nothing matches, so their result can go straight
' into any property.
Option Strict On
Option Explicit On

Imports SyncDBLib.DBTables
Imports SyncAsyncMsgsLib.SPIMsgManager
Imports SyncCommonLib
Imports SyncDBLib
Imports SPICommonLib
Imports SyncCommonLib.SyncCommon

Namespace SyncFilesRoot

''' <summary>
''' Every accessor reads m_PriorityDefs directly, so before Initialize has run the array is Nothing
''' and any access throws.
''' </summary>
Friend Class SPIPriorityDefinitions
    Private Const ModuleName As String = "SPIPriorityDefinitions"

    ''' <summary>
    ''' Holds one priority row: scheduling values, QOS settings and audit fields. Slot 0 may also
    ''' hold a built-in default.
    ''' </summary>
    Private Class TPriorityDefs
        Public PriorityID As Integer
        Public PriorityName As String
        Public MaxNetLoad As Byte
        Public EventDelay As Double     ' Used to cause Scheduler delay
        Public TaskPriority As System.Threading.ThreadPriority
        Public NumThreads As Integer

        Public UseQOS As Boolean
        Public DelayVariation As Integer
        Public Latency As Integer
        Public MaxSduSize As Integer
        Public MinPolicedSize As Integer
        Public PeakBandwidth As Integer
        Public ServiceType As Integer
        Public TokenRate As Integer
        Public TokenBucketSize As Integer

        Public LastAlterDate As Date
        Public LastAlterUser As String
        Public Flags As Integer

        Public Overrides Function ToString() As String

            ' Placeholders 0 to 7 match the arguments below in order. The Blocksize label shows
            ' MaxSduSize.
            ToString = "TPriorityDefs PriorityID={0}, PriorityName={1}, MaxNetLoad={2}, EventDelay={3}secs, TaskPriority={4}" & vbCrLf & _
                    "NumThreads={5}, PeakBandwidth={6}, Blocksize={7}"
            ' TaskPriority is formatted through System.Enum so its name, such as Normal, appears
            ' rather than its number.
            ToString = String.Format(ToString, PriorityID, PriorityName, MaxNetLoad, EventDelay, CType(TaskPriority, System.Enum).ToString, _
                    NumThreads, PeakBandwidth, MaxSduSize)

        End Function


    End Class

    'PRIVATE VARIABLES
    Private m_PriorityDefs() As TPriorityDefs

    'INDEXER Parameter
    Friend Default ReadOnly Property Display(ByVal Index As Integer) As String
        Get
            ' Default indexer, so instance(i) returns the display text for slot i. Index 0 is the
            ' default priority, and an index above the upper bound throws.
            Display = m_PriorityDefs(Index).ToString
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the whole array from the database. DefaultPriorityId is read from the control table
    ''' with 0 as the fallback, and it decides what slot 0 ends up holding.
    ''' </summary>
    Friend Sub Initialize()
        Dim DefaultPriorityID As Integer
        Dim PriorityDefRow As PriorityDefinitionsRow

        Dim i As Integer
        Dim SPIRoutineKey As Integer

        Try
            'DO NOT change to SPI routine!  Would create an infinite loop
            SPIRoutineKey = cSPI.SPI_RoutinePush("SPIPriorityDefinitions.Initialize", LOG_LEV_MAJOR)

            'Initialize Data
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions)


            'Get most current data into our dataset, so that we can get at it!!
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions)

            'Get Default priority from the control table
            DefaultPriorityID = cSyncCommon.SyncControlValueGet("DefaultPriorityId", 0)

            'Build tables from config DB - use one more so that we can shift all columns up...
            ReDim m_PriorityDefs(cSyncDBAccess.Tables.PriorityDefinitions.Rows.Count)

            ' i starts at 0 and is incremented first, so rows fill slots 1 to Count. ReDim to
            ' Rows.Count leaves slot 0 free. For example, 3 rows give an array with bounds 0 to 3.
            For Each PriorityDefRow In cSyncDBAccess.Tables.PriorityDefinitions.Rows
                i = i + 1
                m_PriorityDefs(i) = New TPriorityDefs
                With m_PriorityDefs(i)
                    .PriorityID = PriorityDefRow.PriorityId
                    .PriorityName = PriorityDefRow.PriorityName

                    .MaxNetLoad = PriorityDefRow.MaxNetLoad
                    ' A stored MaxNetLoad of 0 is treated as the full value of 100.
                    If .MaxNetLoad = 0 Then .MaxNetLoad = 100

                    .EventDelay = PriorityDefRow.EventDelay
                    ' EventDelay is floored at 5. A stored 2 becomes 5, while 30 is kept.
                    If .EventDelay < 5 Then .EventDelay = 5
                    ' The stored integer is cast straight to ThreadPriority with no range check.
                    .TaskPriority = CType(PriorityDefRow.TaskPriority, System.Threading.ThreadPriority)
                    .NumThreads = PriorityDefRow.NumThreads

                    .UseQOS = PriorityDefRow.UseQOS
                    .DelayVariation = PriorityDefRow.DelayVariation
                    .Latency = PriorityDefRow.Latency
                    .MaxSduSize = PriorityDefRow.MaxSduSize
                    .MinPolicedSize = PriorityDefRow.MinPolicedSize
                    .PeakBandwidth = PriorityDefRow.PeakBandwidth
                    .ServiceType = PriorityDefRow.ServiceType
                    .TokenRate = PriorityDefRow.TokenRate
                    .TokenBucketSize = PriorityDefRow.TokenBucketSize

                    .LastAlterDate = PriorityDefRow.LastAlterDate
                    .LastAlterUser = PriorityDefRow.LastAlterUser
                    .Flags = PriorityDefRow.Flags
                End With

            Next

            'We want ZERO record to hold the current default priority defaults...
            m_PriorityDefs(0) = New TPriorityDefs

            ' Built-in fallback values for slot 0. They are used only when DefaultPriorityId
            ' matches no row.
            With m_PriorityDefs(0)
                .PriorityID = 0
                .PriorityName = SPI_Msg(MSG_PRIORITY_DEFAULT)
                .MaxNetLoad = 100
                .MaxSduSize = 0
                .PeakBandwidth = 0
                .EventDelay = 60
                .TaskPriority = Threading.ThreadPriority.Normal
                .NumThreads = 4
                .Flags = 0
            End With

            'Determine Default Priority
            'Priority 0 contains the default information (above)
            'Priority 1 contains the highest priority, 2=medium, 3=low

            'i will contain the INDEX of the default priority at this point in the code
            i = IdToIndex(DefaultPriorityID)

            'Valid priority index is 1 through N
            If i > 0 AndAlso i <= UBound(m_PriorityDefs) Then
                ' This assigns the object reference, so slot 0 and slot i then share one
                ' TPriorityDefs instance rather than holding separate copies.
                m_PriorityDefs(0) = m_PriorityDefs(i)     'copy default priority
            End If

        Catch ex As Exception
            ' The exception is reported and then swallowed. If a row fails partway through the
            ' loop, the later slots and slot 0 are never assigned and stay Nothing.
            AssertDebugNotify(ex)
        End Try

        ' This sits outside the Try, and every exception is caught, so the routine push is always
        ' matched by this pop.
        cSPI.SPI_RoutinePop(SPIRoutineKey)
    End Sub
    'Return index to 1 based array
    Public Function IdToIndex(ByVal PriorityID As Integer) As Integer
        ' The function name itself is the loop variable, so Exit Function returns the current
        ' slot. With duplicate IDs the lowest slot wins. Slot 0 is skipped on purpose because it
        ' only mirrors a real row.
        For IdToIndex = 1 To UBound(m_PriorityDefs)
            If m_PriorityDefs(IdToIndex).PriorityID = PriorityID Then Exit Function
        Next
        ' Needed because a loop that finds no match leaves the variable at UBound + 1. Returning 0
        ' points the caller at the default slot instead.
        IdToIndex = 0
    End Function
    'Return Index to 1 based array
    Public Function NameToIndex(ByVal Name As String) As Integer
        For NameToIndex = 1 To UBound(m_PriorityDefs)
            ' vbTextCompare makes the match case-insensitive, so "high" matches a row named
            ' "High". As with IDs, the first match from slot 1 upward is returned.
            If StrComp(m_PriorityDefs(NameToIndex).PriorityName, Name, vbTextCompare) = 0 Then Exit Function
        Next
        ' No match falls back to slot 0, the default priority.
        NameToIndex = 0
    End Function

    'Return values based upon ARRAY index (1 to ?)
    Public ReadOnly Property Id(ByVal Index As Integer) As Integer
        Get
            ' Every property below takes an array slot, not a priority ID. Convert an ID with
            ' IdToIndex before calling them.
            Id = m_PriorityDefs(Index).PriorityID
        End Get
    End Property
    Public ReadOnly Property Name(ByVal Index As Integer) As String
        Get
            Name = m_PriorityDefs(Index).PriorityName
        End Get
    End Property
    ''' <summary>
    ''' Never 0 for rows loaded from the table, because Initialize turns 0 into 100.
    ''' </summary>
    Public ReadOnly Property MaxNetLoad(ByVal Index As Integer) As Byte
        Get
            MaxNetLoad = m_PriorityDefs(Index).MaxNetLoad
        End Get
    End Property
    ''' <summary>
    ''' At least 5 for loaded rows, because of the floor in Initialize. The built-in default slot
    ''' uses 60.
    ''' </summary>
    Public ReadOnly Property EventDelay(ByVal Index As Integer) As Double
        Get
            EventDelay = m_PriorityDefs(Index).EventDelay
        End Get
    End Property
    Public ReadOnly Property TaskPriority(ByVal Index As Integer) As System.Threading.ThreadPriority
        Get
            TaskPriority = m_PriorityDefs(Index).TaskPriority
        End Get
    End Property
    Public ReadOnly Property NumThreads(ByVal Index As Integer) As Integer
        Get
            NumThreads = m_PriorityDefs(Index).NumThreads
        End Get
    End Property
    Public ReadOnly Property Flags(ByVal Index As Integer) As Integer
        Get
            Flags = m_PriorityDefs(Index).Flags
        End Get
    End Property
    Public ReadOnly Property UseQOS(ByVal Index As Integer) As Boolean
        Get
            UseQOS = m_PriorityDefs(Index).UseQOS
        End Get
    End Property
    Public ReadOnly Property DelayVariation(ByVal Index As Integer) As Integer
        Get
            DelayVariation = m_PriorityDefs(Index).DelayVariation
        End Get
    End Property
    Public ReadOnly Property Latency(ByVal Index As Integer) As Integer
        Get
            Latency = m_PriorityDefs(Index).Latency
        End Get
    End Property
    ''' <summary>
    ''' The default slot built in Initialize sets this to 0. ToString labels this value Blocksize.
    ''' </summary>
    Public ReadOnly Property MaxSduSize(ByVal Index As Integer) As Integer
        Get
            MaxSduSize = m_PriorityDefs(Index).MaxSduSize
        End Get
    End Property
    Public ReadOnly Property MinPolicedSize(ByVal Index As Integer) As Integer
        Get
            MinPolicedSize = m_PriorityDefs(Index).MinPolicedSize
        End Get
    End Property
    ''' <summary>
    ''' The default slot built in Initialize sets this to 0.
    ''' </summary>
    Public ReadOnly Property PeakBandwidth(ByVal Index As Integer) As Integer
        Get
            PeakBandwidth = m_PriorityDefs(Index).PeakBandwidth
        End Get
    End Property
    Public ReadOnly Property ServiceType(ByVal Index As Integer) As Integer
        Get
            ServiceType = m_PriorityDefs(Index).ServiceType
        End Get
    End Property
    Public ReadOnly Property TokenRate(ByVal Index As Integer) As Integer
        Get
            TokenRate = m_PriorityDefs(Index).TokenRate
        End Get
    End Property
    Public ReadOnly Property TokenBucketSize(ByVal Index As Integer) As Integer
        Get
            TokenBucketSize = m_PriorityDefs(Index).TokenBucketSize
        End Get
    End Property
End Class

End Namespace

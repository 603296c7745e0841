Imports System.Runtime.InteropServices
Imports SPICommonLib
Imports SPIAgentSetLib
Imports QuaroTo
Imports SPIDBLib
Imports SyncDBLib
Imports SyncCommonLib
Imports SyncFileTaskLib
Imports SyncAsyncMsgsLib
Imports SyncQMgrLib
Imports SPIEMailLib

Namespace SyncFilesRoot
Partial Friend Class SPISyncProgress
  Implements IDisposable

  ''' <summary>
  ''' Holds job, step and task progress and counters for the current sync run, and builds the status
  ''' messages sent to monitoring agents. Writers take m_LockStatus; the property getters read
  ''' without it.
  ''' </summary>
  Private Const ModuleName As String = "SPISyncProgress"

  ''' <summary>
  ''' RtlMoveMemory copies Length bytes. CopyMemoryString marshals the string as null-terminated
  ''' UTF-16, so callers pass (Len + 1) * 2 to include the terminator.
  ''' </summary>
  Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
  Private Declare Sub CopyMemoryShort Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByRef Source As Short, ByVal Length As Integer)
  Private Declare Sub CopyMemoryToShort Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Short, ByVal SourceAddr As IntPtr, ByVal Length As Integer)
  Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)
  Private Declare Sub ZeroMemory Lib "kernel32" Alias "RtlZeroMemory" (ByVal ptrDest As Integer, ByVal NumBytes As Integer)

  'Job level progress indicators
  Private m_JobHdr As SyncAsyncMsgs.AgentMsg_JobHdr  'Job hdr record of current job in progress/recently completed
  Private m_JobHdr_JobName As String = ""            'Name of the current job in progress, fully qualified
  ''' <summary>
  ''' 1/1/1900 marks a level that never started; Elapsed, CompletedUTC and StepCompleted test for
  ''' it.
  ''' </summary>
  Private m_JobHdr_StartTime As DateTime = #1/1/1900# 'UTC time Job was started
  Private m_JobInf As SyncAsyncMsgs.AgentMsg_Progress 'Progress indicator for the overall job
  Private m_JobCounts As SyncAsyncMsgs.AgentMsg_Counters 'Counters for the overall job

  'Step level progress indicators
  Private m_StepHdr As SyncAsyncMsgs.AgentMsg_StepHdr 'Step hdr of current step in progress/recently completed
  Private m_StepHdr_StepName As String = ""          'Name of the current/most recent step in the job
  Private m_StepHdr_StartTime As DateTime = #1/1/1900# 'UTC time Step was started
  Private m_StepInf As SyncAsyncMsgs.AgentMsg_Progress 'Progress indicator for the current step}
  Private m_StepCounts As SyncAsyncMsgs.AgentMsg_Counters 'Counters for the current step

  Private m_StepRootNames() As String                'Array of indexes of root paths involved in the current step; Group steps have more than one, folder/file skip steps have more than one}

  'Folder level progress indicators
  Private m_TaskHdr As SyncAsyncMsgs.AgentMsg_TaskHdr 'Task hdr of current folder in progress/recently completed
  Private m_TaskHdr_StartTime As DateTime = #1/1/1900# 'UTC time Task was started
  Private m_TaskHdr_Status1 As String = ""           'First line of Status info for the current task to display
  Private m_TaskHdr_Status2 As String = ""           'Second line of Status info for the current task to display
  Public Property TaskHdr_Status2() As String
    Get
      Return Me.m_TaskHdr_Status2
    End Get
    Set(ByVal Value As String)
      SyncLock m_LockStatus
        m_TaskHdr_Status2 = Value
      End SyncLock
    End Set
  End Property
  Private m_TaskInf As SyncAsyncMsgs.AgentMsg_Progress 'Progress indicator for the current folder in scans; Not used during file copies}

  Public WaitingForPreview As Boolean 'true when waiting for the preview to start, false when running a job
  Public TimerPreview As SPITimer 'Timer used to ping the preview program while waiting for start of preview
  ''' <summary>
  ''' Guards the progress fields only; the agent lists are guarded separately by
  ''' cSyncAsyncMsgs.LockLists.
  ''' </summary>
  Private m_LockStatus As Object = New Object() 'synclock object for updates to the state info in this class
  Private m_TimerStatus As SPITimer 'Timer used to drive sending STATUS message asynchronously to the STATUS and RSTATUS programs
  Friend NeedRetryCounts As Boolean = True 'True when detailed status is being monitored and the list of retry counters needs to be run

  ''' <summary>
  ''' Each record owns unmanaged memory at ptrRecord; clearing the list without SPI_MemoryFree leaks
  ''' it.
  ''' </summary>
  Private m_RetryEventList As New List(Of TaskQueueManager.StatusRec)
  Private m_FolderItemsLoaded As Integer
  Private m_ScanningSingleFolder As Boolean

  Public Sub New()
    m_JobCounts.Initialize()
    m_StepCounts.Initialize()
  End Sub

  Public ReadOnly Property JobName() As String
    Get
      Return Me.m_JobHdr_JobName
    End Get
  End Property

  Public ReadOnly Property StepName() As String
    Get
      Return Me.m_StepHdr_StepName
    End Get
  End Property

  Default Public ReadOnly Property StartedUTC(ByVal Index As MSPISyncProgress.ProgressTypes) As DateTime
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobHdr_StartTime
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepHdr_StartTime
        Case MSPISyncProgress.ProgressTypes.eTask
          Return Me.m_TaskHdr_StartTime
      End Select
    End Get
  End Property

  Public ReadOnly Property CompletedUTC(ByVal Index As MSPISyncProgress.ProgressTypes) As DateTime

    Get
      ' The sentinel date is returned while the level is not completed or canceled. The completion
      ' time is start plus Duration seconds: a start at 10:00:00 with Duration 90 gives 10:01:30.
      CompletedUTC = #1/1/1900#
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          If Me.m_JobInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_JOB _
          OrElse Me.m_JobInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_CANCELED_JOB Then
            CompletedUTC = DateAdd(DateInterval.Second, Me.m_JobInf.Duration, Me.m_JobHdr_StartTime)
          End If
        Case MSPISyncProgress.ProgressTypes.estep
          If Me.m_StepInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_STEP _
          OrElse Me.m_StepInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_CANCELED_STEP Then
            CompletedUTC = DateAdd(DateInterval.Second, Me.m_StepInf.Duration, Me.m_StepHdr_StartTime)
          End If
        Case MSPISyncProgress.ProgressTypes.eTask
          If Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_TASK _
          OrElse Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_CANCELED_TASK Then
            CompletedUTC = DateAdd(DateInterval.Second, Me.m_TaskInf.Duration, Me.m_TaskHdr_StartTime)
          End If
      End Select
    End Get
  End Property

  Public ReadOnly Property PctComplete(ByVal Index As MSPISyncProgress.ProgressTypes) As Short
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobInf.PctComplete
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepInf.PctComplete
        Case MSPISyncProgress.ProgressTypes.eTask
          Return Me.m_TaskInf.PctComplete
      End Select
    End Get
  End Property

  Public Property Estimate(ByVal Index As MSPISyncProgress.ProgressTypes) As Integer
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobInf.EstDuration
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepInf.EstDuration
        Case MSPISyncProgress.ProgressTypes.eTask
          Return Me.m_TaskInf.EstDuration
      End Select
    End Get
    Set(ByVal Value As Integer)
      With Me
        SyncLock .m_LockStatus
          Select Case Index
            Case MSPISyncProgress.ProgressTypes.eJob
              .m_JobInf.EstDuration = Value
            Case MSPISyncProgress.ProgressTypes.estep
              .m_StepInf.EstDuration = Value
            Case MSPISyncProgress.ProgressTypes.eTask
              .m_TaskInf.EstDuration = Value
          End Select
        End SyncLock
      End With
    End Set
  End Property

  Public ReadOnly Property Elapsed(ByVal Index As MSPISyncProgress.ProgressTypes) As Long
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          ' A stored Duration takes precedence. Otherwise a started level reports live seconds
          ' since its start, and a level that never started reports 0.
          If Me.m_JobInf.Duration <> 0 OrElse Me.m_JobHdr_StartTime = #1/1/1900# Then
            Return Me.m_JobInf.Duration
          Else
            Return DateDiff(DateInterval.Second, Me.m_JobHdr_StartTime, DateTime.UtcNow)
          End If
        Case MSPISyncProgress.ProgressTypes.estep
          If Me.m_StepInf.Duration <> 0 OrElse Me.m_StepHdr_StartTime = #1/1/1900# Then
            Return Me.m_StepInf.Duration
          Else
            Return DateDiff(DateInterval.Second, Me.m_StepHdr_StartTime, DateTime.UtcNow)
          End If
        Case MSPISyncProgress.ProgressTypes.eTask
          If Me.m_TaskInf.Duration <> 0 OrElse Me.m_TaskHdr_StartTime = #1/1/1900# Then
            Return Me.m_TaskInf.Duration
          Else
            Return DateDiff(DateInterval.Second, Me.m_TaskHdr_StartTime, DateTime.UtcNow)
          End If
      End Select
    End Get
  End Property

  Public ReadOnly Property Status(ByVal Index As ProgressTypes) As SyncAsyncMsgs.AgentMsg_ProgressTypes
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobInf.ProgressType
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepInf.ProgressType
        Case MSPISyncProgress.ProgressTypes.eTask
          Return Me.m_TaskInf.ProgressType
      End Select
    End Get
  End Property

  Public Property StepCount() As Short
    Get
      Return Me.m_JobHdr.NumSteps
    End Get
    Set(ByVal Value As Short)
      SyncLock m_LockStatus
        Me.m_JobHdr.NumSteps = Value
      End SyncLock
    End Set
  End Property

  Public ReadOnly Property DirCounts(ByVal Index As MSPISyncProgress.ProgressTypes, ByVal CountIndex As SyncAsyncMsgs.AgentMsg_CounterIndexes) As Integer
    Get
      ' There are no task-level counters; eTask returns 0, the default of the property.
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobCounts.NumDirs(CountIndex)
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepCounts.NumDirs(CountIndex)
      End Select
    End Get
  End Property

  Public ReadOnly Property FileCounts(ByVal Index As MSPISyncProgress.ProgressTypes, ByVal CountIndex As SyncAsyncMsgs.AgentMsg_CounterIndexes) As Integer
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobCounts.NumFiles(CountIndex)
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepCounts.NumFiles(CountIndex)
      End Select
    End Get
  End Property

  ''' <summary>
  ''' The comparison indexes and SCANCOMPLETED add files and dirs together; unlisted indexes and
  ''' eTask return 0.
  ''' </summary>
  Public ReadOnly Property Counts(ByVal Index As MSPISyncProgress.ProgressTypes, ByVal CountIndex As SyncAsyncMsgs.AgentMsg_CounterIndexes) As Integer
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Select Case CountIndex
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NEWERDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.OLDERDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.SAMEDATEDIFFSIZE, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.MISSINGDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.SCANCOMPLETED
              Return Me.m_JobCounts.NumFiles(CountIndex) + Me.m_JobCounts.NumDirs(CountIndex)
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS
              Return Me.m_JobCounts.NumExceptions
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS
              Return Me.m_JobCounts.NumErrors
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMSKIPPED
              Return Me.m_JobCounts.NumSkipped
          End Select
        Case MSPISyncProgress.ProgressTypes.estep
          Select Case CountIndex
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NEWERDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.OLDERDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.SAMEDATEDIFFSIZE, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.MISSINGDEST, _
                    SyncAsyncMsgs.AgentMsg_CounterIndexes.SCANCOMPLETED
              Return Me.m_StepCounts.NumFiles(CountIndex) + Me.m_StepCounts.NumDirs(CountIndex)
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS
              Return Me.m_StepCounts.NumExceptions
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS
              Return Me.m_StepCounts.NumErrors
            Case SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMSKIPPED
              Return Me.m_StepCounts.NumSkipped
          End Select
      End Select
    End Get
  End Property

  Friend Sub IncrementStepBytesCopied(ByVal NumBytes As Long)
    SyncLock m_LockStatus
      ' Bytes copied go to both step and job; the task value is kept separately.
      Me.m_StepInf.BytesCopied = Me.m_StepInf.BytesCopied + NumBytes
      Me.m_JobInf.BytesCopied = Me.m_JobInf.BytesCopied + NumBytes
    End SyncLock
  End Sub

  Friend Sub SaveBytesTransmitted(ByVal Relation As SPIRelationItem)
    '-- A block of bytes has been sent from the source involved in the relation passed in
    SyncLock m_LockStatus
      ' Assigned, not added: both sources keep running totals, the job one summed over all
      ' relations in RelSet and the step one for this relation only.
      Me.m_JobInf.BytesTransmitted = MSPIFileSync.RelSet.BytesTransmitted 'Add the total transmitted for all relations (there may be more than one relation in a group of relations)
      Me.m_StepInf.BytesTransmitted = Relation.BytesTransmitted 'Real time data copy rate info
    End SyncLock
  End Sub

  Friend ReadOnly Property BytesCopied(ByVal Index As ProgressTypes) As Long
    Get
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Return Me.m_JobInf.BytesCopied
        Case MSPISyncProgress.ProgressTypes.estep
          Return Me.m_StepInf.BytesCopied
        Case MSPISyncProgress.ProgressTypes.eTask
          Return Me.m_TaskInf.BytesCopied
      End Select
    End Get
  End Property

  Friend Function ByteEstimate(ByVal Index As ProgressTypes) As Long
    Select Case Index
      Case MSPISyncProgress.ProgressTypes.eJob
        Return Me.m_JobInf.EstNumBytes
      Case MSPISyncProgress.ProgressTypes.estep
        Return Me.m_StepInf.EstNumBytes
      Case MSPISyncProgress.ProgressTypes.eTask
        Return Me.m_TaskInf.EstNumBytes
    End Select
  End Function

  Friend Sub SetByteEstimate(ByRef Index As ProgressTypes, ByRef NewValue As Long)
    SyncLock m_LockStatus
      Select Case Index
        Case MSPISyncProgress.ProgressTypes.eJob
          Me.m_JobInf.EstNumBytes = NewValue
        Case MSPISyncProgress.ProgressTypes.estep
          Me.m_StepInf.EstNumBytes = NewValue
        Case MSPISyncProgress.ProgressTypes.eTask
          Me.m_TaskInf.EstNumBytes = NewValue
      End Select
    End SyncLock
  End Sub

  Private Function GetStatusString(ByVal StatusCode As SyncAsyncMsgs.AgentMsg_ProgressTypes, Optional ByRef Passive As Boolean = False)
    ' Passive selects the alternate wording of each status; unknown codes give "".
    Select Case StatusCode
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_SCANNING_SOURCE
        Return IIf(Passive, SPI_Msg(2325), SPI_Msg(2326))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_SCANNING_DEST
        Return IIf(Passive, SPI_Msg(824), SPI_Msg(2328))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_COMPARING_DIRS
        Return IIf(Passive, SPI_Msg(2475), SPI_Msg(2476))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_CREATING_DEST_DIRS
        Return IIf(Passive, SPI_Msg(1762), SPI_Msg(2332))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_DELETING_DEST_DIRS
        Return IIf(Passive, SPI_Msg(726), SPI_Msg(11))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_COPYING_FILES
        Return IIf(Passive, SPI_Msg(825), SPI_Msg(2336))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_COMPARING_FILES
        Return IIf(Passive, SPI_Msg(2477), SPI_Msg(2478))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_DELETING_DEST_FILES
        Return IIf(Passive, SPI_Msg(2339), SPI_Msg(2340))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_DELETING_SOURCE_FILES
        Return IIf(Passive, SPI_Msg(2339), SPI_Msg(2479))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_COMPRESSING_ARCHIVE
        Return IIf(Passive, SPI_Msg(2343), SPI_Msg(2344))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_THINNING_ARCHIVE
        Return IIf(Passive, "thin Archive", "Thinning Archive")
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_LOADING_ARCHIVE
        Return IIf(Passive, SPI_Msg(2345), SPI_Msg(2346))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_APPLYING_DELTA_COPY_ARCHIVE
        Return IIf(Passive, SPI_Msg(2480), SPI_Msg(2481))
      Case SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_COMPUTING_DELTA_COPY_ARCHIVE
        Return IIf(Passive, SPI_Msg(2482), SPI_Msg(2483))
      Case Else
        Return ""
    End Select
  End Function

  '-- Note: The Task level progress indicators contain the status message text for the current status displayed in the STATUS program}
  '         Status text is kept in a string array where each element of the array contains one line of status info
  '         The actual message is kept in a SENDMSG call to keep from using extra memory, and it can be recreated
  '         when displayed on the client using RetrieveStatusItem
  Public Sub StartInitTask(ByVal Desc1 As String, Optional ByVal Desc2 As String = "", Optional ByVal EstimatedDuration As Integer = 0)
    Dim SaveStatus1 As String

    SyncLock m_LockStatus
      ' ClearValues(eTask) empties Status1, so it is saved first.
      SaveStatus1 = m_TaskHdr_Status1 'Save previous status1 message in case current is not set
      'Reset the detail level progress info
      ClearValues(MSPISyncProgress.ProgressTypes.eTask)

      ' Status1 takes Desc1 unless Desc1 is empty and Desc2 isn't. So ("", "Part 2") keeps the old
      ' first line under a new second line.
      If Len(Desc2) = 0 OrElse Len(Desc1) > 0 Then
        m_TaskHdr_Status1 = Desc1         'Set new Status1 message
      Else
        m_TaskHdr_Status1 = SaveStatus1     'Restore previous Status1 message
      End If
      m_TaskHdr_Status2 = Desc2         'Set substatus message}
      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("StartInitTask " & Desc1 & vbCrLf & Desc2, True)
      End If

      'Save the time the folder was started
      Me.m_TaskHdr_StartTime = DateTime.UtcNow
      Me.m_TaskHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, Me.m_TaskHdr_StartTime)
      Me.m_TaskInf.BytesCopied = 0 'Reset bytes copied for this step
      Me.m_TaskInf.EstNumBytes = 0
      Me.m_TaskInf.PctComplete = 0
      Me.m_TaskInf.EstNumFiles = 1
      Me.m_TaskInf.EstNumToScan = 1
      Me.m_TaskInf.EstDuration = EstimatedDuration
      ' CompletedTask branches on this type. With an estimate it resets the task values and leaves
      ' Duration 0; otherwise it records the elapsed time.
      If EstimatedDuration <> 0 Then
        Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_TASK_WITH_ESTIMATE
      Else
        Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_TASK
      End If
    End SyncLock
  End Sub

  ''' StartJob     Marks the start of a new job. Called when the first Go is issued to the top level root folder.
  '' INPUT:
  ''    JobName            Name of the job that is being processed
  ''    ObjType            Type of object being processed (folder or file)
  ''    TotalEstBytes      Total estimated bytes to be copied from all steps
  ''    TotalEstTime       Total estimated time in seconds for the entire job
  ''    TotalEstFiles      Total estimated # of files to be copied from all steps
  ''    TotalEstScan       Total estimated # of files to be found and compared from all steps      
  Public Sub StartJob(ByRef JobName As String, ByRef ObjType As SyncAsyncMsgs.SyncObjectTypes, Optional ByRef TotalEstBytes As Long = 0, Optional ByRef TotalEstTime As Integer = 0, Optional ByRef TotalEstFiles As Integer = 0, Optional ByRef TotalEstScan As Integer = 0)
    Dim CsRet As Integer = cSPI.SPI_RoutinePush("SPISyncProgress.StartJob", &HFFFFFFFE)
    Dim Errors As Integer

    SyncLock m_LockStatus
      ' Errors are saved before ClearValues zeroes them, then restored in every run mode except
      ' eSync.
      Errors = Me.m_JobCounts.NumErrors
      'Reset the job level progress info
      ClearValues(MSPISyncProgress.ProgressTypes.eJob)
      If MSPIFileSync.SyncRunMode <> SyncCommon.SyncRunModes.eSync Then
        Me.m_JobCounts.NumErrors = Errors 'After clear has reset them to 0, restore the errors reported by the previous step(in case of scan-only preview before copy)
      End If

      'Save the name of the new job
      m_JobHdr_JobName = Trim(JobName)
      If MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.eTrialRun Then
        m_JobHdr_JobName = m_JobHdr_JobName & " (Trial Run)"
      End If
      'Save the time the job was started
      m_JobHdr_StartTime = DateTime.UtcNow
      ' Header times are seconds since 1/1/2004: a start one day and ten seconds after that gives
      ' 86410.
      Me.m_JobHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, m_JobHdr_StartTime)
      Me.m_JobHdr.JobType = ObjType
      Me.m_JobInf.EstNumBytes = TotalEstBytes
      Me.m_JobInf.EstDuration = TotalEstTime
      Me.m_JobInf.EstNumFiles = TotalEstFiles
      Me.m_JobInf.EstNumToScan = TotalEstScan
      m_TaskHdr_Status1 = ""
      m_TaskHdr_Status2 = ""
    End SyncLock
    cSPI.SPI_RoutinePop(CsRet)
  End Sub

  ''' <summary>
  ''' Starts or stops the status timer by the number of timer-driven status contacts. When detailed
  ''' contacts first appear (the count goes from 0 to above 0), it sets NeedRetryCounts and wakes
  ''' SyncWatch so the retry list is built without waiting.
  ''' </summary>
  Public Sub CheckIfStatusTimerIsNeeded()
    Static PrevDetailedCount As Integer

    If MSPIFileSync.SyncWatch IsNot Nothing Then
      If PrevDetailedCount = 0 AndAlso MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts > 0 Then
        NeedRetryCounts = True
        MSPIFileSync.SyncWatch.WorkIsReadyEvent.Set()
      End If
      ' PrevDetailedCount changes only while SyncWatch exists, so a rise seen without SyncWatch is
      ' caught on a later call.
      PrevDetailedCount = MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts
    End If
    If MSPIFileSync.cSyncAsyncMsgs.NumTimerStatusContacts > 0 Then
      StartStatusTimer()
    Else
      StopStatusTimer()
    End If
  End Sub

  Private Sub StartStatusTimer()
    Dim CsRet As Integer

    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.StartStatusTimer", &HFFFFFFFE)
      MSPIFileSync.cSyncAsyncMsgs.LockLists()
      ' Only one status timer exists; calling again while it runs changes nothing.
      If m_TimerStatus Is Nothing Then
        m_TimerStatus = New SPITimer(1000, SPITimer.TimerTypes.SyncProgressTimer)
        m_TimerStatus.EventType = EnumTimers.SendStatus
        m_TimerStatus.StartTimer()
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPI_RoutinePop(CsRet)
      MSPIFileSync.cSyncAsyncMsgs.UnlockLists()
    End Try

  End Sub

  Private Sub StopStatusTimer()
    Dim CsRet As Integer

    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.StopStatusTimer", &HFFFFFFFE)
      MSPIFileSync.cSyncAsyncMsgs.LockLists()
      If m_TimerStatus IsNot Nothing Then
        m_TimerStatus.StopTimer()
        m_TimerStatus.Dispose()
        m_TimerStatus = Nothing
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPI_RoutinePop(CsRet)
      MSPIFileSync.cSyncAsyncMsgs.UnlockLists()
    End Try

  End Sub

  '-- Start a new step. Called from Sync() when analysis for a set of relations for the current subdir is started (can
  '   be a full sync step, a reconcile step, or one of the file level steps)
  Public Sub StartStep(ByVal StepName As String, ByVal RelId As Integer, ByVal ClearStats As Boolean, Optional ByVal IncrementStep As Boolean = False)
    Dim CsRet As Integer

    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.StartStep " & StepName, &HFFFFFFFE)
      SyncLock m_LockStatus
        ' File-type jobs never clear step stats here, so counts accumulate across their steps.
        If ClearStats AndAlso MSPIFileSync.SyncObjType <> SyncAsyncMsgs.SyncObjectTypes.eFile Then
          ClearValues(MSPISyncProgress.ProgressTypes.estep) 'Clear all stats for the previous step, unless the previous step started processing a specific file
        End If
        If IncrementStep Then
          'This is hit when in a group sync with multiple destinations. When each new relation is started up with the same steps, StepNum is incremented
          m_StepHdr.StepNum = m_StepHdr.StepNum + 1
        End If
        '-- Save the name of the new step
        m_StepHdr_StepName = StepName & ""

        m_StepHdr.RelationId = RelId

        ' The start time and task status lines are reset only together with the stats; a step
        ' started without ClearStats keeps the previous step's start time.
        If ClearStats Then
          '-- Save the time the step was started
          m_StepHdr_StartTime = DateTime.UtcNow
          m_StepHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, m_StepHdr_StartTime)

          '-- Reset the task level(current folder info) status messages - MsgIndex and Status1
          m_TaskHdr_Status1 = ""
          m_TaskHdr_Status2 = ""
        End If

        If m_JobHdr.NumSteps > 1 AndAlso m_JobHdr.JobType = SyncAsyncMsgs.SyncObjectTypes.eFolder Then
          'Don't display this on-step-name message for preview/copy preview jobs - almost all steps are File Copy steps and no sense to print that message
          MSPIFileSync.cSyncCommon.LogEvent(SPICommon.EventSeverity.Information, SPICommon.EventCategory.SyncRun, _
                                            String.Format(SPI_Msg(2347), m_StepHdr_StepName), , , , , , , _
                                            m_StepHdr.RelationId)
        End If
        ' Preview mode sends status at once on each new step instead of waiting for the timer.
        ' This runs while m_LockStatus is held, and SendStatus takes the agent-list lock inside
        ' it.
        If MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.ePreview Then
          SendStatus()
        End If
      End SyncLock

      ' Called after m_LockStatus is released.
      MSPIFileSync.LookForAgentsWantingStatus()
    Catch ex As Exception
      ' Exceptions are reported and not rethrown.
      MSPIFileSync.AssertDebugNotify(ex)
    Finally
      cSPI.SPI_RoutinePop(CsRet)
    End Try
  End Sub

  '-- The start record for a new folder
  Public Sub StartFolder(ByVal TriggerRequest As FileTaskRequest)
    Static RestartTraceCounter As Boolean

    SyncLock m_LockStatus
      'Clear all current folder progress info
      ClearValues(MSPISyncProgress.ProgressTypes.eTask)

      'Save the time the folder was started
      m_TaskHdr_StartTime = DateTime.UtcNow
      Me.m_TaskHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, Me.m_TaskHdr_StartTime)
      Me.m_TaskInf.EstNumBytes = 0
      Me.m_TaskInf.EstNumFiles = 1
      Me.m_TaskInf.EstNumToScan = 1
      Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_SCANNING_SOURCE

      m_FolderItemsLoaded = 0
      ' Defaults to a single-folder scan; only a folder scan whose PrimaryFileName ends in "*" is
      ' recursive.
      m_ScanningSingleFolder = True
      m_TaskHdr_Status1 = MSPIFileSync.Rel.SubDir

      With TriggerRequest
        'Look up the name of the directory monitor that set this event
        If .IsFolderScan Then
          If .PrimaryFileName.EndsWith("*") Then
            m_ScanningSingleFolder = False
            m_TaskHdr_Status2 = "Scanning folder and subfolders. "
          Else
            m_TaskHdr_Status2 = "Scanning single folder. "
          End If
          m_TaskHdr_Status2 = m_TaskHdr_Status2 & MSPIFileSync.SyncWatch.DisplayScanReason(TriggerRequest.Flags)
          ' The trace dump runs at most once per instance, on the first folder-scan request whose
          ' Flags match this mask; the static flag is never reset.
          If Not RestartTraceCounter AndAlso (TriggerRequest.Flags And &HFF0000I) = &HE00000I Then
            RestartTraceCounter = True
            cSPI.cSPILog.DumpWrapTrace(False)
            If MSPIFileSync.MonitorAgentSet IsNot Nothing Then
              MSPIFileSync.MonitorAgentSet.LocalAgent.SPIAgent_TraceDumpWrap()
            End If
          End If
        Else
          m_TaskHdr_Status2 = ""
        End If
      End With
    End SyncLock
    ' Logged outside the lock, from the values just set.
    cSPI.cSPILog.InsertMsg("StartFolder " & m_TaskHdr_Status1 & vbCrLf & m_TaskHdr_Status2, True)
  End Sub

  Public Sub IncrementItemsRead()
    m_FolderItemsLoaded = m_FolderItemsLoaded + 1
    ' Runs without m_LockStatus and rewrites Status2 only every 1000 items, e.g. "12,000 items
    ' read." The "0,000" format would zero-pad smaller values, which never occur here.
    If m_FolderItemsLoaded Mod 1000 = 0 Then
      If m_ScanningSingleFolder Then
        m_TaskHdr_Status2 = "Scanning single folder. "
      Else
        m_TaskHdr_Status2 = "Scanning folder and subfolders. "
      End If
      m_TaskHdr_Status2 = m_TaskHdr_Status2 & _
          (String.Format("{0:0,000} items read.", m_FolderItemsLoaded))
    End If

  End Sub

  '-- Mark the job completed. Called when Directory enum completes in Sync() (sets progress indicator to 100% done)
  Public Sub JobCompleted(Optional ByVal CancelReason As String = "")
    Dim CsRet As Integer = cSPI.SPI_RoutinePush("SPISyncProgress.JobCompleted", &HFFFFFFFE)

    SyncLock m_LockStatus
      ' PctComplete 100 is what keeps SendStatus from restarting the status timer after the final
      ' send below.
      Me.m_JobInf.PctComplete = 100
      Me.m_JobInf.Duration = DateDiff(DateInterval.Second, Me.m_JobHdr_StartTime, DateTime.UtcNow)
      'Reset the task level progress info
      ClearValues(MSPISyncProgress.ProgressTypes.eTask)
      ' The task clear above empties both status lines, so they are set after it.
      If MSPIFileSync.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.ON_JOB_CANCEL Then
        Me.m_JobInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_CANCELED_JOB
        m_TaskHdr_Status1 = "Job Canceled"
      Else
        Me.m_JobInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_JOB
        m_TaskHdr_Status1 = "Job Completed"
      End If

      m_TaskHdr_Status2 = CancelReason
    End SyncLock
    'Record that we are finished with the current step
    MSPIFileSync.Progress.SendStatus()
    cSPI.SPI_RoutinePop(CsRet)
  End Sub

  '''//////////////////////////////////////////////////
  ''' StepCompleted    Marks the completion of the type of processing in the current step. Continues updating bytes transmitted for the current step/job until the NEXTJOB message is sent,
  '''                  indicating all processing for an entire job is completed.
  ''' INPUT:
  '''    StepCanceled           Marks to indicate if the current step was canceled or
  '''    StepCompleted          Marks that the entire job completed successfully
  Public Sub StepCompleted(Optional ByVal StepCanceled As Boolean = False, Optional ByVal StepCompleted As Boolean = False)
    '-- The current step should have finished or was canceled
    Dim BytesDone, BytesEst As Long

    SyncLock m_LockStatus
      '-- Record the time that the current step was finished/canceled}
      If StepCanceled Then
        Me.m_StepInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_CANCELED_STEP 'Mark that this step was canceled
        Me.m_StepInf.Duration = DateDiff(DateInterval.Second, Me.m_StepHdr_StartTime, DateTime.UtcNow)
        Me.m_StepInf.PctComplete = 100
      ElseIf StepCompleted Then 'Mark that this step has completed without being canceled
        Me.m_StepInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_STEP
        ' A step whose start was never recorded still holds the sentinel date; Duration 0 avoids a
        ' span measured from 1900.
        If Me.m_StepHdr_StartTime = #1/1/1900# Then
          Me.m_StepInf.Duration = 0
        Else
          Me.m_StepInf.Duration = DateDiff(DateInterval.Second, Me.m_StepHdr_StartTime, DateTime.UtcNow)
        End If
        Me.m_StepInf.PctComplete = 100
      ElseIf Me.m_StepInf.EstNumBytes <> 0 Then
        '-- There was an estimate of the # of bytes to be copied. Check the actual number copied so far to get the % done 
        BytesDone = Me.m_StepInf.BytesCopied
        BytesEst = Me.m_StepInf.EstNumBytes
        ' The percentage comes from bytes and is capped at 99 until the step is marked completed
        ' or canceled: 250 of 1000 estimated bytes gives 25. EstDuration is the projected total
        ' time, not the remainder: 250 bytes in 60 seconds projects (1000 / 250) * 60 = 240
        ' seconds. The checks on EstNumBytes and BytesDone keep both divisions away from zero.
        Me.m_StepInf.PctComplete = (BytesDone / BytesEst) * 100
        If Me.m_StepInf.PctComplete > 99 Then Me.m_StepInf.PctComplete = 99
        If BytesDone > 0 Then
          Me.m_StepInf.EstDuration = (BytesEst / BytesDone) * _
              DateDiff(DateInterval.Second, Me.m_StepHdr_StartTime, DateTime.UtcNow)
        End If
      End If
    End SyncLock

    MSPIFileSync.cSyncAsyncMsgs.FindActiveAgentsInDB()

    'Record that we are finished with the current step
    MSPIFileSync.Progress.SendStatus()

  End Sub

  '''//////////////////////////////////////////////////
  ''' CompletedTask   Marks the current task as completed
  Public Sub CompletedTask()
    SyncLock m_LockStatus
      ' Tasks started with an estimate end with Duration 0, so CompletedUTC for such a task equals
      ' its start time.
      If Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NEW_TASK_WITH_ESTIMATE Then
        Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_TASK
        Me.m_TaskInf.BytesCopied = 0
        Me.m_TaskInf.EstNumBytes = 0
        Me.m_TaskInf.Duration = 0
        Me.m_TaskInf.PctComplete = 100
        Me.m_TaskInf.EstDuration = 0
      Else 'need to mark this task as completed
        Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_COMPLETED_TASK 'Mark that this step has completed without being canceled
        Me.m_TaskInf.Duration = DateDiff(DateInterval.Second, m_TaskHdr_StartTime, DateTime.UtcNow)
        Me.m_TaskInf.PctComplete = 100
        Me.m_TaskInf.EstDuration = 0
      End If
    End SyncLock
  End Sub

  '''//////////////////////////////////////////////////
  ''' JobCountAdd  Adds a count to the # files in error or with problems for the current job
  '''				    Increments the appropriate counter passed in the NumFile or Dir array for the current job
  Public Sub JobCountAdd(ByRef CountIndex As SyncAsyncMsgs.AgentMsg_CounterIndexes, Optional ByRef IsDir As Boolean = False)
    ' Touches only job counters. NUMERRORS, NUMEXCEPTIONS and NUMSKIPPED ignore IsDir.
    SyncLock m_LockStatus
      If CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS Then
        Me.m_JobCounts.NumErrors = Me.m_JobCounts.NumErrors + 1
      ElseIf CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS Then
        Me.m_JobCounts.NumExceptions = Me.m_JobCounts.NumExceptions + 1
      ElseIf CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMSKIPPED Then
        Me.m_JobCounts.NumSkipped = Me.m_JobCounts.NumSkipped + 1
      ElseIf IsDir Then
        Me.m_JobCounts.NumDirs(CountIndex) = Me.m_JobCounts.NumDirs(CountIndex) + 1
      Else
        Me.m_JobCounts.NumFiles(CountIndex) = Me.m_JobCounts.NumFiles(CountIndex) + 1
      End If
    End SyncLock
  End Sub

  '''//////////////////////////////////////////////////
  ''' StepCountAdd   Adds a count to the # files in error or with problems for the current step
  '''				      Increments the appropriate counter for both the current TaskNumFiles or TaskNumDirs and
  '''				      The TotalNumFiles or TotalNumComplete of the current job 
  Public Sub StepCountAdd(ByRef CountIndex As SyncAsyncMsgs.AgentMsg_CounterIndexes, Optional ByRef IsDir As Boolean = False)
    ' Adds to the step and job counters together, except NUMSKIPPED, which counts only for the
    ' step.
    SyncLock m_LockStatus
      If CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS Then
        Me.m_StepCounts.NumErrors = Me.m_StepCounts.NumErrors + 1
        Me.m_JobCounts.NumErrors = Me.m_JobCounts.NumErrors + 1
      ElseIf CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS Then
        Me.m_StepCounts.NumExceptions = Me.m_StepCounts.NumExceptions + 1
        Me.m_JobCounts.NumExceptions = Me.m_JobCounts.NumExceptions + 1
      ElseIf CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMSKIPPED Then
        Me.m_StepCounts.NumSkipped = Me.m_StepCounts.NumSkipped + 1
      Else
        If IsDir Then
          Me.m_StepCounts.NumDirs(CountIndex) = Me.m_StepCounts.NumDirs(CountIndex) + 1
          Me.m_JobCounts.NumDirs(CountIndex) = Me.m_JobCounts.NumDirs(CountIndex) + 1
        Else
          Me.m_StepCounts.NumFiles(CountIndex) = Me.m_StepCounts.NumFiles(CountIndex) + 1
          Me.m_JobCounts.NumFiles(CountIndex) = Me.m_JobCounts.NumFiles(CountIndex) + 1
        End If
        ' SCANCOMPLETED also increments the current relation's FullScanNumFiles.
        If CountIndex = SyncAsyncMsgs.AgentMsg_CounterIndexes.SCANCOMPLETED Then
          'This one is only filled in for files, not directories
          MSPIFileSync.Rel.FullScanNumFiles += 1
        End If
      End If
    End SyncLock
  End Sub

  '-- The class object is being destroyed. Clean up the timer object and receive status object if not already done
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Dispose(False) marks an explicit call; the True path only logs.
    Me.Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub

  Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
    Dim CsRet As Integer

    Try
      If m_TimerStatus IsNot Nothing Then
        m_TimerStatus.StopTimer()
        m_TimerStatus.Dispose()
        m_TimerStatus = Nothing
      End If
      If Me.TimerPreview IsNot Nothing Then
        Me.TimerPreview.StopTimer()
        Me.TimerPreview.Dispose()
        Me.TimerPreview = Nothing
      End If
      '-- Free unfired events
      For Each evt In m_RetryEventList
        ' Retry records hold unmanaged memory allocated by ComputeNumQueuedForRetry, which must be
        ' freed before the list is cleared.
        cSPI.SPI_MemoryFree(evt.ptrRecord)
      Next
      m_RetryEventList.Clear()
      If FromFinalize Then
        cSPI.cSPILog.InsertMsg("SPISyncProgress.Finalize called", True)
      Else
        CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.Dispose", &HFFFFFFFE)
        cSPI.SPI_RoutinePop(CsRet)
      End If
    Catch ex As Exception
      ' Errors are reported and not rethrown.
      SPI_AssertErrAttach(ex)
      cSPI.SPI_DebugNotify(, vbCritical, False)
    End Try

  End Sub

  Friend Sub ISPITimer_Tick(ByRef Timer As SPITimer)
    Dim CsRet As Integer

    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.ISPITimer_Tick", &HFFFFFFFE)

      Select Case Timer.EventType
        Case EnumTimers.SendStatus
          '-- Send summary status info to the monitor agents
          MSPIFileSync.Progress.SendStatus()

        Case EnumTimers.PingPreview
          ' The unlock/relock pair expects the caller to hold the agent lists. PingPreview runs
          ' with them released, and they are locked again before returning.
          MSPIFileSync.cSyncAsyncMsgs.UnlockLists()
          PingPreview()
          MSPIFileSync.cSyncAsyncMsgs.LockLists()

      End Select
    Catch ex As Exception
      MSPIFileSync.AssertDebugNotify(ex)
    End Try
    cSPI.SPI_RoutinePop(CsRet)
  End Sub

  '''//////////////////////////////////////////////////
  ''' ClearValues    Clears the progress values of the given level and of all levels below it
  Public Sub ClearValues(ByRef Level As ProgressTypes)
    ' Relies on ProgressTypes ordering eJob below estep below eTask: a level clears itself and
    ' every level with a larger value, and task values are always cleared. Start times become now
    ' rather than the 1/1/1900 sentinel, so Elapsed counts from the clear.
    SyncLock m_LockStatus
      If Level <= MSPISyncProgress.ProgressTypes.eJob Then
        'Reset the job level progress info
        Me.m_JobHdr_JobName = ""
        Me.m_JobHdr.NumSteps = 0
        Me.m_JobHdr_StartTime = DateTime.UtcNow
        Me.m_JobHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, Me.m_JobHdr_StartTime)
        Me.m_JobInf.PctComplete = 0
        Me.m_JobInf.BytesCopied = 0
        Me.m_JobInf.BytesTransmitted = 0
        Me.m_JobInf.EstNumBytes = 0
        Me.m_JobInf.Duration = 0
        Me.m_JobInf.EstDuration = 0
        Me.m_JobInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NONE
        ' The counter arrays are cleared only if allocated, and their length is kept.
        If Me.m_JobCounts.NumFiles IsNot Nothing Then
          Array.Clear(Me.m_JobCounts.NumFiles, 0, Me.m_JobCounts.NumFiles.Length)
        End If
        If Me.m_JobCounts.NumDirs IsNot Nothing Then
          Array.Clear(Me.m_JobCounts.NumDirs, 0, Me.m_JobCounts.NumDirs.Length)
        End If
        Me.m_JobCounts.NumExceptions = 0
        Me.m_JobCounts.NumErrors = 0
        Me.m_JobCounts.NumSkipped = 0
        Me.m_JobCounts.NumJrnlProcessed = 0
        Me.m_JobCounts.NumJrnlSkipped = 0
        Me.m_JobCounts.NumQueuedForRetry = 0
        Me.m_JobCounts.NumFullScans = 0
        Me.m_JobCounts.NumSubfolderScans = 0
        Me.m_JobCounts.NumFolderScans = 0
        ' StepNum restarts only with a new job, so group steps keep counting within one job.
        Me.m_StepHdr.StepNum = 0
      End If

      If Level <= MSPISyncProgress.ProgressTypes.estep Then
        'Save the name of the new step
        m_StepHdr_StepName = ""

        'Save the time the step was started
        m_StepHdr_StartTime = DateTime.UtcNow
        Me.m_StepHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, m_StepHdr_StartTime)
        Me.m_StepInf.BytesCopied = 0 'Reset bytes copied for this step
        Me.m_StepInf.BytesTransmitted = 0 'Reset bytes transmitted for this step
        Me.m_StepInf.EstNumBytes = 0
        Me.m_StepInf.EstDuration = 0
        Me.m_StepInf.PctComplete = 0
        Me.m_StepInf.Duration = 0
        Me.m_StepInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NONE
        If Me.m_StepCounts.NumFiles IsNot Nothing Then
          Array.Clear(Me.m_StepCounts.NumFiles, 0, Me.m_StepCounts.NumFiles.Length)
        End If
        If Me.m_StepCounts.NumDirs IsNot Nothing Then
          Array.Clear(Me.m_StepCounts.NumDirs, 0, Me.m_StepCounts.NumDirs.Length)
        End If
        Me.m_StepCounts.NumExceptions = 0
        Me.m_StepCounts.NumErrors = 0
        Me.m_StepCounts.NumSkipped = 0
        Me.m_StepCounts.NumJrnlProcessed = 0
        Me.m_StepCounts.NumJrnlSkipped = 0
        Me.m_StepCounts.NumQueuedForRetry = 0
        Me.m_StepCounts.NumFullScans = 0
        Me.m_StepCounts.NumSubfolderScans = 0
        Me.m_StepCounts.NumFolderScans = 0
      End If

      'Reset the detail level progress info
      '-- Save the time the folder was started
      m_TaskHdr_StartTime = DateTime.UtcNow
      Me.m_TaskHdr.StartTime = DateDiff(DateInterval.Second, #1/1/2004#, m_TaskHdr_StartTime)
      '-- Reset the task level status messages - MsgIndex and Status1
      m_TaskHdr_Status1 = ""
      m_TaskHdr_Status2 = ""
      Me.m_TaskHdr.LenStatus1 = 0
      Me.m_TaskHdr.LenStatus2 = 0
      Me.m_TaskInf.BytesCopied = 0
      Me.m_TaskInf.EstNumBytes = 0
      Me.m_TaskInf.EstDuration = 0
      Me.m_TaskInf.PctComplete = 0
      Me.m_TaskInf.Duration = 0
      Me.m_TaskInf.ProgressType = SyncAsyncMsgs.AgentMsg_ProgressTypes.UPD_NONE
    End SyncLock
  End Sub

  Public Sub SendStatus()
    Dim DriverStats As New SPIAgentItem.AgentMsg_DriverStats
    Dim CsRet As Integer, Idx As Integer, NumTimerContacts As Integer
    Dim StatusRecs As New List(Of TaskQueueManager.StatusRec)
    Dim FileCopyStatusRecs As Dictionary(Of String, TaskQueueManager.StatusRec) = Nothing
    Dim DriverStatusRecs As List(Of TaskQueueManager.StatusRec) = Nothing
    Dim LockedFileList As List(Of SyncFilesSentStatus.LockedFileItem) = Nothing
    Dim AgentStatus As SPIAgentItem
    Dim RetryListNeeded As Boolean

    ' The agent lists stay locked for the whole send. The early Exit Subs still pass through
    ' Finally, which unlocks them.
    Try
      MSPIFileSync.cSyncAsyncMsgs.LockLists()
      cSPI.SPI_RoutinePush("SPISyncProgress.SendStatus", &HFFFFFFFE)

      If MSPIFileSync.cSyncAsyncMsgs.NumTimerStatusContacts = 0 Then
        cSPI.cSPILog.InsertMsg("No timer driven status contacts. Exiting. ", True)
        Exit Sub
      End If
      If MSPIFileSync.AgentSet Is Nothing Then
        cSPI.cSPILog.InsertMsg("AgentSet is Nothing. ", True)
        Exit Sub
      End If

      ' The status timer is paused while sending. Finally restarts it only while the job is below
      ' 100% and the program isn't terminating, so after JobCompleted it stays stopped.
      If m_TimerStatus IsNot Nothing Then m_TimerStatus.StopTimer()

      ' These queue-manager counts go out with every send. When detailed contacts exist,
      ' NumActiveTasks is replaced by the number of active copy or scan records.
      m_TaskHdr.NumActiveTasks = MSPIFileSync.cQueueMgr.BusyActionCount

      m_TaskHdr.NumItemsQueued = MSPIFileSync.cQueueMgr.RequestQueueCount

      '-- Gather and send the error status and progress info based on the values
      '   of the CanceledBy, CanceledFrom, and MSPIFileSync.SyncStatus property
      If MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts > 0 OrElse MSPIFileSync.cSyncAsyncMsgs.NumSyncLockStatusContacts > 0 Then
        ' Detailed copy and driver data are gathered once per send and shared by all agents. None
        ' is gathered in preview mode. Driver data is gathered only for file-type jobs whose
        ' monitor set uses block mode or file locking.
        If MSPIFileSync.SyncRunMode <> SyncCommon.SyncRunModes.ePreview Then
          '-- Get a List of status info for current actions that are active (one record for each in progress file copy or folder scan)
          If MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts > 0 Then
            MSPIFileSync.cQueueMgr.GetActiveFileCopyStatus(FileCopyStatusRecs)
            If FileCopyStatusRecs IsNot Nothing Then
              m_TaskHdr.NumActiveTasks = FileCopyStatusRecs.Count
            End If
          End If
          If MSPIFileSync.MonitorAgentSet IsNot Nothing AndAlso MSPIFileSync.SyncObjType = SyncAsyncMsgs.SyncObjectTypes.eFile AndAlso _
              (MSPIFileSync.MonitorAgentSet.IsBlockMode OrElse MSPIFileSync.MonitorAgentSet.IsFileLocking) Then
            GetLockAndBlockLevelCopyStatus(DriverStatusRecs, DriverStats, LockedFileList)
          End If
        End If
      End If
      For i As Integer = 0 To UBound(MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents)
        If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i) Is Nothing Then Continue For
        AgentStatus = MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).Agent
        If AgentStatus Is Nothing Then
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Agent=Nothing for IdxStatus={0}", i), True)
          End If
          Continue For
        End If

        If cSPI.cSPILog.LogIsActive Then
          With AgentStatus
            cSPI.cSPILog.InsertMsg(String.Format("Processing status for IdxStatus={0}, Agent={1}, " & _
                                            "Attached={2}, agPgmID={3}, WantSyncLockStatus={4}, TargetId={5}", _
                                            i, .DisplayName, .AgentConnect.Attached, .agPgmID.ToString, _
                                            MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).WantSyncLockStatus, _
                                            .AgentConnect.AgentId.ToString), True)
          End With
        End If
        ' Status agents, StatusD agents and scheduler agents that asked for sync-lock status are
        ' served only outside preview modes; the preview program is served only in preview modes.
        If AgentStatus.AgentConnect.Attached AndAlso _
        (((AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdStatus OrElse AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdStatusD _
           OrElse (AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdScheduler AndAlso MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).WantSyncLockStatus)) _
          AndAlso (MSPIFileSync.SyncRunMode <> SyncCommon.SyncRunModes.ePreview AndAlso MSPIFileSync.SyncRunMode <> SyncCommon.SyncRunModes.ePreviewOnly)) _
        OrElse (AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdPreview AndAlso _
          (MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.ePreview OrElse MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.ePreviewOnly)) _
        ) Then
          MSPIFileSync.cSyncAsyncMsgs.CreateSentStatus(i)
          '-- Display a debug message the first time we have to do this for a given source
          If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).NewStatusContact Then
            cSPI.cSPILog.InsertMsg(String.Format("SentStatus initialized for {0} as PgmId={1}, SyncRunMode={2}.", AgentStatus.AgentName, AgentStatus.agPgmID.ToString, MSPIFileSync.SyncRunMode), True)
            MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).NewStatusContact = False
          End If
          ' Of the agents chosen above, only preview, scheduler, or agents with the READONLY right
          ' bit receive a message; the others only get their SentStatus set up.
          If AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdPreview OrElse AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdScheduler OrElse (MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).Rights And SPIAgentItem.SPIRights.READONLY) <> 0 Then
            '------ Fill in the status records from the detailed status list maintained in the queue manager into the status records
            If AgentStatus.agPgmID <> MSPIFileSync.cSyncCommon.ProgIdScheduler Then
              GetStatusRecords(i, StatusRecs, NumTimerContacts, RetryListNeeded)
            End If
            SendStatusToDestination(i, StatusRecs, FileCopyStatusRecs, DriverStatusRecs, DriverStats, LockedFileList, RetryListNeeded)
          End If
        End If
      Next
    Catch ex As Exception
      Idx = cSPI.SPIErr_Number
      If Idx <> 1025 Then
        MSPIFileSync.AssertDebugNotify(ex, "", vbExclamation)
      End If
    Finally
      '-- Free up the list of status recs created by getting the file copy status
      If StatusRecs IsNot Nothing Then
        ' Frees the unmanaged record memory of every list built during this send;
        ' SendStatusToDestination does not free them.
        For Each recStatusRecs In StatusRecs
          cSPI.SPI_MemoryFree(recStatusRecs.ptrRecord)
        Next
        StatusRecs = Nothing
      End If
      '-- Free up the list of status recs created by getting the file copy status
      If FileCopyStatusRecs IsNot Nothing Then
        For Each recStatusRecs In FileCopyStatusRecs
          cSPI.SPI_MemoryFree(recStatusRecs.Value.ptrRecord)
        Next
        FileCopyStatusRecs = Nothing
      End If
      '-- Free up and recvd status list created by getting the lock or block status
      If DriverStatusRecs IsNot Nothing Then
        For Each recStatusRec In DriverStatusRecs
          cSPI.SPI_MemoryFree(recStatusRec.ptrRecord)
        Next
        DriverStatusRecs = Nothing
      End If
      If m_TimerStatus IsNot Nothing AndAlso m_JobInf.PctComplete <> 100 AndAlso Not MSPIFileSync.TerminateProg Then
        m_TimerStatus.StartTimer()
      End If
      cSPI.SPI_RoutinePop(CsRet)
      MSPIFileSync.cSyncAsyncMsgs.UnlockLists()
    End Try
  End Sub

  Private Sub GetLockAndBlockLevelCopyStatus(ByRef StatusList As List(Of TaskQueueManager.StatusRec), ByRef DriverStats As SPIAgentItem.AgentMsg_DriverStats, ByRef LockedFileList As List(Of SyncFilesSentStatus.LockedFileItem))
    Dim u16 As New Short
    Dim IntSize As Integer = Marshal.SizeOf(u16)
    Dim BufPtr As IntPtr
    Dim DrvStatsBuf As IntPtr = IntPtr.Zero
    Dim i, j, Elapsed, RecSize, SrcRecSize, SrcLenPath As Integer
    Dim CsRet As Integer
    'Blocked dir monitors poll the SPIFileSpy blocking driver with a call to SPIAgent_DriverStats to see if it needs to blocked again
    Static LastStatsTime As DateTime = #1/1/1900#, LastDriverStats As SPIAgentItem.AgentMsg_DriverStats
    Static LastLockedFileList As List(Of SyncFilesSentStatus.LockedFileItem)

    ' Within the back-off window set below, the cached stats and locked file list are returned
    ' without calling the driver. No driver records are added, so this pass sends no open or
    ' locked file records.
    If DateTime.UtcNow < LastStatsTime Then
      DriverStats = LastDriverStats
      LockedFileList = LastLockedFileList
      Exit Sub
    End If
    Try
      cSPI.SPI_RoutinePush("SPISyncProgress.GetLockAndBlockLevelCopyStatus", &HFFFFFFFE)
      DrvStatsBuf = MSPIFileSync.MonitorAgentSet.LocalAgent.SPIAgent_DriverStats(Elapsed)
      ' This exit still runs Finally, where the untouched DriverStats (zero counts from the
      ' caller) is compared with the last values. A missing result is therefore treated, and
      ' cached, as no open or locked files.
      If Elapsed = 0 OrElse DrvStatsBuf = IntPtr.Zero Then Exit Sub
      ' A large Elapsed value backs off further driver calls: over 32000 for 5 seconds, over 16000
      ' for 2 seconds. Smaller values leave LastStatsTime in the past, so the next call queries
      ' again.
      If Elapsed > 32000 Then
        LastStatsTime = DateTime.UtcNow.AddSeconds(5)
      ElseIf Elapsed > 16000 Then
        LastStatsTime = DateTime.UtcNow.AddSeconds(2)
      End If
      ' The driver buffer holds one AgentMsg_DriverStats, then DriverStats.OpenFiles block file
      ' records, then DriverStats.LockedFiles locked file records. Each record has variable-length
      ' data after its struct, and BufPtr walks through them in that order.
      BufPtr = DrvStatsBuf
      DriverStats = DirectCast(Marshal.PtrToStructure(BufPtr, GetType(SPIAgentItem.AgentMsg_DriverStats)), SPIAgentItem.AgentMsg_DriverStats)

      If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(DriverStats.ToString, True)
      If StatusList Is Nothing Then
        StatusList = New List(Of TaskQueueManager.StatusRec)
        StatusList.Capacity = 16
      End If
      'Save the driver status as the first item in the buffer
      RecSize = Marshal.SizeOf(DriverStats)
      ' This variable is reused for every Add below. The list only holds distinct records if
      ' StatusRec is a structure, which is copied on Add.
      Dim DrvStatusRecs As New TaskQueueManager.StatusRec
      DrvStatusRecs.RecPrefix.RecLength = RecSize + Marshal.SizeOf(DrvStatusRecs.RecPrefix)
      DrvStatusRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_DRVSTATUS
      DrvStatusRecs.RecPrefix.Flags = 0
      DrvStatusRecs.ptrRecord = cSPI.SPI_MemoryAllocate(RecSize)
      ' Each record gets its own allocation, owned by the list and freed by SendStatus.
      CopyMemory(DrvStatusRecs.ptrRecord, BufPtr, RecSize)
      StatusList.Add(DrvStatusRecs)
      BufPtr = CType(BufPtr.ToInt64 + Marshal.SizeOf(DriverStats), System.IntPtr)
      ' Only the first record of each file list carries AddComma; RecFlags is cleared after its
      ' first use.
      Dim RecFlags As SyncAsyncMsgs.AgentMsgRecordPrefix_Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
      For i = 1 To DriverStats.OpenFiles
        Dim LockedFile As SPIAgentItem.AgentMsg_DriverBlockFile
        LockedFile = DirectCast(Marshal.PtrToStructure(BufPtr, GetType(SPIAgentItem.AgentMsg_DriverBlockFile)), SPIAgentItem.AgentMsg_DriverBlockFile)
        ' A block file record is its struct followed by NumRoots Short root indexes (IntSize, 2
        ' bytes each) and LenPath path bytes. For example, NumRoots 3 and LenPath 40 give
        ' SizeOf(struct) + 6 + 40 bytes, copied unchanged.
        RecSize = Marshal.SizeOf(LockedFile) + (IntSize * LockedFile.NumRoots) + LockedFile.LenPath
        DrvStatusRecs.RecPrefix.RecLength = RecSize + Marshal.SizeOf(DrvStatusRecs.RecPrefix)
        DrvStatusRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_BLOCKFILELIST
        DrvStatusRecs.RecPrefix.Flags = RecFlags
        RecFlags = 0
        DrvStatusRecs.ptrRecord = cSPI.SPI_MemoryAllocate(RecSize)
        CopyMemory(DrvStatusRecs.ptrRecord, BufPtr, RecSize)
        StatusList.Add(DrvStatusRecs)
        BufPtr = CType(BufPtr.ToInt64 + RecSize, System.IntPtr)
        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(LockedFile.ToString, True)
      Next

      RecFlags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma

      For i = 1 To DriverStats.LockedFiles

        Dim LockedFile As SPIAgentItem.AgentMsg_DriverLockedFile
        LockedFile = DirectCast(Marshal.PtrToStructure(BufPtr, GetType(SPIAgentItem.AgentMsg_DriverLockedFile)), SPIAgentItem.AgentMsg_DriverLockedFile)
        ' The source size uses the driver's original lengths. The record sent is rebuilt below
        ' with a longer path, so BufPtr must advance by SrcRecSize, not RecSize.
        SrcRecSize = Marshal.SizeOf(LockedFile) + LockedFile.LenUserName + LockedFile.LenPath + LockedFile.LenBlockedUserIds
        SrcLenPath = LockedFile.LenPath

        'Record the username and path for the locked file so the agent can display the full path and locker while waiting
        Dim LockOwner As String
        Dim ptrLockOwner As IntPtr = CType(BufPtr.ToInt64 + Marshal.SizeOf(LockedFile), System.IntPtr)
        LockOwner = ""
        ' Byte lengths include the UTF-16 terminator: LenUserName 12 gives 12 \ 2 - 1 = 5
        ' characters. A length of 2 or less holds at most the terminator, and the string stays
        ' empty.
        If LockedFile.LenUserName > 2 Then
          LockOwner = Marshal.PtrToStringUni(ptrLockOwner, LockedFile.LenUserName \ 2 - 1)
        End If
        ptrLockOwner = CType(BufPtr.ToInt64 + Marshal.SizeOf(LockedFile) + LockedFile.LenUserName, System.IntPtr)
        Dim LockedFileName As String = ""
        If LockedFile.LenPath > 2 Then
          LockedFileName = Marshal.PtrToStringUni(ptrLockOwner, LockedFile.LenPath \ 2 - 1)
        End If
        Dim SyncLockFile As SyncFilesSentStatus.LockedFileItem = New SyncFilesSentStatus.LockedFileItem

        ' Owner, blocked ids and path are case-normalized because SendStatusToDestination matches
        ' them with exact string comparisons.
        SyncLockFile.LockOwner = LockOwner.ToLower
        Dim BlockedUsers() As String = Nothing
        ' A multi-string of 4 bytes or less is treated as holding no user ids. In the source the
        ' ids follow the original path, so the pointer advances by the driver's LenPath.
        If LockedFile.LenBlockedUserIds > 4 Then
          ptrLockOwner = CType(ptrLockOwner.ToInt64 + LockedFile.LenPath, System.IntPtr)
          BlockedUsers = cSPI.SPI_MarshalMultiString(ptrLockOwner, LockedFile.LenBlockedUserIds)
          SyncLockFile.BlockedUserIds = New String(UBound(BlockedUsers)) {}
          For j = 0 To UBound(BlockedUsers)
            SyncLockFile.BlockedUserIds(j) = (BlockedUsers(j) & "").ToLower
          Next
        End If
        'Lookup the monitor agent to see if it is a shared folder. If so, prepend the agent name.
        'Otherwise, just use the full path as is
        Dim DirMonAgent As SPIAgentItem = MSPIFileSync.SyncWatch.GetMonAgent(LockedFile.DirMonId)
        If DirMonAgent Is Nothing Then
          cSPI.cSPILog.InsertMsg("Agent=Nothing. Agent offline?", True)
        Else
          ' If the monitor agent is not found, the driver path is sent without the bracketed agent
          ' name.
          LockedFileName = "[" & DirMonAgent.AgentName & "]" & LockedFileName
        End If
        ' LenPath now describes the rebuilt name. A 10-character path with a 3-character agent
        ' name becomes 15 characters, so LenPath = (15 + 1) * 2 = 32.
        LockedFile.LenPath = (Len(LockedFileName) + 1) * 2
        SyncLockFile.LockedFileInfo = LockedFile
        SyncLockFile.Path = LockedFileName.ToUpper
        If LockedFileList Is Nothing Then
          LockedFileList = New List(Of SyncFilesSentStatus.LockedFileItem)
        End If
        LockedFileList.Add(SyncLockFile)
        RecSize = Marshal.SizeOf(LockedFile) + LockedFile.LenUserName + LockedFile.LenPath + LockedFile.LenBlockedUserIds
        DrvStatusRecs.RecPrefix.RecLength = RecSize + Marshal.SizeOf(DrvStatusRecs.RecPrefix)
        DrvStatusRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKFILELIST
        DrvStatusRecs.RecPrefix.Flags = RecFlags
        RecFlags = 0
        DrvStatusRecs.ptrRecord = cSPI.SPI_MemoryAllocate(RecSize)
        ' The outgoing record is laid out in this order: the updated struct, the user name copied
        ' raw from the source, the rebuilt path, and the blocked user ids. The ids are copied raw
        ' from after the source's original path (SrcLenPath).
        Marshal.StructureToPtr(LockedFile, DrvStatusRecs.ptrRecord, False)
        ptrLockOwner = CType(DrvStatusRecs.ptrRecord.ToInt64 + Marshal.SizeOf(LockedFile), System.IntPtr)
        If LockedFile.LenUserName > 0 Then CopyMemory(ptrLockOwner, CType(BufPtr.ToInt64 + Marshal.SizeOf(LockedFile), System.IntPtr), LockedFile.LenUserName)
        ptrLockOwner = CType(DrvStatusRecs.ptrRecord.ToInt64 + Marshal.SizeOf(LockedFile) + LockedFile.LenUserName, System.IntPtr)
        If LockedFile.LenPath > 0 Then CopyMemoryString(ptrLockOwner, LockedFileName, LockedFile.LenPath)
        If LockedFile.LenBlockedUserIds > 0 Then
          ptrLockOwner = CType(DrvStatusRecs.ptrRecord.ToInt64 + Marshal.SizeOf(LockedFile) + LockedFile.LenUserName + LockedFile.LenPath, System.IntPtr)
          CopyMemory(ptrLockOwner, CType(BufPtr.ToInt64 + Marshal.SizeOf(LockedFile) + LockedFile.LenUserName + SrcLenPath, System.IntPtr), LockedFile.LenBlockedUserIds)
        End If
        StatusList.Add(DrvStatusRecs)
        BufPtr = CType(BufPtr.ToInt64 + SrcRecSize, System.IntPtr)
        If cSPI.cSPILog.LogIsActive Then
          If BlockedUsers Is Nothing Then
            cSPI.cSPILog.InsertMsg(LockedFile.ToString & vbCrLf & String.Format("LockOwner={0}, FullPath={1}", LockOwner, LockedFileName), True)
          Else
            cSPI.cSPILog.InsertMsg(LockedFile.ToString & vbCrLf & String.Format("LockOwner={0}, BlockedUsers='{1}', FullPath={2}", LockOwner, String.Join(",", BlockedUsers), LockedFileName), True)
          End If
        End If
      Next
    Catch ex As Exception
      MSPIFileSync.AssertDebugNotify(ex, "", vbExclamation)
    Finally
      ' Only a change from non-empty to empty sends this marker; a list that was already empty
      ' sends nothing.
      If DriverStats.LockedFiles = 0 AndAlso LastDriverStats.LockedFiles > 0 Then
        'Send an empty locked file record. This will clear the old locked file list.
        If StatusList Is Nothing Then
          StatusList = New List(Of TaskQueueManager.StatusRec)
          StatusList.Capacity = 16
        End If
        Dim DrvBlockRecs As New TaskQueueManager.StatusRec
        DrvBlockRecs.RecPrefix.RecLength = Marshal.SizeOf(DrvBlockRecs.RecPrefix)
        DrvBlockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKFILELIST
        DrvBlockRecs.RecPrefix.Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
        DrvBlockRecs.ptrRecord = IntPtr.Zero
        StatusList.Add(DrvBlockRecs)
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(DrvBlockRecs.RecPrefix.ToString, True)
        End If
      End If
      If DriverStats.OpenFiles = 0 AndAlso LastDriverStats.OpenFiles > 0 Then
        'Send an empty open file record. This will clear the old open file list.
        If StatusList Is Nothing Then
          StatusList = New List(Of TaskQueueManager.StatusRec)
          StatusList.Capacity = 16
        End If
        Dim DrvBlockRecs As New TaskQueueManager.StatusRec
        DrvBlockRecs.RecPrefix.RecLength = Marshal.SizeOf(DrvBlockRecs.RecPrefix)
        DrvBlockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_BLOCKFILELIST
        DrvBlockRecs.RecPrefix.Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
        DrvBlockRecs.ptrRecord = IntPtr.Zero
        StatusList.Add(DrvBlockRecs)
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(DrvBlockRecs.RecPrefix.ToString, True)
        End If
      End If

      'Save the last status values so we can avoid over-sending the status info
      LastDriverStats = DriverStats
      LastLockedFileList = LockedFileList
      ' This routine owns the buffer returned by SPIAgent_DriverStats and frees it on every path
      ' that got one.
      If DrvStatsBuf <> IntPtr.Zero Then cSPI.SPI_MemoryFree(DrvStatsBuf)
      cSPI.SPI_RoutinePop(CsRet)
    End Try
  End Sub

  Private Sub SendStatusToDestination(ByVal IdxStatus As Integer, _
        ByVal StatusRecs As List(Of TaskQueueManager.StatusRec), _
        ByVal FileCopyStatusRecs As Dictionary(Of String, TaskQueueManager.StatusRec), _
        ByVal DriverStatusRecs As List(Of TaskQueueManager.StatusRec), _
        ByVal DriverStats As SPIAgentItem.AgentMsg_DriverStats, _
        ByVal LockedFileList As List(Of SyncFilesSentStatus.LockedFileItem), _
        ByVal NeedRetryList As Boolean)

    Dim AsyncInfo As SPIAgentItem.SPIAsyncInfo
    Dim RecHdr As SyncAsyncMsgs.AgentMsgRecordPrefix
    Dim MsgHdr As SyncAsyncMsgs.AgentMsgBlockPrefix
    Dim Idx, SentRec, SentRcvd, SentBlock, SentLockStatus, SentRetry, RetCode As Integer
    Dim EndRcvd, EndBlock, EndLock, EndRetry As Integer
    Dim ControlBytes, HdrSize, SubStatus, Elapsed, CsRet As Integer
    Dim NumRcvdLogged, NumBlockLogged, NumLockLogged As Integer
    Dim StrBuf As IntPtr = IntPtr.Zero
    Dim ptrStr As IntPtr
    Dim AgentStatus As SPIAgentItem = Nothing
    Dim SentStatus As SyncFilesSentStatus
    Dim LckAndBlkStatusList As List(Of TaskQueueManager.StatusRec) = Nothing
    Dim NewLockStatus As Boolean = False 'Set true if a new lock request record needs to be sent
    Dim StatsChanged As Boolean 'Set true when the driver stats and locked file list need to be sent
    Dim ItemsSentToLockStatus As Integer = 0 'The item sent to this request is a new request
    Dim j, k As Integer
    Static LockUpdateCounter As Integer

    HdrSize = Marshal.SizeOf(RecHdr)
    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.SendStatusToDestination", &HFFFFFFFE)

      SentStatus = MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).SentStatus
      AgentStatus = MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).Agent

      'Figure out the type of application and what item lists to send to the client
      With AgentStatus
        ' Decides per program type which lists this agent gets. ProgIdStatusD gets all of them.
        ' The scheduler never gets the shared status records (SentRec starts past the end) and
        ' gets no file copy or retry records. It gets driver data only as lock status records, and
        ' only when it asked for sync-lock status. Every other program gets only the status
        ' records. These parameters are ByVal, so clearing them here affects only this call, and
        ' SendStatus still frees the lists.
        Select Case .agPgmID
          Case MSPIFileSync.cSyncCommon.ProgIdStatusD
          Case MSPIFileSync.cSyncCommon.ProgIdScheduler
            FileCopyStatusRecs = Nothing
            NeedRetryList = False
            SentRec = StatusRecs.Count
            If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).WantSyncLockStatus Then 'The scheduler agent gives this instance of this program the notification that it wants to track lock/blocking status
              NewLockStatus = True
            Else
              DriverStatusRecs = Nothing
            End If
          Case Else
            FileCopyStatusRecs = Nothing
            NeedRetryList = False
            DriverStatusRecs = Nothing
        End Select
      End With


      ' -- Don't even to a send if there is no current status to display or to add to the retry queue
      If DriverStatusRecs IsNot Nothing Then
        ' Lock-status path for a scheduler agent. Instead of raw driver records, it gets one
        ' SPI_MSG_LOCKSTATUS record for each locked file whose owner, or one of whose blocked
        ' users, is in this agent's LockUserIds. The set is resent in full only when it has
        ' changed since the last send.
        If NewLockStatus Then
          'Look for new lock requests
          DriverStatusRecs = Nothing
          If LockedFileList IsNot Nothing Then
            ' SentToSyncLockStatus is recomputed here for this agent, so after the loop it
            ' describes relevance to IdxStatus only. ItemsSentToLockStatus counts the relevant
            ' files.
            For j = 0 To LockedFileList.Count - 1
              With LockedFileList(j)
                .SentToSyncLockStatus = False
                If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).LockUserIds.Keys.Contains(.LockOwner) Then
                  .SentToSyncLockStatus = True
                  ItemsSentToLockStatus += 1
                ElseIf .BlockedUserIds IsNot Nothing Then
                  For k = 0 To UBound(.BlockedUserIds)
                    If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).LockUserIds.Keys.Contains(.BlockedUserIds(k)) Then
                      .SentToSyncLockStatus = True
                      ItemsSentToLockStatus += 1
                      Exit For
                    End If
                  Next
                End If
              End With
            Next
          End If
          Dim NumItemsSent As Integer = 0
          If SentStatus.LastDrvLockedFileList IsNot Nothing Then
            For j = 0 To SentStatus.LastDrvLockedFileList.Count - 1
              If SentStatus.LastDrvLockedFileList(j).SentToSyncLockStatus Then NumItemsSent = NumItemsSent + 1
            Next
          End If

          Dim DontSendStatus As Boolean = False

          ' DontSendStatus set True means the full lock list below is rebuilt and sent. A
          ' different count of relevant files forces that at once. With equal counts, each
          ' relevant file is matched by path against the last sent list.
          If ItemsSentToLockStatus <> NumItemsSent Then
            'One or more of the processes waiting for a file to unlock have gone away/been removed/no longer interests in the file(s) that are locked
            'We can just re-send the array of full status since this count is only expected to be at most a few dozen. It is assumed that this should not happen very often
            DontSendStatus = True
          ElseIf ItemsSentToLockStatus > 0 Then
            'Now look for changes in the existing status items
            For j = 0 To LockedFileList.Count - 1
              For k = 0 To SentStatus.LastDrvLockedFileList.Count - 1
                If SentStatus.LastDrvLockedFileList(k).Path = LockedFileList(j).Path Then
                  If LockedFileList(j).SentToSyncLockStatus <> SentStatus.LastDrvLockedFileList(k).SentToSyncLockStatus Then
                    DontSendStatus = True
                    Exit For
                  End If
                  If LockedFileList(j).SentToSyncLockStatus Then
                    Dim BlockedLength1, BlockedLength2 As Integer
                    BlockedLength1 = 0 : BlockedLength2 = 0
                    If LockedFileList(j).BlockedUserIds IsNot Nothing Then
                      BlockedLength1 = LockedFileList(j).BlockedUserIds.Count
                    End If
                    If SentStatus.LastDrvLockedFileList(k).BlockedUserIds IsNot Nothing Then
                      BlockedLength2 = SentStatus.LastDrvLockedFileList(k).BlockedUserIds.Count
                    End If
                    ' Blocked user ids are compared position by position, so the same ids in a
                    ' different order also count as a change.
                    If LockedFileList(j).LockOwner <> SentStatus.LastDrvLockedFileList(k).LockOwner OrElse BlockedLength1 <> BlockedLength2 Then
                      DontSendStatus = True
                    ElseIf BlockedLength1 > 0 Then
                      For m As Integer = 0 To LockedFileList(j).BlockedUserIds.Length - 1
                        If LockedFileList(j).BlockedUserIds(m) <> SentStatus.LastDrvLockedFileList(k).BlockedUserIds(m) Then
                          DontSendStatus = True
                          Exit For
                        End If
                      Next
                    End If
                  End If
                  Exit For
                End If
              Next
              ' k reaching Count means no previously sent file had this path, so a newly relevant
              ' file forces a resend.
              If k >= SentStatus.LastDrvLockedFileList.Count Then
                If LockedFileList(j).SentToSyncLockStatus Then DontSendStatus = True
              End If
              If DontSendStatus Then Exit For
            Next
          End If
          If DontSendStatus Then
            'more than one file lock request status needs to be sent
            'just resend the complete list of status items
            If SentStatus.LastDrvLockedFileList Is Nothing Then
              SentStatus.LastDrvLockedFileList = New List(Of SyncFilesSentStatus.LockedFileItem)
            Else
              SentStatus.LastDrvLockedFileList.Clear()
            End If
            ' Every record of one resend carries the same UpdateCounter, and each resend a higher
            ' one. The static counter is shared by all agents served by this instance.
            LockUpdateCounter = LockUpdateCounter + 1
            LckAndBlkStatusList = New List(Of TaskQueueManager.StatusRec)
            Dim RecFlags As SyncAsyncMsgs.AgentMsgRecordPrefix_Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
            If LockedFileList IsNot Nothing AndAlso LockedFileList.Count > 0 Then
              For j = 0 To LockedFileList.Count - 1
                With LockedFileList(j)
                  If .SentToSyncLockStatus Then
                    Dim SentSyncLockFile As SyncFilesSentStatus.LockedFileItem = New SyncFilesSentStatus.LockedFileItem
                    If .BlockedUserIds IsNot Nothing Then
                      SentSyncLockFile.BlockedUserIds = New String(UBound(.BlockedUserIds)) {}
                      Array.Copy(.BlockedUserIds, SentSyncLockFile.BlockedUserIds, .BlockedUserIds.Length)
                    End If
                    SentSyncLockFile.LockedFileInfo = .LockedFileInfo
                    SentSyncLockFile.LockOwner = .LockOwner
                    SentSyncLockFile.Path = .Path
                    SentSyncLockFile.SentToSyncLockStatus = .SentToSyncLockStatus
                    SentStatus.LastDrvLockedFileList.Add(SentSyncLockFile)
                    'Send the NEWREQUEST event to the SYNCLOCK program for the new request that is being tracked by that program and by this one
                    If .BlockedUserIds IsNot Nothing AndAlso .BlockedUserIds.Count > 0 Then
                      For k = 0 To UBound(.BlockedUserIds)
                        If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).LockUserIds.Keys.Contains(.BlockedUserIds(k)) Then
                          Dim DrvLockRecs As New TaskQueueManager.StatusRec
                          Dim LockStatus As New SyncAsyncMsgs.AgentMsg_LockStatus
                          ' Lengths are UTF-16 bytes including the terminator: a 10-character path
                          ' gives (10 + 1) * 2 = 22.
                          LockStatus.LenFilePath = (Len(.Path) + 1) * 2
                          LockStatus.LenLockedUserId = (Len(.BlockedUserIds(k)) + 1) * 2
                          LockStatus.LenLockingUserId = (Len(.LockOwner) + 1) * 2
                          LockStatus.UpdateCounter = LockUpdateCounter
                          Elapsed = Marshal.SizeOf(LockStatus) + LockStatus.LenFilePath + LockStatus.LenLockedUserId + LockStatus.LenLockingUserId
                          DrvLockRecs.RecPrefix.RecLength = Elapsed + Marshal.SizeOf(DrvLockRecs.RecPrefix)
                          DrvLockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKSTATUS
                          DrvLockRecs.RecPrefix.Flags = RecFlags
                          RecFlags = 0
                          DrvLockRecs.ptrRecord = cSPI.SPI_MemoryAllocate(Elapsed)
                          Marshal.StructureToPtr(LockStatus, DrvLockRecs.ptrRecord, False)
                          ' The strings follow the struct in the order path, locking user id,
                          ' blocked user id. That is not the order the lengths are set above, and
                          ' readers must use the written order.
                          ptrStr = CType(DrvLockRecs.ptrRecord.ToInt64 + Marshal.SizeOf(LockStatus), System.IntPtr)
                          CopyMemoryString(ptrStr, .Path, LockStatus.LenFilePath)
                          ptrStr = CType(ptrStr.ToInt64 + LockStatus.LenFilePath, System.IntPtr)
                          CopyMemoryString(ptrStr, .LockOwner, LockStatus.LenLockingUserId)
                          ptrStr = CType(ptrStr.ToInt64 + LockStatus.LenLockingUserId, System.IntPtr)
                          CopyMemoryString(ptrStr, .BlockedUserIds(k), LockStatus.LenLockedUserId)
                          LckAndBlkStatusList.Add(DrvLockRecs)
                        End If
                      Next
                    ElseIf MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(IdxStatus).LockUserIds.Keys.Contains(.LockOwner) Then
                      ' A file that is relevant only through its owner gets a record with
                      ' LenLockedUserId 0 and no blocked user string.
                      Dim DrvLockRecs As New TaskQueueManager.StatusRec
                      Dim LockStatus As New SyncAsyncMsgs.AgentMsg_LockStatus
                      LockStatus.LenFilePath = (Len(.Path) + 1) * 2
                      LockStatus.LenLockedUserId = 0
                      LockStatus.LenLockingUserId = (Len(.LockOwner) + 1) * 2
                      LockStatus.UpdateCounter = LockUpdateCounter
                      Elapsed = Marshal.SizeOf(LockStatus) + LockStatus.LenFilePath + LockStatus.LenLockedUserId + LockStatus.LenLockingUserId
                      DrvLockRecs.RecPrefix.RecLength = Elapsed + Marshal.SizeOf(DrvLockRecs.RecPrefix)
                      DrvLockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKSTATUS
                      DrvLockRecs.RecPrefix.Flags = RecFlags
                      RecFlags = 0
                      DrvLockRecs.ptrRecord = cSPI.SPI_MemoryAllocate(Elapsed)
                      Marshal.StructureToPtr(LockStatus, DrvLockRecs.ptrRecord, False)
                      ptrStr = CType(DrvLockRecs.ptrRecord.ToInt64 + Marshal.SizeOf(LockStatus), System.IntPtr)
                      CopyMemoryString(ptrStr, .Path, LockStatus.LenFilePath)
                      ptrStr = CType(ptrStr.ToInt64 + LockStatus.LenFilePath, System.IntPtr)
                      CopyMemoryString(ptrStr, .LockOwner, LockStatus.LenLockingUserId)
                      LckAndBlkStatusList.Add(DrvLockRecs)
                    End If

                  End If
                End With
              Next
            End If
            'Send a flag to tell the BLOCKDIR program all requests have been received
            If LckAndBlkStatusList.Count = 0 Then
              ' The batch always ends with a prefix-only record flagged Last. With no relevant
              ' files it is also flagged Failed, so an empty batch still arrives as a complete
              ' one.
              Dim DrvLockRecs As New TaskQueueManager.StatusRec
              DrvLockRecs.RecPrefix.RecLength = Marshal.SizeOf(DrvLockRecs.RecPrefix)
              DrvLockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKSTATUS
              DrvLockRecs.RecPrefix.Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.Failed Or SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.Last
              LckAndBlkStatusList.Add(DrvLockRecs)
            Else
              Dim DrvLockRecs As New TaskQueueManager.StatusRec
              DrvLockRecs.RecPrefix.RecLength = Marshal.SizeOf(DrvLockRecs.RecPrefix)
              DrvLockRecs.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_LOCKSTATUS
              DrvLockRecs.RecPrefix.Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.Last
              LckAndBlkStatusList.Add(DrvLockRecs)
            End If
          End If
        Else
          'Otherwise, send the driver stats even if none if the other info has changed
          If DriverStats.TotalBlockBytes <> SentStatus.LastDriverStats.TotalBlockBytes OrElse _
             DriverStats.TotalBlockFiles <> SentStatus.LastDriverStats.TotalBlockFiles OrElse _
             DriverStats.TotalLockedFiles <> SentStatus.LastDriverStats.TotalLockedFiles OrElse _
             DriverStats.TotalLockFails <> SentStatus.LastDriverStats.TotalLockFails OrElse _
             DriverStats.OpenFiles <> SentStatus.LastDriverStats.OpenFiles OrElse _
             DriverStats.LockedFiles <> SentStatus.LastDriverStats.LockedFiles Then
            'At least one of the stats fields has changed. send the entire record without checking the file list
            StatsChanged = True
          ElseIf SentStatus.LastDrvLockedFileList Is Nothing Then
            ' Without lock tracking, driver records are resent in these cases: any summary counter
            ' differs from what this agent was last sent, nothing was sent yet, or the locked file
            ' list differs in length or in a compared field. A list that was sent empty and is
            ' still empty sends nothing.
            StatsChanged = True
          ElseIf SentStatus.LastDrvLockedFileList.Count = 0 AndAlso (LockedFileList Is Nothing OrElse LockedFileList.Count = 0) Then
            'Dont send anything if it is already sent and hasnt changed
          ElseIf LockedFileList Is Nothing Then
            StatsChanged = True
          ElseIf LockedFileList.Count <> SentStatus.LastDrvLockedFileList.Count Then
            StatsChanged = True
          Else
            'For performance, just assume if something in the stats has changed we have to resend everything if we sent the values once
            'It has been observed that there are normally less than a few dozen locks normally when in blocker mode, so this is not likely to matter
            'Check to see that at least one of the most important info fields has changed for the current set of locks
            'Accesses are denied for all these files. I don't see any reason to keep sending updates from the block driver saying these locks occurred again
            '(The field ResetAccessAttempts is cleared to 0 in the LockedFileList each time the status is sent to the client while the driver field
            'is kept updated as each attempt failure occures. ResetAccessAttempts is checked in DBTables.Update for the Queue table)
            For j = 0 To LockedFileList.Count - 1
              ' Files are compared by position against the last sent list, so the same files in a
              ' different order also count as changed.
              With LockedFileList(j)
                If .LockedFileInfo.LenPath <> SentStatus.LastDrvLockedFileList(j).LockedFileInfo.LenPath OrElse _
                   .LockedFileInfo.LenUserName <> SentStatus.LastDrvLockedFileList(j).LockedFileInfo.LenUserName OrElse _
                   .LockedFileInfo.NumAccessFails <> SentStatus.LastDrvLockedFileList(j).LockedFileInfo.NumAccessFails OrElse _
                   .LockedFileInfo.SourceRootIdx <> SentStatus.LastDrvLockedFileList(j).LockedFileInfo.SourceRootIdx OrElse _
                   LockedFileList(j).Path <> SentStatus.LastDrvLockedFileList(j).Path Then
                  'One of the important fields has changed. Force all the locked file records to be resent
                  StatsChanged = True
                  Exit For
                End If
                With SentStatus.LastDrvLockedFileList(j)
                  If LockedFileList(j).BlockedUserIds IsNot Nothing AndAlso LockedFileList(j).BlockedUserIds.Length > 0 AndAlso _
                          .BlockedUserIds Is Nothing Then
                    StatsChanged = True
                    Exit For
                  ElseIf (LockedFileList(j).BlockedUserIds Is Nothing OrElse LockedFileList(j).BlockedUserIds.Length = 0) AndAlso _
                          .BlockedUserIds IsNot Nothing AndAlso .BlockedUserIds.Length > 0 Then
                    StatsChanged = True
                    Exit For
                  ElseIf LockedFileList(j).BlockedUserIds IsNot Nothing AndAlso .BlockedUserIds IsNot Nothing Then
                    If LockedFileList(j).BlockedUserIds.Length <> .BlockedUserIds.Length Then
                      StatsChanged = True
                      Exit For
                    Else
                      For k = 0 To UBound(.BlockedUserIds)
                        If LockedFileList(j).BlockedUserIds(k) <> .BlockedUserIds(k) Then
                          StatsChanged = True
                          Exit For
                        End If
                      Next
                      If StatsChanged Then Exit For
                    End If
                  End If
                End With
              End With
            Next
          End If
        End If
      End If

      ' Only a send that goes ahead updates this agent's last-sent copy. Otherwise the driver
      ' records are dropped for this agent, so unchanged stats are not repeated. In the
      ' lock-status path they were already replaced by LckAndBlkStatusList.
      If Not NewLockStatus AndAlso StatsChanged Then
        SentStatus.LastDriverStats = DriverStats
        If SentStatus.LastDrvLockedFileList Is Nothing Then
          SentStatus.LastDrvLockedFileList = New List(Of SyncFilesSentStatus.LockedFileItem)
        Else
          SentStatus.LastDrvLockedFileList.Clear()
        End If
        If LockedFileList IsNot Nothing AndAlso LockedFileList.Count > 0 Then
          SentStatus.LastDrvLockedFileList.AddRange(LockedFileList)
        End If
      Else
        DriverStatusRecs = Nothing
      End If

      If cSPI.cSPILog.LogIsActive Then
        If FileCopyStatusRecs IsNot Nothing Then
          NumRcvdLogged = FileCopyStatusRecs.Count
        End If
        If DriverStatusRecs IsNot Nothing Then
          NumBlockLogged = DriverStatusRecs.Count
        End If
        If LckAndBlkStatusList IsNot Nothing Then
          NumLockLogged = LckAndBlkStatusList.Count
        End If
        cSPI.cSPILog.InsertMsg(String.Format("Agent={0}, agPgmID={1}, StatusRecs.Count={2}, FileCopyStatusRecs.Count={3}, DriverStatusRecs.Count={4}, NeedRetryList={5}, LockStatusRecCount={6}", AgentStatus.DisplayName, AgentStatus.agPgmID.ToString, StatusRecs.Count, NumRcvdLogged, NumBlockLogged, NeedRetryList, NumLockLogged), True)
      End If

      ' The scheduler counts as having no status records even when StatusRecs is filled, so it
      ' returns here unless it has lock, driver or retry data.
      If StatusRecs.Count = 0 OrElse AgentStatus.agPgmID = MSPIFileSync.cSyncCommon.ProgIdScheduler Then
        If FileCopyStatusRecs Is Nothing OrElse FileCopyStatusRecs.Count = 0 Then
          If DriverStatusRecs Is Nothing OrElse DriverStatusRecs.Count = 0 Then
            If LckAndBlkStatusList Is Nothing OrElse LckAndBlkStatusList.Count = 0 Then
              If Not NeedRetryList Then
                Exit Sub
              End If
            End If
          End If
        End If
      End If

      Do
        ControlBytes = Marshal.SizeOf(AsyncInfo) + Marshal.SizeOf(MsgHdr)
        ' When every record fits, the For loop leaves Idx at StatusRecs.Count, one past the last
        ' index, and the write loop below runs SentRec up to Idx - 1. When none fit, Idx stays at
        ' SentRec and nothing from this list is written.
        For Idx = SentRec To StatusRecs.Count - 1
          Elapsed = ControlBytes + StatusRecs(Idx).RecPrefix.RecLength
          If Elapsed > MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then
            Exit For
          Else
            ControlBytes = Elapsed
          End If
        Next

        ' Same pattern; EndRcvd ends one past the last record that fits. A dictionary has no
        ' index, so ElementAtOrDefault walks Values in enumeration order, which must not change
        ' between this sizing loop and the write loop.
        If FileCopyStatusRecs IsNot Nothing Then
          For EndRcvd = SentRcvd To FileCopyStatusRecs.Count - 1
            Elapsed = ControlBytes + FileCopyStatusRecs.Values.ElementAtOrDefault(EndRcvd).RecPrefix.RecLength
            If Elapsed > MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then
              Exit For
            Else
              ControlBytes = Elapsed
            End If
          Next
        End If

        If DriverStatusRecs IsNot Nothing Then
          For EndBlock = SentBlock To DriverStatusRecs.Count - 1
            Elapsed = ControlBytes + DriverStatusRecs(EndBlock).RecPrefix.RecLength
            If Elapsed > MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then
              Exit For
            Else
              ControlBytes = Elapsed
            End If
          Next
        End If

        If LckAndBlkStatusList IsNot Nothing Then
          For EndLock = SentLockStatus To LckAndBlkStatusList.Count - 1
            Elapsed = ControlBytes + LckAndBlkStatusList(EndLock).RecPrefix.RecLength
            If Elapsed > MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then
              Exit For
            Else
              ControlBytes = Elapsed
            End If
          Next
        End If

        ' An empty retry list is still reported as one prefix-only SPI_MSG_QUEUED_FOR_RETRY record
        ' of HdrSize bytes, so the receiver gets an explicit empty queue. It is added only if it
        ' still fits.
        If NeedRetryList Then
          If m_RetryEventList.Count = 0 Then
            RetCode = ControlBytes + HdrSize
            If RetCode <= MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then _
                      ControlBytes = RetCode
          Else
            ' Starts from EndRetry rather than SentRetry; after the previous pass's write loop
            ' both hold the same value.
            For EndRetry = EndRetry To m_RetryEventList.Count - 1
              Elapsed = ControlBytes + m_RetryEventList(EndRetry).RecPrefix.RecLength
              If Elapsed > MSPIFileSync.AgentSet.SPIAgent_MaxControlBufsize Then Exit For
              ControlBytes = Elapsed
            Next
          End If
        End If

        ' The size is exactly what the sizing loops counted. Each record is written as its prefix
        ' (HdrSize bytes) followed by RecLength - HdrSize payload bytes from ptrRecord. A record
        ' whose RecLength equals HdrSize, such as the empty-list markers, writes only its prefix.
        StrBuf = cSPI.SPI_MemoryAllocate(ControlBytes)

        Dim ptrEndStruct As IntPtr = CType(StrBuf.ToInt64 + ControlBytes, System.IntPtr)
        Dim ptrCurStruct As IntPtr = StrBuf

        '-- Set the length in the async info struct to the total buffer length plus info struct itself
        AsyncInfo.StructVersion = -5535
        ' StructSize covers the whole buffer; MsgLength below counts the message header and all
        ' records, but not the async info struct.
        AsyncInfo.StructSize = ControlBytes
        AsyncInfo.OrigAgentID = MSPIFileSync.AgentSet.LocalAgent.AgentConnect.AgentId
        AsyncInfo.Events = 0
        AsyncInfo.Action = SPIAgentItem.SPIAsyncInfo_Action.Yield
        Marshal.StructureToPtr(AsyncInfo, ptrCurStruct, False)
        ptrCurStruct = CType(ptrCurStruct.ToInt64 + Marshal.SizeOf(AsyncInfo), System.IntPtr)

        '-- Setup the control bytes msghdr with the length of the entire amount minus the size of the async info struct
        MsgHdr.MsgApp = MSPIFileSync.cSyncCommon.ProgIdSyncFiles
        MsgHdr.MsgLength = ControlBytes - Marshal.SizeOf(AsyncInfo)
        MsgHdr.MsgVersion = 1
        Marshal.StructureToPtr(MsgHdr, ptrCurStruct, False)
        ptrCurStruct = CType(ptrCurStruct.ToInt64 + Marshal.SizeOf(MsgHdr), System.IntPtr)
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(MsgHdr.ToString, True)
        End If
        For SentRec = SentRec To Idx - 1
          Marshal.StructureToPtr(StatusRecs(SentRec).RecPrefix, ptrCurStruct, False)
          ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
          SubStatus = StatusRecs(SentRec).RecPrefix.RecLength - HdrSize
          If SubStatus > 0 Then
            CopyMemory(ptrCurStruct, StatusRecs(SentRec).ptrRecord, SubStatus)
            ptrCurStruct = CType(ptrCurStruct.ToInt64 + SubStatus, System.IntPtr)
          End If
        Next

        If FileCopyStatusRecs IsNot Nothing Then
          For SentRcvd = SentRcvd To EndRcvd - 1
            Marshal.StructureToPtr(FileCopyStatusRecs.Values.ElementAtOrDefault(SentRcvd).RecPrefix, ptrCurStruct, False)
            ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
            SubStatus = FileCopyStatusRecs.Values.ElementAtOrDefault(SentRcvd).RecPrefix.RecLength - HdrSize
            If SubStatus > 0 Then
              CopyMemory(ptrCurStruct, FileCopyStatusRecs.Values.ElementAtOrDefault(SentRcvd).ptrRecord, SubStatus)
              ptrCurStruct = CType(ptrCurStruct.ToInt64 + SubStatus, System.IntPtr)
            End If
          Next
        End If

        If DriverStatusRecs IsNot Nothing Then
          For SentBlock = SentBlock To EndBlock - 1
            Marshal.StructureToPtr(DriverStatusRecs(SentBlock).RecPrefix, ptrCurStruct, False)
            ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
            SubStatus = DriverStatusRecs(SentBlock).RecPrefix.RecLength - HdrSize
            If SubStatus > 0 Then
              CopyMemory(ptrCurStruct, DriverStatusRecs(SentBlock).ptrRecord, SubStatus)
              ptrCurStruct = CType(ptrCurStruct.ToInt64 + SubStatus, System.IntPtr)
            End If
          Next
        End If

        If LckAndBlkStatusList IsNot Nothing Then
          For SentLockStatus = SentLockStatus To EndLock - 1
            Marshal.StructureToPtr(LckAndBlkStatusList(SentLockStatus).RecPrefix, ptrCurStruct, False)
            ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
            SubStatus = LckAndBlkStatusList(SentLockStatus).RecPrefix.RecLength - HdrSize
            If SubStatus > 0 Then
              CopyMemory(ptrCurStruct, LckAndBlkStatusList(SentLockStatus).ptrRecord, SubStatus)
              ptrCurStruct = CType(ptrCurStruct.ToInt64 + SubStatus, System.IntPtr)
            End If
          Next
        End If

        If NeedRetryList Then
          If m_RetryEventList.Count = 0 Then
            Dim RecFill As New SyncAsyncMsgs.AgentMsgRecordPrefix
            RecFill.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_QUEUED_FOR_RETRY
            RecFill.RecLength = HdrSize
            RecFill.Flags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
            Marshal.StructureToPtr(RecFill, ptrCurStruct, False)
            ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
          Else
            For SentRetry = SentRetry To EndRetry - 1
              Marshal.StructureToPtr(m_RetryEventList(SentRetry).RecPrefix, ptrCurStruct, False)
              ptrCurStruct = CType(ptrCurStruct.ToInt64 + HdrSize, System.IntPtr)
              SubStatus = m_RetryEventList(SentRetry).RecPrefix.RecLength - HdrSize
              If SubStatus > 0 Then
                CopyMemory(ptrCurStruct, m_RetryEventList(SentRetry).ptrRecord, SubStatus)
                ptrCurStruct = CType(ptrCurStruct.ToInt64 + SubStatus, System.IntPtr)
              End If
            Next
          End If
        End If
        ' Checks the sizing loops against the write loops. If they ever disagree on which records
        ' go in this buffer, the pointer misses the end and the buffer is not sent.
        If ptrEndStruct <> ptrCurStruct Then
          Throw New ApplicationException("Incorrect buffer pointer. ")
        End If

        ' Only the two headers means no pending record fit. Leaving here also ends the loop when a
        ' single record is larger than the maximum buffer and could never fit.
        If ControlBytes = Marshal.SizeOf(AsyncInfo) + Marshal.SizeOf(MsgHdr) Then
          Exit Sub
        ElseIf MSPIFileSync.cSyncAsyncMsgs.ASyncBlockSend(AgentStatus, StrBuf, ControlBytes, IdxStatus) Then
          cSPI.SPI_MemoryFree(StrBuf)
        Else
          Exit Sub
        End If
        ' The loop ends only when every list's cursor has passed its last record. The retry list
        ' counts as done when it isn't wanted.
        If SentRec >= StatusRecs.Count AndAlso _
            (FileCopyStatusRecs Is Nothing OrElse SentRcvd >= FileCopyStatusRecs.Count) AndAlso _
            (LckAndBlkStatusList Is Nothing OrElse SentLockStatus >= LckAndBlkStatusList.Count) AndAlso _
            (m_RetryEventList Is Nothing OrElse ((Not NeedRetryList) OrElse SentRetry >= m_RetryEventList.Count)) Then
          If DriverStatusRecs Is Nothing OrElse SentBlock >= DriverStatusRecs.Count Then Exit Do
        End If
      Loop

    Catch ex As Exception
      MSPIFileSync.AssertDebugNotify(ex, "", vbExclamation)
    Finally
      If StrBuf <> IntPtr.Zero Then cSPI.SPI_MemoryFree(StrBuf)
      If LckAndBlkStatusList IsNot Nothing Then
        For Each recStatusRecs In LckAndBlkStatusList
          cSPI.SPI_MemoryFree(recStatusRecs.ptrRecord)
        Next
        LckAndBlkStatusList = Nothing
      End If
      cSPI.SPI_RoutinePop(CsRet)
    End Try

  End Sub

  '--  Ping the Preview program while in progress 
  Friend Sub PingPreview()
    Static PingCount As Integer
    Dim MsgSent As Boolean
    Dim CsRet As Integer
    Dim CancelSts As SyncCommon.SyncStsTypes
    Dim PreviewFound As Boolean

    Try
      CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.PingPreview", &HFFFFFFFE)
      'Progress.WaitingForPreview now is told to turn false when a receive from a PREVIEW process results in receiving its startup message
      'Look to see if the preview program started and is sending messages
      MSPIFileSync.Progress.TimerPreview.StopTimer()

      ' The ping timer was stopped above and restarts only at the end of a normal pass, so every
      ' early exit, this one included, leaves it stopped. Nothing is awaited in a normal sync, or
      ' in preview-only mode after a system error.
      If MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.eSync OrElse _
          (MSPIFileSync.SyncRunMode = SyncCommon.SyncRunModes.ePreviewOnly AndAlso _
          MSPIFileSync.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SYSTEM_ERROR) Then Exit Sub

      CancelSts = SyncCommon.SyncStsTypes.WAITING_PREVIEW_STARTUP
      If MSPIFileSync.IsJobCanceling(CancelSts) Then
        MSPIFileSync.Progress.WaitingForPreview = False
        MSPIFileSync.CanceledBy = "System"
        MSPIFileSync.CanceledFrom = MSPIFileSync.AgentSet.LocalAgent.AgentName
        MSPIFileSync.CancelRequestType = SyncCommon.SyncStsTypes.ON_JOB_CANCEL
        MSPIFileSync.SyncWatch.WorkIsReadyEvent.Set()
        Exit Sub
      End If

      'Check to see if the preview program has been started to collect async status results
      MsgSent = MSPIFileSync.cSyncAsyncMsgs.ASyncMsgSend(SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_PROG_PINGPREVIEW, IntPtr.Zero, Nothing, Nothing, MSPIFileSync.cSyncCommon.ProgIdPreview, "", 0, 0, "", 0)
      PreviewFound = False
      For i As Integer = 0 To UBound(MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents)
        If MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i) IsNot Nothing AndAlso _
            MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).Agent.AgentConnect.Attached AndAlso _
            MSPIFileSync.cSyncAsyncMsgs.MonitoredAgents(i).Agent.agPgmID = MSPIFileSync.cSyncCommon.ProgIdPreview Then
          PreviewFound = True
          Exit For
        End If
      Next

      '-- If cancel was hit via the STATUS program or the timer detected a cancel then set the flag to ignore waiting for the preview to start
      If Not PreviewFound Then
        ' An attached preview program must appear among the monitored agents; without one the job
        ' is canceled, and the check below then closes it.
        MSPIFileSync.SyncWatch.CancelJob(SyncCommon.SyncStsTypes.ON_JOB_CANCEL)
      End If
      CancelSts = SyncCommon.SyncStsTypes.WAITING_PREVIEW_STARTUP
      If MSPIFileSync.IsJobCanceling(CancelSts) Then
        MSPIFileSync.Progress.WaitingForPreview = False
        cSPI.SPI_ErrClear()
        MSPIFileSync.AssertDebugNotify(Nothing, SPI_Msg(3908) & SPI_Msg(3909), vbInformation)
        SyncFiles.SyncCloseJob()
        Exit Sub
      End If

      ' The static PingCount counts failures across calls, and any successful ping resets it. The
      ' first two consecutive failures are tolerated; the third closes the job.
      If Not MsgSent Then
        'Couldnt send to the preview program. Need to quit sending misc status for off again reasons
        If PingCount > 1 Then
          MSPIFileSync.Progress.WaitingForPreview = False
          cSPI.SPI_ErrClear()
          MSPIFileSync.AssertDebugNotify(Nothing, SPI_Msg(3910) & SPI_Msg(3909), vbInformation)
          SyncFiles.SyncCloseJob()
          Exit Sub
        Else
          PingCount = PingCount + 1
        End If
      Else
        PingCount = 0
      End If
      MSPIFileSync.Progress.TimerPreview.StartTimer()
      Exit Sub
    Catch ex As Exception
      MSPIFileSync.AssertDebugNotify(ex, "", vbExclamation)
    Finally
      cSPI.SPI_RoutinePop(CsRet)
    End Try

  End Sub

  Public Sub UpdateCountersByEvent(ByVal EventSeverity As SPICommon.EventSeverity, _
      Optional ByVal EventCategory As SPICommon.EventCategory = SPICommon.EventCategory.UndefinedCategory, _
      Optional ByVal IsDir As Boolean = False, Optional ByVal Level As ProgressTypes = ProgressTypes.eTask)
    ' Success events map to counter slots: copied to NEWERDEST, deleted to OLDERDEST, renamed to
    ' MISSINGDEST, and overwritten or deferred to SAMEDATEDIFFSIZE. Other success categories are
    ' not counted. Warnings and worse count only at step or job level, so the default eTask level
    ' counts nothing.
    Select Case EventSeverity
      Case SPICommon.EventSeverity.Success
        Select Case EventCategory
          Case SPICommon.EventCategory.SyncFileCopied, _
              SPICommon.EventCategory.SyncDirCopied
            StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.NEWERDEST, IsDir)
          Case SPICommon.EventCategory.SyncFileDeleted
            StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.OLDERDEST, IsDir)
          Case SPICommon.EventCategory.SyncFileRenamed, _
              SPICommon.EventCategory.SyncDirRenamed
            StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.MISSINGDEST, IsDir)
          Case SPICommon.EventCategory.SyncFileOverwritten, _
             SPICommon.EventCategory.SyncFileDeferred
            StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.SAMEDATEDIFFSIZE, IsDir)
        End Select

      Case SPICommon.EventSeverity.Warning
        If Level = MSPISyncProgress.ProgressTypes.estep Then
          StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS, IsDir)
        ElseIf Level = MSPISyncProgress.ProgressTypes.eJob Then
          JobCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMEXCEPTIONS, IsDir)
        End If
      ' Relies on severities worse than Warning having larger enum values.
      Case Is > SPICommon.EventSeverity.Warning
        If Level = MSPISyncProgress.ProgressTypes.estep Then
          StepCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS, IsDir)
        ElseIf Level = MSPISyncProgress.ProgressTypes.eJob Then
          JobCountAdd(SyncAsyncMsgs.AgentMsg_CounterIndexes.NUMERRORS, IsDir)
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Matched against SPITimer.EventType in ISPITimer_Tick, which handles only SendStatus and
  ''' PingPreview.
  ''' </summary>
  Public Enum EnumTimers
    SendStatus = 1
    PingPreview = 2
    SyncWatch = 3
  End Enum

  ''' <summary>
  ''' Refreshes the queue counters in RelSet and rebuilds m_RetryEventList, at most 20 records, from
  ''' the Queue table. A refresh is forced every 10 seconds while a job is in progress and on every
  ''' call while detailed status is watched; otherwise it runs at most once every 5 seconds.
  ''' </summary>
  Friend Sub ComputeNumQueuedForRetry()
    Dim JrnlCount As Integer
    Dim JrnlWorkTime As DateTime
    Dim RetVal As Integer = 0
    Dim CsRet As Integer, UnlockedLists As Boolean
    Dim PaddedStatusRec As SyncAsyncMsgs.AgentMsg_QueuedEvent
    Dim msgText As String
    Dim execTime As TimeSpan
    Dim StatusRec As TaskQueueManager.StatusRec
    Dim ptrString As IntPtr, StatusPtr As IntPtr
    Dim eFlags As SyncAsyncMsgs.AgentMsgRecordPrefix_Flags
    Dim Idx As Integer

    Static mustRefreshRetryEventList As DateTime = #1/1/1900#
    Static LastUpdate As DateTime = #1/1/1900#
    If MSPIFileSync.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.JOB_IN_PROGRESS AndAlso _
       (DateTime.UtcNow > mustRefreshRetryEventList) Then
      NeedRetryCounts = True
      mustRefreshRetryEventList = DateTime.UtcNow.AddSeconds(10)
    End If
    If MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts > 0 Then
      NeedRetryCounts = True
    End If

    If NeedRetryCounts Then
      If MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts = 0 AndAlso MSPIFileSync.cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.JOB_IN_PROGRESS Then
        Exit Sub
      End If

      ' A call within 5 seconds of the last refresh only keeps the flag set for the next call.
      If MSPIFileSync.cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.JOB_IN_PROGRESS AndAlso DateTime.UtcNow < LastUpdate Then
        'Don't update more than every 5 seconds when not in the middle of a copy
        NeedRetryCounts = True 'Make sure they are updated on next pass
        Exit Sub
      End If
      Try
        CsRet = cSPI.SPI_RoutinePush("SPISyncProgress.ComputeNumQueuedForRetry", &HFFFFFFFE)
        ' Exits before NeedRetryCounts is cleared, so with no relations the refresh is tried again
        ' on the next call.
        If Len(MSPIFileSync.SyncWatch.RelationIdList) = 0 Then Exit Sub
        NeedRetryCounts = False

        '-- Count how many statuses can possibly be fetched
        Dim MustRunThis As DateTime = DateTime.UtcNow.AddHours(1)
        ' Rows due before MustRunThis count as must-process: 6 seconds ahead while a job runs, one
        ' hour ahead otherwise.
        If MSPIFileSync.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.JOB_IN_PROGRESS Then
          MustRunThis = DateTime.UtcNow.AddSeconds(6)
        End If
        LastUpdate = DateTime.UtcNow.AddSeconds(5)
        Dim SqlCmd As String
        Dim ReturnVal As Object = Nothing
        SqlCmd = String.Concat("Select Count(*) From Queue WHERE RelationId in (", _
                              MSPIFileSync.SyncWatch.RelationIdList, ") ")

        MSPIFileSync.cAdoNet.ExecuteCmd(String.Concat(SqlCmd, " and QRunTime < ", _
                          MSPIFileSync.cAdoNet.SQLDateTime(MustRunThis, False)), , , Nothing, _
                          Nothing, ReturnVal)
        If ReturnVal IsNot Nothing Then
          MSPIFileSync.RelSet.NumQueuedMustProcess = CInt(ReturnVal)
          If MSPIFileSync.RelSet.NumQueuedMustProcess > 0 Then
            If MustRunThis < MSPIFileSync.SyncWatch.DBQueueLowDate Then
              MSPIFileSync.SyncWatch.DBQueueLowDate = MustRunThis
            End If
          End If
        Else
          MSPIFileSync.RelSet.NumQueuedMustProcess = 0
        End If

        ' NumQueuedMustProcess becomes 1 here as a marker for due journal work, not as a count of
        ' it.
        If MSPIFileSync.RelSet.NumQueuedMustProcess = 0 Then
          JrnlCount = MSPIFileSync.cQueueMgr.JrnlWorkQueueCount(JrnlWorkTime)
          If JrnlCount > 0 AndAlso JrnlWorkTime <= DateTime.UtcNow Then
            MSPIFileSync.RelSet.NumQueuedMustProcess = 1 'Count of Jrnlwork items. Items with journalwork required wont get the status updated in the DB (to save journal space)
          End If
        End If
        ReturnVal = Nothing
        MSPIFileSync.cAdoNet.ExecuteCmd(String.Concat("Select Min(QRunTime) From Queue WHERE RelationId in (", _
                          MSPIFileSync.SyncWatch.RelationIdList, ") "), , , Nothing, _
                          Nothing, ReturnVal)
        If ReturnVal IsNot Nothing AndAlso Not IsDBNull(ReturnVal) Then
          MSPIFileSync.SyncWatch.DBQueueLowDate = CDate(ReturnVal)
        End If
        MSPIFileSync.cAdoNet.ExecuteCmd(SqlCmd, , , Nothing, _
      Nothing, ReturnVal)
        If ReturnVal IsNot Nothing Then
          RetVal = CInt(ReturnVal)
        Else : RetVal = 0
        End If
        ' NumQueuedForRetry excludes EventType 132 rows and rows flagged NotPending;
        ' TotalQueueItems in the log is the unfiltered count.
        MSPIFileSync.cAdoNet.ExecuteCmd(SqlCmd & "and EventType <> " & 132 & _
                       " and Flags <> " & SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.NotPending & _
                       " ", , , Nothing, _
      Nothing, ReturnVal)
        If ReturnVal IsNot Nothing Then
          MSPIFileSync.RelSet.NumQueuedForRetry = CInt(ReturnVal)
        Else : MSPIFileSync.RelSet.NumQueuedForRetry = 0
        End If
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("NumQueuedForRetry={0:n0}, NumQueuedMustProcess={1:n0}, TotalQueueItems={2:n0}", _
                                          MSPIFileSync.RelSet.NumQueuedForRetry, _
                                          MSPIFileSync.RelSet.NumQueuedMustProcess, RetVal), _
                                          True)
        End If
        ' Without detailed contacts only the counters are refreshed, and m_RetryEventList keeps
        ' its previous records.
        If MSPIFileSync.cSyncAsyncMsgs.NumDetailedStatusContacts = 0 Then
          Exit Sub
        End If
        Dim RetryW As DBTables.QueueDataTable = Nothing
        ' Rows are fetched only when something must be processed; otherwise RetryW stays Nothing
        ' and the list is emptied below.
        If MSPIFileSync.RelSet.NumQueuedMustProcess > 0 Then
          SqlCmd = "Select top 20 * From Queue WHERE RelationId in (" & _
                              MSPIFileSync.SyncWatch.RelationIdList & ") and Flags <> " & _
                              SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.NotPending & " "
          SqlCmd = String.Concat(SqlCmd, " Order by QRunTime ")

          RetryW = New DBTables.QueueDataTable

          Try
            If MSPIFileSync.cAdoNet.IsSqlServer Then
              'Work around in R2 for SQL 2000 bug. This has strange behavior when datatype of a column is nvarchar(max)
              'This workaround isnt currently needed, but left here in case we want the R2 DB to remain SQL Express 2005 compatible
              RetryW.Columns("QItemSubPath").MaxLength = 400
            End If
            'Don't allow any unique key constraint failures to occur if attempting to add the same row to this temp table twice
            RetryW.Constraints.Clear()
            MSPIFileSync.cAdoNet.FillDataTable(SqlCmd, , , 600, Nothing, Nothing, False, RetryW)
          Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.cSPILog.InsertMsg(String.Concat("QueryResult:", SPIAdoNet.DisplayTableRows(RetryW, True)))
          End Try
        End If ' MSPIFileSync.RelSet.NumQueuedMustProcess > 0

        ' The list is swapped under the agent-list lock because SendStatusToDestination reads it
        ' while that lock is held. UnlockedLists records that Finally must release the lock.
        MSPIFileSync.cSyncAsyncMsgs.LockLists()
        UnlockedLists = True
        For Each Recs In m_RetryEventList
          cSPI.SPI_MemoryFree(Recs.ptrRecord)
        Next
        m_RetryEventList.Clear()
        ' With no rows fetched the list stays empty, so the next send reports an empty retry
        ' queue.
        If RetryW Is Nothing Then
          'No new records added. Dont do anything
          'Leave old RetryCount record intact
          Exit Sub
        End If
        'Fill in the StatusRecs array with items from the rows in the q table
        eFlags = SyncAsyncMsgs.AgentMsgRecordPrefix_Flags.AddComma
        For Each row As SyncDBLib.DBTables.QueueRow In RetryW.Rows
          With row
            Idx = MSPIFileSync.RelSet.FindRelIndexFromId(.RelationId)
            ' Rows whose relation is not in RelSet are skipped.
            If Idx >= 0 Then
              If .QRunTime < MSPIFileSync.SyncWatch.DBQueueLowDate Then
                MSPIFileSync.SyncWatch.DBQueueLowDate = .QRunTime
              End If
              Dim Root As SPIRootPathItem = MSPIFileSync.RelSet(Idx, False).Roots.Item(.RootIdx)
              msgText = Root.Agent.DisplayName(True) & _
                                Root.Path & _
                                .QItemSubPath & _
                                .QItemSubPath2 & _
                                .QItemSubPath3 & _
                                .QItemSubPath4
              '-- Add the frequency of retry and/or time of day it is supposed to run
              If .OpenRetries > 0 Then
                msgText = msgText & String.Format(" ({0} open retries)", .OpenRetries)
              ElseIf .FileRetries > 0 Then
                msgText = msgText & String.Format(" ({0} retries)", .FileRetries)
              End If
              ' A run time more than 24 hours away reads as waiting for an event; 5 seconds or
              ' less adds no wait text.
              execTime = .QRunTime - DateTime.UtcNow
              If execTime.TotalHours > 24 Then
                'Dont display a time frame for items that have no timeout value to retry for
                msgText = msgText & " (Waiting for Event)"
              ElseIf execTime.TotalSeconds > 5 Then
                msgText = msgText & String.Format(" (Waiting {0})", cSPI.SPI_TimeSpanDisplay(execTime))
              End If

              PaddedStatusRec = New SyncAsyncMsgs.AgentMsg_QueuedEvent
              ' For example, a 30-character message gives LenMsg 62 and StructLen of
              ' SizeOf(AgentMsg_QueuedEvent) + 62; RecLength adds the prefix size on top.
              PaddedStatusRec.LenMsg = (Len(msgText) + 1) * 2
              PaddedStatusRec.IdxRel = Idx
              PaddedStatusRec.Reserved1 = 0
              PaddedStatusRec.StructLen = Marshal.SizeOf(PaddedStatusRec) + PaddedStatusRec.LenMsg
              ptrString = cSPI.SPI_MemoryAllocate(PaddedStatusRec.StructLen)
              Marshal.StructureToPtr(PaddedStatusRec, ptrString, False)
              StatusPtr = CType(ptrString.ToInt64 + Marshal.SizeOf(PaddedStatusRec), System.IntPtr)
              CopyMemoryString(StatusPtr, msgText, PaddedStatusRec.LenMsg)

              StatusRec = New TaskQueueManager.StatusRec
              StatusRec.RecPrefix.RecLength = PaddedStatusRec.StructLen + _
                                              Marshal.SizeOf(StatusRec.RecPrefix)
              StatusRec.RecPrefix.RecType = SyncAsyncMsgs.AgentMsg_RecType.SPI_MSG_QUEUED_FOR_RETRY
              ' Only the first retry record carries AddComma.
              StatusRec.RecPrefix.Flags = eFlags
              eFlags = 0
              StatusRec.ptrRecord = ptrString
              If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg((PaddedStatusRec.ToString & vbCrLf & _
                                  "EventMsg=" & msgText), True)
              End If
              m_RetryEventList.Add(StatusRec)
            End If
          End With
        Next
      Catch ex As Exception
        MSPIFileSync.cSyncCommon.DebugNotify(ex, "", vbExclamation)
      Finally
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("NumQueuedForRetry={0}, NumQueuedMustProcess={1}, RetryEventList.Count={2}", MSPIFileSync.RelSet.NumQueuedForRetry, MSPIFileSync.RelSet.NumQueuedMustProcess, m_RetryEventList.Count), True)
        End If
        cSPI.SPI_RoutinePop(CsRet)
        If UnlockedLists Then MSPIFileSync.cSyncAsyncMsgs.UnlockLists()
      End Try
    End If
  End Sub

End Class
End Namespace

Imports System.ComponentModel
Imports DorleTra
Imports PelneVex
Imports SPIFileIOShared

''' <summary>
''' One scheduled job the endpoint runs and watches (a row of the Jobs grid): its schedule, the
''' run it last knew of and that run's status. The local status service tells the job's status;
''' a job is stopped through it.
''' </summary>
Public Class MonitorJob
    Implements INotifyPropertyChanged, IDisposable

    Private m_JobID As Guid
    Private m_ExecID As Integer
    Private m_Status As SPIEnums.JobObjectStatus = SPIEnums.JobObjectStatus.Unknown
    Private m_IsEnabled As Boolean = True
    Private m_LastStarted As DateTime = DateTime.MinValue
    Private m_NextExecTime As Date?

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(JobName As String)
        Me.JobName = JobName
    End Sub

    ''' <summary>The schedule's name (the worker is started with /M and this name).</summary>
    Public ReadOnly Property JobName As String
    Public Property ScheduleId As Integer
    ''' <summary>Set when the user stopped the job; the periodic check then does not start it again.</summary>
    Public Property StoppedByClient As Boolean

    ''' <summary>The job's run as the status service names it.</summary>
    Public Property JobID As Guid
        Get
            Return m_JobID
        End Get
        Set(value As Guid)
            m_JobID = value
            OnPropertyChanged("JobID")
        End Set
    End Property

    ''' <summary>The schedule's execution id (its job log is shown by it).</summary>
    Public Property ExecID As Integer
        Get
            Return m_ExecID
        End Get
        Set(value As Integer)
            m_ExecID = value
            OnPropertyChanged("ExecID")
        End Set
    End Property

    Public Property Status As SPIEnums.JobObjectStatus
        Get
            Return m_Status
        End Get
        Set(value As SPIEnums.JobObjectStatus)
            m_Status = value
            OnPropertyChanged("Status")
            OnPropertyChanged("IsRunning")
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return m_IsEnabled
        End Get
        Set(value As Boolean)
            m_IsEnabled = value
            OnPropertyChanged("IsEnabled")
        End Set
    End Property

    ''' <summary>When the endpoint last started the job (UTC).</summary>
    Public Property LastStarted As DateTime
        Get
            Return m_LastStarted
        End Get
        Set(value As DateTime)
            m_LastStarted = value
            OnPropertyChanged("LastStarted")
        End Set
    End Property

    Public ReadOnly Property NextExecTime As Date?
        Get
            Return m_NextExecTime
        End Get
    End Property

    ''' <summary>A run is under way: the schedule is busy, or the job runs or waits in the queue.</summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Select Case m_Status
                Case SPIEnums.JobObjectStatus.Running, SPIEnums.JobObjectStatus.Busy, SPIEnums.JobObjectStatus.Queued
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The command line of the status window (030) on this job's run: the schedule (/M), the run
    ''' (/6), the database's id (/7) and the database, as the worker gets it (/J, or /I /H /D).
    ''' </summary>
    Public ReadOnly Property SyncStatusDShellCommand As String
        Get
            Dim Args As String = String.Format("/M""{0}"" /6{1} /7{2}", JobName, JobID, g_LocalDBGuid)
            If cAdoNet.IsJet Then
                Args &= String.Format(" /J""{0}""", cAdoNet.JetPath)
            Else
                Args &= String.Format(" /I""{0}"" /H""{1}"" /D""{2}""", cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName)
            End If
            Return Args
        End Get
    End Property

    Public Sub SetNextExecTime(NextExecTime As Date?)
        m_NextExecTime = NextExecTime
        OnPropertyChanged("NextExecTime")
    End Sub

    ''' <summary>
    ''' Stops the job's run when one is under way (a Cancel command to the run through the local
    ''' status service) and takes the job out of g_MonitorJobs, under g_UtilityLock. Returns the
    ''' refusal or error, Nothing when all went well.
    ''' </summary>
    Public Function Cancel() As SPIExceptionData
        Dim Routine As Integer
        Cancel = Nothing
        Try
            Routine = cSPI.SPI_RoutinePush("MonitorJob.Cancel", -2)
            If IsRunning Then
                Dim Request As New CommandRequest With {.RequestId = Guid.NewGuid, .CommandType = CommandRequest.CommandTypes.Cancel, .CommandText = "",
                                                        .DBGuid = g_LocalDBGuid, .JobId = JobID, .ScheduleId = ScheduleId,
                                                        .RequestorGroups = GetClientSecurityGroups(), .RequestorMachine = MachineName.LocalMachine.ComputerName}
                Cancel = ServiceSet.LocalServiceItem.StatusSendCommand(Request)
                If Cancel Is Nothing Then Cancel = Request.ExData
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Cancel = New SPIExceptionData(ex)
        Finally
            SyncLock g_UtilityLock
                g_MonitorJobs.Remove(Me)
            End SyncLock
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Function

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>A job holds nothing to free; the window disposes the row it worked on, which stays in the list.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

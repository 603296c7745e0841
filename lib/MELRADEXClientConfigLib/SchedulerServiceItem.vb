Imports System.ComponentModel
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib

''' <summary>
''' A scheduler that the endpoint takes its jobs from: its configuration, the agent connection to
''' it and what the endpoint last learnt of it (shown in the endpoint window's server list, which
''' is kept sorted by name).
''' </summary>
Public Class SchedulerServiceItem
    Implements IComparable(Of SchedulerServiceItem), INotifyPropertyChanged

    Private ReadOnly m_Config As ServiceConfig

    Public Sub New(Config As ServiceConfig, ComService As ComServiceItem)
        m_Config = Config
        Me.ComService = ComService
    End Sub

    Public ReadOnly Property ComService As ComServiceItem
    Public ReadOnly Property DisplayName As String
        Get
            Return ComService.DisplayName
        End Get
    End Property

    ''' <summary>What the endpoint last reported about this scheduler (empty when all is well).</summary>
    Public Property ToolTipMessage As String = ""
    Public Property Licensed As Boolean
    Public Property ConfiguredOnServer As Boolean
    Public Property SchedulerRunning As Boolean
    ''' <summary>True once the endpoint has announced the connection (it announces its loss once too).</summary>
    Public Property ReportedAsConnected As Boolean
    Public Property JobStartsArePending As Boolean
    ''' <summary>UTC time before which no new connection attempt is made.</summary>
    Public Property NextConnectionAttempt As DateTime = DateTime.MinValue

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Tells the views bound to this item that its connection state changed.</summary>
    Public Sub ConnectionStatusChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    Public Function CompareTo(other As SchedulerServiceItem) As Integer Implements IComparable(Of SchedulerServiceItem).CompareTo
        Return String.Compare(DisplayName, other.DisplayName, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

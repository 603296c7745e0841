' Holds one product's license figures for display: id and name, expiration, server and workstation
' counts (licensed, trial, used), undetermined usage and bytes left, plus an alert-icon flag.
' Every value except the id and the flag is kept as a preformatted string, so no parsing or
' arithmetic happens here. Each setter stores its value, then calls OnPropertyChanged with the
' property's own name so data-bound views refresh that one field.
Imports DorleTra.MELRADEXCommon
Public Class LicenseItem
    Implements System.ComponentModel.INotifyPropertyChanged


    Private m_ProductId As ProductIds
    Private m_ProductName As String
    ''' <summary>
    ''' Starts as an empty string, while the other string fields stay Nothing until set, so an unset
    ''' expiration binds as blank.
    ''' </summary>
    Private m_Expiration As String = ""
    Private m_Servers As String
    Private m_TrialServers As String
    Private m_UsedServers As String
    Private m_Workstations As String
    Private m_TrialWorkStations As String
    Private m_UsedWorkStations As String
    Private m_UsedUndetermined As String
    Private m_BytesLeft As String

    ''' <summary>
    ''' Off until a caller sets it; nothing in this class changes it.
    ''' </summary>
    Private m_DisplayAlertIcon As Boolean = False

    Public Property ProductId As ProductIds
        Get
            Return m_ProductId
        End Get
        Set(value As ProductIds)
            m_ProductId = value

            ' Notification fires on every assignment, even when the new value equals the old one.
            OnPropertyChanged("ProductId")
        End Set
    End Property
    Public Property ProductName As String
        Get
            Return m_ProductName
        End Get
        Set(ByVal value As String)
            m_ProductName = value

            OnPropertyChanged("ProductName")
        End Set
    End Property

    Public Property Expiration As String
        Get
            Return m_Expiration
        End Get
        Set(value As String)
            m_Expiration = value

            OnPropertyChanged("Expiration")
        End Set
    End Property

    Public Property Servers As String
        Get
            Return m_Servers
        End Get
        Set(value As String)
            m_Servers = value

            OnPropertyChanged("Servers")
        End Set
    End Property

    Public Property TrialServers As String
        Get
            Return m_TrialServers
        End Get
        Set(value As String)
            m_TrialServers = value

            OnPropertyChanged("TrialServers")
        End Set
    End Property

    Public Property UsedServers As String
        Get
            Return m_UsedServers
        End Get
        Set(value As String)
            m_UsedServers = value

            OnPropertyChanged("UsedServers")
        End Set
    End Property

    Public Property WorkStations As String
        Get
            Return m_Workstations
        End Get
        Set(value As String)
            m_Workstations = value

            ' The name passed must match the property name exactly, WorkStations with a capital S
            ' rather than the field's spelling, or bound views will not refresh.
            OnPropertyChanged("WorkStations")
        End Set
    End Property

    Public Property TrialWorkStations As String
        Get
            Return m_TrialWorkStations
        End Get
        Set(value As String)
            m_TrialWorkStations = value

            OnPropertyChanged("TrialWorkStations")
        End Set
    End Property

    Public Property UsedWorkStations As String
        Get
            Return m_UsedWorkStations
        End Get
        Set(value As String)
            m_UsedWorkStations = value

            OnPropertyChanged("UsedWorkStations")
        End Set
    End Property

    Public Property UsedUndetermined As String
        Get
            Return m_UsedUndetermined
        End Get
        Set(value As String)
            m_UsedUndetermined = value

            OnPropertyChanged("UsedUndetermined")
        End Set
    End Property

    Public Property BytesLeft As String
        Get
            Return m_BytesLeft
        End Get
        Set(value As String)
            m_BytesLeft = value

            OnPropertyChanged("BytesLeft")
        End Set
    End Property


    Public Property DisplayAlertIcon As Boolean
        Get
            Return m_DisplayAlertIcon
        End Get
        Set(value As Boolean)
            m_DisplayAlertIcon = value

            OnPropertyChanged("DisplayAlertIcon")
        End Set
    End Property

    ''' <summary>
    ''' Shared by all setters; RaiseEvent does nothing when no handler is attached, so items can be
    ''' filled in before any view binds to them.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propname As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

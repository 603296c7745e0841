' Holds one most-recently-used database entry: either a Jet file path, or a SQL Server server and
' database with an optional second server. It builds a DisplayText label from those values and the
' list position. The path, server, database and order setters raise PropertyChanged for
' DisplayText, and all except MRUOrder also raise it for their own property, so bound views
' refresh the label. Equality ignores case and compares only the fields that matter for the
' entry's kind.
Imports System.ComponentModel
Imports MELRADEXCommonSource.cMELRADEX
Public Class MRUDbItem
    Implements INotifyPropertyChanged, IEquatable(Of MRUDbItem)

    Private m_MRUOrder As Integer = 0
    Private m_IsSeparator As Boolean = False
    Private m_IsSql As Boolean = False
    Private m_SqlServerName As String = ""
    Private m_SqlFailServer As String = ""
    Private m_SqlDbName As String = ""
    Private m_JetPath As String = ""
    ''' <summary>
    ''' Each instance gets its own GUID after the "mrulist|" prefix, so no two items share this
    ''' value, and it never changes after construction.
    ''' </summary>
    Private _MRUCommandParm As String = "mrulist|" & Guid.NewGuid.ToString
    Private _Register1 As String = ""
    Private _Register2 As String = ""

    Public ReadOnly Property MRUCommandParm() As String
        Get
            Return _MRUCommandParm
        End Get
    End Property

    Property JetPath() As String
        Get
            Return m_JetPath
        End Get
        Set(value As String)
            ' Unlike the SQL setters, which return early on an equal value, this raises both
            ' events even when the path is unchanged.
            m_JetPath = value
            OnPropertyChanged("JetPath")
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Property IsSQL() As Boolean
        Get
            Return m_IsSql
        End Get
        Set(value As Boolean)
            If m_IsSql <> value Then
                m_IsSql = value
                OnPropertyChanged("IsSQL")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Property SqlServerName() As String
        Get
            Return m_SqlServerName
        End Get
        Set(value As String)
            If m_SqlServerName <> value Then
                m_SqlServerName = value
                OnPropertyChanged("SqlServerName")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Property SqlFailServer() As String
        Get
            Return m_SqlFailServer
        End Get
        Set(value As String)
            If m_SqlFailServer <> value Then
                m_SqlFailServer = value
                OnPropertyChanged("SqlFailServer")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Register1, Register2 and IsSeparator raise no change notification, so a bound view does not
    ''' see later changes to them.
    ''' </summary>
    Public Property Register1() As String
        Get
            Return _Register1
        End Get
        Set(value As String)
            _Register1 = value
        End Set
    End Property

    Public Property Register2() As String
        Get
            Return _Register2
        End Get
        Set(value As String)
            _Register2 = value
        End Set
    End Property

    Property SqlDbName() As String
        Get
            Return m_SqlDbName
        End Get
        Set(value As String)
            If m_SqlDbName <> value Then
                ' The stored name is trimmed, while the change check compares the untrimmed input
                ' against the stored value.
                m_SqlDbName = value.Trim
                OnPropertyChanged("SqlDbName")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Property MRUOrder() As Integer
        Get
            Return m_MRUOrder
        End Get
        Set(value As Integer)
            ' Only DisplayText is announced, so a binding to MRUOrder itself receives no
            ' notification.
            m_MRUOrder = value
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Property IsSeparator() As Boolean
        Get
            Return m_IsSeparator
        End Get
        Set(value As Boolean)
            m_IsSeparator = value
        End Set
    End Property

    ReadOnly Property DisplayText() As String
        Get
            ' Jet entries show the path. SQL entries show "[server] db", or "[server(failServer)]
            ' db" when a second server is set, so SRV, Logs and SRV2 give "[SRV(SRV2)] Logs". A
            ' nonzero MRUOrder is put in front, so order 3 gives "3 - [SRV(SRV2)] Logs", and order
            ' 0 returns the name alone.
            Dim dbName = m_JetPath
            If m_IsSql Then
                If Len(m_SqlFailServer) > 0 Then
                    dbName = String.Format("[{0}({2})] {1}", m_SqlServerName, m_SqlDbName, m_SqlFailServer)
                Else
                    dbName = String.Format("[{0}] {1}", m_SqlServerName, m_SqlDbName)
                End If
            End If
            If MRUOrder = 0 Then
                Return dbName
            Else
                Return String.Format("{0} - {1}", MRUOrder, dbName)
            End If
        End Get
    End Property

    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Entries of different kinds never match. SQL entries match when server, database and second
    ''' server all agree ignoring case, and Jet entries match on path ignoring case. Any exception,
    ''' such as the one raised by a Nothing argument, is reported through g_WPFThemes.DebugNotify
    ''' and yields False.
    ''' </summary>
    Public Overloads Function Equals(other As MRUDbItem) As Boolean Implements IEquatable(Of MRUDbItem).Equals
        Dim flagEquals As Boolean = False
        Try
            If other.IsSQL <> IsSQL Then
                'Items are sort of different. Jet <> SQL
                flagEquals = False
            Else
                If IsSQL Then
                    If SqlServerName.ToLower() <> other.SqlServerName.ToLower() Then
                        flagEquals = False
                    ElseIf SqlDbName.ToLower() <> other.SqlDbName.ToLower() Then
                        flagEquals = False
                    ElseIf SqlFailServer.ToLower() = other.SqlFailServer.ToLower() Then
                        'If we made it this far, flag the server name compare as equal
                        flagEquals = True

                    Else
                        flagEquals = False
                    End If
                Else
                    If JetPath.ToLower() = other.JetPath.ToLower() Then
                        flagEquals = True
                    End If
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        End Try
        Return flagEquals
    End Function


End Class

' Describes one network share: its server, share name, local path and type, and whether its remark
' carries the "**MPRO**" marker. It also records which destination servers, by integer id, have
' already handled this share, growing the flag array as ids arrive. Matching helpers compare path
' or name without regard to case.
Namespace SyncFilesRoot
Public Class SPIShareItem

    Private m_server As String
    Private m_netName As String
    Private m_path As String
    Private m_shareType As ShareTypes
    Private m_MproCreated As Boolean
    ''' <summary>
    ''' Indexed directly by server id and grown on demand, so ids beyond the current bound read as
    ''' not processed.
    ''' </summary>
    Private m_DestServersProcessed() As Boolean


    Public ReadOnly Property ServerName() As String
        Get
            Return m_server
        End Get
    End Property


    Public ReadOnly Property Netname() As String
        Get
            Return m_netName
        End Get
    End Property


    Public ReadOnly Property Path() As String
        Get
            Return m_path
        End Get
    End Property


    Public ReadOnly Property ShareType() As ShareTypes
        Get
            Return m_shareType
        End Get
    End Property


    Public ReadOnly Property MProCreated() As Boolean
        Get
            Return m_MproCreated
        End Get
    End Property


    Public Sub New(ByVal server As String, ByVal shareName As String, _
                   ByVal sharePath As String, ByVal type As ShareTypes, _
                   ByVal Remark As String)

        m_server = server
        m_netName = shareName
        m_path = sharePath
        m_shareType = type
        ' The marker is detected anywhere in the remark text and is case-sensitive.
        m_MproCreated = (Remark.Contains("**MPRO**") = True)
        ' Starts empty with an upper bound of -1, so WasDestServerProcessed returns False for any
        ' id until one is set.
        ReDim m_DestServersProcessed(-1)

    End Sub


    ''' <summary>
    ''' Formats a UNC name, for example "\\srv\data".
    ''' </summary>
    Public Overrides Function toString() As String
        Return String.Format("\\{0}\{1}", _
                             m_server, _
                             m_netName)
    End Function


    ''' <summary>
    ''' Only disk shares can match a path; non-disk types and empty input return False.
    ''' </summary>
    Public Function MatchesPath(ByVal path As String) As Boolean
        If m_shareType <> ShareTypes.Disk Then Return False
        If String.IsNullOrEmpty(path) Then Return False
        Return (String.Compare(path, m_path, True) = 0)
    End Function


    Public Function MatchesNetname(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        Return (String.Compare(m_netName, name, True) = 0)
    End Function


    ''' <summary>
    ''' Growing to exactly ServerId keeps the earlier flags and leaves the new slots False.
    ''' </summary>
    Public Sub SetDestServerProcessed(ByVal ServerId As Integer)
        If ServerId > UBound(m_DestServersProcessed) Then
            ReDim Preserve m_DestServersProcessed(ServerId)
        End If
        m_DestServersProcessed(ServerId) = True
    End Sub


    Public Function WasDestServerProcessed(ByVal ServerId As Integer) As Boolean
        If ServerId > UBound(m_DestServersProcessed) Then Return False
        Return m_DestServersProcessed(ServerId)
    End Function


    <Flags()> _
    Public Enum ShareTypes As Integer
        [Disk] = &H0
        [Printer] = &H1
        [Device] = &H2
        [IPC] = &H3
        ''' <summary>
        ''' Special uses only the top bit, so it can be combined with a base type; Special with Disk
        ''' no longer equals Disk, so MatchesPath rejects that share.
        ''' </summary>
        [Special] = Integer.MinValue
    End Enum

End Class
End Namespace

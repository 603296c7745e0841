Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports MELRADEXLicenseLib4

' The part of FileIOItem that its other files, FileTask and the
' service use: the item's fields that the code reads and sets, the
' items of the service by id (create, find, dispose), the item's own Dispose, and the item's state as
' properties.
Partial Friend Class FileIOItem
  Private m_FileIOGuid As Guid
  Private m_JobState As JobStateItem
  Private m_TaskId As Guid
  Private m_HashProvider As MELRADEXCrypto.Hash.Provider
  Private m_DestLock As SafeFileHandle
  Private m_FilePathInfo_PreVSS As MELRADEXPathInfo
  Private m_DeltaPath As MELRADEXPathInfo
  Private m_AllStreamsBytesWritten As Long
  Private m_DataStreamBytesWritten As Long
  Private m_TotalReadBytes As Long
  Private m_TotalFileSize As Long
  Private m_UseOverlapped As Boolean
  Private m_OpenCreationDisposition As CreationFlags
  Private m_RDCSupported As Boolean
  Private m_TimeOfOpen As Double
  Private m_SparseFile As Boolean
  Private m_PreserveOutputFile As Boolean

  ''' <summary>The items of this service by id (locked on itself).</summary>
  Private Shared ReadOnly s_Items As New Dictionary(Of Guid, FileIOItem)

  ''' <summary>A new item for a task of the job, known by its id until it is disposed.</summary>
  Friend Shared Function CreateFileIOItem(JobState As JobStateItem, TaskId As Guid, DataBlockSize As Integer,
                                          Optional ThreadPoolClass As ThreadPoolItem = Nothing) As FileIOItem
    ' RDC is taken to be there until a delta copy fails to reach it (OpenFile clears the flag then).
    Dim Item As New FileIOItem With {.m_FileIOGuid = Guid.NewGuid(), .m_JobState = JobState, .m_TaskId = TaskId,
                                     .m_DataBlockSize = DataBlockSize, .CurThreadPoolItem = ThreadPoolClass, .m_RDCSupported = True}
    Item.ModuleName = "FileIOItem"
    If JobState IsNot Nothing Then Item.TraceLogId = JobState.JobDisplayId
    SyncLock s_Items
      s_Items.Add(Item.m_FileIOGuid, Item)
    End SyncLock
    Return Item
  End Function

  ''' <summary>The item with this id (Nothing when there is none); it now runs on ThreadPoolClass.</summary>
  Friend Shared Function GetFileIOClass(FileIOGuid As Guid, ThreadPoolClass As ThreadPoolItem) As FileIOItem
    Dim Item As FileIOItem = Nothing
    SyncLock s_Items
      s_Items.TryGetValue(FileIOGuid, Item)
    End SyncLock
    If Item IsNot Nothing AndAlso ThreadPoolClass IsNot Nothing Then Item.CurThreadPoolItem = ThreadPoolClass
    Return Item
  End Function

  Friend Shared Sub DisposeFileIOClass(FileIOGuid As Guid)
    DisposeFileIOClass(GetFileIOClass(FileIOGuid, Nothing))
  End Sub

  Friend Shared Sub DisposeFileIOClass(Item As FileIOItem)
    If Item Is Nothing Then Return
    SyncLock s_Items
      s_Items.Remove(Item.m_FileIOGuid)
    End SyncLock
    Item.Dispose()
  End Sub

  ''' <summary>Closes what the item holds open: its stream and file handle, and its compressor; its delta copy, lock, listing and FTP connection.</summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        If m_MELRADEXDelta IsNot Nothing Then m_MELRADEXDelta.Dispose() : m_MELRADEXDelta = Nothing
        If m_FileStream IsNot Nothing Then m_FileStream.Dispose() : m_FileStream = Nothing
        If m_FileHandle IsNot Nothing Then m_FileHandle.Dispose() : m_FileHandle = Nothing
        If m_DestLock IsNot Nothing Then m_DestLock.Dispose() : m_DestLock = Nothing
        If m_CompressClass IsNot Nothing Then m_CompressClass.Dispose() : m_CompressClass = Nothing
        CloseFind()
        If m_FtpClass IsNot Nothing Then MELRADEXFtp.ReleaseFTPConnection(m_FtpClass) : m_FtpClass = Nothing
      End If
      disposedValue = True
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

  ''' <summary>Disposes every item of the job.</summary>
  Friend Shared Sub ReleaseFileIOForJob(JobState As JobStateItem)
    Dim JobItems As List(Of FileIOItem)
    SyncLock s_Items
      JobItems = s_Items.Values.Where(Function(i) i.m_JobState Is JobState).ToList()
    End SyncLock
    For Each Item In JobItems
      DisposeFileIOClass(Item)
    Next
  End Sub

  Friend Shared Function CountForJob(JobState As JobStateItem) As Integer
    SyncLock s_Items
      Return s_Items.Values.Where(Function(i) i.m_JobState Is JobState).Count()
    End SyncLock
  End Function

  ''' <summary>One line per item: id, job and path (for the service's status trace).</summary>
  Friend Shared Function TraceClassList() As String
    Dim SB As New Text.StringBuilder()
    SyncLock s_Items
      SB.AppendLine($"FileIOItems={s_Items.Count:n0}")
      For Each Item In s_Items.Values
        SB.AppendLine($"FileIOGuid={Item.m_FileIOGuid}, JobDisplayId={Item.TraceLogId}, TaskId={Item.m_TaskId}, Path={If(Item.m_FilePathInfo Is Nothing, "", Item.m_FilePathInfo.FullPath)}")
      Next
    End SyncLock
    Return SB.ToString()
  End Function

  ''' <summary>The strongest hash the copies can use.</summary>
  Friend Shared ReadOnly Property BestHashProvider As MELRADEXCrypto.Hash.Provider
    Get
      Return MELRADEXCrypto.Hash.Provider.SHA256
    End Get
  End Property

  ''' <summary>Starts a new hash of the data that goes through the item.</summary>
  Friend Sub InitializeNewHash(Provider As MELRADEXCrypto.Hash.Provider)
    If m_clsHash IsNot Nothing Then m_clsHash.Dispose()
    m_HashProvider = Provider
    m_clsHash = New MELRADEXCrypto.Hash(Provider)
    CalculateCRC = True
  End Sub

  Friend ReadOnly Property HashProvider As MELRADEXCrypto.Hash.Provider
    Get
      Return m_HashProvider
    End Get
  End Property

  Friend Function HashValue() As Byte()
    If m_clsHash Is Nothing OrElse m_clsHash.Value Is Nothing Then Return Nothing
    Return m_clsHash.Value.Bytes
  End Function

  Friend Property CalculateCRC As Boolean
  Friend Property EOF As Boolean
  Friend Property TraceLogId As String
  Friend Property PathServerName As String
  Friend Property CurThreadPoolItem As ThreadPoolItem
  Friend Property SourceTotalFileSize As Long

  Friend ReadOnly Property FileIOGuid As Guid
    Get
      Return m_FileIOGuid
    End Get
  End Property

  Friend ReadOnly Property JobState As JobStateItem
    Get
      Return m_JobState
    End Get
  End Property

  Friend Property LastError As WinAPIs.APIErrors
    Get
      Return m_LastError
    End Get
    Set(value As WinAPIs.APIErrors)
      m_LastError = value
    End Set
  End Property

  Friend Property LastMELRADEXException As MELRADEXException
    Get
      Return m_LastException
    End Get
    Set(value As MELRADEXException)
      m_LastException = value
    End Set
  End Property

  Friend ReadOnly Property IsDisposed As Boolean
    Get
      Return disposedValue
    End Get
  End Property

  Friend ReadOnly Property IsFtp As Boolean
    Get
      Return m_IsFtp
    End Get
  End Property

  Friend ReadOnly Property IsEFS As Boolean
    Get
      Return m_IsEFSFileFormat
    End Get
  End Property

  Friend ReadOnly Property UsingBackupRead As Boolean
    Get
      Return m_UseBackupRead
    End Get
  End Property

  Friend ReadOnly Property CanWriteStreams As Boolean
    Get
      Return m_CanWriteStreams
    End Get
  End Property

  Friend ReadOnly Property FileHandle As SafeFileHandle
    Get
      Return m_FileHandle
    End Get
  End Property

  Friend ReadOnly Property FileStream As Stream
    Get
      Return m_FileStream
    End Get
  End Property

  Friend ReadOnly Property DeltaPath As MELRADEXPathInfo
    Get
      Return m_DeltaPath
    End Get
  End Property

  Friend ReadOnly Property SnapshotExpireSeconds As Integer
    Get
      Return _SnapshotExpireSeconds
    End Get
  End Property

  Friend Property LastWriteBlockSeqNumber As Integer
    Get
      Return m_lastWriteBlockSequenceNumber
    End Get
    Set(value As Integer)
      m_lastWriteBlockSequenceNumber = value
    End Set
  End Property

  ''' <summary>Reads and writes done through the item.</summary>
  Friend ReadOnly Property NumberOfIOs As Integer
    Get
      Return m_NumIOs
    End Get
  End Property

  ''' <summary>Bytes written to all of the file's streams, and to its data stream.</summary>
  Friend ReadOnly Property AllStreamsSum As Long
    Get
      Return m_AllStreamsBytesWritten
    End Get
  End Property

  Friend ReadOnly Property DataStreamSum As Long
    Get
      Return m_DataStreamBytesWritten
    End Get
  End Property

  ''' <summary>The position in the open file (for backup reads and writes: in the backup data).</summary>
  Friend ReadOnly Property CurrentFilePosition As Long
    Get
      Return If(m_FileStream Is Nothing OrElse Not m_FileStream.CanSeek, 0L, m_FileStream.Position)
    End Get
  End Property

  Friend ReadOnly Property CurrentFileSize As Long
    Get
      Return If(m_FileStream Is Nothing OrElse Not m_FileStream.CanSeek, 0L, m_FileStream.Length)
    End Get
  End Property
End Class

Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

''' <summary>
''' A simple class for allocating/releasing Byte buffers.  The primary purpose of this class is to prevent
''' excessive creation/garbage collection of very large byte arrays.
''' </summary>
''' <remarks></remarks>
Public Class BufferManager

  ''' <summary>
  ''' A simple class to define a Buffer and its expiration time.
  ''' </summary>
  ''' <remarks></remarks>
  Private Class BufferDefn
    Public Expiration As Date
    Public Bytes() As Byte
  End Class

  ' The number of bytes currently in the buffer pool.
  Private Shared m_BytesInPool As Long

  ' The smallest buffer size that will be considered for pooling.
  Private Shared m_MinBuffsizeToPool As Integer = 16384


  ''' <summary>
  ''' Return a buffer with at least as many bytes as specified.  The buffer returned will be null-filled.
  ''' </summary>
  ''' <param name="BytesNeeded">How many bytes are needed by the caller.</param>
  ''' <param name="ExactSize">If true, a buffer of the exact size is returned, otherwise the returned 
  ''' buffer might be larger than the number of bytes specified.  A larger buffer will only be returned
  ''' if it is not more than 64K bytes greater than the requested size.
  ''' </param>
  ''' <returns></returns>
  ''' <remarks>
  ''' The goal is to be economical yet efficient when allocating and releasing buffers.  To achieve this goal
  ''' we must balance how long buffers are held versus the expense of allocating and null-filling a new buffer.
  ''' When a buffer is released to be held in the pool, it will expire in 60 seconds.  If it is not reused by
  ''' then it will be purged.  In addition to buffers expiring after 60 seconds, the pool is limited to holding
  ''' 50 buffers.  If a new buffer is released, and this would exceed the 50-buffer limit, then the longest
  ''' held buffer is purged and the new one is added.  Therefore, the pool will hold between 1 and 50 buffers,
  ''' and buffers are re-used whenever possible.
  ''' 
  ''' When a new buffer is allocated, the size is increased in "chunks" of 64K.  The underlying rationale is that
  ''' there is a slight inefficiency in that larger buffers are held longer and can use up more pool space than
  ''' needed.  So there is a bit of a balance to allocate new buffers often enough to avoid buffer pool
  ''' thrashing (allocating and releasing the same buffer size repeatedly) but large enough to avoid continually
  ''' reallocating new buffers.  As with all guesses, more data is needed as to what kind of file sizes are
  ''' received and uploaded to MELRADEX.  Once this data is available, the chunk size and also the max number of
  ''' held buffers can be refined.
  ''' </remarks>
  Public Shared Function GetBuffer(ByVal BytesNeeded As Integer, Optional ByVal ExactSize As Boolean = False) As Byte()

    ' Zero or negative requests get an empty array that never touches the pool. Requests within
    ' 64K of Integer.MaxValue overflow the checked additions below and raise OverflowException.
    If BytesNeeded <= 0 Then
      Return {}
    End If

    Dim ReturnBuffer() As Byte

    ' small buffers are not saved in the pool.
    If BytesNeeded < m_MinBuffsizeToPool Then
      ' Small buffers bypass the lock and the pool entirely.
      ReturnBuffer = New Byte(BytesNeeded - 1) {}

      If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetBuffer created non-pooled buffer with Bytes={0:n0}", BytesNeeded), True, True)
      End If

      Return ReturnBuffer
    End If

    ' the maximum acceptable buffer size that will be returned by this routine
    Dim MaxAcceptableBytes As Integer = BytesNeeded + &H10000

    SyncLock m_ListLock

      ' find a buffer to return.  It is never permissible for the buffer returned to be smaller than
      ' the BytesNeeded.  If a buffer of exactly the right size is available, then it will be returned.
      ' if ExactSize = False then the smallest available buffer that is still large enough to be acceptable
      ' will be returned.
      Dim NewBuffer As BufferDefn = Nothing
      ' An exact-length match wins at once. Otherwise the smallest buffer no more than 64K over
      ' the request is taken, unless ExactSize is set. For example, 20,000 needed accepts pooled
      ' lengths from 20,000 to 85,536.
      For Each Buffer In m_BufferList
        If Buffer.Bytes.Length >= BytesNeeded Then
          If Buffer.Bytes.Length = BytesNeeded Then
            NewBuffer = Buffer
            Exit For
          Else
            If (ExactSize = False) AndAlso (Buffer.Bytes.Length <= MaxAcceptableBytes) Then
              If (NewBuffer Is Nothing) OrElse (Buffer.Bytes.Length < NewBuffer.Bytes.Length) Then
                NewBuffer = Buffer
              End If
            End If
          End If
        End If
      Next

      If NewBuffer IsNot Nothing Then

        ' re-use a buffer from the pool
        m_BufferList.Remove(NewBuffer)
        ReturnBuffer = NewBuffer.Bytes
        Array.Clear(ReturnBuffer, 0, ReturnBuffer.Length)
        m_BytesInPool -= ReturnBuffer.Length

        If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetBuffer re-using buffer with Bytes={0:n0}, BytesNeeded={1:n0}, Pool Count={2:n0}, Pool Bytes={3:n0}",
                                               NewBuffer.Bytes.Length, BytesNeeded, m_BufferList.Count, m_BytesInPool), True, True)
        End If
      Else

        ' create a new buffer
        If ExactSize Then
          ' Non-exact requests are rounded up to a multiple of 65,536. For example, 20,000 gives
          ' 65,536, 65,536 stays 65,536, and 70,000 gives 131,072.
          ReturnBuffer = New Byte(BytesNeeded - 1) {}
        Else
          ' allocate new buffers in chunks of &H10000 bytes.  
          ReturnBuffer = New Byte((((BytesNeeded + &HFFFF) >> 16) << 16) - 1) {}
        End If

        If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetBuffer created new buffer. Bytes={0:n0}, BytesNeeded={1:n0}, Pool Count={2:n0}, Pool Bytes={3:n0}",
                                               ReturnBuffer.Length, BytesNeeded, m_BufferList.Count, m_BytesInPool), True, True)
        End If
      End If

      PurgeExpiredBuffers()
    End SyncLock

    Return ReturnBuffer
  End Function

  ''' <summary>
  ''' Release a byte buffer obtained from <see cref="GetBuffer">GetBuffer</see>.  The Buffer reference
  ''' is set to Nothing by this method.  Buffers returned to the pool will expire in 60 seconds unless
  ''' they are re-used. The pool will hold a maximum of 50 buffers.  If a release occurs and the pool 
  ''' already holds 50 buffers, then the oldest buffer will be released to make room for the one being
  ''' released.
  ''' </summary>
  ''' <param name="Buffer">The byte buffer reference obtained from GetBuffer.</param>
  ''' <remarks></remarks>
  Public Shared Sub ReleaseBuffer(ByRef Buffer() As Byte)

    If Buffer Is Nothing Then
      Return
    End If

    ' Below 16,384 bytes a buffer is never pooled. Once the pool holds 50, only buffers of 262,144
    ' bytes or more are kept, and each one then evicts the oldest entry.
    SyncLock m_ListLock

      ' small buffers are never saved; buffers below 256K are not saved when the pool is already full.
      If (Buffer.Length < m_MinBuffsizeToPool) OrElse
         ((m_BufferList.Count >= 50) AndAlso (Buffer.Length < &H40000)) Then

        If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReleaseBuffer released non-pooled buffer with Bytes={0:n0}", Buffer.Length), True, True)
        End If

        ' Buffer is ByRef, so this clears the caller's variable too.
        Buffer = Nothing
        Return
      Else

        Dim NewPoolEntry As BufferDefn = New BufferDefn
        With NewPoolEntry
          .Bytes = Buffer
          ' UTC keeps expirations unaffected by local clock or daylight-saving changes.
          .Expiration = Date.UtcNow.AddMinutes(1)

          m_BytesInPool += .Bytes.Count

          If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReleaseBuffer Bytes={0:n0}, Pool Count={1:n0}, Pool Bytes={2:n0}",
                                             .Bytes.Length, m_BufferList.Count + 1, m_BytesInPool), True, True)
          End If

          ' m_NextExpire holds the earliest expiration in the pool, so PurgeExpiredBuffers does no
          ' scan until that time.
          If .Expiration < m_NextExpire Then
            m_NextExpire = .Expiration
          End If
        End With

        ' record new buffer at the beginning of the list
        m_BufferList.AddFirst(NewPoolEntry)

        ' remove oldest if more than 50 buffers saved
        If m_BufferList.Count > 50 Then
          ' New entries are added first, so Last is always the longest-held entry still in the
          ' pool.
          Dim Node As LinkedListNode(Of BufferDefn) = m_BufferList.Last
          m_BufferList.Remove(Node)
          m_BytesInPool -= Node.Value.Bytes.Length

          If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Released old buffer. Bytes={0:n0}, Pool Count={1:n0}, Pool Bytes={2:n0}", Node.Value.Bytes.Length, m_BufferList.Count, m_BytesInPool), True, True)
          End If

          Node.Value.Bytes = Nothing
        End If
      End If

      ' in addition to the Release caller, set Buffer variable to Nothing here so that the caller will stop
      ' referencing it.
      Buffer = Nothing
      PurgeExpiredBuffers()

    End SyncLock

  End Sub

  Private Shared m_BufferList As New LinkedList(Of BufferDefn)
  Private Shared m_ListLock As New Object
  ''' <summary>
  ''' 12/31/9999 is the sentinel for "nothing pending expiry"; PurgeExpiredBuffers resets to it
  ''' before rescanning.
  ''' </summary>
  Private Shared m_NextExpire As Date = #12/31/9999#

  ' this exists to limit the need for a timer.  If there are buffers, then as buffers are requested or
  ' released the m_NextExpire variable is kept up to date.  If we happen to be "between uses" of the Pool
  ' then PurgeExpired should be called periodically (e.g. timer elapsed) to ensure that expired buffers
  ' are released back to .NET.  We just don't want to be running a timer that accomplishes nothing except
  ' to determine that there is nothing to do.
  Public Shared Sub PurgeExpiredBuffers()

    ' Monitor locks are re-entrant, so GetBuffer and ReleaseBuffer can call this while already
    ' holding m_ListLock.
    SyncLock m_ListLock

      If Date.UtcNow >= m_NextExpire Then
        ' Only entries due by the captured threshold are removed. Later entries set the new
        ' threshold, even if already past, and are removed on a following call.
        Dim CurrentNextExpire As Date = m_NextExpire
        m_NextExpire = #12/31/9999#

        If m_BufferList.Count > 0 Then
          Dim Node As LinkedListNode(Of BufferDefn) = m_BufferList.First

          Do
            If Node.Value.Expiration <= CurrentNextExpire Then
              Dim OldNode As LinkedListNode(Of BufferDefn) = Node
              ' Advance before Remove, because LinkedList.Remove detaches the node and its Next
              ' becomes Nothing.
              Node = Node.Next

              m_BufferList.Remove(OldNode)
              m_BytesInPool -= OldNode.Value.Bytes.Length

              If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PurgeExpiredBuffers released old buffer. Bytes={0:n0}, Pool Count={1:n0}, Pool Bytes={2:n0}", OldNode.Value.Bytes.Length, m_BufferList.Count, m_BytesInPool), True, True)
              End If

              OldNode.Value.Bytes = Nothing
            Else
              If Node.Value.Expiration < m_NextExpire Then
                m_NextExpire = Node.Value.Expiration
              End If

              Node = Node.Next
            End If
          Loop Until Node Is Nothing
        End If
      End If
    End SyncLock

  End Sub

End Class



Friend Class LogWriter
  Implements IDisposable

  Private Const m_MsgQueueCapacity As Integer = 200

  Private m_MELRADEXLog As MELRADEXLog
  Private m_LogStream As StreamWriter
  Private m_WorkerThread As Thread

  Friend Property MsgsCanBeQueued As New ManualResetEvent(True)
  Private m_WorkToProcess As New ManualResetEvent(False)
  Private m_Terminate As Boolean

  Private m_MsgQueue As New Queue(Of String)(m_MsgQueueCapacity)
  Private m_LockMsgQueue As New Object

  Private _ClassGuid As Guid = Guid.NewGuid
  Friend ReadOnly Property ClassGuid() As Guid
    Get
      Return _ClassGuid
    End Get
  End Property

  Friend Sub New(ByVal LogFullPath As String, ByVal MELRADEXLog As MELRADEXLog)
    m_MELRADEXLog = MELRADEXLog

    ' The file is overwritten, not appended, in UTF-8 with a byte-order mark and a 128K buffer.
    ' AutoFlush is off because the worker flushes after each batch.
    m_LogStream = New StreamWriter(LogFullPath, False, New System.Text.UTF8Encoding(True), 65536 * 2)
    m_LogStream.AutoFlush = False

    m_WorkerThread = New Thread(AddressOf LogWriterWorker)
    ' As a background thread it does not keep the process alive, so Dispose must run for queued
    ' messages to reach the file.
    m_WorkerThread.IsBackground = True
    m_WorkerThread.Start()

  End Sub


  Friend Sub WriteLine(ByVal Msg As String)

    SyncLock m_LockMsgQueue
      ' m_LogStream is Nothing after the worker terminates or after Dispose. From then on messages
      ' are dropped without error.
      If m_LogStream IsNot Nothing Then
        m_MsgQueue.Enqueue(Msg)

        If m_WorkerThread Is Nothing Then
          m_WorkerThread = New Thread(AddressOf LogWriterWorker)
          m_WorkerThread.IsBackground = True
          m_WorkerThread.Start()
        End If

        ' At 200 queued messages MsgsCanBeQueued is reset. WriteLine itself never waits on it, and
        ' the worker sets it again after taking the queue.
        If m_MsgQueue.Count >= m_MsgQueueCapacity Then
          MsgsCanBeQueued.Reset()
        End If

        m_WorkToProcess.Set()
      End If
    End SyncLock

  End Sub

  Private Sub LogWriterWorker()

    Try
      Dim NextFlushScan As Date = Date.UtcNow.AddSeconds(15)

      While True
        ' The 8-second timeout lets the periodic flush scan run even when no messages arrive.
        m_WorkToProcess.WaitOne(8000)

        ' Every 15 seconds, lines buffered in MELRADEXLog since 6000 HighResTimer units ago are
        ' flushed on a pool task, so this thread keeps writing meanwhile.
        If Date.UtcNow >= NextFlushScan Then
          If m_Terminate = False Then

            NextFlushScan = Date.UtcNow.AddSeconds(15)
            If m_MELRADEXLog.BufferedLineCount() > 0 Then

              Task.Factory.StartNew(
                Sub()
                  Try
                    m_MELRADEXLog.FlushBufferedLinesSince(MELRADEXCommon.HighResTimer() - 6000)

                  Catch ex As Exception
                    cMELRADEX.MELRADEX_LogEvent("Exception from MELRADEXCommon.FlushBufferedLinesSince. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)
                  End Try
                End Sub)
            End If
          End If
        End If

        Dim MsgStrings As Queue(Of String) = Nothing
        SyncLock m_LockMsgQueue
          ' Once m_Terminate is set the event is left signalled, so the loop keeps draining
          ' without waiting and exits on the first empty queue.
          If (m_Terminate = False) Then
            m_WorkToProcess.Reset()
          End If

          If m_MsgQueue.Count = 0 Then
            If m_Terminate Then
              Exit While
            End If

            MsgsCanBeQueued.Set()
            Continue While
          Else
            ' The full queue is swapped for a new one under the lock and written outside it, so
            ' producers are held up only for the swap, not for file I/O.
            MsgStrings = m_MsgQueue
            m_MsgQueue = New Queue(Of String)(m_MsgQueueCapacity)
            MsgsCanBeQueued.Set()
          End If
        End SyncLock

        While MsgStrings.Count > 0
          m_LogStream.WriteLine(MsgStrings.Dequeue)
        End While
        m_LogStream.Flush()
      End While

    Catch ex As Exception
      ' Any exception ends the worker; the Finally block then closes the stream, and later
      ' WriteLine calls drop their messages.
      m_Terminate = True
      cMELRADEX.MELRADEX_LogEvent("Exception from LogWriter.LogWriterWorker. Unable to write to log file. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Error, 0)

    Finally
      If m_Terminate AndAlso (m_LogStream IsNot Nothing) Then
        Try
          m_LogStream.Flush()
          m_LogStream.Close()
          m_LogStream.Dispose()
          m_LogStream = Nothing
        Catch ex As Exception
          cMELRADEX.MELRADEX_LogEvent("Exception from LogWriter.LogWriterWorker. Error while closing log file. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), False, EventLogEntryType.Information, 0)
        End Try
      End If
    End Try
  End Sub

#Region " IDisposable Support "
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      Try
        If disposing Then
          Dim LocalWorkerThread As Thread
          SyncLock m_LockMsgQueue
            LocalWorkerThread = m_WorkerThread
            m_WorkerThread = Nothing

            m_Terminate = True
            m_WorkToProcess.Set()
          End SyncLock

          If LocalWorkerThread IsNot Nothing Then
            ' Waits up to 15 seconds for the worker to write the remaining messages and close the
            ' stream.
            LocalWorkerThread.Join(15000)
          End If

          ' The worker may already have closed and cleared the stream on its way out.
          If m_LogStream IsNot Nothing Then
            m_LogStream.Flush()
            m_LogStream.Close()
            m_LogStream.Dispose()
            m_LogStream = Nothing
          End If

          If m_WorkToProcess IsNot Nothing Then
            m_WorkToProcess.Dispose()
            m_WorkToProcess = Nothing
          End If

          If MsgsCanBeQueued IsNot Nothing Then
            MsgsCanBeQueued.Dispose()
            MsgsCanBeQueued = Nothing
          End If
        End If

        SyncLock m_LockMsgQueue
          m_MsgQueue.Clear()
        End SyncLock

      Catch
        ' we don't want this called routine to throw.
      End Try
    End If
    ' Marked disposed even when cleanup threw, so a second call does nothing.
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

Public Class MachineName
  Implements IComparable(Of MachineName), IEqualityComparer(Of MachineName)

  Private _ComputerName As String = ""
  Public Property ComputerName() As String
    Get
      Return _ComputerName
    End Get
    Set(value As String)
      value = If(value, "")
      ' Renaming is refused only for the instance returned by LocalMachine, checked by reference;
      ' assigning the same value is allowed.
      If value <> _ComputerName AndAlso Me Is LocalMachine Then
        Throw New ApplicationException("The Computer Name cannot be altered for the local machine.")
      End If
      _ComputerName = value
      _ComputerNameUpper = Nothing
    End Set
  End Property

  Private _DomainName As String = ""
  Public Property DomainName() As String
    Get
      Return If(_DomainName, "")
    End Get
    Set(value As String)
      value = If(value, "")
      If value <> _DomainName AndAlso Me Is LocalMachine Then
        Throw New ApplicationException("The Domain Name cannot be altered for the local machine.")
      End If
      _DomainName = value
      _DomainNameUpper = Nothing
    End Set
  End Property
  Public Property IncludeDomainInDisplayName As Boolean
  Public ReadOnly Property DisplayName() As String
    Get
      If IncludeDomainInDisplayName AndAlso
         Len(DomainName) > 0 Then
        Return DomainName & "\" + ComputerName
      Else
        Return ComputerName
      End If
    End Get
  End Property

  ReadOnly Property ComputerNameUpper As String
    Get
      If _ComputerNameUpper Is Nothing Then
        _ComputerNameUpper = ComputerName.ToUpperInvariant
      End If
      Return _ComputerNameUpper
    End Get
  End Property
  Dim _ComputerNameUpper As String

  ReadOnly Property DomainNameUpper As String
    Get
      If _DomainNameUpper Is Nothing Then
        _DomainNameUpper = DomainName.ToUpperInvariant
      End If
      Return _DomainNameUpper
    End Get
  End Property
  Dim _DomainNameUpper As String

  ''' <summary>
  ''' Domains are compared only when both sides have one; otherwise only computer names decide. Both
  ''' are compared upper-cased.
  ''' </summary>
  Public Function CompareTo(other As MachineName) As Integer Implements IComparable(Of MachineName).CompareTo
    If Len(DomainName) > 0 AndAlso
       Len(other.DomainName) > 0 Then
      Dim DomainCompare As Integer = DomainNameUpper.CompareTo(other.DomainNameUpper)
      If DomainCompare <> 0 Then
        Return DomainCompare
      End If
    End If

    Return ComputerNameUpper.CompareTo(other.ComputerNameUpper)
  End Function

  ''' <summary>
  ''' Constructor using just the computer name and no domain.
  ''' </summary>
  Public Sub New(ComputerName As String)
    ' Uses the setter, so a non-empty name evaluates LocalMachine, whose first use queries Windows
    ' for the names.
    Me.ComputerName = ComputerName
  End Sub

  ''' <summary>
  ''' Constructor using both computer name and domain.
  ''' </summary>
  Public Sub New(DomainName As String, ComputerName As String)
    ' Assigns the fields directly rather than through the setters. The setters' guard reads
    ' LocalMachine, and LocalMachine builds its instance with this constructor, so going through a
    ' setter would re-enter that construction while _LocalMachine is still Nothing.
    _DomainName = DomainName
    _ComputerName = ComputerName
  End Sub

  ''' <summary>
  ''' Empty constructor
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Values are passed to GetComputerNameEx as integers, so the members must stay in this order.
  ''' </summary>
  Private Enum COMPUTER_NAME_FORMAT
    ComputerNameNetBIOS
    ComputerNameDnsHostname
    ComputerNameDnsDomain
    ComputerNameDnsFullyQualified
    ComputerNamePhysicalNetBIOS
    ComputerNamePhysicalDnsHostname
    ComputerNamePhysicalDnsDomain
    ComputerNamePhysicalDnsFullyQualified
    ComputerNameMax
  End Enum


  Private Declare Auto Function GetComputerNameEx Lib "Kernel32.dll" (
                                                  ByVal NameType As COMPUTER_NAME_FORMAT, ByVal lpBuffer As System.Text.StringBuilder, ByRef lpnSize As Integer) As Boolean

  Public Shared Function GetComputerDomainName() As String
    ' Without a DNS domain the physical host name is used as the domain.
    Dim RetValue As String = IPGlobalProperties.GetIPGlobalProperties.DomainName
    If Len(RetValue) = 0 Then
      RetValue = LocalMachineName
    End If

    Return RetValue

  End Function

  Private Shared _LocalMachineName As String
  Public Shared ReadOnly Property LocalMachineName() As String
    Get
      If _LocalMachineName Is Nothing Then
        Dim NameBuffer As New StringBuilder(1024)
        ' On failure the name becomes "(unknown)" and is cached like a real one.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
          NameBuffer.Append(System.Net.Dns.GetHostName()) ' no kernel32 off Windows: the host name
        ElseIf Not GetComputerNameEx(COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsHostname, NameBuffer, NameBuffer.Capacity) Then
          NameBuffer.Append("(unknown)")
        End If
        _LocalMachineName = NameBuffer.ToString
      End If
      Return _LocalMachineName
    End Get
  End Property

  Private Shared _LocalMachineClusterName As String
  Public Shared ReadOnly Property LocalMachineClusterName() As String
    Get
      If _LocalMachineClusterName Is Nothing Then
        Dim NameBuffer As New StringBuilder(1024)
        ' The non-physical DNS host name can be the virtual name under a cluster. It is empty when
        ' the call fails.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
          _LocalMachineClusterName = System.Net.Dns.GetHostName()
        ElseIf GetComputerNameEx(COMPUTER_NAME_FORMAT.ComputerNameDnsHostname, NameBuffer, NameBuffer.Capacity) Then
          _LocalMachineClusterName = NameBuffer.ToString
        Else
          _LocalMachineClusterName = ""
        End If
      End If
      Return _LocalMachineClusterName
    End Get
  End Property

  Private Shared _LocalMachine As MachineName
  Public Shared ReadOnly Property LocalMachine() As MachineName
    Get
      If _LocalMachine Is Nothing Then
        Dim MachineName As String = LocalMachineName
        ' The cluster-level name is preferred whenever it could be read.
        If Len(LocalMachineClusterName) > 0 Then
          MachineName = LocalMachineClusterName
        End If

        _LocalMachine = New MachineName(GetComputerDomainName(), MachineName)
      End If
      Return _LocalMachine
    End Get
  End Property

  ''' <summary>
  ''' The same rule as CompareTo: domains count only when both sides have one.
  ''' </summary>
  Public Overloads Function Equals(x As MachineName, y As MachineName) As Boolean Implements IEqualityComparer(Of MachineName).Equals
    If Len(x.DomainName) > 0 AndAlso
       Len(y.DomainName) > 0 Then
      Return (x.DomainNameUpper & "\" & x.ComputerNameUpper).Equals(y.DomainNameUpper & "\" & y.ComputerNameUpper)
    Else
      Return x.ComputerNameUpper.Equals(y.ComputerNameUpper)
    End If
  End Function

  Public Overloads Function GetHashCode(obj As MachineName) As Integer Implements IEqualityComparer(Of MachineName).GetHashCode
    ' Equals ignores the domain when either side has none, so only the computer name is hashed.
    Return obj.ComputerNameUpper.GetHashCode

  End Function

End Class

''' <summary>
''' Min-heap held in a list. The smallest item by CompareTo is at index 0, and the children of index
''' i are at 2i+1 and 2i+2.
''' </summary>
Public Class PriorityQueue(Of T As IComparable(Of T))
  Private data As List(Of T)

  Public Sub New()
    data = New List(Of T)()
  End Sub

  Public Sub New(ByVal capacity As Integer)
    data = New List(Of T)(capacity)
  End Sub

  ''' <summary>
  ''' Built by repeated Enqueue, so each item is sifted into place as it is added.
  ''' </summary>
  Public Sub New(ByVal collection As ICollection(Of T))
    data = New List(Of T)(collection.Count)
    For Each Entry In collection
      Enqueue(Entry)
    Next
  End Sub


  ''' <summary>
  ''' True because every member takes m_LockList. SyncRoot exposes that lock so callers can make
  ''' Peek followed by Dequeue atomic.
  ''' </summary>
  Public Overridable ReadOnly Property IsSynchronized() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overridable Sub Clear()
    SyncLock m_LockList
      data.Clear()
    End SyncLock
  End Sub

  Private m_LockList As New Object
  Public Overridable ReadOnly Property SyncRoot() As Object
    Get
      Return m_LockList
    End Get
  End Property

  Public Sub Enqueue(ByVal item As T)

    SyncLock m_LockList
      data.Add(item)

      Dim ci As Integer = data.Count - 1
      While ci > 0
        ' Parent index, e.g. 5 or 6 gives 2.
        Dim pi As Integer = (ci - 1) >> 1
        If data(ci).CompareTo(data(pi)) >= 0 Then
          Exit While
        End If

        Dim tmp As T = data(ci)
        data(ci) = data(pi)
        data(pi) = tmp
        ci = pi
      End While
    End SyncLock
  End Sub

  ''' <summary>
  ''' Remove root of heap and return its value
  ''' </summary>
  Public Function Dequeue() As T

    SyncLock m_LockList

      If data.Count = 0 Then
        ' An empty queue returns the default of T, which for a value type cannot be told from a
        ' stored default.
        Return Nothing
      End If

      Dim li As Integer = data.Count - 1
      ' last index (before removal)
      Dim frontItem As T = data(0)
      ' fetch the front
      data(0) = data(li)
      ' With one item it is copied onto itself and removed; li then becomes -1 and the sift loop
      ' exits at once.
      data.RemoveAt(li)

      li -= 1
      ' last index (after removal)
      Dim pi As Integer = 0
      ' start at front of pq

      Do
        ' 2pi+1, the left child.
        Dim ci As Integer = pi << 1 Or 1
        ' left child
        If ci > li Then
          Exit Do
        End If
        Dim rc As Integer = ci + 1
        ' right child
        If rc <= li AndAlso data(rc).CompareTo(data(ci)) < 0 Then
          ' if there is a right child, use smaller child
          ci = rc
        End If
        ' Stops once the parent is no larger than its smaller child.
        If data(pi).CompareTo(data(ci)) <= 0 Then
          Exit Do
        End If

        ' parent is already smaller than children, stop
        Dim tmp As T = data(pi)
        data(pi) = data(ci)
        data(ci) = tmp
        ' swap parent with child
        pi = ci
      Loop

      Return frontItem
    End SyncLock

  End Function

  ''' <summary>
  ''' Return the root of the heap.
  ''' </summary>
  Public Function Peek() As T

    SyncLock m_LockList
      ' Unlike Dequeue, Peek on an empty queue throws ArgumentOutOfRangeException.
      Return data(0)
    End SyncLock

  End Function

  ''' <summary>
  ''' Return the number of elements in the heap.
  ''' </summary>
  Public Function Count() As Integer

    SyncLock m_LockList
      Return data.Count
    End SyncLock

  End Function

  Public Overrides Function ToString() As String

    SyncLock m_LockList
      Dim s As New System.Text.StringBuilder(4096)
      s.AppendLine(String.Format("PriorityQueue {0:n0} items:", data.Count))

      ' Items are listed in heap-array order, not priority order.
      For Each item In data
        s.AppendLine(item.ToString())
      Next

      Return s.ToString()
    End SyncLock

  End Function

  ''' <summary>
  ''' Check if heap is in consistent state. For debugging only.
  ''' </summary>
  Public Function IsConsistent() As Boolean

    SyncLock m_LockList
      If data.Count = 0 Then
        Return True
      End If
      Dim li As Integer = data.Count - 1
      For pi As Integer = 0 To data.Count - 1
        Dim lc As Integer = 2 * pi + 1
        Dim rc As Integer = 2 * pi + 2

        If lc <= li AndAlso data(pi).CompareTo(data(lc)) > 0 Then
          Return False
        End If

        If rc <= li AndAlso data(pi).CompareTo(data(rc)) > 0 Then
          Return False
        End If
      Next

      Return True
    End SyncLock

  End Function

End Class

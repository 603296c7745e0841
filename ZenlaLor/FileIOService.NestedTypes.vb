' Declares the nested types FileIOService uses to track UNC connections, order requests, pair
' browse and SQL objects, hold disk-throttling state and cache expiring key results. These types
' are plain data holders; only RequestToReturn adds behaviour, an ordering taken from its request.
' The one real routine is WaitOnAllHandles, a shared helper that waits on any number of wait
' handles by splitting them into groups.
Option Explicit On

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Math
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Concurrent

Imports DorleTra
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports PelneVex
Imports JaldaVia
Imports MELRADEXComConfigLib
Imports FenraLia
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports MELRADEXComServiceSetLib
Imports MELRADEXVssLibInterface
Imports Microsoft.Win32
Imports RalveTec
Imports AltaNix
Imports MELRADEXThrottleLib
Partial Public Class FileIOService
    Inherits AltaNix.MELRADEXServiceBase

    Implements MELRADEXFileIOShared.IFileIOService
    Implements MELRADEXFileIOShared.IUdpFileIOService

#Region "UNCPathConnection"
    ''' <summary>
    ''' The values mirror the Win32 SetThreadPriority constants: the two background-mode flags are
    ''' bit values, and the rest are relative priority levels from -15 to 15.
    ''' </summary>
    Friend Enum SetThreadPriorities
        THREAD_MODE_BACKGROUND_BEGIN = &H10000
        THREAD_MODE_BACKGROUND_END = &H20000
        THREAD_PRIORITY_IDLE = -15
        THREAD_PRIORITY_LOWEST = -2
        THREAD_PRIORITY_BELOW_NORMAL = -1
        THREAD_PRIORITY_NORMAL = 0
        THREAD_PRIORITY_ABOVE_NORMAL = 1
        THREAD_PRIORITY_HIGHEST = 2
        THREAD_PRIORITY_TIME_CRITICAL = 15
    End Enum

    ''' <summary>
    ''' Each instance records one connection, keyed by PathKey, and the error it produced, if any.
    ''' It also lists the jobs and threads that use the connection.
    ''' </summary>
    Private Class UNCPathConnection
        Public Property PathKey As String
        Public Property Reg1e As String
        Public Property Reg2e As String
        Public Property ConnectionResult As MELRADEXException
        ''' <summary>
        ''' Both sets are created per instance, so adding the same job or thread id twice leaves a
        ''' single entry.
        ''' </summary>
        Public Property JobIds As New HashSet(Of Guid)
        Public Property ThreadIds As New HashSet(Of Integer)
    End Class
#End Region

#Region "DB Qnd Browse Class Ops"
    Private Class RequestToReturn
        Implements IComparable(Of RequestToReturn)
        Public Property Request As MELRADEXFileIOShared.FileTaskRequest

        ''' <summary>
        ''' The order comes entirely from FileTaskRequest.CompareTo, so sorting these wrappers sorts
        ''' their requests. Both this Request and other.Request must be set, or the call fails with
        ''' a null reference.
        ''' </summary>
        Public Function CompareTo(other As RequestToReturn) As Integer Implements IComparable(Of RequestToReturn).CompareTo
            Dim AnInt As Integer = Me.Request.CompareTo(other.Request)
            CompareTo = AnInt
        End Function

    End Class
    Private Class BrowseItem
        Property BrowseCls As MELRADEXBrowseLib4.Browse
        Property SQLCls As FenraLia.MELRADEXSql
    End Class

#End Region
#Region "Disk Throttling"
    ''' <summary>
    ''' Holds one volume's performance counters and the interval figures used to pace I/O against
    ''' it. Initializing starts True and MaxDiskBusyForVolume starts at 100 until code sets them.
    ''' </summary>
    Private Class DiskThrottleInfo
        Public Property Initializing As Boolean = True
        Public Property CounterName As String
        Public Property MaxDiskBusyForVolume As Single = 100
        Public Property WMITransPerSec As PerformanceCounter
        Public Property WMISecsPerTransfer As PerformanceCounter
        Public Property WMIDiskBytesPerSecond As PerformanceCounter
        Public Property WMIDiskQueueLength As PerformanceCounter
        Public Property LockDrive As New DorleTra.MELRADEXMutexTraced("LockDrive_")
        Public Property IntervalStart As Double
        Public Property DesiredMsPerIO As Double
        Public Property MaxTransfersPerSec As Double
        Public Property AvgDiskSecsPerTransfer As Single
        Public Property DiskQueueLength As Single
        Public Property TransfersInInterval As Integer
        Public Property DataBytesInInterval As Long
    End Class
#End Region
#Region "EKey"
    ''' <summary>
    ''' Pairs a cached string result with the time it stops being valid. KeySave does the same for
    ''' symmetric key data.
    ''' </summary>
    Private Class EKeySave
        Public Property ExpireTime As DateTime

        Public Property Result As String

    End Class
    Private Class KeySave
        Public Property ExpireTime As DateTime

        Public Property SymKeyData As MELRADEXLicenseLib4.MELRADEXCrypto.Data

    End Class

#End Region

    ''' <summary>
    ''' Request and MELRADEXEx are ByRef, so the target can replace the request and hand an
    ''' exception back to the caller.
    ''' </summary>
    Friend Delegate Function AsyncSendRequestToRemotes(ByRef Request As MELRADEXFileIOShared.FileTaskRequest, ByRef MELRADEXEx As MELRADEXException, ByVal ParentSourceId As Guid, ByVal ParentSourceAgent As ComServiceItem, ByVal ForwardingRequest As Boolean) As Boolean

    ''' <summary>
    ''' If all handles are set or closed we get true
    ''' </summary>
    ''' <param name="HandleList"></param>
    ''' <param name="TimeoutPeriod"></param>
    ''' <returns></returns>
    ''' <remarks>Windows restricts WaitForAll to 64 handles and complains about too many
    ''' even if just one handle. Here we do Waits progressively so we don't have that problem</remarks>
    Friend Shared Function WaitOnAllHandles(ByVal HandleList As List(Of WaitHandle), ByVal TimeoutPeriod As TimeSpan) As Boolean
        Const maxHandlesPerWait As Integer = 60
        If HandleList.Count = 0 Then
            Return True
        End If
        If HandleList.Count < maxHandlesPerWait Then
            Return Threading.WaitHandle.WaitAll(HandleList.ToArray, TimeoutPeriod)
        End If
        'Do in segments to avoid NotSupported error
        Dim EndTime As DateTime = DateTime.UtcNow.AddMilliseconds(TimeoutPeriod.TotalMilliseconds)

        Dim Gp As New List(Of WaitHandle)
        Dim Rslt As Boolean = True
        For Each WH In HandleList
            ' A full group is waited on before the next handle is added, so no WaitAll call sees
            ' more than 60 handles. For example, 130 handles become groups of 60, 60 and 10.
            If Gp.Count >= maxHandlesPerWait Then
                Dim tsRemaining As TimeSpan = EndTime - Date.UtcNow
                ' An infinite timeout is passed straight through rather than a remaining time
                ' computed from it. Otherwise each group gets at least 100 ms, even after the
                ' deadline. For example, with 5 s allowed and 4.95 s spent on the first group, the
                ' second still waits 100 ms.
                If TimeoutPeriod.TotalMilliseconds = Threading.Timeout.Infinite Then
                    tsRemaining = TimeoutPeriod
                ElseIf tsRemaining.TotalMilliseconds < 100 Then
                    tsRemaining = TimeSpan.FromMilliseconds(100)
                End If
                Dim GpResult As Boolean = Threading.WaitHandle.WaitAll(Gp.ToArray, tsRemaining)
                ' A group that times out turns the result False, but the loop goes on and still
                ' waits on every later group.
                Rslt = Rslt And GpResult
                Gp.Clear()
            End If
            Gp.Add(WH)
        Next
        ' This catches the final partial group, which is never full enough to be waited on inside
        ' the loop.
        If Gp.Count > 0 Then
            'Wait for any remaining
            Dim tsRemaining As TimeSpan = EndTime - Date.UtcNow
            If TimeoutPeriod.TotalMilliseconds = Threading.Timeout.Infinite Then
                tsRemaining = TimeoutPeriod
            ElseIf tsRemaining.TotalMilliseconds < 100 Then
                tsRemaining = TimeSpan.FromMilliseconds(100)
            End If
            Dim GpResult As Boolean = Threading.WaitHandle.WaitAll(Gp.ToArray, tsRemaining)
            Rslt = Rslt And GpResult
            Gp.Clear()
        End If
        Return Rslt
    End Function
End Class

' Lists the shares of one server through the Windows NetShareEnum API and answers lookups over
' them. Constructing a ShareSet stores the server name and then immediately enumerates. It reads
' SHARE_INFO_2 records out of the unmanaged buffer and wraps each in a ShareItem tagged with that
' server. Lookups by index, netname or path then scan the read-only list in order, comparing
' without regard to case, and only disk shares can match a path. Each ShareItem also keeps a
' growable array of per-destination-server flags.
Imports System.Runtime.InteropServices
Imports SPIStdEnumLib

Namespace SyncFilesRoot
Public Class ShareItem
    Private m_server As String
    Private m_netName As String
    Private m_path As String
    Private m_shareType As ShareTypes
    Private m_MproCreated As Boolean
    Private m_DestServersProcessed() As Boolean

    ''' <summary>
    ''' The low values are base kinds and Special is the sign bit. A special disk share therefore
    ''' equals Special, because Disk is 0.
    ''' </summary>
    <FlagsAttribute()>
    Public Enum ShareTypes As Integer
        Disk = 0
        Printer = 1
        Device = 2
        IPC = 3
        Special = &H80000000
    End Enum

    Public ReadOnly Property ServerName As String
        Get
            Return m_server
        End Get
    End Property

    Public ReadOnly Property Netname As String
        Get
            Return m_netName
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return m_path
        End Get
    End Property

    Public ReadOnly Property ShareType As ShareTypes
        Get
            Return m_shareType
        End Get
    End Property

    Public ReadOnly Property MProCreated As Boolean
        Get
            Return m_MproCreated
        End Get
    End Property

    Sub New(server As String, shareName As String, sharePath As String, type As ShareTypes, Remark As String)
        m_server = server
        m_netName = shareName
        m_path = sharePath
        m_shareType = type
        ' The flag is set when the remark contains the exact marker text. Contains is
        ' case-sensitive, so a lowercase marker does not count.
        m_MproCreated = Remark.Contains("**MPRO**")
        ' ReDim to -1 gives an empty array whose UBound is -1, so WasDestServerProcessed returns
        ' False for every id until one is set.
        ReDim m_DestServersProcessed(-1)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("\\{0}\{1}", m_server, m_netName)
    End Function

    ''' <summary>
    ''' Only disk shares can match. The compare covers the whole string and ignores case but does no
    ''' normalising, so C:\Data matches c:\data but not C:\Data\.
    ''' </summary>
    Public Function MatchesPath(path As String) As Boolean
        ' Return true if item's sharepath is equal to the passed-in path
        If m_shareType <> ShareTypes.Disk Then
            Return False
        ElseIf String.IsNullOrEmpty(path) Then
            Return False
        Else
            Return (String.Compare(path, m_path, True) = 0)
        End If
    End Function

    ''' <summary>
    ''' A null or empty name never matches. Otherwise equality ignores case, so DATA matches Data.
    ''' </summary>
    Public Function MatchesNetname(name As String) As Boolean
        ' Return true if item's netname is equal to the passed-in netname
        If String.IsNullOrEmpty(name) Then
            Return False
        Else
            Return (String.Compare(m_netName, name, True) = 0)
        End If
    End Function

    ''' <summary>
    ''' The array grows on demand with Preserve, so earlier flags survive. For example, setting id 3
    ''' on an empty array yields four slots, with 0 to 2 still False. Ids must be zero or greater.
    ''' </summary>
    Public Sub SetDestServerProcessed(ServerId As Integer)
        If (ServerId > UBound(m_DestServersProcessed)) Then
            ReDim Preserve m_DestServersProcessed(ServerId)
        End If
        m_DestServersProcessed(ServerId) = True
    End Sub

    Public Function WasDestServerProcessed(ServerId As Integer) As Boolean
        ' An id beyond the array was never set, so it reads as False instead of indexing past the
        ' end.
        If (ServerId > UBound(m_DestServersProcessed)) Then
            Return False
        Else
            Return m_DestServersProcessed(ServerId)
        End If
    End Function

End Class


Class ShareSet
    Inherits System.Collections.ReadOnlyCollectionBase

    ''' <summary>
    ''' Raw NetShareEnum type values, used only by typeToString. The base type sits in the low byte,
    ''' and TEMPORARY and SPECIAL are high-bit flags.
    ''' </summary>
    Private Const STYPE_DISKTREE As Long = 0
    Private Const STYPE_PRINTQ As Long = &H1
    Private Const STYPE_DEVICE As Long = &H2
    Private Const STYPE_IPC As Long = &H3
    Private Const STYPE_TEMPORARY As Long = &H40000000
    Private Const STYPE_SPECIAL As Long = &H80000000
    Private Const ModuleName As String = "SPIShareSet"

    Private m_Server As String

    Sub New(server As String)
        ' m_Server is assigned before enumerating because Add stamps it onto every ShareItem it
        ' creates.
        m_Server = server
        EnumerateShares(m_Server, Me)
    End Sub

    Default Public ReadOnly Property value(index As Integer) As ShareItem
        Get
            Return DirectCast(InnerList.Item(index), ShareItem)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first share in enumeration order whose netname matches without regard to case.
    ''' Returns Nothing for a null or empty name or when nothing matches.
    ''' </summary>
    Default Public ReadOnly Property value(NetName As String) As ShareItem
        Get
            If String.IsNullOrEmpty(NetName) Then
                Return Nothing
            Else
                For n As Integer = 0 To InnerList.Count - 1
                    Dim item As ShareItem = DirectCast(InnerList.Item(n), ShareItem)
                    If item.MatchesNetname(NetName) Then
                        Return item
                    End If
                Next
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first disk share whose path matches. Returning from inside Try still runs
    ''' Finally, so SPIExit is reached. Null or empty paths fall through to False.
    ''' </summary>
    Public Function IsPathAShare(path As String) As Boolean
        Dim Result As Boolean = False
        Dim EnterExitIndex As Integer
        Try
            EnterExitIndex = cSPI.SPIEnter(ModuleName & ".IsPathAShare")

            If String.IsNullOrEmpty(path) Then

            Else
                For n = 0 To InnerList.Count - 1
                    Dim item As ShareItem = DirectCast(InnerList.Item(n), ShareItem)
                    If item.MatchesPath(path) Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterExitIndex)
        End Try

        Return Result
    End Function

    Public Function GetSharesByPath(path As String) As List(Of ShareItem)
        ' Return a list of shares whose path matches the passed-in value
        Dim Result As New List(Of ShareItem)
        Dim EnterExitIndex As Integer
        Try
            EnterExitIndex = cSPI.SPIEnter(ModuleName & ".GetSharesByPath")

            If String.IsNullOrEmpty(path) Then

            Else
                ' Unlike IsPathAShare, this keeps scanning and collects every disk share with the
                ' path, since one folder can be shared under several names.
                For n = 0 To InnerList.Count - 1
                    Dim item As ShareItem = DirectCast(InnerList.Item(n), ShareItem)
                    If item.MatchesPath(path) Then
                        Result.Add(item)
                    End If
                Next
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Logging runs in Finally, so it also records the outcome when the scan throws. The
            ' exception itself is rethrown after SPI_AssertErrAttach.
            If cSPI.cSPILog.LogIsActive Then
                If Result.Count = 0 Then
                    cSPI.cSPILog.InsertMsg(String.Format("No share name found for Path={0}", path))
                Else
                    cSPI.cSPILog.InsertMsg(String.Format("Shares found for Path={0}", path) & vbNewLine & SPIBase.DisplayCollection(Result))
                End If
            End If
            cSPI.SPIExit(EnterExitIndex)
        End Try

        Return Result
    End Function

    Public Sub CopyTo(array() As ShareItem, index As Integer)
        InnerList.CopyTo(array, index)
    End Sub

    Protected Sub Add(share As ShareSet)
        ' AddRange copies references, so both sets then hold the same ShareItem objects.
        InnerList.AddRange(share.InnerList)
    End Sub

    Protected Sub Add(netName As String, [path] As String, shareType As ShareItem.ShareTypes, remark As String)
        ' Every item takes this set's server name, not a name from the API record.
        Dim share As New ShareItem(m_Server, netName, path, shareType, remark)
        InnerList.Add(share)
    End Sub

    ''' <summary>
    ''' The sequential Unicode layout mirrors the native SHARE_INFO_2 record so PtrToStructure can
    ''' read it straight from the NetShareEnum buffer. Field order and types must stay as they are.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHARE_INFO_2
        <MarshalAs(UnmanagedType.LPWStr)>
        Dim NetName As String
        Dim ShareType As ShareItem.ShareTypes
        <MarshalAs(UnmanagedType.LPWStr)>
        Dim Remark As String
        Dim Permissions As Integer
        Dim MaxUses As Integer
        Dim CurrentUses As Integer
        <MarshalAs(UnmanagedType.LPWStr)>
        Dim [Path] As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Dim Password As String

        Sub Init()
            NetName = ""
            ShareType = ShareItem.ShareTypes.Disk
            Remark = ""
            Permissions = 0
            MaxUses = 0
            CurrentUses = 0
            [Path] = ""
            Password = ""
        End Sub

        Public Overrides Function ToString() As String
            ' return a string for this struct.
            Dim s As String
            s = String.Format("SHARE_INFO_2 netname={0}, type={1}, remark={2}, permissions={3}, max_uses={4}, current_uses={5}, path={6}",
                NetName, typeToString(CInt(ShareType)), Remark, Permissions, MaxUses, CurrentUses, [Path])
            Return s
        End Function

        ''' <summary>
        ''' The low byte selects one base name, then the flag checks append. For example,
        ''' &amp;H80000000 has a low byte of 0, which gives STYPE_DISKTREE, and the sign-bit check
        ''' adds STYPE_SPECIAL.
        ''' </summary>
        Public Function typeToString(shi2_type As Integer) As String
            ' A helper method to parse the .shi2_type member,
            ' Not really necessary.
            Dim s As String = ""

            ' first deal with the basic types:
            If (shi2_type And &HFF) = STYPE_DISKTREE Then s += "STYPE_DISKTREE"
            If (shi2_type And &HFF) = STYPE_PRINTQ Then s += "STYPE_PRINTQ"
            If (shi2_type And &HFF) = STYPE_DEVICE Then s += "STYPE_DEVICE"
            If (shi2_type And &HFF) = STYPE_IPC Then s += "STYPE_IPC"

            ' now deal with the possible flags:
            If (shi2_type And STYPE_SPECIAL) <> 0 Then s += ", STYPE_SPECIAL"
            If (shi2_type And STYPE_TEMPORARY) <> 0 Then s += ", STYPE_TEMPORARY"

            Return s
        End Function
    End Structure

    Protected Shared Sub EnumerateShares(ServerName As String, shares As ShareSet)
        Dim EnterExitIndex As Integer
        Dim serverPath As String = Nothing
        Dim hDLLResult As IntPtr = IntPtr.Zero
        Dim APIResult As Integer = 0
        Dim entriesRead As Integer = 0, totalEntries As Integer = 0
        Dim resumeHandle As Integer = 0

        Try
            EnterExitIndex = cSPI.SPIEnter(ModuleName & ".EnumerateShares")

            ' A null or empty server leaves serverPath as Nothing, which NetShareEnum treats as
            ' the local computer. Otherwise SRV1 becomes \\SRV1, and the log strips the two
            ' backslashes again.
            If (Not ServerName Is Nothing AndAlso ServerName.Length > 0) Then serverPath = "\\" & ServerName
            If cSPI.cSPILog.LogIsActive Then
                Dim LogMsg As String = "Issuing NetShareEnum"
                If Not serverPath Is Nothing Then
                    LogMsg = LogMsg & " for server " & serverPath.Substring(2)
                End If
                cSPI.cSPILog.InsertMsg(LogMsg)
            End If
            ' Level 2 requests SHARE_INFO_2 records. A maximum length of -1 asks the API to
            ' allocate one buffer large enough for all entries, so one call returns every share.
            APIResult = WinAPIs.NetShareEnum(serverPath, 2, hDLLResult, -1, entriesRead, totalEntries, resumeHandle)
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("NetShareEnum returned " & entriesRead.ToString & " out of " & totalEntries.ToString & " SHARE_INFO_2 structures")
            ' A failure is written to the event log and thrown. Finally still frees any buffer
            ' that was returned.
            If APIResult <> 0 Then
                ' if the API returned an error, bail
                Dim msg As String = "********** NetShareEnum failure, error=" & MigratePro.NetAPIErrorToString(APIResult) & " (" & APIResult.ToString & ")"
                ' include error in event log
                Globals.cSPIW.SPI_LogEvent(msg, EventLogEntryType.Error, 0)
                Throw New Exception(msg)
            End If


            ' now process the response
            If entriesRead <> 0 Then
                ' Loop through the entries;
                Dim ptr As IntPtr = hDLLResult
                ' Records lie back to back, so the pointer advances by the marshalled size of one
                ' SHARE_INFO_2 after each read. ToInt64 keeps the arithmetic valid for 64-bit
                ' addresses.
                Dim sizeOfShareInfo2 As Integer = Marshal.SizeOf(GetType(SHARE_INFO_2))
                For i = 0 To entriesRead - 1
                    ' fill the shareinfo structure
                    Dim shareInfo As SHARE_INFO_2 = CType(Marshal.PtrToStructure(ptr, GetType(SHARE_INFO_2)), SHARE_INFO_2)
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("  " & shareInfo.ToString)
                    ptr = CType(ptr.ToInt64 + sizeOfShareInfo2, IntPtr)

                    ' Add the share to the shareset.
                    shares.Add(shareInfo.NetName, shareInfo.Path, shareInfo.ShareType, shareInfo.Remark)
                Next
            End If
        Catch ex As Exception
            ' Errors are annotated by SPI_AssertErrAttach and rethrown, so the ShareSet
            ' constructor fails instead of returning a partial list.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' The API owns the buffer, and it must be released with NetApiBufferFree on both
            ' success and failure. The marshalled strings were already copied into managed
            ' ShareItems.
            If hDLLResult <> IntPtr.Zero Then
                ' okay, we're done with the buffer, so free it.
                WinAPIs.NetApiBufferFree(hDLLResult)
            End If
            cSPI.SPIExit(EnterExitIndex)
        End Try
    End Sub

End Class
End Namespace

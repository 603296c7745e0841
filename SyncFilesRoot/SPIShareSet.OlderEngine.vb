' Builds a read-only collection of share items for one server by calling NetShareEnum once at
' level 2 during construction and unpacking the returned buffer of SHARE_INFO_2 records into
' SPIShareItem objects. The constructor stores the server name before enumerating because the
' item-building Add overload reads it. Lookups by index, net name and path scan the inner list in
' order. The path lookups and the enumeration push a routine marker on the message manager and pop
' it in Finally, so the marker is balanced on early returns and on rethrown exceptions.
Option Strict On
Option Explicit On 
Imports SPICommonLib

Namespace SyncFilesRoot
Friend Class SPIShareSet
    Inherits System.Collections.ReadOnlyCollectionBase

    ''' <summary>
    ''' Server name given to the constructor and stamped on every item; Nothing or empty means the
    ''' local computer is enumerated.
    ''' </summary>
    Private m_Server As String

#Region " Shell functions"

#Region " These constants were copied from LMUSE.H "

' Values for the "shi2_type" member of the SHARE_INFO_2 structure.
    Private Const STYPE_DISKTREE As Long = &H0
    Private Const STYPE_PRINTQ As Long = &H1
    Private Const STYPE_DEVICE As Long = &H2
    Private Const STYPE_IPC As Long = &H3
    ''' <summary>
    ''' The flag bits sit above the low byte, which typeToString masks off to find the base type.
    ''' </summary>
    Private Const STYPE_TEMPORARY As Long = &H40000000
    Private Const STYPE_SPECIAL As Long = &H80000000

#End Region

    ''' <summary>
    ''' Declared Unicode so strings marshal as UTF-16; the buffer returned through bufptr is
    ''' allocated by the API and must be released with NetApiBufferFree.
    ''' </summary>
    Private Declare Unicode Function NetShareEnum Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, _
                ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, _
                ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
    Private Declare Function NetApiBufferFree Lib "Netapi32.dll" (ByVal bufptr As IntPtr) As Integer

#End Region

    ''' <summary>
    ''' Field order, Unicode strings and default packing give the layout that PtrToStructure reads and that
    ''' Marshal.SizeOf uses as the step between entries, so fields must not be reordered, added or
    ''' removed.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)> _
    Public Structure SHARE_INFO_2
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public NetName As String
        ''' <summary>
        ''' Occupies the native four-byte type slot, so the enum must keep that width or every later
        ''' field is read from the wrong offset.
        ''' </summary>
        Public ShareType As Global.SyncFilesRoot.SPIShareItem.ShareTypes
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public Remark As String
        Public Permissions As Int32
        Public MaxUses As Int32
        Public CurrentUses As Int32
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public Path As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public Password As String

        ''' <summary>
        ''' Leaves no string field Nothing and sets the type to Disk with all counts zero.
        ''' </summary>
        Public Sub Init()
            NetName = ""
            ShareType = SPIShareItem.ShareTypes.Disk
            Remark = ""
            Permissions = 0
            MaxUses = 0
            CurrentUses = 0
            Path = ""
            Password = ""
        End Sub

        Public Overrides Function ToString() As String
            Dim res As String = "SHARE_INFO_2 netname={0}, type={1}, remark={2}, permissions={3}, max_uses={4}, current_uses={5}, path={6}"
            ' Password is left out of the text, which EnumerateShares writes to the log for each
            ' entry.
            ToString = String.Format(res, NetName, typeToString(CInt(ShareType)), Remark, Permissions, MaxUses, CurrentUses, Path)
        End Function

        Public Function typeToString(ByVal shi2_type As Integer) As String
            typeToString = ""

            ' Only the low byte selects the base name; for example a value of &H80000000 Or 3
            ' gives "STYPE_IPC, STYPE_SPECIAL", while a low byte above 3 gives no base name and
            ' the result may start with ", ".
            Select Case shi2_type And &HFFL
                Case STYPE_DISKTREE
                    typeToString &= "STYPE_DISKTREE"
                Case STYPE_PRINTQ
                    typeToString &= "STYPE_PRINTQ"
                Case STYPE_DEVICE
                    typeToString &= "STYPE_DEVICE"
                Case STYPE_IPC
                    typeToString &= "STYPE_IPC"
            End Select

            ' Flags are tested independently of the base type and appended in the order special,
            ' then temporary.
            If ((shi2_type And STYPE_SPECIAL) <> 0) Then _
                typeToString &= ", STYPE_SPECIAL"

            If ((shi2_type And STYPE_TEMPORARY) <> 0) Then _
                typeToString &= ", STYPE_TEMPORARY"
        End Function
    End Structure

    Const ModuleName As String = "SPIShareSet"

    ''' <summary>
    ''' Enumeration runs at once, so a NetShareEnum failure surfaces as an exception from New and no
    ''' set is created.
    ''' </summary>
    Public Sub New(ByVal server As String)
        m_Server = server
        EnumerateShares(m_Server, Me)
    End Sub

    ''' <summary>
    ''' Indexes the inner list directly, so an index outside 0 to Count - 1 throws.
    ''' </summary>
    Default Public ReadOnly Property value(ByVal index As Integer) As SPIShareItem
        Get
            Return CType(InnerList.Item(index), SPIShareItem)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first item whose MatchesNetname accepts the name, or Nothing for a null, empty
    ''' or unmatched name.
    ''' </summary>
    Default Public ReadOnly Property value(ByVal NetName As String) As SPIShareItem
        Get
            If String.IsNullOrEmpty(NetName) Then
                Return Nothing
            End If

            Dim i As Integer
            Dim curShare As SPIShareItem

            With InnerList
                For i = 0 To .Count - 1
                    curShare = CType(.Item(i), SPIShareItem)

                    If curShare.MatchesNetname(NetName) Then
                        Return curShare
                    End If
                Next
            End With

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first item that MatchesPath accepts; the early Return False for an empty path
    ''' still runs the Finally pop.
    ''' </summary>
    Public Function IsPathAShare(ByVal path As String) As Boolean
        Dim prevRoutine As Integer = -1
        Dim bPathIsShare As Boolean = False

        Try
            prevRoutine = SPIMsgManager.cSPI.SPI_RoutinePush("SPIShareSet.GetShareByPath", -2)

            If String.IsNullOrEmpty(path) Then
                Return False
            End If

            Dim i As Integer
            Dim curShare As SPIShareItem

            With InnerList
                For i = 0 To .Count - 1
                    curShare = CType(.Item(i), SPIShareItem)

                    If curShare.MatchesPath(path) Then
                        bPathIsShare = True
                        Exit For
                    End If
                Next
            End With
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            SPIMsgManager.cSPI.SPI_RoutinePop(prevRoutine)
        End Try

        Return bPathIsShare
    End Function

    ''' <summary>
    ''' Collects every matching item rather than the first, so one path shared under several names
    ''' yields several entries.
    ''' </summary>
    Public Function GetSharesByPath(ByVal path As String) As List(Of SPIShareItem)
        Dim prevRoutine As Integer = -1
        Dim rVal As New List(Of SPIShareItem)

        Try
            prevRoutine = SPIMsgManager.cSPI.SPI_RoutinePush("SPIShareSet.GetShareByPath", -2)

            If String.IsNullOrEmpty(path) Then
                Return rVal
            End If

            Dim i As Integer
            Dim curShare As SPIShareItem

            With InnerList
                For i = 0 To .Count - 1
                    curShare = CType(.Item(i), SPIShareItem)

                    If curShare.MatchesPath(path) Then
                        rVal.Add(curShare)
                    End If
                Next
            End With
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Logging sits in Finally, so it also runs for an empty path (reporting no share
            ' found) and when an exception is rethrown.
            If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
                If rVal.Count = 0 Then
                    SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("No share name found for Path={0}", path), True, True)
                Else
                    SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Shares found for Path={0}", path) & vbNewLine & SPICommon.DisplayCollection(rVal, False), True, True)
                End If
            End If

            SPIMsgManager.cSPI.SPI_RoutinePop(prevRoutine)
        End Try

        Return rVal
    End Function

    ''' <summary>
    ''' Copies items in enumeration order starting at index; the array must have room for Count
    ''' items from there.
    ''' </summary>
    Public Sub CopyTo(ByVal array() As SPIShareItem, ByVal index As Integer)
        InnerList.CopyTo(CType(array, Array), index)
    End Sub

    Protected Sub Add(ByVal share As SPIShareSet)
        InnerList.Add(share)
    End Sub

    ''' <summary>
    ''' Builds each item with the server name stored by the constructor.
    ''' </summary>
    Protected Sub Add(ByVal netName As String, ByVal path As String, ByVal shareType As SPIShareItem.ShareTypes, ByVal remark As String)
        InnerList.Add(New SPIShareItem(m_Server, netName, path, shareType, remark))
    End Sub

    ''' <summary>
    ''' Fills the given set from one NetShareEnum call; the buffer is freed and the routine marker
    ''' popped whatever the outcome.
    ''' </summary>
    Protected Shared Sub EnumerateShares(ByVal ServerName As String, ByVal shares As SPIShareSet)
        Const FirstCall As Integer = 0
        Dim uncServerName As String = Nothing
        Dim bufptr As IntPtr = IntPtr.Zero
        Dim level As Integer = 2
        ' -1 asks the API for all data in one buffer, so resume_handle is never passed back for a
        ' second call.
        Dim prefmaxlen As Integer = -1
        Dim entriesread As Integer = 0
        Dim totalentries As Integer = 0
        Dim resume_handle As Integer = FirstCall
        Dim ret As Integer = 0
        Dim structPtr As IntPtr
        Dim i As Integer
        Dim prevRoutine As Integer = -1
        Dim curShare As SPIShareSet.SHARE_INFO_2

        Try
            prevRoutine = SPIMsgManager.cSPI.SPI_RoutinePush("SPIShareSet.EnumerateShares", -2)

            ' A server name such as "host1" becomes "\\host1"; Nothing or empty leaves
            ' uncServerName Nothing, which the API takes as the local computer.
            If Not ServerName Is Nothing Then
                If ServerName.Length > 0 Then
                    uncServerName = "\\" & ServerName
                End If
            End If

            If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
                Dim msg As String = "Issuing NetShareEnum"
                If Not uncServerName Is Nothing Then
                    ' Strips the two leading backslashes so the log shows the bare server name.
                    msg &= " for server " & uncServerName.Substring(2)
                End If
                SPIMsgManager.cSPI.cSPILog.InsertMsg(msg, True, True)
            End If

            ret = NetShareEnum(uncServerName, level, bufptr, prefmaxlen, entriesread, totalentries, resume_handle)
            If SPIMsgManager.cSPI.cSPILog.LogIsActive Then _
                SPIMsgManager.cSPI.cSPILog.InsertMsg("NetShareEnum returned " & entriesread.ToString & " out of " & _
                    totalentries.ToString & " SHARE_INFO_2 structures", True, True)

            ' Any nonzero return is an error: it is written to the event log and thrown, and
            ' Finally still frees any buffer that was returned.
            If ret <> 0 Then
                Dim errMsg As String = "********** NetShareEnum failure, error=" & SPIMigratePro.NetAPIErrorToString(ret) & _
                    " (" & ret.ToString & ")"
                SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
                Throw New Exception(errMsg)
            End If

            ' With no entries there is nothing to unpack; Finally still runs.
            If entriesread = 0 Then Exit Sub

            structPtr = CType(bufptr.ToInt64, IntPtr)
            ' The step between records equals the managed struct size; in a 32-bit process the
            ' eight four-byte fields give 32 bytes, so entry i starts at bufptr + 32 * i.
            Dim incrSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(SPIShareSet.SHARE_INFO_2))

            For i = 0 To entriesread - 1
                ' Marshalling copies each LPWStr into a managed string, so the item's strings stay
                ' valid after the native buffer is freed.
                curShare = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(structPtr, GetType(SyncFilesRoot.SPIShareSet.SHARE_INFO_2)), SyncFilesRoot.SPIShareSet.SHARE_INFO_2)
                If SPIMsgManager.cSPI.cSPILog.LogIsActive Then _
                    SPIMsgManager.cSPI.cSPILog.InsertMsg("  " & curShare.ToString, True, True)
                ' The address is advanced through Int64 so addresses above the Integer range do
                ' not overflow.
                structPtr = CType(structPtr.ToInt64 + incrSize, IntPtr)
                shares.Add(curShare.NetName, curShare.Path, curShare.ShareType, curShare.Remark)
            Next
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Freed only when the API returned a buffer, covering success, early exit and failure
            ' alike.
            If bufptr <> IntPtr.Zero Then
                NetApiBufferFree(bufptr)
            End If
            SPIMsgManager.cSPI.SPI_RoutinePop(prevRoutine)
        End Try
    End Sub
End Class
End Namespace

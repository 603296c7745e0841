' Creates and tracks Volume Shadow Copy snapshots through a library assembly that the constructor
' picks for the running Windows version and loads once. DoVssSnapshot is the entry point. It
' serializes callers per volume with a named mutex, then either reuses the newest cached snapshot
' of that volume or asks the library for a new one. It returns the snapshot path or the original
' name. Each snapshot is cached in m_Snapshots with an expiry ten minutes ahead, renewed on reuse
' and by SnapshotInUse. A one-shot timer, rearmed after each run, releases expired snapshots about
' once a minute, and Dispose releases them all.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SPICommonSource
Imports Microsoft.Win32
Imports MELRADEXFileIOShared
Imports PelneVex.WinAPIs
Imports Microsoft.VisualBasic.Strings
Imports MELRADEXVssLibInterface

Public Class SPIVss : Implements IDisposable
    Private Const ModuleName As String = "SPIVss"
    Private m_VssLibAssembly As Assembly
    ''' <summary>Timer used to run m_PurgeTimer_Elapsed every minute.</summary>
    Private WithEvents m_PurgeTimer As System.Timers.Timer = New System.Timers.Timer(60000)
    ''' <summary>
    ''' Keyed by snapshot path with a case-insensitive comparer. Every access is inside SyncLock on
    ''' the dictionary itself, because the purge timer's Elapsed handler runs on a thread-pool
    ''' thread.
    ''' </summary>
    Private m_Snapshots As Dictionary(Of String, SnapshotInfo) = New Dictionary(Of String, SnapshotInfo)(16, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' One mutex per upper-cased volume path, created on first use and kept until Dispose. The
    ''' dictionary lock only guards lookup and insert.
    ''' </summary>
    Private m_LockSnapshots As Dictionary(Of String, SPIMutexTraced) = New Dictionary(Of String, SPIMutexTraced)

    ''' <summary>
    ''' One cached snapshot. VSSFunctions is the library instance that created it and is later used
    ''' to release it.
    ''' </summary>
    Private Class SnapshotInfo
        Public SnapshotPath As String   ' Snapshot path. 
        Public NativeVolumePath As String ' Original volume name (volume backslash).
        Public ExpireDate As Date    ' Date/time when snapshot is no longer needed.
        Public SnapshotStartDate As Date
        Public VSSFunctions As ISPIVssLib
    End Class

    ''' <summary>
    ''' Picks the library suffix from the OS checks in order. SPI_IsVista gives "2003". Windows 2003
    ''' gives "XP" only for a 64-bit workstation and "2003" otherwise. XP gives "XP". x64 mode then
    ''' appends "x64", so a 64-bit workstation seen as Windows 2003 loads SPIVssLib_XPx64.
    ''' </summary>
    Public Sub New()

        Dim iRtn As Integer = 0
        Dim sVSSLetterLib As String = ""
        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".New")

            If cSPI.SPI_IsVista() Then
                cSPI.cSPILog.InsertMsg("SPI_IsVista=True", True, True)
                sVSSLetterLib = "2003"
            ElseIf cSPI.SPI_IsWin2003() Then
                Dim bIsWorkstation = cSPI.IsWorkstation
                cSPI.cSPILog.InsertMsg("SPI_IsWin2003=True, IsWorkstation=" & bIsWorkstation, True, True)
                If cSPI.Is_x64Mode AndAlso bIsWorkstation Then
                    sVSSLetterLib = "XP"  ' XP 64-bit.
                Else
                    sVSSLetterLib = "2003"
                End If
            ElseIf cSPI.SPI_IsWinXP() Then
                cSPI.cSPILog.InsertMsg("SPI_IsWinXP=True", True, True)
                sVSSLetterLib = "XP"
            Else
                ' Not a supported operating system.
                cSPI.cSPILog.InsertMsg("Unsupported operating system. VSS support suppressed. ", True, True)
                ' Leaves m_VssLibAssembly Nothing and the purge timer off, so every later snapshot
                ' request returns the volume path unchanged. The Finally block still pops the
                ' routine.
                Exit Sub
            End If

            If cSPI.Is_x64Mode Then
                sVSSLetterLib &= "x64"
            End If
            cSPI.cSPILog.InsertMsg("Loading SPIVssLib_" & sVSSLetterLib, True, True)

            ' Loads by full strong name. A load failure is caught below and leaves the same state
            ' as an unsupported OS, because the timer is only enabled after this line.
            m_VssLibAssembly = [Assembly].Load(New AssemblyName("SPIVssLib_" & sVSSLetterLib & ", Version=7.0.1.0, Culture=neutral, PublicKeyToken=1628949f085560bc"))

            ' AutoReset False makes the timer fire once. The Elapsed handler restarts it after
            ' each purge, so purges never overlap.
            m_PurgeTimer.AutoReset = False
            m_PurgeTimer.Enabled = True

        Catch ex As Exception
            SPI_AssertNotify(ex, "Unable to load VSS support, SPIVssLib_" & sVSSLetterLib & ".dll")
            cSPI.cSPILog.DumpWrapTrace()
        Finally
            cSPI.SPI_RoutinePop(iRtn)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the latest snapshot for a volume.
    ''' </summary>
    ''' <param name="VolumeName">Target volume name.</param>
    ''' <param name="SnapshotDateTaken">Date snapshot was taken.</param>
    ''' <returns>Latest shapshot. If a snapshot is not found, the volume name is returned.</returns>
    Private Function GetLatestSnapshotPath(ByVal VolumeName As String, ByRef SnapshotDateTaken As Date) As String
        Dim iRtn As Integer
        Dim sReturn As String = VolumeName
        ' 1/1/1900 marks no snapshot. Callers get it back whenever the volume name itself is
        ' returned.
        SnapshotDateTaken = #1/1/1900#

        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".GetLatestSnapshotPath")

            If m_VssLibAssembly Is Nothing Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("m_VssLibAssembly is Nothing. Snapshot cannot be accessed. ", True, True)
                End If
                Return sReturn
            End If

            Dim SnapshotInfo As SnapshotInfo = Nothing
            SyncLock m_Snapshots
                ' Among cached snapshots of this volume, the one with the latest start time wins.
                ' Its expiry is pushed ten minutes ahead so the purge timer keeps it.
                For Each cThis In m_Snapshots.Values
                    With cThis
                        If .NativeVolumePath = VolumeName Then
                            If SnapshotInfo Is Nothing OrElse .SnapshotStartDate > SnapshotInfo.SnapshotStartDate Then
                                SnapshotInfo = cThis
                            End If
                        End If
                    End With
                Next
                If SnapshotInfo IsNot Nothing Then
                    SnapshotDateTaken = SnapshotInfo.SnapshotStartDate
                    sReturn = SnapshotInfo.SnapshotPath
                    SnapshotInfo.ExpireDate = Date.UtcNow.AddMinutes(10)
                    Return sReturn
                End If
            End SyncLock

            ' Runs outside the dictionary lock; ForceNewSnapshot takes the lock itself only to add
            ' the new entry. DoVssSnapshot already holds the per-volume mutex here, so two threads
            ' do not create snapshots of one volume at once.
            sReturn = ForceNewSnapshot(VolumeName, SnapshotDateTaken)

        Catch ex As Exception
            ' Errors are attached and swallowed. The method then returns whatever sReturn holds,
            ' which is the volume name unless a path was already found.
            SPI_AssertErrAttach(ex)
            cSPI.cSPILog.DumpWrapTrace()
        Finally
            If cSPI.cSPILog.LogIsActive Then
                ' Equality with the input is the failure signal used throughout this class.
                If VolumeName = sReturn Then
                    cSPI.cSPILog.InsertMsg($"Failed to get snapshot for Volume={VolumeName}", True)
                Else
                    cSPI.cSPILog.InsertMsg($"Snapshot path for Volume={VolumeName}, Path={sReturn}", True)
                End If
            End If
            cSPI.SPI_RoutinePop(iRtn)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Ignore any existing snapshot, create a new one.
    ''' </summary>
    ''' <param name="VolumeName"></param>
    ''' <param name="SnapshotDateTaken"></param>
    ''' <returns></returns>
    Private Function ForceNewSnapshot(ByVal VolumeName As String, ByRef SnapshotDateTaken As Date) As String
        Dim iRtn As Integer
        Dim sPath As String = VolumeName

        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".ForceNewSnapshot")

            If m_VssLibAssembly Is Nothing Then
                ' Volume Shadow Copy Service NOT available.
                Return sPath
            End If

            ' Accepts paths of at least three characters ending in a backslash, and a
            ' three-character path must end in ":\". For example, "C:\" passes while "AB\" throws;
            ' the throw is caught below, so the volume name comes back.
            If Len(VolumeName) < 3 OrElse Not VolumeName.EndsWith("\") Then
                Throw New ApplicationException("Volume Path syntax is invalid. ")
            ElseIf Len(VolumeName) = 3 AndAlso Not VolumeName.EndsWith(":\") Then
                Throw New ApplicationException("Volume Path syntax is invalid. ")
            End If

            Dim SnapshotInfo As New SnapshotInfo
            With SnapshotInfo
                Dim dtWaitFor As Date = Date.UtcNow.AddMinutes(3)
                ' Each pass builds a fresh library instance and asks it for a snapshot. Passes
                ' repeat only while less than three minutes have passed since the loop began.
                Do
                    .NativeVolumePath = VolumeName
                    .VSSFunctions = CType(m_VssLibAssembly.CreateInstance("SPIVssLib.SPIVssFunctions"), ISPIVssLib)
                    .VSSFunctions.Initialize(cSPI)
                    Dim cEx As SPIException = Nothing
                    .SnapshotPath = .VSSFunctions.DoSnapShot(.NativeVolumePath, cEx)
                    ' Only severities above Info matter here. Error and above are logged, and
                    ' Abort or above ends the attempt with no snapshot.
                    If cEx IsNot Nothing AndAlso cEx.EventSeverity > DorleTra.MELRADEXCommon.EventSeverity.Info Then
                        If cEx.EventSeverity >= DorleTra.MELRADEXCommon.EventSeverity.Error Then
                            cSPI.cSPILog.InsertMsg("Error creating snapshot. " & Environment.NewLine & SPIException.SPI_ExceptionMessage(cEx), True)
                        End If
                        If cEx.EventSeverity >= DorleTra.MELRADEXCommon.EventSeverity.Abort Then
                            .SnapshotPath = ""
                            Exit Do
                        End If
                    End If
                    ' Success means a non-empty path that differs from the volume path.
                    If Len(.SnapshotPath) > 0 Then
                        If .SnapshotPath <> .NativeVolumePath Then
                            Exit Do
                        End If
                    End If
                    ' Unable to get snapshot. Possibly snapshots being taken now?
                    If cEx IsNot Nothing AndAlso cEx.Message.Contains("VSS_E_SNAPSHOT_SET_IN_PROGRESS") Then
                        cSPI.SPI_Sleep(15000)
                    Else
                        .SnapshotPath = ""
                        Exit Do
                    End If
                Loop While Date.UtcNow < dtWaitFor
                If Len(.SnapshotPath) = 0 Then
                    ' Could not obtain a snapshot.
                    Return sPath
                End If
                If .SnapshotPath = .NativeVolumePath Then
                    ' Snapshot path is the same as the base so no snapshot was taken.
                    Return sPath
                End If
                ' Start and expiry times are UTC, matching the comparisons in
                ' GetLatestSnapshotPath and DeleteObsoleteSnapshots.
                .SnapshotStartDate = Date.UtcNow
                SnapshotDateTaken = .SnapshotStartDate
                .ExpireDate = Date.UtcNow.AddMinutes(10)
                SyncLock m_Snapshots
                    ' Add throws if this snapshot path is already cached. The catch then returns
                    ' the volume path, which reads as failure.
                    m_Snapshots.Add(SnapshotInfo.SnapshotPath, SnapshotInfo)
                End SyncLock
            End With

            sPath = SnapshotInfo.SnapshotPath
            Return sPath

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.cSPILog.DumpWrapTrace()
        Finally
            If cSPI.cSPILog.LogIsActive Then
                If VolumeName = sPath Then
                    cSPI.cSPILog.InsertMsg($"Failed to get snapshot for Volume={VolumeName}", True)
                Else
                    cSPI.cSPILog.InsertMsg($"Snapshot forced for Volume={VolumeName}, Path={sPath}", True)
                End If
            End If
            cSPI.SPI_RoutinePop(iRtn)
        End Try

        Return sPath
    End Function

    ''' <summary>
    ''' Renews the ten-minute expiry of a cached snapshot so the purge timer does not release it. An
    ''' unknown path is attached as an error and not rethrown.
    ''' </summary>
    Public Sub SnapshotInUse(ByVal SnapshotPath As String)
        Dim iRtn As Integer
        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".SnapshotInUse")

            SyncLock m_Snapshots
                Dim SnapshotInfo As SnapshotInfo = Nothing
                If Not m_Snapshots.TryGetValue(SnapshotPath, SnapshotInfo) Then
                    Throw New ApplicationException("Snapshot not found for " & SnapshotPath)
                End If
                SnapshotInfo.ExpireDate = Date.UtcNow.AddMinutes(10)
            End SyncLock

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.cSPILog.DumpWrapTrace()
        Finally
            cSPI.SPI_RoutinePop(iRtn)
        End Try
    End Sub

    ''' <summary>
    ''' Delete snapshots that should no longer be retained.
    ''' </summary>
    Private Sub DeleteObsoleteSnapshots(Optional ByVal PurgeAll As Boolean = False)
        Dim iRtn As Integer
        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".DeleteObsoleteSnapshots", 0)

            Dim DeleteList As New List(Of SnapshotInfo)
            SyncLock m_Snapshots
                ' enumerable for loop bombs if collection is changed in sub.
                For x = m_Snapshots.Count - 1 To 0 Step -1
                    Dim cThis = m_Snapshots.ElementAt(x)
                    ' PurgeAll ignores expiry; Dispose passes True to release everything.
                    If cThis.Value.ExpireDate < Date.UtcNow OrElse PurgeAll Then
                        DeleteList.Add(cThis.Value)
                        m_Snapshots.Remove(cThis.Key)
                    End If
                    cThis = Nothing
                Next
            End SyncLock

            ' Releases happen after the lock is dropped, so slow library calls do not block other
            ' threads that use m_Snapshots. A failed release is attached, and the remaining ones
            ' still run.
            For Each cThis In DeleteList
                cSPI.cSPILog.InsertMsg($"Releasing snapshot '{cThis.SnapshotPath}' for native path '{cThis.NativeVolumePath}'. ", True)
                Try
                    cThis.VSSFunctions.RelSnapshot()
                Catch ex As Exception
                    cSPI.SPI_ErrAttach(0, "", True, False, -1, False, , , ex)
                End Try
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.cSPILog.DumpWrapTrace()
        Finally
            cSPI.SPI_RoutinePop(iRtn)
        End Try
    End Sub


    ''' <summary>
    ''' When timer goes off, clean up old snapshots.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub m_PurgeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_PurgeTimer.Elapsed
        ' The timer field is Nothing after Dispose, but an Elapsed event already queued can still
        ' arrive.
        If m_PurgeTimer Is Nothing Then
            Return
        End If

        ' Stops the timer while purging. It is restarted at the end unless the program is
        ' terminating.
        m_PurgeTimer.Enabled = False
        If cSPI.SPI_TerminateProgram Then
            Return
        End If

        cSPI.LogTaskId = FileIOService.ServiceLogTaskId
        DeleteObsoleteSnapshots()
        If Not cSPI.SPI_TerminateProgram Then
            m_PurgeTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Returns True with SnapshotPath set to the snapshot root without a trailing backslash.
    ''' Otherwise it returns False with SnapshotPath set to FileName as given. ForceNewShapshot
    ''' bypasses the cache. Unlike the private helpers, this method rethrows exceptions after
    ''' attaching them.
    ''' </summary>
    Public Function DoVssSnapshot(ByVal FileName As String, ByVal ForceNewShapshot As Boolean, ByRef SnapshotPath As String, ByRef SnapshotDateTaken As Date) As Boolean
        Dim iRtn As Integer
        Dim bRetval As Boolean = False
        Dim cMutex As SPIMutexTraced = Nothing
        SnapshotDateTaken = #1/1/1900#

        Try
            iRtn = cSPI.SPI_RoutinePush(ModuleName & ".DoVssSnapshot")

            ' The upper-cased name is the key for the mutex and for the NativeVolumePath match, so
            ' "c:\" and "C:\" share one entry.
            Dim sVolumeName As String = cSPI.SPI_BackslashAtEnd(FileName.ToUpperInvariant)
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg($"Target file path={sVolumeName}", True)
            End If

            ' Volume criteria.
            If Len(sVolumeName) < 3 OrElse Not sVolumeName.EndsWith("\") Then
                Throw New ApplicationException("Volume Path syntax is invalid. ")
            ElseIf Len(sVolumeName) = 3 AndAlso Not sVolumeName.EndsWith(":\") Then
                Throw New ApplicationException("Volume Path syntax is invalid. ")
            End If

            sVolumeName = sVolumeName.ToUpperInvariant

            ' single thread at time through DoVssSnapshot chain for given volume.
            SyncLock m_LockSnapshots
                ' The mutex is found or created under the dictionary lock but waited on after that
                ' lock is released. Callers for other volumes are therefore not held up.
                If Not m_LockSnapshots.TryGetValue(sVolumeName, cMutex) Then
                    cMutex = New SPIMutexTraced("m_LockSnapshots_" & sVolumeName)
                    m_LockSnapshots.Add(sVolumeName, cMutex)
                End If
            End SyncLock
            cMutex.WaitOne()

            If ForceNewShapshot Then
                SnapshotPath = ForceNewSnapshot(sVolumeName, SnapshotDateTaken)
            Else
                SnapshotPath = GetLatestSnapshotPath(sVolumeName, SnapshotDateTaken)
            End If

            ' The helpers return the volume path itself when no snapshot exists. The caller then
            ' gets its original FileName and False.
            If SnapshotPath = sVolumeName Then
                ' No snapshot created.
                SnapshotPath = FileName
                Exit Function
            End If

            ' Drops one trailing backslash; for example, a returned root ending in "\" comes back
            ' without it.
            If SnapshotPath.EndsWith("\") Then
                SnapshotPath = SnapshotPath.Substring(0, SnapshotPath.Length - 1)
            End If
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg($"SPIVssSvc returned snapshot path {SnapshotPath}", True)
            End If

            bRetval = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(iRtn)
            ' cMutex is still Nothing when validation throws, so nothing is released in that case.
            If cMutex IsNot Nothing Then
                cMutex.ReleaseMutex()
            End If
        End Try

        Return bRetval
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim iRtn As Integer

        ' Skips all work when the SPI common layer is not initialized, since every step here goes
        ' through it. disposedValue is still set, so a later call skips too.
        If Not Me.disposedValue AndAlso IsSPICommonInitialized Then
            Try
                iRtn = cSPI.SPI_RoutinePush(ModuleName & ".Dispose")

                ' The timer and snapshots are handled only on an explicit Dispose. The timer is
                ' stopped first so a purge does not start during the final release.
                If disposing Then
                    If m_PurgeTimer IsNot Nothing Then
                        m_PurgeTimer.Enabled = False
                        m_PurgeTimer.Dispose()
                        m_PurgeTimer = Nothing
                    End If
                    DeleteObsoleteSnapshots(True)
                End If

                ' Mutexes are disposed on every call that reaches this point, and the dictionary
                ' is then dropped.
                If m_LockSnapshots IsNot Nothing Then
                    For Each cThis In m_LockSnapshots.Values
                        cThis.Dispose()
                    Next
                    m_LockSnapshots.Clear()
                End If
                m_LockSnapshots = Nothing

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
            Finally
                cSPI.SPI_RoutinePop(iRtn)
            End Try

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose() above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

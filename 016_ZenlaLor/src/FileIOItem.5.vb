Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Text
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices
Imports Rebex.Ftp
Imports DorleTra.SPICommon
Imports PelneVex.SPIEnums
Imports PelneVex.WinAPIs
Imports SPIFileIOShared
Imports SPILicenseLib4.SPILicense
Imports System.ServiceModel
Imports Microsoft.SqlServer.Management.Smo
Imports DorleTra
Imports PelneVex
Imports SPIBrowseLib4
Imports FenraLia.SPISql4
Imports FenraLia.SPISqlShared
Imports JaldaVia
Imports RalveTec
Imports SPICommonSource.cSPI



Partial Friend Class FileIOItem
Implements IDisposable

    ''' <summary>
    ''' Writes SpiSD's security descriptor to pathInfo: as a header plus SD block on m_FileStream
    ''' for cloud paths, into a stream when WriteSimStream or WriteAltStream is set, or otherwise
    ''' applied directly with SetNamedSecurityInfo. Returns True when the SD was written or nothing
    ''' needed to be set.
    ''' </summary>
    Public Function SetSecurityDescriptor(SpiSD As SPISecurityDescriptor, IsFolder As Boolean, IsCloudPath As Boolean, Optional FilePath As SPIPathInfo = Nothing) As Boolean
        Dim routineIndex As Integer = 0
        Dim setResult As WinAPIs.APIErrors = Nothing
        Dim cloudHeader As WinAPIs.SPI_SimStream = Nothing
        Dim newPosition As Long = 0
        Dim result As Boolean
        Dim pathInfo As SPIPathInfo
        Dim headerPtr As IntPtr = IntPtr.Zero
        Dim streamHandle As SafeFileHandle = Nothing
        Dim sdBuffer As IntPtr = IntPtr.Zero
        Dim sdBufferSize As Integer = 0
        Dim currentSD As CommonSecurityDescriptor = Nothing
        Dim ownerPtr As IntPtr = IntPtr.Zero
        Dim daclPtr As IntPtr = IntPtr.Zero
        Dim saclPtr As IntPtr = IntPtr.Zero
        ' The log buffer limit is changed for this call and restored in Finally, even when an
        ' exception escapes.
        Dim savedBufferedLines As Integer = cSPILog.BufferedLinesMax

        result = False
        Try
            cSPILog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            routineIndex = SPI_RoutinePush(ModuleName & ".SetSecurityDescriptor", -2)
            ' Clears the thread's last error so later GetLastWin32Error reads reflect only calls
            ' made here.
            WinAPIs.SetLastError(0)
            m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

            ' An explicit FilePath overrides the path stored in the descriptor.
            If FilePath Is Nothing Then
                pathInfo = SpiSD.FilePath
            Else
                pathInfo = FilePath
            End If

            Dim secInfo As WinAPIs.SECURITY_INFORMATION
            Dim inheritText As String
            Dim retrySet As Boolean
            Dim retryCount As Integer

            ' The cloud block is the marshalled header followed directly by the SD bytes. For
            ' example, a 120-byte SD gives DataLength 120, then those 120 bytes. NameLength 0
            ' means no name follows the header.
            If IsCloudPath Then
                Dim headerSize As Integer = Marshal.SizeOf(cloudHeader)
                cloudHeader.DataLength = SpiSD.SecurityDescriptor.BinaryLength
                cloudHeader.NameLength = 0
                cloudHeader.Flags = 0
                cloudHeader.Type = SPIEnums.SPI_SimStreamTypes.Security
                headerPtr = SPI_MemoryAllocate(Marshal.SizeOf(cloudHeader))
                Marshal.StructureToPtr(cloudHeader, headerPtr, False)
                Dim headerBytes As Byte() = New Byte(headerSize - 1) {}
                Marshal.Copy(headerPtr, headerBytes, 0, headerSize)
                Dim sdBytes As Byte() = New Byte(SpiSD.SecurityDescriptor.BinaryLength - 1) {}
                SpiSD.SecurityDescriptor.GetBinaryForm(sdBytes, 0)
                ' Write failures on the cloud stream are only logged, and the method still leaves
                ' here.
                Try
                    m_FileStream.Write(headerBytes, 0, headerSize)
                    m_FileStream.Write(sdBytes, 0, sdBytes.Length)
                Catch writeEx As Exception
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("WriteFile error writing archive dates stream. Error={0}", writeEx.Message), True, True)
                    End If
                End Try
                headerBytes = New Byte() {}
                sdBytes = New Byte() {}
                Exit Try
            End If

            ' For ".~~A" targets, any archive-internal type other than the two security types
            ' forces WriteSimStream and clears WriteAltStream.
            If pathInfo.FileNameAndExt.EndsWith(".~~A") Then
                Select Case ArchiveExtractType(pathInfo.FileName)
                    Case SPIEnums.ArchInternalTypes.SecurityStream, SPIEnums.ArchInternalTypes.SecuritySimStream
                    Case Else
                        SpiSD.Flags = (SpiSD.Flags Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteSimStream) And Not SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteAltStream
                End Select
            End If

            If cSPILog.LogIsActive Then
                cSPILog.InsertMsg(String.Format("Writing security values for Target path={0}" & Environment.NewLine & "Internal path={1}" & Environment.NewLine & "Flags={2}", pathInfo.FullPath, pathInfo.InternalPath(False), SpiSD.Flags.ToString()), True, True)
                ' The full SD is traced when detail bit 128 is set or SuppressTrace is clear.
                If (cSPILog.DetailLevel And 128) <> 0 OrElse (SpiSD.Flags And SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.SuppressTrace) = 0 Then
                    cSPILog.InsertMsg(SPISecurityDescriptor.TraceSecurityDescriptor(SpiSD.SecurityDescriptor), True, True)
                End If
            End If

            ' A missing descriptor means there is nothing to write, so it counts as success.
            If SpiSD.SecurityDescriptor Is Nothing Then
                result = True
                Exit Try
            End If

            If (SpiSD.Flags And (SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteSimStream Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteAltStream)) <> 0 Then
                Dim bytesWritten As Integer = 0
                Dim streamPath As String = pathInfo.InternalPath(False)
                Dim simHeader As WinAPIs.SPI_SimStream
                Dim sdData As Byte()

                ' Tries the open up to three times, sleeping 1 s and then 2 s between tries. After
                ' the third failure it leaves with m_LastError from the last open.
                For attempt As Integer = 1 To 3
                    If (SpiSD.Flags And SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteAltStream) <> 0 Then
                        ' The alternate stream is a named stream on the target. CREATE_ALWAYS
                        ' replaces any earlier content, while the non-alt path uses OPEN_EXISTING,
                        ' so that file must already exist.
                        streamPath = pathInfo.InternalPath(False) & ":~SPISecur"
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Writing security data to: " & streamPath, True, True)
                        End If
                        streamHandle = WinAPIs.CreateFile(streamPath, SPIEnums.AccessFlags.GENERIC_WRITE, SPIEnums.ShareFlags.FILE_SHARE_NONE, IntPtr.Zero, SPIEnums.CreationFlags.CREATE_ALWAYS, 167772160, IntPtr.Zero)
                    Else
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Writing security data to: " & streamPath, True, True)
                        End If
                        streamHandle = WinAPIs.CreateFile(streamPath, SPIEnums.AccessFlags.GENERIC_WRITE, SPIEnums.ShareFlags.FILE_SHARE_NONE, IntPtr.Zero, SPIEnums.CreationFlags.OPEN_EXISTING, 167772160, IntPtr.Zero)
                    End If

                    If Not streamHandle.IsInvalid Then
                        m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
                        Exit For
                    End If

                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("Open file error while processing streams. Error={0} {1}", m_LastError, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                    End If
                    ' Disposes the invalid handle before the next try so each attempt starts with
                    ' a fresh handle.
                    If streamHandle IsNot Nothing Then
                        streamHandle.Dispose()
                        streamHandle = Nothing
                    End If
                    If attempt >= 3 Then
                        Exit Try
                    End If
                    SPI_Sleep(1000 * attempt, False)
                Next

                ' A sim stream gets the new block appended at its end. Otherwise the file is cut
                ' at the current position, which is its start on a fresh handle, so only this SD
                ' remains.
                If (SpiSD.Flags And SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteSimStream) <> 0 Then
                    WinAPIs.SetLastError(0)
                    If Not WinAPIs.SetFilePointerEx(streamHandle, 0L, newPosition, SeekOrigin.End) Then
                        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg(String.Format("SetFilePointerEx error={0} {1}", m_LastError, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                        End If
                        Exit Try
                    End If
                Else
                    cSPILog.InsertMsg("Setting EOF in SetSecurityDescriptor", True, True)
                    WinAPIs.SetEndOfFile(streamHandle)
                End If

                simHeader.DataLength = SpiSD.SecurityDescriptor.BinaryLength
                simHeader.NameLength = 0
                simHeader.Flags = 0
                simHeader.Type = SPIEnums.SPI_SimStreamTypes.Security
                headerPtr = SPI_MemoryAllocate(Marshal.SizeOf(simHeader))
                Marshal.StructureToPtr(simHeader, headerPtr, False)

                ' Only the sim stream carries the header. The alternate stream holds just the raw
                ' SD bytes.
                If (SpiSD.Flags And SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.WriteSimStream) <> 0 AndAlso Not WinAPIs.WriteFile(streamHandle, headerPtr, Marshal.SizeOf(simHeader), bytesWritten, IntPtr.Zero) Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("WriteFile error writing sim header. Error={0} {1}", m_LastError, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                    End If
                    Exit Try
                End If

                sdData = New Byte(SpiSD.SecurityDescriptor.BinaryLength - 1) {}
                SpiSD.SecurityDescriptor.GetBinaryForm(sdData, 0)
                If Not WinAPIs.WriteFile(streamHandle, sdData, SpiSD.SecurityDescriptor.BinaryLength, bytesWritten, IntPtr.Zero) Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("WriteFile error writing security stream. Error={0} {1}", m_LastError, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                    End If
                    sdData = New Byte() {}
                    Exit Try
                End If
                sdData = New Byte() {}
                result = True
                Exit Try
            End If

            ' Reads the current owner first, so an unchanged owner can be dropped from the update
            ' instead of being set again.
            If (SpiSD.SecInfo And WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg("Issuing GetFileSecurity (1) ...", True, True)
                End If
                ' Starts with a 32 KB buffer and grows it to the reported size only once. A second
                ' too-small result falls through as a failure.
                sdBufferSize = 32768
                sdBuffer = SPI_MemoryAllocate(sdBufferSize)
                Dim retryGet As Boolean = False
                Dim getRetries As Integer = 0
                Do
                    retryGet = False
                    Dim needed As Integer = 0
                    If Not WinAPIs.GetFileSecurity(pathInfo.InternalPath(False), WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION, sdBuffer, sdBufferSize, needed) Then
                        If needed > sdBufferSize Then
                            If cSPILog.LogIsActive Then
                                cSPILog.InsertMsg(String.Format("Buffer too small for SD, current size={0:n0}, requires={1:n0}", sdBufferSize, needed), True, True)
                            End If
                            If getRetries = 0 Then
                                SPI_MemoryFree(sdBuffer)
                                sdBuffer = SPI_MemoryAllocate(needed)
                                sdBufferSize = needed
                                retryGet = True
                                If cSPILog.LogIsActive Then
                                    cSPILog.InsertMsg("Will retry with larger buffer.", True, True)
                                End If
                                Continue Do
                            End If
                        End If
                        ' Failing to read the current owner is logged but not fatal. The error is
                        ' reset and the owner stays in the update.
                        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg(String.Format("Unable to get security values to compare owner. Error={0} {1}", m_LastError, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                        End If
                        m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
                    Else
                        m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
                        Dim sdLength As Integer = WinAPIs.GetSecurityDescriptorLength(sdBuffer)
                        Dim sdCopy As Byte() = New Byte(sdLength - 1) {}
                        Marshal.Copy(sdBuffer, sdCopy, 0, sdLength)
                        currentSD = New CommonSecurityDescriptor(IsFolder, IsFolder, sdCopy, 0)
                        sdCopy = New Byte() {}
                    End If
                Loop While retryGet

                If currentSD IsNot Nothing Then
                    ' Owners match when both are absent or both have the same SID value. If only
                    ' one is absent, they differ.
                    If (currentSD.Owner Is Nothing AndAlso SpiSD.SecurityDescriptor.Owner Is Nothing) OrElse (currentSD.Owner IsNot Nothing AndAlso SpiSD.SecurityDescriptor.Owner IsNot Nothing AndAlso currentSD.Owner.Value = SpiSD.SecurityDescriptor.Owner.Value) Then
                        SpiSD.SecInfo = SpiSD.SecInfo And Not WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Owner id matches.  No need to update.", True, True)
                        End If
                    End If
                End If
            End If

            secInfo = SpiSD.SecInfo
            ' Only owner, DACL and SACL bits are applied, and the group pointer is always zero. If
            ' none remain, it returns success without calling the API.
            secInfo = secInfo And (WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION)
            If secInfo = 0 Then
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg("No security needs to be set. ", True, True)
                End If
                result = True
                Exit Try
            End If

            inheritText = ""
            ' With no SystemAcl, saclPtr stays zero. Protected and auto-inherited are checked
            ' separately here, so both flags can be added.
            If (secInfo And WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then
                If SpiSD.SecurityDescriptor.SystemAcl IsNot Nothing Then
                    Dim saclBytes As Byte() = New Byte(SpiSD.SecurityDescriptor.SystemAcl.BinaryLength - 1) {}
                    SpiSD.SecurityDescriptor.SystemAcl.GetBinaryForm(saclBytes, 0)
                    saclPtr = SPI_MemoryAllocate(SpiSD.SecurityDescriptor.SystemAcl.BinaryLength)
                    Marshal.Copy(saclBytes, 0, saclPtr, SpiSD.SecurityDescriptor.SystemAcl.BinaryLength)
                    saclBytes = New Byte() {}
                End If
                If (SpiSD.SecurityDescriptor.ControlFlags And ControlFlags.SystemAclProtected) <> 0 Then
                    secInfo = secInfo Or WinAPIs.SECURITY_INFORMATION.PROTECTED_SACL_SECURITY_INFORMATION
                    inheritText &= "Do not inherit auditing; "
                End If
                If (SpiSD.SecurityDescriptor.ControlFlags And ControlFlags.SystemAclAutoInherited) <> 0 Then
                    secInfo = secInfo Or WinAPIs.SECURITY_INFORMATION.UNPROTECTED_SACL_SECURITY_INFORMATION
                    inheritText &= "Inherit auditing; "
                End If
            End If

            If (secInfo And WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then
                ' The DACL pointer is filled only when the DACL is marked present. Otherwise it
                ' stays zero.
                If (SpiSD.SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclPresent) <> 0 Then
                    Dim daclBytes As Byte() = New Byte(SpiSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength - 1) {}
                    SpiSD.SecurityDescriptor.DiscretionaryAcl.GetBinaryForm(daclBytes, 0)
                    daclPtr = SPI_MemoryAllocate(SpiSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength)
                    Marshal.Copy(daclBytes, 0, daclPtr, SpiSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength)
                    daclBytes = New Byte() {}
                End If
                ' For the DACL, protected takes precedence over auto-inherited. Only one of the
                ' two flags is added.
                If (SpiSD.SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclProtected) <> 0 Then
                    secInfo = secInfo Or WinAPIs.SECURITY_INFORMATION.PROTECTED_DACL_SECURITY_INFORMATION
                    inheritText &= "Do not inherit permissions; "
                ElseIf (SpiSD.SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclAutoInherited) <> 0 Then
                    secInfo = secInfo Or WinAPIs.SECURITY_INFORMATION.UNPROTECTED_DACL_SECURITY_INFORMATION
                    inheritText &= "Inherit permissions; "
                End If
            End If

            ' The owner pointer is built only when the owner bit survived the comparison above and
            ' an owner exists.
            If (secInfo And WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 AndAlso SpiSD.SecurityDescriptor.Owner IsNot Nothing Then
                Dim ownerBytes As Byte() = New Byte(SpiSD.SecurityDescriptor.Owner.BinaryLength - 1) {}
                SpiSD.SecurityDescriptor.Owner.GetBinaryForm(ownerBytes, 0)
                ownerPtr = SPI_MemoryAllocate(SpiSD.SecurityDescriptor.Owner.BinaryLength)
                Marshal.Copy(ownerBytes, 0, ownerPtr, SpiSD.SecurityDescriptor.Owner.BinaryLength)
                ownerBytes = New Byte() {}
                inheritText &= "Set Owner; "
            End If

            ' inheritText is used only in this log line.
            If cSPILog.LogIsActive Then
                Dim sb As New StringBuilder("Issuing SetNamedSecurityInfo for ")
                sb.Append(pathInfo.FullPath)
                sb.AppendFormat(", ptrOwner=0x{0:x}, ptrDACL=0x{1:x}, ptrSACL=0x{2:x},", ownerPtr, daclPtr, saclPtr)
                sb.Append(Environment.NewLine)
                sb.AppendFormat("    SecInfo={0}, ", secInfo)
                sb.Append(inheritText)
                cSPILog.InsertMsg(sb.ToString(), True, True)
            End If

            WinAPIs.SetLastError(0)
            retrySet = False
            retryCount = 0
            ' Retries once when the result is ERROR_PRIVILEGE_NOT_HELD (1314), after privileges
            ' are reset. A second 1314 falls to the general error branch because retryCount is
            ' then 1.
            Do
                retrySet = False
                Try
                    setResult = CType(WinAPIs.SetNamedSecurityInfo(pathInfo.InternalPath(False), WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT, secInfo, ownerPtr, IntPtr.Zero, daclPtr, saclPtr), WinAPIs.APIErrors)
                Catch setEx As Exception
                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("SetNamedSecurityInfo exception caught. LastError={0}, Msg={1}, {2}", m_LastError, setEx.Message, SPICommon.DecodeAPIError(CInt(m_LastError))), True, True)
                    End If
                End Try

                If setResult = WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso retryCount = 0 Then
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg("SetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
                    End If
                    ' Without a current thread pool item, privileges cannot be reset, so the 1314
                    ' result is final.
                    If CurThreadPoolItem IsNot Nothing Then
                        If Not CurThreadPoolItem.ResetPrivileges(PathServerName) Then
                            If cSPILog.LogIsActive Then
                                cSPILog.InsertMsg("Failed to enable privileges.", True, True)
                            End If
                            m_LastError = setResult
                            Exit Try
                        End If
                    Else
                        m_LastError = setResult
                        Exit Try
                    End If
                    retrySet = True
                    retryCount += 1
                ElseIf setResult <> WinAPIs.APIErrors.ERROR_SUCCESS Then
                    m_LastError = setResult
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("SetNamedSecurityInfo Error={0}, SecInfo={1}, Path={2}", m_LastError, secInfo, pathInfo.InternalPath(False)), True, True)
                    End If
                    Exit Try
                End If
            Loop While retrySet

            result = True
        Catch storageEx As Microsoft.WindowsAzure.Storage.StorageException
            If Not disposedValue Then
                SPICommonSource.SPI_AssertErrAttach(storageEx, "", "")
                Dim spiEx As SPIException = SPIErr_LastException
                If AddAzureStorageExceptionData(storageEx, spiEx) Then
                    Throw spiEx
                End If
                Throw
            End If
            m_LastError = WinAPIs.APIErrors.ERROR_CANCELLED
        Catch generalEx As Exception
            ' Other exceptions follow the same rule: rethrown while live, recorded as
            ' ERROR_CANCELLED once disposed.
            If Not disposedValue Then
                SPICommonSource.SPI_AssertErrAttach(generalEx, "", "")
                Throw
            End If
            m_LastError = WinAPIs.APIErrors.ERROR_CANCELLED
        Finally
            ' ErrorCode is always copied from m_LastError, even when an exception is leaving the
            ' method.
            SpiSD.ErrorCode = CInt(m_LastError)
            If streamHandle IsNot Nothing Then
                streamHandle.Dispose()
                streamHandle = Nothing
            End If
            ' Each unmanaged pointer starts as zero, so only buffers actually allocated on the
            ' path taken are freed.
            If headerPtr <> IntPtr.Zero Then
                SPI_MemoryFree(headerPtr)
            End If
            If sdBuffer <> IntPtr.Zero Then
                SPI_MemoryFree(sdBuffer)
            End If
            If daclPtr <> IntPtr.Zero Then
                SPI_MemoryFree(daclPtr)
            End If
            If ownerPtr <> IntPtr.Zero Then
                SPI_MemoryFree(ownerPtr)
            End If
            If saclPtr <> IntPtr.Zero Then
                SPI_MemoryFree(saclPtr)
            End If
            SPI_RoutinePop(routineIndex)
            cSPILog.BufferedLinesMax = savedBufferedLines
        End Try
        Return result
    End Function
End Class

' Wraps a Win32 file handle as a synchronous, seekable Stream, doing reads, writes, seeks,
' truncation and flushes through WinAPIs calls. m_CurFilePosition mirrors the handle's file
' pointer: Seek stores the position that SetFilePointerEx returns, and Read and Write add the
' bytes actually moved. The stream disposes the handle it was given, and the constructor rejects
' asynchronous handles.
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports DorleTra.MELRADEXCommon
Imports PelneVex
Imports PelneVex.MELRADEXEnums

Public Class MELRADEXFileIOStream
   Inherits Stream
   Private Const ModuleName As String = "MELRADEXFileIOStream"

   Private m_FileHandle As SafeFileHandle
   ''' <summary>
   ''' These access bits decide CanRead and CanWrite, and whether Flush does anything.
   ''' </summary>
   Private m_AccessType As AccessFlags = 0
   Private m_IsAsync As Boolean
   ''' <summary>
   ''' Must stay in step with the OS file pointer, because Position returns this field without
   ''' asking the handle.
   ''' </summary>
   Private m_CurFilePosition As Int64 = 0

   Public Overrides ReadOnly Property CanRead As Boolean
      Get
         Return ((m_AccessType And AccessFlags.Read_Data) <> 0)
      End Get
   End Property

   Public Overrides ReadOnly Property CanSeek As Boolean
      Get
         Return True
      End Get
   End Property

   Public Overrides ReadOnly Property CanWrite As Boolean
      Get
         Return ((m_AccessType And AccessFlags.Write_Data) <> 0)
      End Get
   End Property

   Public Overrides Sub Flush()
      ' A stream without write access skips flushing and never calls FlushFileBuffers.
      If Me.CanWrite Then
         If Not WinAPIs.FlushFileBuffers(m_FileHandle) Then
            Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error(), "Error on Flush. ")
         End If
      End If
   End Sub

   ''' <summary>
   ''' Finds the size by seeking to the end and then back to the saved position, so reading Length
   ''' moves the file pointer twice and throws if either seek fails.
   ''' </summary>
   Public Overrides ReadOnly Property Length As Int64
      Get
         Dim Ret As Long
         Dim CurPosition As Int64 = m_CurFilePosition
         Ret = Me.Seek(0, SeekOrigin.End)
         Me.Seek(CurPosition, SeekOrigin.Begin)

         Return Ret
      End Get
   End Property

   Public Overrides Property Position As Int64
      Get
         Return m_CurFilePosition
      End Get
      Set(Value As Int64)
         Me.Seek(Value, SeekOrigin.Begin)
      End Set
   End Property

   <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, UnmanagedCode:=True)>
   Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
      Dim NumBytesRead As Integer = 0
      Dim Block As System.Runtime.InteropServices.GCHandle

      If (offset + count) > buffer.Length Then
         Throw New ArgumentException("Read: offset and count are outside bounds of the buffer. " & String.Format("buffer.Length={0:n0}, offset={1:n0}, count={2:n0}", buffer.Length, offset, count))
      End If

      Try
         ' Pins the buffer so ReadFile can fill it through a raw pointer at offset; Finally
         ' releases the pin.
         Block = System.Runtime.InteropServices.GCHandle.Alloc(buffer, System.Runtime.InteropServices.GCHandleType.Pinned)
         Dim pData As IntPtr = New IntPtr(Block.AddrOfPinnedObject().ToInt64() + offset)

         ' A single ReadFile call may return fewer than count bytes, and 0 at end of file, as
         ' Stream.Read allows.
         If Not WinAPIs.ReadFile(m_FileHandle, pData, count, NumBytesRead, IntPtr.Zero) Then Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error(), "Error on ReadFile. ")

         m_CurFilePosition += NumBytesRead

      Catch ex As Exception
         Throw

      Finally
         Block.Free()

      End Try

      Return NumBytesRead
   End Function

   Public Overrides Function Seek(offset As Int64, origin As SeekOrigin) As Int64
      ' SetFilePointerEx writes the new absolute position straight into m_CurFilePosition.
      ' SeekOrigin's values Begin 0, Current 1 and End 2 match the Win32 move methods.
      If Not WinAPIs.SetFilePointerEx(m_FileHandle, offset, m_CurFilePosition, origin) Then
         Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error(), "Error on SetFilePointerEx. ")

      End If

      Return m_CurFilePosition
   End Function

   ''' <summary>
   ''' Example: at position 100, SetLength(200) extends the file and seeks back to 100, while
   ''' SetLength(50) truncates and leaves the position at 50, the new end.
   ''' </summary>
   Public Overrides Sub SetLength(value As Int64)
      Dim CurPosition As Int64 = m_CurFilePosition
      Me.Seek(value, SeekOrigin.Begin)

      If Not WinAPIs.SetEndOfFile(m_FileHandle) Then Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error(), "Error on SetLength. ")

      m_CurFilePosition = value

      If CurPosition < value Then
         Seek(CurPosition, SeekOrigin.Begin)
      End If
   End Sub

   Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
      Dim Block As Runtime.InteropServices.GCHandle
      Dim pData As IntPtr
      Dim WriteLeftInBuf As Integer
      Dim NumBytesWrite As Integer

      If (offset + count) > buffer.Length Then
         Throw New ArgumentException("Write: offset and count are outside bounds of the buffer. " & String.Format("buffer.Length={0:n0}, offset={1:n0}, count={2:n0}", buffer.Length, offset, count))
      End If

      Try
         Block = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)
         pData = New IntPtr(Block.AddrOfPinnedObject().ToInt64() + offset)
         WriteLeftInBuf = count

         ' WriteFile may write less than asked, so the loop resumes from the advanced pointer
         ' until all count bytes are written.
         Do While WriteLeftInBuf > 0
            If Not WinAPIs.WriteFile(m_FileHandle, pData, WriteLeftInBuf, NumBytesWrite, IntPtr.Zero) Then
               Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error(), "Error on WriteFile. ")
            End If
            m_CurFilePosition += NumBytesWrite
            WriteLeftInBuf -= NumBytesWrite
            pData = New IntPtr(pData.ToInt64() + NumBytesWrite)

         Loop

      Catch ex As Exception
         Throw

      Finally
         Block.Free()

      End Try
   End Sub

   ''' <summary>
   ''' Clearing the field after disposing means a second Dispose leaves the handle alone.
   ''' </summary>
   Protected Overrides Sub Dispose(disposing As Boolean)
      Dim RoutineId As Integer
      If disposing Then
         Try
            cMELRADEX.MELRADEX_RoutinePush("MELRADEXFileIOStream.Dispose", -2)
            If m_FileHandle IsNot Nothing Then
               m_FileHandle.Dispose()
               m_FileHandle = Nothing
            End If
         Catch MELRADEXEx As Exception
            MELRADEX_AssertErrAttach(MELRADEXEx, "", "")
            Throw
         Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
         End Try
      End If

      MyBase.Dispose(disposing)
   End Sub

   Public Sub New(
      Handle As SafeFileHandle,
      Access As AccessFlags,
      IsAsync As Boolean)
      m_AccessType = Access
      m_FileHandle = Handle
      m_IsAsync = IsAsync
      ' Only synchronous handles are accepted; passing IsAsync as True makes the constructor
      ' throw.
      If m_IsAsync Then
         Throw New ArgumentException("IsAsync=True is not supported.")
      End If
   End Sub

End Class

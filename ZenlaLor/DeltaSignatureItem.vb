' Holds a delta signature in a memory-mapped file that the parent FileTask creates, named by a
' fresh Guid and sized up to whole pages. One view stream serves both phases: Write calls append
' at its position, MarkEOF fixes the logical length at that position, and Read then returns bytes
' only up to that length. GetReadView opens separate views over a checked byte range of the same
' mapping, each with its own position. Dispose releases the shared view before the mapping.
Imports DorleTra
Imports System.IO.MemoryMappedFiles
Imports MELRADEXCommonSource.cMELRADEX

Class DeltaSignatureItem
    Implements IDisposable

    ''' <summary>
    ''' The recursion level is appended in the constructor, so every routine-stack label names the
    ''' instance's level.
    ''' </summary>
    Private ModuleName As String = "DeltaSignatureItem"
    Private m_Id As Guid
    Private m_MemoryFile As MemoryMappedFile
    Private m_MemoryView As MemoryMappedViewStream
    Private m_RecursionLevel As Integer
    Private m_Length As Long
    Private m_ViewOffset As Long
    Private m_NextViewOffset As Integer
    Private m_NumberOfWrites As Integer = 0
    Private m_NumberOfReads As Integer = 0
    ''' <summary>
    ''' -1 means no end has been marked yet; MarkEOF replaces it with the written length.
    ''' </summary>
    Private m_FileSize As Long = -1

    Public Sub New(RecursionLevel As Integer, StreamLength As Long, ParentTask As FileTask)
        Dim StackEntry As Integer

        Try
            ' Done before the push so the New entry already carries the level suffix.
            ModuleName += $"[{RecursionLevel}]"
            StackEntry = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.New", -2)
            If cMELRADEXLog.LogIsActive Then _
                cMELRADEXLog.InsertMsg($"RecursionLevel={RecursionLevel:n0}, StreamLength={StreamLength:n0}", True, True)

            m_Id = Guid.NewGuid

            m_RecursionLevel = RecursionLevel

            '   Round to an even page boundary
            StreamLength = CType(StreamLength \ Environment.SystemPageSize + 1, Long) * CType(Environment.SystemPageSize, Long)

            '   Create the underlying mapping file
            m_MemoryFile = ParentTask.CreateMemoryMappedFile(StreamLength, m_Id.ToString)

            '   Create a stream view for reading and writing from the file
            m_MemoryView = m_MemoryFile.CreateViewStream

        Catch Ex As Exception
            MELRADEX_AssertNotify(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackEntry)
        End Try

        Return
    End Sub

    Public Property FilePosition As Long
        Get
            Return m_MemoryView.Position
        End Get
        Set(value As Long)
            m_MemoryView.Position = value
        End Set
    End Property


    Public ReadOnly Property FileSize As Long
        Get
            ' Until MarkEOF runs, the size follows the shared view's current position, so it grows
            ' as data is written.
            Return If(m_FileSize = -1, m_MemoryView.Position, m_FileSize)
        End Get
    End Property

    Public ReadOnly Property ID As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            ' Before MarkEOF, FileSize is the position itself, so this is true throughout the
            ' write phase.
            Return FileSize = FilePosition
        End Get
    End Property

    Public Function GetReadView(Offset As Long, Length As Long) As MemoryMappedViewStream
        Dim StackEntry As Integer

        Try
            StackEntry = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.GetReadView", -2)

            ' The range is checked before the 0/0 case below, which passes this test and is then
            ' widened to the whole marked size.
            If Offset > FileSize OrElse Offset + Length > FileSize Then Throw New ArgumentException("Desired position outside range of file")

            '   If they ask for the whole file,  then give it to them
            If Offset = 0 AndAlso Length = 0 Then Length = FileSize

            ' The returned view is separate from m_MemoryView, so reading it does not move
            ' FilePosition; the caller owns and must dispose it.
            Return m_MemoryFile.CreateViewStream(Offset, Length)
        Catch Ex As Exception
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackEntry)
        End Try

    End Function

    Sub Write(Buffer() As Byte, Offset As Integer, BytesToWrite As Integer, ByRef BytesWritten As Integer)
        Dim StackEntry As Integer

        Try
            StackEntry = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.Write(array)", -2)
            Dim Available As Long = m_MemoryView.Capacity - m_MemoryView.Position
            If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg($"BytesToWrite={BytesToWrite:n0}, Offset={Offset:n0}, BytesRemainingInView={Available:n0}", True, True)

            ' Only checks that some room is left; it does not compare BytesToWrite with the space
            ' that remains.
            If Available <= 0 Then Throw New Exception("MemoryFile space exhausted.")

            m_MemoryView.Write(Buffer, Offset, BytesToWrite)
            ' Reports the whole request as written, since the stream write either takes all of it
            ' or throws.
            BytesWritten = BytesToWrite
            m_NumberOfWrites += 1
        Catch Ex As Exception
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackEntry)
        End Try
    End Sub

    Function Write(Buffer As IntPtr, BufferLength As Integer, ByRef BytesWritten As Integer) As Boolean
        Dim StackEntry As Integer
        Dim Result As Boolean = False

        Try
            StackEntry = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.Write", -2)
            If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg($"Writing {BufferLength:n0} bytes.", True, True)

            ' A zero length returns success without assigning BytesWritten, so the caller's value
            ' is left unchanged.
            If BufferLength = 0 Then Return True

            BytesWritten = 0
            ' A VB array bound is its upper index, so this allocates one byte more than is copied
            ' and written.
            Dim WriteBuffer(BufferLength) As Byte
            Runtime.InteropServices.Marshal.Copy(Buffer, WriteBuffer, 0, BufferLength)
            Write(WriteBuffer, 0, BufferLength, BytesWritten)
            WriteBuffer = {}
            Result = True
        Catch Ex As Exception
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackEntry)
        End Try

        Return Result
    End Function

    Function Read(Buffer() As Byte, Offset As Integer, BytesToRead As Integer) As Integer
        Dim StackEntry As Integer
        Dim Result As Integer

        Try
            StackEntry = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.Read", -2)
            ' Counted from the marked size, so reads are meant to follow MarkEOF with the position
            ' moved back.
            Dim Available As Long = m_FileSize - m_MemoryView.Position
            cMELRADEXLog.InsertMsg($"BytesToRead={BytesToRead:n0}, BytesLeftInFile={Available:n0}", True, True)

            If Available = 0 Then Return 0
            Dim ActualBytesToRead As Integer = BytesToRead
            ' Clamps to what is left: asking for 4096 with 100 bytes left reads 100; the next call
            ' then sees 0 and returns 0.
            If Available < ActualBytesToRead Then ActualBytesToRead = CInt(Available)

            Result = m_MemoryView.Read(Buffer, Offset, ActualBytesToRead)

            cMELRADEXLog.InsertMsg($"BytesRead={Result:n0}", True, True)
            m_NumberOfReads += 1
        Catch Ex As Exception
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackEntry)
        End Try

        Return Result
    End Function

    Sub MarkEOF()
        ' Flushes before recording the size, so the frozen length covers data already pushed to
        ' the mapping.
        m_MemoryView.Flush()
        m_FileSize = m_MemoryView.Position
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The view is disposed before the mapping it was created from.
                If m_MemoryView IsNot Nothing Then
                    m_MemoryView.Dispose()
                    m_MemoryView = Nothing
                End If
                If m_MemoryFile IsNot Nothing Then
                    m_MemoryFile.Dispose()
                    m_MemoryFile = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) frees nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

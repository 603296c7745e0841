Imports System.Runtime.InteropServices
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4

''' <summary>
''' The delta copy of a file (used by FileIOItem and FileTask) on Windows' Remote Differential
''' Compression, the MSRDC library reached through
''' COM. The source side generates the signatures of its file (StartSignatureGeneration,
''' GetSignatureHeaders); the destination side opens the old copy of the file as the seed
''' (Open, SeedFile), generates the seed's signatures with the source's parameters
''' (SetSourceSignatures), takes in the source's signatures level by level (ReceiveSourceSignatures,
''' CopySeedSignaturesForNeed) and compares them with the seed's (GenerateNeedsList): the needs say
''' which ranges come from the seed and which from the source. Signatures are kept per recursion
''' level in DeltaSignatureItems. Where MSRDC is not registered (any system but Windows) the
''' constructor throws a COMException, and the callers copy without deltas.
''' </summary>
Friend Class MELRADEXDelta
    Implements IDisposable

    ''' <summary>
    ''' Used in the routine names pushed for tracing, as in "MELRADEXDelta.Open".
    ''' </summary>
    Private Const ModuleName As String = "MELRADEXDelta"
    ''' <summary>
    ''' The class that CoCreateInstance activates to get the IRdcLibrary object.
    ''' </summary>
    Private Shared ReadOnly CLSID_RdcLibrary As New Guid("96236A85-9DBC-11DA-9E3F-0011114AE311")
    ''' <summary>
    ''' Stands in for the activation result when ole32 itself cannot be loaded, so that callers see
    ''' the same COMException as for an unregistered class.
    ''' </summary>
    Private Const REGDB_E_CLASSNOTREG As Integer = &H80040154
    ''' <summary>
    ''' The generator parameter type handed to CreateGeneratorParameters for each level that gets
    ''' default parameters.
    ''' </summary>
    Private Const RDCGENTYPE_FilterMax As Integer = 1
    ''' <summary>
    ''' The only rdc_ErrorCode that Process may return without a COMException being thrown.
    ''' </summary>
    Private Const RDC_NoError As Integer = 0
    ''' <summary>
    ''' The comparator buffer size passed to CreateComparator in GenerateNeedsList.
    ''' </summary>
    Private Const MSRDC_DEFAULT_COMPAREBUFFER As UInteger = 3200000UI
    ''' <summary>Bytes of each signature level's output buffer, and of each read fed to the comparator.</summary>
    Private Const OutputBufferSize As Integer = 256 * 1024
    ''' <summary>
    ''' The number of needs the unmanaged needs buffer holds, so one Process call of the comparator
    ''' returns at most this many.
    ''' </summary>
    Private Const NeedsPerCall As Integer = 256

    ''' <summary>
    ''' The item of this copy; the seed file takes its job state, task id, thread pool item and
    ''' server name from it.
    ''' </summary>
    Private m_FileIO As FileIOItem
    Private m_TraceLogId As String
    ''' <summary>
    ''' Sizes the seed's FileIOItem and the read buffer of signature generation, which is never
    ''' smaller than 65,536 bytes.
    ''' </summary>
    Private m_BlockSize As Integer
    Private m_RdcLibrary As IRdcLibrary
    Private m_SeedFile As FileIOItem
    ''' <summary>
    ''' The number of signature levels: set from the stream's length on the source, and from the
    ''' source's headers on the destination.
    ''' </summary>
    Private m_Depth As Integer
    ''' <summary>The generator parameters of each level (index 0 is level 1), serialized.</summary>
    Private m_GeneratorParameters As Byte()()
    ''' <summary>The signatures of this side's file by level: the source's on the source, the seed's on the destination.</summary>
    Private m_OwnSignatures As DeltaSignatureItem()
    ''' <summary>The destination's copy of the source's signatures by level, as they arrive or are rebuilt.</summary>
    Private m_SourceSignatures As DeltaSignatureItem()
    ''' <summary>
    ''' The source's signature length of each level as sent in its headers; it sizes the
    ''' destination's DeltaSignatureItem of that level.
    ''' </summary>
    Private m_SourceSignatureLengths As Long()
    ''' <summary>The level whose source signatures the next received buffer belongs to.</summary>
    Private m_ReceiveLevel As Integer
    ''' <summary>
    ''' Cleared only by StartSignatureGeneration; the destination's steps overwrite it on each
    ''' failure and leave it as it was on success.
    ''' </summary>
    Private m_GenerateError As MELRADEXException
    ''' <summary>
    ''' Set once by Dispose(Boolean) so that a second Dispose does nothing.
    ''' </summary>
    Private disposedValue As Boolean

    Public Sub New(ByVal FileIO As FileIOItem, ByVal TraceLogId As String, ByVal BlockSize As Integer)
        Dim RoutineId As Integer
        Try
            ' The log task id is set before the routine push, so the trace of this constructor
            ' already carries it.
            If Not String.IsNullOrEmpty(TraceLogId) Then cMELRADEX.LogTaskId = TraceLogId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")
            m_FileIO = FileIO
            m_TraceLogId = TraceLogId
            m_BlockSize = BlockSize
            ' Throws a COMException where MSRDC cannot be created; the Finally still pops the
            ' routine and no object is returned.
            m_RdcLibrary = CreateRdcLibrary()

            Dim CurrentVersion As UInteger, MinimumVersion As UInteger
            ' The versions are only logged here; RDCVersion gives them to callers without building
            ' a whole delta object.
            m_RdcLibrary.GetRDCVersion(CurrentVersion, MinimumVersion)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RDC version=0x{0:x}, minimum compatible=0x{1:x}, BlockSize={2:n0}", CurrentVersion, MinimumVersion, BlockSize), True, True)
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>MSRDC's library object; a COMException where it is not registered.</summary>
    Private Shared Function CreateRdcLibrary() As IRdcLibrary
        ' Stays Nothing unless CoCreateInstance succeeds, and is only cast after hr is checked.
        Dim Library As Object = Nothing
        Dim hr As Integer
        Try
            ' Through ole32 itself: where it is missing (Mono) this fails as a missing DLL, while
            ' the runtime's own COM activation ends the process there.
            hr = CoCreateInstance(CLSID_RdcLibrary, IntPtr.Zero, CLSCTX_INPROC_SERVER, GetType(IRdcLibrary).GUID, Library)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' A missing ole32 or entry point is turned into the class-not-registered result, so it
            ' ends in the COMException below, like any failed activation.
            hr = REGDB_E_CLASSNOTREG
        End Try
        ' Any nonzero HRESULT fails, and it becomes the exception's error code.
        If hr <> 0 Then Throw New COMException("Remote Differential Compression is not available. ", hr)
        Return DirectCast(Library, IRdcLibrary)
    End Function

    ''' <summary>
    ''' Asks for the class as an in-process server, loaded into this process.
    ''' </summary>
    Private Const CLSCTX_INPROC_SERVER As Integer = 1

    ''' <summary>
    ''' CoCreateInstance returns its HRESULT instead of throwing, so a missing class shows up as a
    ''' nonzero hr in CreateRdcLibrary.
    ''' </summary>
    <DllImport("ole32.dll")>
    Private Shared Function CoCreateInstance(<[In]> ByRef rclsid As Guid, pUnkOuter As IntPtr, dwClsContext As Integer, <[In]> ByRef riid As Guid,
                                             <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object) As Integer
    End Function

    ''' <summary>The RDC version of this computer and (MinimumVersion) the oldest it works with; a COMException where RDC is not there.</summary>
    Friend Shared Function RDCVersion(ByRef MinimumVersion As Integer) As Integer
        ' A library object of its own, released in the Finally whether or not GetRDCVersion
        ' succeeds; it throws a COMException as CreateRdcLibrary does.
        Dim Library As IRdcLibrary = CreateRdcLibrary()
        Try
            Dim Current, Minimum As UInteger
            Library.GetRDCVersion(Current, Minimum)
            ' The UInteger versions come back as Integer through CInt.
            MinimumVersion = CInt(Minimum)
            Return CInt(Current)
        Finally
            Marshal.ReleaseComObject(Library)
        End Try
    End Function

    ''' <summary>The old copy of the file that the destination builds the new one from.</summary>
    Public ReadOnly Property SeedFile As FileIOItem
        Get
            ' Nothing until Open succeeds, and again after a failed Open or CloseFile.
            Return m_SeedFile
        End Get
    End Property

    ''' <summary>What made the last signature or needs step fail (Nothing while none did).</summary>
    Public ReadOnly Property GenerateSignatureError As MELRADEXException
        Get
            ' Set by every failing step of both sides through AsDeltaException, so it holds the
            ' most recent failure.
            Return m_GenerateError
        End Get
    End Property

#Region "Destination: the seed"

    ''' <summary>Opens the seed file (the destination's old copy) for reading.</summary>
    Public Function Open(ByVal DeltaFilePath As String, ByVal CopyStats As CopyStats, ByVal HashProvider As MELRADEXCrypto.Hash.Provider) As Boolean
        Dim RoutineId As Integer
        Dim Success As Boolean = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Open")
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Seed file=" & DeltaFilePath, True, True)

            ' The seed gets a FileIOItem of its own, made with the copy's job state, task id,
            ' block size and thread pool item.
            m_SeedFile = FileIOItem.CreateFileIOItem(m_FileIO.JobState, m_FileIO.TaskId, m_BlockSize, m_FileIO.CurThreadPoolItem)
            m_SeedFile.TraceLogId = m_TraceLogId
            m_SeedFile.PathServerName = m_FileIO.PathServerName

            ' Opens the existing old copy for reading only, while sharing read and write with
            ' other handles.
            Dim Request As New MELRADEXFileRequest With {
                .FileName = New MELRADEXPathInfo(DeltaFilePath),
                .FileAccess = PelneVex.MELRADEXEnums.AccessFlags.GENERIC_READ,
                .FileShareMode = PelneVex.MELRADEXEnums.ShareFlags.FILE_SHARE_READWRITE,
                .FileDisposition = PelneVex.MELRADEXEnums.CreationFlags.OPEN_EXISTING,
                .FileFlagsAttr = 0,
                .FileHTemplate = IntPtr.Zero,
                .TempName = String.Empty}
            ' Success is returned as OpenFile reports it; a failure is not thrown.
            Success = m_SeedFile.OpenFile(Request, Nothing, Nothing, CopyStats, False, HashProvider, Threading.ThreadPriority.Normal, False)
            If Not Success Then
                ' The request's error code is kept, negated, as the error number, and the failure
                ' is logged as a warning in the DeltaFile category.
                m_GenerateError = New MELRADEXException(cMELRADEX, Nothing, -Request.ErrorCode, "Unable to open the seed file " & DeltaFilePath,
                                                        MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.DeltaFile)
                ' The failed item is disposed and the field cleared, so CloseFile later finds no
                ' seed to close.
                FileIOItem.DisposeFileIOClass(m_SeedFile)
                m_SeedFile = Nothing
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Takes the source's signature headers (levels, parameters, lengths), generates the seed's
    ''' signatures with the same parameters and gets ready for the source's. Returns the top level.
    ''' </summary>
    Public Function SetSourceSignatures(ByVal HeaderBuffer As FileBuffer, ByVal ParentTask As FileTask) As Integer
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetSourceSignatures")
            ' The view starts after the buffer's header bytes and covers only its data, read in
            ' the order GetSignatureHeaders writes it: the depth, then for each level its length,
            ' its parameter blob's length and the blob itself.
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(HeaderBuffer.Buffer, HeaderBuffer.HeaderBytesInBuffer, HeaderBuffer.DataInBuffer - HeaderBuffer.HeaderBytesInBuffer, False))
                m_Depth = Reader.ReadInt32()
                ' A depth of 3, for example, gives three parameter blobs and three lengths, with
                ' index 0 for level 1.
                ReDim m_GeneratorParameters(m_Depth - 1)
                ReDim m_SourceSignatureLengths(m_Depth - 1)
                For Level As Integer = 1 To m_Depth
                    m_SourceSignatureLengths(Level - 1) = Reader.ReadInt64()
                    m_GeneratorParameters(Level - 1) = Reader.ReadBytes(Reader.ReadInt32())
                Next
            End Using

            ' The seed's signatures are generated before any of the source's arrive, because
            ' m_GeneratorParameters now holds the source's blobs and GenerateSignatures opens
            ' those rather than creating defaults.
            m_OwnSignatures = GenerateSignatures(m_SeedFile, ParentTask)

            ReDim m_SourceSignatures(m_Depth - 1)
            For Level As Integer = 1 To m_Depth
                ' Each level of the source's signatures starts empty, sized by the length the
                ' source announced for it.
                m_SourceSignatures(Level - 1) = New DeltaSignatureItem(Level, m_SourceSignatureLengths(Level - 1), ParentTask)
            Next
            ' The source's signatures arrive top level first, so the first buffers received belong
            ' to level m_Depth.
            m_ReceiveLevel = m_Depth
            Return m_Depth
        Catch ex As Exception
            ' The error is recorded and still thrown, so the caller sees it both ways.
            m_GenerateError = AsDeltaException(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>Adds a buffer of the source's signatures to the level being received; returns the bytes taken.</summary>
    Public Function ReceiveSourceSignatures(ByVal SignatureBuffer As FileBuffer) As Integer
        Dim RoutineId As Integer
        Dim BytesWritten As Integer = 0
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReceiveSourceSignatures")
            ' Goes to the level that SetSourceSignatures or the last GenerateNeedsList chose; the
            ' buffer itself carries no level.
            Dim Item As DeltaSignatureItem = m_SourceSignatures(m_ReceiveLevel - 1)
            ' The buffer's header bytes are not signature data and are skipped, so only the bytes
            ' after them are written.
            Dim DataBytes As Integer = SignatureBuffer.DataInBuffer - SignatureBuffer.HeaderBytesInBuffer
            If DataBytes > 0 Then Item.Write(SignatureBuffer.Buffer, SignatureBuffer.HeaderBytesInBuffer, DataBytes, BytesWritten)
            ' The flag marks the level complete; without it GenerateNeedsList marks it complete
            ' itself.
            If (SignatureBuffer.BlockType And FileBuffer.sectDescFlags.AllSourceProcessed) <> 0 Then Item.MarkEOF()
            ' Logs the level, the bytes just taken and the level's size after them.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Level={0}, Bytes={1:n0}, Received={2:n0}", m_ReceiveLevel, BytesWritten, Item.FileSize), True, True)
        Catch ex As Exception
            ' As in SetSourceSignatures, the error is both recorded and thrown.
            m_GenerateError = AsDeltaException(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return BytesWritten
    End Function

    ''' <summary>Copies the seed's signatures of a seed need into the source's signatures of that level.</summary>
    Public Function CopySeedSignaturesForNeed(ByVal SignatureLevel As Integer, ByVal FileOffset As Long, ByVal BlockLength As Long, ByVal LastNeed As Boolean) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopySeedSignaturesForNeed")
            ' A seed need at a level above 1 names a range of the seed's signatures one level
            ' below, and those bytes take the place of the source's signatures in the same range.
            Dim Target As DeltaSignatureItem = m_SourceSignatures(SignatureLevel - 1)
            ' Reads only the need's range of the seed's signatures at that level.
            Using View As IO.Stream = m_OwnSignatures(SignatureLevel - 1).GetReadView(FileOffset, BlockLength)
                ' The buffer is capped at 256 KiB; a need of 600,000 bytes is copied in reads of
                ' 262,144, 262,144 and 75,712 bytes.
                Dim Buffer(CInt(Math.Min(BlockLength, OutputBufferSize)) - 1) As Byte
                Dim Left As Long = BlockLength
                Do While Left > 0
                    Dim BytesRead As Integer = View.Read(Buffer, 0, CInt(Math.Min(Left, Buffer.Length)))
                    ' A read of zero bytes before the need is done means the seed has fewer
                    ' signatures than the need names, and the copy fails.
                    If BytesRead = 0 Then Throw New IO.EndOfStreamException("Seed signatures end before the need does.")
                    Dim BytesWritten As Integer
                    Target.Write(Buffer, 0, BytesRead, BytesWritten)
                    Left -= BytesRead
                Loop
            End Using
            ' Only the caller knows when the last need of the level has been copied, so it says so
            ' here.
            If LastNeed Then Target.MarkEOF()
            Return True
        Catch ex As Exception
            m_GenerateError = AsDeltaException(ex)
            ' Unlike the receiving steps, a failure here returns False after recording the error,
            ' without throwing.
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Compares the source's signatures of a level with the seed's. The needs name ranges of the
    ''' level below (the file's data at level 1) to take from the seed or from the source.
    ''' </summary>
    Public Function GenerateNeedsList(ByVal SignatureLevel As Integer, ByRef Needs As Queue(Of RdcNeed)) As Boolean
        Dim RoutineId As Integer
        Dim Comparator As IRdcComparator = Nothing
        Dim SeedReader As SignatureFileReader = Nothing
        Dim NeedsBuffer As IntPtr = IntPtr.Zero
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GenerateNeedsList")
            ' The queue is new on each call, so it holds only this level's needs, including when
            ' the call fails.
            Needs = New Queue(Of RdcNeed)

            Dim Source As DeltaSignatureItem = m_SourceSignatures(SignatureLevel - 1)
            ' From here the level's source signatures are complete, whether or not the last buffer
            ' carried the end flag, and they are read from the start.
            If Not Source.EOF Then Source.MarkEOF()
            Source.FilePosition = 0

            ' The comparator reads the seed's signatures of the same level through this
            ' IRdcFileReader, while the source's are pushed to it as input below.
            SeedReader = New SignatureFileReader(m_OwnSignatures(SignatureLevel - 1))
            m_RdcLibrary.CreateComparator(SeedReader, MSRDC_DEFAULT_COMPAREBUFFER, Comparator)

            Dim NeedSize As Integer = Marshal.SizeOf(GetType(NativeRdcNeed))
            ' Unmanaged memory for NeedsPerCall needs; NeedSize comes from Marshal.SizeOf, so any
            ' padding in NativeRdcNeed is counted.
            NeedsBuffer = Marshal.AllocHGlobal(NeedSize * NeedsPerCall)
            Dim InputData(OutputBufferSize - 1) As Byte
            ' The input array is pinned for the whole comparison because the comparator gets its
            ' address in every Input.
            Dim Pin As GCHandle = GCHandle.Alloc(InputData, GCHandleType.Pinned)
            Try
                Dim EndOfInput As Boolean = False
                Dim EndOfOutput As Boolean = False
                Do
                    Dim Input As New RdcBufferPointer
                    If Not EndOfInput Then
                        ' A read of zero bytes marks the end of the input; that call still passes
                        ' an empty buffer to the comparator.
                        Dim BytesRead As Integer = Source.Read(InputData, 0, InputData.Length)
                        EndOfInput = (BytesRead = 0)
                        Input.m_Size = CUInt(BytesRead)
                        ' Each new Input starts with m_Used at 0, and the comparator counts in it
                        ' how much of the buffer it has taken.
                        Input.m_Data = Pin.AddrOfPinnedObject()
                    End If
                    Do
                        ' The needs pointer is rebuilt on each call, so m_Used counts only the
                        ' needs this call added and the buffer is reused from its start.
                        Dim Output As New RdcNeedPointer With {.m_Size = NeedsPerCall, .m_Used = 0, .m_Data = NeedsBuffer}
                        Dim RdcError As Integer
                        Comparator.Process(EndOfInput, EndOfOutput, Input, Output, RdcError)
                        ' A nonzero RDC error becomes a COMException naming the level, caught
                        ' below and recorded as the step's error.
                        If RdcError <> RDC_NoError Then Throw New COMException(String.Format("RDC comparator error {0} at level {1}.", RdcError, SignatureLevel))
                        For Idx As Integer = 0 To CInt(Output.m_Used) - 1
                            ' Each need is copied out of unmanaged memory before the next Process
                            ' call overwrites the buffer.
                            Dim Native As NativeRdcNeed = DirectCast(Marshal.PtrToStructure(NeedsBuffer + Idx * NeedSize, GetType(NativeRdcNeed)), NativeRdcNeed)
                            ' The needs keep the order in which the comparator produced them.
                            Needs.Enqueue(New RdcNeed With {.blockType = CType(Native.m_BlockType, RdcNeedType), .fileOffset = Native.m_FileOffset, .blockLength = Native.m_BlockLength})
                        Next
                        ' The comparator takes all of a buffer before it wants the next; at the
                        ' end of the input it is called until it says the output is complete.
                    Loop While Not EndOfOutput AndAlso (Input.m_Used < Input.m_Size OrElse EndOfInput)
                Loop Until EndOfOutput
            Finally
                ' The Pin is freed even when the comparator fails, while the needs buffer and the
                ' comparator are freed in the outer Finally.
                Pin.Free()
            End Try

            ' The needs of this level name ranges of the level below, so the source signatures
            ' that come next are for that level; after level 1 the needs name the file's data.
            m_ReceiveLevel = SignatureLevel - 1
            ' Logs the level and how many needs it gave.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Level={0}, Needs={1:n0}", SignatureLevel, Needs.Count), True, True)
            Return True
        Catch ex As Exception
            m_GenerateError = AsDeltaException(ex)
            ' A failure returns False with the error recorded; the queue then holds whatever needs
            ' were taken before it.
            Return False
        Finally
            ' Both the unmanaged needs buffer and the COM comparator are released on success and
            ' on failure.
            If NeedsBuffer <> IntPtr.Zero Then Marshal.FreeHGlobal(NeedsBuffer)
            If Comparator IsNot Nothing Then Marshal.ReleaseComObject(Comparator)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

#End Region

#Region "Source: its signatures"

    ''' <summary>Generates the signatures of the source's current stream, from its position to its end.</summary>
    Public Sub StartSignatureGeneration(ByVal SourceFileIO As FileIOItem, ByVal ParentTask As FileTask)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartSignatureGeneration")
            ' Each generation on the source starts with no error, no depth and no parameters, so
            ' GenerateSignatures computes the depth and creates default parameters.
            m_GenerateError = Nothing
            m_Depth = 0
            m_GeneratorParameters = Nothing
            ' The signatures cover the source's current stream from its current position to its
            ' end.
            m_OwnSignatures = GenerateSignatures(SourceFileIO, ParentTask)
        Catch ex As Exception
            ' A failure is not thrown; GetSignatureHeaders then returns Nothing and the error
            ' tells why.
            m_GenerateError = AsDeltaException(ex)
            m_OwnSignatures = Nothing
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' The source's signature headers for the destinations: the number of levels, then for each
    ''' level the length of its signatures and its serialized generator parameters. Nothing when
    ''' the generation failed (GenerateSignatureError says why).
    ''' </summary>
    Public Function GetSignatureHeaders() As FileBuffer
        ' Nothing is returned when there are no signatures or the generation failed.
        If m_OwnSignatures Is Nothing OrElse m_GenerateError IsNot Nothing Then Return Nothing
        Using Stream As New IO.MemoryStream(), Writer As New IO.BinaryWriter(Stream)
            ' The layout written here is the one SetSourceSignatures reads on the destination.
            Writer.Write(m_Depth)
            For Level As Integer = 1 To m_Depth
                Writer.Write(m_OwnSignatures(Level - 1).FileSize)
                Writer.Write(m_GeneratorParameters(Level - 1).Length)
                Writer.Write(m_GeneratorParameters(Level - 1))
            Next
            Writer.Flush()
            Dim Buffer As New FileBuffer
            ' The buffer may be larger than asked, so DataInBuffer, not its length, tells how much
            ' of it is header data.
            Buffer.Buffer = DorleTra.BufferManager.GetBuffer(CInt(Stream.Length), True)
            Stream.Position = 0
            ' The MemoryStream is rewound after writing, so the whole header is copied from its
            ' start.
            Stream.Read(Buffer.Buffer, 0, CInt(Stream.Length))
            Buffer.DataInBuffer = CInt(Stream.Length)
            Buffer.BlockType = FileBuffer.sectDescFlags.Signatures
            ' The top level rides along in the buffer, so the destination knows where the levels
            ' start.
            Buffer.SignatureRecursionLevel = m_Depth
            Return Buffer
        End Using
    End Function

#End Region

#Region "Signatures"

    ''' <summary>
    ''' Runs a file's current stream through an RDC generator and keeps each level's signatures.
    ''' Without parameters (the source) the depth comes from the stream's length and each level
    ''' gets the default parameters; with them (the seed) the source's are used.
    ''' </summary>
    Private Function GenerateSignatures(ByVal File As FileIOItem, ByVal ParentTask As FileTask) As DeltaSignatureItem()
        ' Each COM object, unmanaged buffer and signature item is declared before the Try so that
        ' the Finally can release whatever was made before a failure.
        Dim Generator As IRdcGenerator = Nothing
        Dim Parameters As IRdcGeneratorParameters() = Nothing
        Dim OutputPointers As IntPtr() = Nothing
        Dim Items As DeltaSignatureItem() = Nothing
        Dim Success As Boolean = False

        Try
            ' Only what is left of the current stream is signed; a position past the end counts as
            ' zero bytes.
            Dim InputLength As Long = Math.Max(0L, File.CurrentStreamSize - File.CurrentStreamPosition)
            ' No parameters means the source side: the depth comes from MSRDC's default for the
            ' input length.
            If m_GeneratorParameters Is Nothing Then
                Dim Depth As UInteger
                m_RdcLibrary.ComputeDefaultRecursionDepth(CULng(InputLength), Depth)
                ' A depth of zero, as MSRDC may give for a short stream, is raised to 1, so there
                ' is always at least one level.
                m_Depth = CInt(Math.Max(1UI, Depth))
                ReDim m_GeneratorParameters(m_Depth - 1)
            End If

            ReDim Parameters(m_Depth - 1)
            For Level As Integer = 1 To m_Depth
                ' The source creates and keeps default parameters for each level; the destination
                ' opens the blobs it received, so both sides sign with the same parameters.
                If m_GeneratorParameters(Level - 1) Is Nothing Then
                    m_RdcLibrary.CreateGeneratorParameters(RDCGENTYPE_FilterMax, CUInt(Level), Parameters(Level - 1))
                    ' The blob is kept for GetSignatureHeaders, which sends it to the
                    ' destinations.
                    m_GeneratorParameters(Level - 1) = SerializeParameters(Parameters(Level - 1))
                Else
                    Dim Blob As Byte() = m_GeneratorParameters(Level - 1)
                    Dim PinBlob As GCHandle = GCHandle.Alloc(Blob, GCHandleType.Pinned)
                    Try
                        ' The blob is pinned only while MSRDC reads it.
                        m_RdcLibrary.OpenGeneratorParameters(CUInt(Blob.Length), PinBlob.AddrOfPinnedObject(), Parameters(Level - 1))
                    Finally
                        PinBlob.Free()
                    End Try
                End If
            Next
            ' One generator produces every level at once from the single pass over the data.
            m_RdcLibrary.CreateGenerator(CUInt(m_Depth), Parameters, Generator)

            ' Each level's signatures are a fraction of what it signs: room for a sixteenth of the
            ' data at level 1 and a quarter of the level below above it, with a margin.
            ReDim Items(m_Depth - 1)
            ' For 1,048,576 bytes of input, level 1 gets 131,072 bytes of room, level 2 98,304 and
            ' level 3 90,112.
            Dim Capacity As Long = InputLength \ 16 + 65536
            For Level As Integer = 1 To m_Depth
                Items(Level - 1) = New DeltaSignatureItem(Level, Capacity, ParentTask)
                Capacity = Capacity \ 4 + 65536
            Next

            ReDim OutputPointers(m_Depth - 1)
            For Level As Integer = 1 To m_Depth
                ' Each level gets an unmanaged data buffer of OutputBufferSize and a struct
                ' pointing to it; the generator fills the struct's m_Used.
                Dim Output As New RdcBufferPointer With {.m_Size = OutputBufferSize, .m_Used = 0, .m_Data = Marshal.AllocHGlobal(OutputBufferSize)}
                OutputPointers(Level - 1) = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(RdcBufferPointer)))
                ' The structs live in unmanaged memory, because the generator writes m_Used into
                ' them through the pointer array.
                Marshal.StructureToPtr(Output, OutputPointers(Level - 1), False)
            Next

            ' The read size follows the block size but never falls below 65,536 bytes; a block
            ' size of 32,768 still reads 65,536 bytes at a time.
            Dim ReadBuffer(Math.Max(m_BlockSize, 65536) - 1) As Byte
            Dim Pin As GCHandle = GCHandle.Alloc(ReadBuffer, GCHandleType.Pinned)
            Try
                Dim EndOfInput As Boolean = False
                Dim EndOfOutput As Boolean = False
                Do
                    Dim Input As New RdcBufferPointer
                    If Not EndOfInput Then
                        Dim BytesRead As Integer
                        ' A failed read throws the file's own exception when it has one, otherwise
                        ' an IOException with its last error.
                        If Not File.ReadBlock(ReadBuffer, 0, ReadBuffer.Length, BytesRead) Then
                            If File.LastMELRADEXException IsNot Nothing Then Throw File.LastMELRADEXException
                            Throw New IO.IOException(String.Format("Read failed. Error={0}", File.LastError))
                        End If
                        ' The stream header that a backup read puts first is not part of the signed data.
                        Dim HeaderBytes As Integer = File.HeaderBytesInLastBuffer
                        ' A first read of 65,536 bytes with 20 header bytes passes 65,516 bytes to
                        ' the generator, starting 20 bytes into the buffer.
                        Input.m_Size = CUInt(BytesRead - HeaderBytes)
                        Input.m_Data = Pin.AddrOfPinnedObject() + HeaderBytes
                        ' Input ends at the end of the current stream as well as at the end of the
                        ' file, so the signatures cover one stream only.
                        EndOfInput = (BytesRead = 0 OrElse File.EndOfStream OrElse File.EOF)
                    End If
                    Do
                        Dim RdcError As Integer
                        ' The generator fills any level's output buffer, and each Process call is
                        ' followed by a drain, so no level's buffer stays full for the next call.
                        Generator.Process(EndOfInput, EndOfOutput, Input, CUInt(m_Depth), OutputPointers, RdcError)
                        If RdcError <> RDC_NoError Then Throw New COMException(String.Format("RDC generator error {0}.", RdcError))
                        ' Draining resets each level's m_Used to 0, which gives the generator the
                        ' whole buffer again.
                        DrainOutput(OutputPointers, Items)
                    Loop While Not EndOfOutput AndAlso (Input.m_Used < Input.m_Size OrElse EndOfInput)
                Loop Until EndOfOutput
            Finally
                Pin.Free()
            End Try

            ' The items are closed and rewound, so callers read each level from its start.
            For Each Item In Items
                Item.MarkEOF()
                Item.FilePosition = 0
            Next
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' Logs the signed length and each level's signature size.
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Signatures of {0:n0} bytes: {1}", InputLength, String.Join(", ", Items.Select(Function(i, Idx) String.Format("level {0}={1:n0}", Idx + 1, i.FileSize)))), True, True)
            End If
            ' Marks the items as handed to the caller, so the Finally does not dispose them.
            Success = True
            Return Items

        Finally
            If OutputPointers IsNot Nothing Then
                ' Only pointers already allocated are freed, since a failure can leave later
                ' entries at zero; each struct is read back first to free its data buffer.
                For Each Pointer In OutputPointers.Where(Function(p) p <> IntPtr.Zero)
                    Dim Output As RdcBufferPointer = DirectCast(Marshal.PtrToStructure(Pointer, GetType(RdcBufferPointer)), RdcBufferPointer)
                    If Output.m_Data <> IntPtr.Zero Then Marshal.FreeHGlobal(Output.m_Data)
                    Marshal.FreeHGlobal(Pointer)
                Next
            End If
            ' The generator and every parameter object are released on success and on failure
            ' alike.
            If Generator IsNot Nothing Then Marshal.ReleaseComObject(Generator)
            If Parameters IsNot Nothing Then
                For Each Parameter In Parameters.Where(Function(p) p IsNot Nothing)
                    Marshal.ReleaseComObject(Parameter)
                Next
            End If
            ' On failure the partly filled signature items are disposed; on success the caller
            ' owns them.
            If Not Success AndAlso Items IsNot Nothing Then
                For Each Item In Items.Where(Function(i) i IsNot Nothing)
                    Item.Dispose()
                Next
            End If
        End Try
    End Function

    ''' <summary>Moves what the generator put in each level's output buffer to that level's signatures.</summary>
    Private Shared Sub DrainOutput(OutputPointers As IntPtr(), Items As DeltaSignatureItem())
        For Idx As Integer = 0 To OutputPointers.Length - 1
            ' Each struct is read back from unmanaged memory to learn how many bytes the generator
            ' put in it.
            Dim Output As RdcBufferPointer = DirectCast(Marshal.PtrToStructure(OutputPointers(Idx), GetType(RdcBufferPointer)), RdcBufferPointer)
            If Output.m_Used > 0 Then
                Dim BytesWritten As Integer
                ' The level's bytes are appended in the order the generator produced them.
                Items(Idx).Write(Output.m_Data, CInt(Output.m_Used), BytesWritten)
                Output.m_Used = 0
                ' The struct is written back with m_Used at 0 so that the next Process call writes
                ' from the start of the buffer.
                Marshal.StructureToPtr(Output, OutputPointers(Idx), False)
            End If
        Next
    End Sub

    Private Shared Function SerializeParameters(Parameters As IRdcGeneratorParameters) As Byte()
        Dim Size As UInteger, Written As UInteger
        ' The size is asked for first, so that the blob is allocated to fit.
        Parameters.GetSerializeSize(Size)
        Dim Blob(CInt(Size) - 1) As Byte
        Dim Pin As GCHandle = GCHandle.Alloc(Blob, GCHandleType.Pinned)
        Try
            ' The blob is pinned only while MSRDC writes into it.
            Parameters.Serialize(Size, Pin.AddrOfPinnedObject(), Written)
        Finally
            Pin.Free()
        End Try
        ' When fewer bytes were written than the size given, the blob is cut to the bytes written,
        ' so only those are sent.
        If Written < Size Then ReDim Preserve Blob(CInt(Written) - 1)
        Return Blob
    End Function

    Private Shared Function AsDeltaException(ex As Exception) As MELRADEXException
        ' An exception that is already a MELRADEXException is passed on as it is, so its code and
        ' message are kept.
        If TypeOf ex Is MELRADEXException Then Return DirectCast(ex, MELRADEXException)
        ' Anything else is wrapped as a warning in the DeltaFile category, with the original as
        ' its inner exception.
        Return New MELRADEXException(cMELRADEX, ex, 0, "", MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.DeltaFile)
    End Function

#End Region

#Region "Close"

    ''' <summary>Closes the seed file and drops the signatures.</summary>
    Public Sub CloseFile(ByVal CopyStats As CopyStats)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseFile")
            If m_SeedFile IsNot Nothing Then
                ' The seed is closed through its own FileIOItem and then disposed, as Open does
                ' for a seed that failed to open.
                m_SeedFile.CloseFile(CopyStats, False)
                FileIOItem.DisposeFileIOClass(m_SeedFile)
                m_SeedFile = Nothing
            End If
            ' The seed's own and the source's signature items are disposed here, whichever side
            ' this object served.
            For Each Items In {m_OwnSignatures, m_SourceSignatures}
                If Items Is Nothing Then Continue For
                For Each Item In Items.Where(Function(i) i IsNot Nothing)
                    Item.Dispose()
                Next
            Next
            ' The arrays are cleared so that a later CloseFile or Dispose finds nothing left to
            ' dispose.
            m_OwnSignatures = Nothing
            m_SourceSignatures = Nothing
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Try
                    ' CloseFile runs only when disposing, with no copy statistics; its errors are
                    ' logged and not thrown.
                    CloseFile(Nothing)
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                End Try
            End If
            ' The RDC library is released even when not disposing, and only once.
            If m_RdcLibrary IsNot Nothing Then
                Marshal.ReleaseComObject(m_RdcLibrary)
                m_RdcLibrary = Nothing
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' There is no finalizer, so Dispose(False) is never called here and the seed closes only
        ' through this Dispose or CloseFile.
        Dispose(True)
    End Sub

#End Region

#Region "MSRDC's COM interfaces (msrdc.h)"

    ''' <summary>
    ''' The buffer descriptor that the generator and comparator take: m_Size is the buffer's
    ''' capacity, and m_Used is what MSRDC has taken from an input or put into an output.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RdcBufferPointer
        Public m_Size As UInteger
        Public m_Used As UInteger
        Public m_Data As IntPtr
    End Structure

    ''' <summary>
    ''' Like RdcBufferPointer, but counted in needs rather than bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RdcNeedPointer
        Public m_Size As UInteger
        Public m_Used As UInteger
        Public m_Data As IntPtr
    End Structure

    ''' <summary>
    ''' One need as MSRDC writes it; sequential layout keeps the fields in that order, and
    ''' Marshal.SizeOf counts the padding after m_BlockType.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeRdcNeed
        Public m_BlockType As Integer
        Public m_FileOffset As Long
        Public m_BlockLength As Long
    End Structure

    ''' <summary>
    ''' As for every ComImport interface here, the methods must stay in the declared order, because
    ''' COM calls them by their place in the interface.
    ''' </summary>
    <ComImport, Guid("96236A71-9DBC-11DA-9E3F-0011114AE311"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IRdcGeneratorParameters
        Sub GetGeneratorParametersType(ByRef parametersType As Integer)
        Sub GetParametersVersion(ByRef currentVersion As UInteger, ByRef minimumCompatibleAppVersion As UInteger)
        Sub GetSerializeSize(ByRef size As UInteger)
        Sub Serialize(size As UInteger, parametersBlob As IntPtr, ByRef bytesWritten As UInteger)
    End Interface

    ''' <summary>
    ''' Process takes the one input buffer and, for each of the depth levels, a pointer to that
    ''' level's output RdcBufferPointer.
    ''' </summary>
    <ComImport, Guid("96236A73-9DBC-11DA-9E3F-0011114AE311"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IRdcGenerator
        Sub GetGeneratorParameters(level As UInteger, ByRef iGeneratorParameters As IRdcGeneratorParameters)
        Sub Process(<MarshalAs(UnmanagedType.Bool)> endOfInput As Boolean, <MarshalAs(UnmanagedType.Bool)> ByRef endOfOutput As Boolean,
                    ByRef inputBuffer As RdcBufferPointer, depth As UInteger,
                    <MarshalAs(UnmanagedType.LPArray)> outputBuffers As IntPtr(), ByRef rdc_ErrorCode As Integer)
    End Interface

    ''' <summary>
    ''' Friend, unlike the other interfaces, as the type that SignatureFileReader implements for the
    ''' comparator.
    ''' </summary>
    <ComImport, Guid("96236A74-9DBC-11DA-9E3F-0011114AE311"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IRdcFileReader
        Sub GetFileSize(ByRef fileSize As ULong)
        Sub Read(offsetFileStart As ULong, bytesToRead As UInteger, ByRef bytesActuallyRead As UInteger, buffer As IntPtr, <MarshalAs(UnmanagedType.Bool)> ByRef eof As Boolean)
        Sub GetFilePosition(ByRef offsetFromStart As ULong)
    End Interface

    ''' <summary>
    ''' Process takes the source's signatures as input and returns the needs in the output.
    ''' </summary>
    <ComImport, Guid("96236A77-9DBC-11DA-9E3F-0011114AE311"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IRdcComparator
        Sub Process(<MarshalAs(UnmanagedType.Bool)> endOfInput As Boolean, <MarshalAs(UnmanagedType.Bool)> ByRef endOfOutput As Boolean,
                    ByRef inputBuffer As RdcBufferPointer, ByRef outputBuffer As RdcNeedPointer, ByRef rdc_ErrorCode As Integer)
    End Interface

    ''' <summary>
    ''' The entry point of MSRDC: the depth, the parameters, the generator, the comparator and the
    ''' version all come from it.
    ''' </summary>
    <ComImport, Guid("96236A78-9DBC-11DA-9E3F-0011114AE311"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IRdcLibrary
        Sub ComputeDefaultRecursionDepth(fileSize As ULong, ByRef depth As UInteger)
        Sub CreateGeneratorParameters(parametersType As Integer, level As UInteger, ByRef iGeneratorParameters As IRdcGeneratorParameters)
        Sub OpenGeneratorParameters(size As UInteger, parametersBlob As IntPtr, ByRef iGeneratorParameters As IRdcGeneratorParameters)
        Sub CreateGenerator(depth As UInteger, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.Interface)> iGeneratorParametersArray As IRdcGeneratorParameters(),
                            ByRef iGenerator As IRdcGenerator)
        Sub CreateComparator(iSignatureFile As IRdcFileReader, comparatorBufferSize As UInteger, ByRef iComparator As IRdcComparator)
        Sub CreateSignatureReader(iFileReader As IRdcFileReader, ByRef iSignatureReader As Object)
        Sub GetRDCVersion(ByRef currentVersion As UInteger, ByRef minimumCompatibleAppVersion As UInteger)
    End Interface

    ''' <summary>The seed's signatures of one level, as the file the comparator reads them from.</summary>
    <ComVisible(True), ClassInterface(ClassInterfaceType.None)>
    Private Class SignatureFileReader
        Implements IRdcFileReader

        ''' <summary>
        ''' A level of the seed's signatures, owned by the MELRADEXDelta object and disposed by its
        ''' CloseFile.
        ''' </summary>
        Private ReadOnly m_Item As DeltaSignatureItem

        Public Sub New(Item As DeltaSignatureItem)
            m_Item = Item
        End Sub

        Public Sub GetFileSize(ByRef fileSize As ULong) Implements IRdcFileReader.GetFileSize
            ' The size of the whole level, since the comparator reads it as a file of its own.
            fileSize = CULng(m_Item.FileSize)
        End Sub

        Public Sub Read(offsetFileStart As ULong, bytesToRead As UInteger, ByRef bytesActuallyRead As UInteger, buffer As IntPtr, ByRef eof As Boolean) Implements IRdcFileReader.Read
            ' Every read sets the position first, because the comparator gives an offset on each
            ' call and may not read in order.
            m_Item.FilePosition = CLng(offsetFileStart)
            ' A managed array is filled first and then copied to MSRDC's buffer, since the item
            ' reads into byte arrays.
            Dim Data(CInt(bytesToRead) - 1) As Byte
            Dim BytesRead As Integer = m_Item.Read(Data, 0, CInt(bytesToRead))
            If BytesRead > 0 Then Marshal.Copy(Data, 0, buffer, BytesRead)
            bytesActuallyRead = CUInt(BytesRead)
            ' With a size of 1,000, a read of 256 bytes at 900 returns 100 and sets eof.
            eof = (CLng(offsetFileStart) + BytesRead >= m_Item.FileSize)
        End Sub

        Public Sub GetFilePosition(ByRef offsetFromStart As ULong) Implements IRdcFileReader.GetFilePosition
            ' Reports the item's position, which the last Read left after the bytes it returned.
            offsetFromStart = CULng(m_Item.FilePosition)
        End Sub
    End Class

#End Region

End Class

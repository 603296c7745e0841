Imports System.IO
Imports System.Runtime.Serialization
Imports Xunit

' The contracts' job is the wire: what one process sends through WCF's DataContractSerializer
' must come out alike in the other.
Public Class WireTests
    ''' <summary>
    ''' The item is written with a DataContractSerializer built for the declared type T into memory,
    ''' then read back, much as WCF moves it between two processes. A derived instance comes back as
    ''' itself only if T's contract knows that type.
    ''' </summary>
    Private Shared Function OverTheWire(Of T)(Item As T) As T
        Dim Serializer As New DataContractSerializer(GetType(T))
        Using Buffer As New MemoryStream()
            Serializer.WriteObject(Buffer, Item)
            ' Without the rewind, ReadObject would start at the end of what was just written.
            Buffer.Position = 0
            Return CType(Serializer.ReadObject(Buffer), T)
        End Using
    End Function

    <Fact>
    Public Sub FileTaskRequestWithActionPathsCrosses()
        ' The request fills fields of several kinds: GUIDs, strings, USN numbers, combined flags,
        ' an exception and nested ActionPaths, one of which carries CopyStats.
        Dim Request As New FileTaskRequest With {
            .RequestId = Guid.NewGuid, .JobId = Guid.NewGuid, .JobDisplayId = "Job 7", .RelationId = 7,
            .RootIndex = 1, .RootPath = "C:\Data\", .PrimaryFileName = "a.txt", .StartUSN = 100, .StopUSN = 200,
            .FileAction = FileTaskRequest.ActionRequests.CopyFile,
            .Flags = FileTaskRequest.RequestFlags.DeleteFiles Or FileTaskRequest.RequestFlags.ScanReasonNormal Or
                     FileTaskRequest.RequestFlags.EventQueued_UserRequest,
            .ex = New DorleTra.MELRADEXException("stays here", Nothing),
            .ActionPaths = {
                New ActionPath With {.IdxPath = 0, .IsSourcePath = True, .RootPath = "C:\Data\", .FileName = "a.txt", .USN = 150},
                New ActionPath With {.IdxPath = 1, .RootPath = "D:\Copy\", .FileName = "a.txt", .IsFTP = True,
                                     .ActionResult = ActionPath.ActionResults.CopyComplete,
                                     .Flags = ActionPath.ActionPathFlags.UseChangeJournal,
                                     .CopyStats = New CopyStats With {.BytesCopied = 4096}}}}

        Dim Received = OverTheWire(Request)

        Assert.Equal(Request.RequestId, Received.RequestId)
        Assert.Equal(Request.Flags, Received.Flags)
        ' Each mask picks one group out of Flags. The scan-reason bits give ScanReasonNormal and
        ' the event-queued bits give EventQueued_UserRequest, so each group crosses intact next to
        ' the others.
        Assert.Equal(FileTaskRequest.RequestFlags.ScanReasonNormal, Received.Flags And FileTaskRequest.RequestFlags.RequestScanReasonMask)
        Assert.Equal(FileTaskRequest.RequestFlags.EventQueued_UserRequest, Received.Flags And FileTaskRequest.RequestFlags.AnyEventQueuedMask)
        ' Comparing two Object arrays checks the four values in one assertion, element by element.
        Assert.Equal(New Object() {Request.FileAction, Request.JobDisplayId, Request.StartUSN, Request.StopUSN},
                     New Object() {Received.FileAction, Received.JobDisplayId, Received.StartUSN, Received.StopUSN})
        ' The exception set on the sender arrives as Nothing, so the contract does not carry ex.
        Assert.Null(Received.ex)
        Assert.Equal(2, Received.ActionPaths.Length)
        Assert.True(Received.ActionPaths(0).IsSourcePath)
        ' The USN comes back as a Long, hence the 150L literal.
        Assert.Equal(150L, Received.ActionPaths(0).USN)
        With Received.ActionPaths(1)
            Assert.True(.IsFTP)
            Assert.Equal(ActionPath.ActionResults.CopyComplete, .ActionResult)
            Assert.Equal(ActionPath.ActionPathFlags.UseChangeJournal, .Flags)
            Assert.Equal(4096L, .CopyStats.BytesCopied)
        End With
    End Sub

    <Fact>
    Public Sub BrowseResultOfOneDatabaseCrosses()
        ' 010's answer for one named database: an Object() holding its MELRADEXSqlDatabase.
        Dim Browse As New BrowseRequest With {.RequestId = Guid.NewGuid, .EnumeratedObjects = New Object() {New MELRADEXSqlDatabase With {.DBName = "Sales"}}}
        Dim Received = OverTheWire(Browse)
        ' EnumeratedObjects arrives as Object(), and its element must cast back to
        ' MELRADEXSqlDatabase, so the element's type travels with the data.
        Assert.Equal("Sales", CType(CType(Received.EnumeratedObjects, Object())(0), MELRADEXSqlDatabase).DBName)
    End Sub

    <Fact>
    Public Sub CommandRequestSegmentCrosses()
        ' The command is one segment of a multi-part text: segment 2 of 3, flagged MoreSegments.
        Dim Command As New CommandRequest With {
            .RequestId = Guid.NewGuid, .CommandType = CommandRequest.CommandTypes.RequestPublisherStart,
            .Flags = CommandRequest.CommandFlags.MoreSegments, .CommandText = "part one", .SegmentNumber = 2,
            .NumberOfSegments = 3, .RequestorMachine = "HOST1", .LogRecords = {New LogRecord(), New LogRecord()}}

        Dim Received = OverTheWire(Command)

        Assert.Equal(Command.RequestId, Received.RequestId)
        Assert.Equal(Command.CommandType, Received.CommandType)
        Assert.Equal(Command.Flags, Received.Flags)
        Assert.Equal("part one", Received.CommandText)
        ' SegmentNumber and NumberOfSegments are Short, hence the 2S and 3S literals.
        Assert.Equal(2S, Received.SegmentNumber)
        Assert.Equal(3S, Received.NumberOfSegments)
        Assert.Equal(2, Received.LogRecords.Length)
    End Sub

    <Fact>
    Public Sub PublisherInfoCrossesAsAStatusPackage()
        Dim Publisher As New PublisherInfo With {
            .JobId = Guid.NewGuid, .JobDisplayId = "Job 3", .PublisherMachine = "HOST2",
            .Flags = StatusPackage.StatusPkg_Flags.Service Or StatusPackage.StatusPkg_Flags.JobRunning,
            .StatusChange = StatusPackage.StatusChangeFlags.JobStatus Or StatusPackage.StatusChangeFlags.LockStatus,
            .JobStatus = New JobStatus With {.JobName = "Nightly", .CurStep = 4},
            .LockStatuses = {New LockStatus With {.LockId = Guid.NewGuid, .FileName = "b.doc", .BlockedUsers = {"U1"}}}}

        ' The callback carries StatusPackage(); a PublisherInfo in it must come back as one.
        Dim Received = OverTheWire(New StatusPackage() {Publisher, New StatusPackage With {.Messages = "plain"}})

        ' IsType checks the exact type and returns the item typed as PublisherInfo, so the fields
        ' below can be read.
        Dim Back = Assert.IsType(Of PublisherInfo)(Received(0))
        Assert.Equal("Job 3", Back.JobDisplayId)
        Assert.Equal(Publisher.JobId, Back.JobId)
        Assert.Equal(Publisher.Flags, Back.Flags)
        Assert.Equal(Publisher.StatusChange, Back.StatusChange)
        Assert.Equal("Nightly", Back.JobStatus.JobName)
        Assert.Equal(4, Back.JobStatus.CurStep)
        Assert.Equal("U1", Back.LockStatuses(0).BlockedUsers(0))
        ' A plain StatusPackage in the same array stays a plain StatusPackage.
        Assert.Equal("plain", Received(1).Messages)
    End Sub

    <Fact>
    Public Sub FileBufferCrossesWithItsData()
        Dim Data As Byte() = {1, 2, 3, 4, 5, 6, 7, 8}
        ' BlockType combines flags from three enums: BlockTypes, sectDescFlags and SectionFlags.
        Dim Block As New FileBuffer With {
            .BlockType = BlockTypes.IdentifyDataBlock Or FileBuffer.sectDescFlags.LastBlock Or FileBuffer.SectionFlags.EndOfStream,
            .SequenceNumber = 12, .BlockOffset = 65536, .DataInBuffer = 8, .StreamName = ":extra", .Buffer = Data}

        Dim Received = OverTheWire(Block)

        ' Byte arrays are compared element by element, so all 8 data bytes must survive.
        Assert.Equal(Data, Received.Buffer)
        Assert.Equal(Block.BlockType, Received.BlockType)
        Assert.Equal(12L, Received.SequenceNumber)
        Assert.Equal(65536L, Received.BlockOffset)
        Assert.Equal(":extra", Received.StreamName)
        ' FileIOService reads the block's kind through the ordinal mask, whatever bits ride along.
        Assert.Equal(CInt(BlockTypes.IdentifyDataBlock), Received.BlockType And BlockTypes.OrdinalMask)
    End Sub
End Class

''' <summary>
''' Reflection walks seven contract interfaces, services and callbacks alike, and round-trips each
''' data type their operations use.
''' </summary>
Public Class ContractTests
    ' Every service and callback contract is one WCF can describe, and every type that its
    ' operations carry (a fresh instance of it) crosses the serializer.
    <Fact>
    Public Sub EveryOperationsDataCrossesTheSerializer()
        For Each Contract In {GetType(ISPIStatus), GetType(ISPIStatusCallback), GetType(ISPIFileJrnl), GetType(ISPIFileJrnlCallback),
                              GetType(IFileIOService), GetType(IFileIOCallback), GetType(IUdpFileIOService)}
            ' GetContract throws for an interface WCF cannot describe as a contract, and NotEmpty
            ' requires at least one operation.
            Dim Description = System.ServiceModel.Description.ContractDescription.GetContract(Contract)
            Assert.NotEmpty(Description.Operations)
            ' GetMethods on an interface returns only the methods it declares itself, not those of
            ' interfaces it inherits.
            For Each Method In Contract.GetMethods()
                ' The return type joins the parameter types, so a Sub yields Void and a Function
                ' yields its result type.
                For Each Param In Method.GetParameters().Select(Function(p) p.ParameterType).Concat({Method.ReturnType})
                    ' An array is tested through its element type, and only one level deep.
                    Dim T As Type = If(Param.IsArray, Param.GetElementType(), Param)
                    ' Void, primitives, String and Guid are skipped. The serializer handles them
                    ' directly, and String has no parameterless constructor for Activator.
                    If T Is GetType(Void) OrElse T.IsPrimitive OrElse T Is GetType(String) OrElse T Is GetType(Guid) Then Continue For
                    ' Each remaining type needs a public parameterless constructor. The fresh
                    ' instance has every member at its default.
                    Dim Item = Activator.CreateInstance(T)
                    Dim Serializer As New DataContractSerializer(T)
                    Using Buffer As New IO.MemoryStream()
                        Serializer.WriteObject(Buffer, Item)
                        Buffer.Position = 0
                        ' IsType demands the exact type, so a round trip that returns any other
                        ' type fails.
                        Assert.IsType(T, Serializer.ReadObject(Buffer))
                    End Using
                Next
            Next
        Next
    End Sub
End Class

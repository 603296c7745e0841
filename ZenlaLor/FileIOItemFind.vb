Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports PelneVex
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared

' FileIOItem's folder listing (used by FileTask):
' a search started by FindFirstFile and continued by FindNextFile hands back its entries in sets
' that fit a message (and FilesToReturn, when set), FindClose ends it, GetFindData describes one
' file. Local paths are listed with Windows' FindFirstFile/FindNextFile, FTP paths through
' MELRADEXFtp.
Partial Friend Class FileIOItem

  Private m_FindHandle As MELRADEXSafeFindHandle
  ''' <summary>The entry found but not yet handed back (it did not fit the last set).</summary>
  Private m_FindPending As MELRADEXFindDataMember
  ''' <summary>The entries of an FTP listing still to hand back.</summary>
  Private m_FindFtpEntries As Queue(Of MELRADEXFindDataMember)
  Private m_FindFolder As String
  Private m_FindEnded As Boolean

  ''' <summary>
  ''' One serializer is shared by every item, so FindMemberSize does not build a new one for each
  ''' entry it measures.
  ''' </summary>
  Private Shared ReadOnly s_FindMemberSerializer As New DataContractSerializer(GetType(MELRADEXFindDataMember))

  ''' <summary>Storage types that this item lists itself: the file system, FTP and FileCatalyst paths.</summary>
  Private Shared Function ListsStorageType(StorageType As Integer) As Boolean
    ' FindFirstFile refuses any other storage type with ERROR_NOT_SUPPORTED, and FillFindSet
    ' copies a set into FindData.FindDataMembers only for storage types outside these three.
    Return StorageType = MFTEnums.StorageTypes.WindowsFileSystem OrElse StorageType = MFTEnums.StorageTypes.FTP OrElse StorageType = MFTEnums.StorageTypes.FileCatalyst
  End Function

  ''' <summary>
  ''' Starts a listing of FindData.SearchPath and hands back its first set. False (ErrorCode set)
  ''' when nothing matches or the search cannot be made. FoundLastMember tells the listing ended.
  ''' </summary>
  Public Function FindFirstFile(ByVal FindData As MELRADEXFindData, ByVal FileSet As Queue(Of MELRADEXFindDataMember),
                                ByVal MaxMessageSize As Integer, ByRef FoundLastMember As Boolean) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    FoundLastMember = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FindFirstFile")
      ' Clears any earlier listing's handle, pending entry and FTP queue, so a new search never
      ' returns entries left over from an old one.
      CloseFind()
      m_LastError = APIErrors.ERROR_SUCCESS
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SearchPath={FindData.SearchPath?.FullPath}, StorageType={FindData.StorageType}, IsFTPPath={FindData.IsFTPPath}, FilesToReturn={FindData.FilesToReturn}", True, True)

      If Not ListsStorageType(FindData.StorageType) Then
        m_LastError = APIErrors.ERROR_NOT_SUPPORTED
        Exit Try
      End If

      Dim SearchPath As String = FindData.SearchPath.FullPath
      If FindData.IsFTPPath OrElse FindData.SearchPath.IsFTP Then
        Dim Ftp As MELRADEXFtp = MELRADEXFtp.GetFTPConnection(FindData.FtpProperties)
        Try
          ' The whole FTP listing is fetched in one call and queued. The connection is released in
          ' Finally, even when GetListing throws.
          m_FindFtpEntries = New Queue(Of MELRADEXFindDataMember)(Ftp.GetListing(SearchPath, JobState))
        Finally
          MELRADEXFtp.ReleaseFTPConnection(Ftp)
        End Try
        ' An empty FTP listing is reported as ERROR_FILE_NOT_FOUND. m_FindHandle stays Nothing, so
        ' NextFindEntry reads only the queue for this listing.
        If m_FindFtpEntries.Count = 0 Then
          m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
          Exit Try
        End If
      Else
        Dim Win32Data As New WIN32_FIND_DATA
        ' Keeps the folder part, including its trailing backslash. For example, "C:\Data\*.txt"
        ' gives "C:\Data\". A path with no backslash gives "" because LastIndexOf returns -1. It
        ' must be set before ToFindDataMember, which builds each entry's security path from it.
        m_FindFolder = SearchPath.Substring(0, SearchPath.LastIndexOf("\"c) + 1)
        m_FindHandle = WinAPIs.FindFirstFile(FindData.SearchPath.InternalPath(False), Win32Data)
        If m_FindHandle.IsInvalid Then
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          ' An invalid handle is disposed and cleared, so later FindNextFile calls find no handle
          ' and end the listing at once.
          m_FindHandle.Dispose()
          m_FindHandle = Nothing
          Exit Try
        End If
        ' The first result is parked as pending, so FillFindSet hands it out first through
        ' NextFindEntry, subject to the same dot and size checks as later entries.
        m_FindPending = ToFindDataMember(Win32Data, FindData)
      End If

      Success = FillFindSet(FindData, FileSet, MaxMessageSize, FoundLastMember)

    Catch ex As Exception
      ' Once the item is disposed, exceptions are swallowed. Success stays False, and ErrorCode
      ' still receives m_LastError.
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      ' Runs on every path, so FindData.ErrorCode always mirrors m_LastError, which is
      ' ERROR_SUCCESS when the set was filled.
      FindData.ErrorCode = CInt(m_LastError)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>Hands back the next set of the listing that FindFirstFile started (appended to FileSet when asked).</summary>
  Public Function FindNextFile(ByVal FindData As MELRADEXFindData, ByVal FileSet As Queue(Of MELRADEXFindDataMember),
                               ByVal MaxMessageSize As Integer, ByRef FoundLastMember As Boolean,
                               Optional ByVal AppendToFileSet As Boolean = False) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    FoundLastMember = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FindNextFile")
      m_LastError = APIErrors.ERROR_SUCCESS
      ' With AppendToFileSet, earlier entries stay in FileSet. The size and count limits still
      ' start from zero, because they count only the entries that this call adds.
      If Not AppendToFileSet Then FileSet.Clear()
      ' Without a prior FindFirstFile there is no pending entry, queue or handle. The call then
      ' returns True with an empty set and FoundLastMember set.
      Success = FillFindSet(FindData, FileSet, MaxMessageSize, FoundLastMember)

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      FindData.ErrorCode = CInt(m_LastError)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>Ends the listing.</summary>
  Public Function FindClose(ByVal FindData As MELRADEXFindData) As Boolean
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FindClose")
      CloseFind()
      FindData.ErrorCode = 0
      Return True
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Function

  ''' <summary>Describes the one file or folder that FindData.SearchPath names, in FindDataMembers(0).</summary>
  Public Function GetFindData(ByVal FindData As MELRADEXFindData) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFindData")
      m_LastError = APIErrors.ERROR_SUCCESS
      ' Cleared first, so any failure leaves FindDataMembers as Nothing rather than a stale
      ' result.
      FindData.FindDataMembers = Nothing

      If FindData.IsFTPPath OrElse FindData.SearchPath.IsFTP Then
        Dim Ftp As MELRADEXFtp = MELRADEXFtp.GetFTPConnection(FindData.FtpProperties)
        Try
          Dim Entries As List(Of MELRADEXFindDataMember) = Ftp.GetListing(FindData.SearchPath.FullPath, JobState)
          If Entries.Count = 0 Then
            m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
          Else
            ' Only the listing's first entry is returned, however many the FTP listing has.
            FindData.FindDataMembers = {Entries(0)}
            Success = True
          End If
        Finally
          MELRADEXFtp.ReleaseFTPConnection(Ftp)
        End Try
        Exit Try
      End If

      Dim Win32Data As New WIN32_FIND_DATA
      ' The Using block closes the search handle as soon as the first result is read. Exit Try
      ' inside it still disposes the handle.
      Using Handle As MELRADEXSafeFindHandle = WinAPIs.FindFirstFile(FindData.SearchPath.InternalPath(False), Win32Data)
        If Handle.IsInvalid Then
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          Exit Try
        End If
      End Using
      Dim SearchPath As String = FindData.SearchPath.FullPath
      ' Set before ToFindDataMember, because that method builds the security path from this
      ' folder.
      m_FindFolder = SearchPath.Substring(0, SearchPath.LastIndexOf("\"c) + 1)
      FindData.FindDataMembers = {ToFindDataMember(Win32Data, FindData)}
      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      FindData.ErrorCode = CInt(m_LastError)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>
  ''' Adds entries to FileSet until the next would pass MaxMessageSize (that one is kept for the
  ''' next set) or FilesToReturn is reached. "." and ".." are left out. At the end of the listing
  ''' FoundLastMember is set.
  ''' </summary>
  Private Function FillFindSet(ByVal FindData As MELRADEXFindData, ByVal FileSet As Queue(Of MELRADEXFindDataMember),
                               ByVal MaxMessageSize As Integer, ByRef FoundLastMember As Boolean) As Boolean
    Dim BytesUsed As Integer = 0
    Dim Added As Integer = 0

    Do
      Dim Entry As MELRADEXFindDataMember = NextFindEntry(FindData)
      If Entry Is Nothing Then
        ' On an error the function returns False, but the entries already enqueued stay in
        ' FileSet.
        If m_LastError <> APIErrors.ERROR_SUCCESS Then Return False
        FoundLastMember = True
        Exit Do
      End If
      ' Dot entries are skipped before any size is measured, so they never count toward
      ' MaxMessageSize or FilesToReturn.
      If Entry.FileName = "." OrElse Entry.FileName = ".." Then Continue Do

      Dim EntrySize As Integer = FindMemberSize(Entry)
      ' The Added > 0 test makes every set take at least one entry, even one larger than
      ' MaxMessageSize. For example, with a limit of 1000 and entries of 400 bytes each, two are
      ' added (800 bytes). The third would reach 1200, so it is parked as pending for the next
      ' call. FilesToReturn = 2 would stop the set at the same point.
      If Added > 0 AndAlso (BytesUsed + EntrySize > MaxMessageSize OrElse (FindData.FilesToReturn > 0 AndAlso Added >= FindData.FilesToReturn)) Then
        m_FindPending = Entry
        Exit Do
      End If
      FileSet.Enqueue(Entry)
      BytesUsed += EntrySize
      Added += 1
    Loop

    If Not ListsStorageType(FindData.StorageType) Then FindData.FindDataMembers = FileSet.ToArray()
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Entries={FileSet.Count:n0}, Bytes={BytesUsed:n0} of {MaxMessageSize:n0}, FoundLastMember={FoundLastMember}", True, True)
    Return True
  End Function

  ''' <summary>The next entry of the listing; Nothing at its end (m_LastError stays 0) or on an error.</summary>
  Private Function NextFindEntry(ByVal FindData As MELRADEXFindData) As MELRADEXFindDataMember
    ' A parked entry is always served before the FTP queue or the Windows handle is read.
    If m_FindPending IsNot Nothing Then
      Dim Pending As MELRADEXFindDataMember = m_FindPending
      m_FindPending = Nothing
      Return Pending
    End If
    If m_FindFtpEntries IsNot Nothing Then
      ' An FTP listing ends when its queue is empty; the search handle is never consulted for it.
      Return If(m_FindFtpEntries.Count > 0, m_FindFtpEntries.Dequeue(), Nothing)
    End If
    If m_FindHandle Is Nothing OrElse m_FindEnded Then Return Nothing

    Dim Win32Data As New WIN32_FIND_DATA
    If Not WinAPIs.FindNextFile(m_FindHandle, Win32Data) Then
      Dim Err As APIErrors = CType(Marshal.GetLastWin32Error(), APIErrors)
      ' m_FindEnded stops any further FindNextFile calls on this handle until CloseFind resets it.
      m_FindEnded = True
      ' ERROR_NO_MORE_FILES and ERROR_FILE_NOT_FOUND mark a normal end, so m_LastError stays
      ' ERROR_SUCCESS and FillFindSet sets FoundLastMember. Any other error is kept, and
      ' FillFindSet returns False.
      If Err <> APIErrors.ERROR_NO_MORE_FILES AndAlso Err <> APIErrors.ERROR_FILE_NOT_FOUND Then m_LastError = Err
      Return Nothing
    End If
    Return ToFindDataMember(Win32Data, FindData)
  End Function

  ''' <summary>An entry of a local listing, with its security when the listing asks for it.</summary>
  Private Function ToFindDataMember(ByVal Win32Data As WIN32_FIND_DATA, ByVal FindData As MELRADEXFindData) As MELRADEXFindDataMember
    ' The size joins the two 32-bit halves. For example, high 1 and low 5 give 4294967296 + 5 =
    ' 4294967301.
    Dim Member As New MELRADEXFindDataMember With {
      .FileName = Win32Data.cFileName,
      .FileSize = (CLng(Win32Data.nFileSizeHigh) << 32) Or Win32Data.nFileSizeLow,
      .ftLastWriteTime = FileTimeToLong(Win32Data.ftLastWriteTime),
      .ftLastAccessTime = FileTimeToLong(Win32Data.ftLastAccessTime),
      .dwFileAttributes = CInt(Win32Data.dwFileAttributes)}
    ' The Windows FILETIME values are turned into UTC DateTimes. The write and access times reuse
    ' the longs already stored on the member.
    Member.Created = DateTime.FromFileTimeUtc(FileTimeToLong(Win32Data.ftCreationTime))
    Member.Modified = DateTime.FromFileTimeUtc(Member.ftLastWriteTime)
    Member.Accessed = DateTime.FromFileTimeUtc(Member.ftLastAccessTime)

    ' Security is fetched only when the listing asks for it, and never for the "." and ".."
    ' entries.
    If FindData.SecurityToReturn <> 0 AndAlso Member.FileName <> "." AndAlso Member.FileName <> ".." Then
      Dim IsFolder As Boolean = (Member.FileIOAttributes And IO.FileAttributes.Directory) <> 0
      Dim Descriptor As New MELRADEXSecurityDescriptor With {
        .FilePath = New MELRADEXPathInfo(m_FindFolder & Member.FileName),
        .SecInfo = CInt(FindData.SecurityToReturn),
        .NetType = FindData.NetType,
        .Flags = MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SkipTraceLogging}
      ' The descriptor bytes are copied only when the call succeeds and returns a descriptor.
      ' SecurityError is recorded either way.
      If GetSecurityDescriptor(Descriptor, IsFolder, False) AndAlso Descriptor.SecurityDescriptor IsNot Nothing Then
        ' The array is sized to the descriptor's BinaryLength, so GetBinaryForm fills it exactly
        ' from offset 0.
        Member.Security = New Byte(Descriptor.SecurityDescriptor.BinaryLength - 1) {}
        Descriptor.SecurityDescriptor.GetBinaryForm(Member.Security, 0)
      End If
      Member.SecurityError = Descriptor.ErrorCode
    End If
    Return Member
  End Function

  ''' <summary>
  ''' Measures an entry by serializing it with the shared DataContractSerializer. That serialized
  ''' length is what FillFindSet weighs against MaxMessageSize.
  ''' </summary>
  Private Shared Function FindMemberSize(ByVal Member As MELRADEXFindDataMember) As Integer
    Using Buffer As New IO.MemoryStream()
      s_FindMemberSerializer.WriteObject(Buffer, Member)
      Return CInt(Buffer.Length)
    End Using
  End Function

  ''' <summary>
  ''' Resets all listing state except m_FindFolder and m_LastError. It is called before a new
  ''' search, by FindClose and by Dispose.
  ''' </summary>
  Private Sub CloseFind()
    If m_FindHandle IsNot Nothing Then
      m_FindHandle.Dispose()
      m_FindHandle = Nothing
    End If
    m_FindPending = Nothing
    m_FindFtpEntries = Nothing
    m_FindEnded = False
  End Sub

End Class

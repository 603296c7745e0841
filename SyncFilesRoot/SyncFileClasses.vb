' Holds in-memory records for file synchronization: a per-file metadata snapshot, lists of those
' snapshots grouped by root path id, groups of those lists under one file name with its database
' action row, a pairing of one action row with a single entry and its archive versions, and a
' reusable per-file history record. The ToString methods nest, so dumping a name group writes each
' root group, and each root group writes every entry's multi-line text. Dates default to
' SPIBase.DBDateZero rather than DateTime.MinValue, so unset dates compare against that sentinel.
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib

Namespace SyncFilesRoot
''' <summary>
''' Snapshot of one file's attributes, dates, size and planned sync actions under one root; the
''' Orig* properties sit beside the current values so both can be shown together.
''' </summary>
Friend Class FileCacheEntry
    Property FileName As String
    Property ModificationDate As DateTime = SPIBase.DBDateZero
    ''' <summary>
    ''' Returns the later of ModificationDate and CreateDate, e.g. modified 10:00 and created 12:00
    ''' (a copied file) gives 12:00; on a tie CreateDate is returned, which is the same value.
    ''' </summary>
    ReadOnly Property EventDate As Date
        Get
            If ModificationDate > CreateDate Then
                Return ModificationDate
            Else
                Return CreateDate
            End If
        End Get
    End Property
    Property OrigModDate As DateTime = SPIBase.DBDateZero
    Property CreateDate As DateTime = SPIBase.DBDateZero
    Property AccessDate As DateTime = SPIBase.DBDateZero
    Property FileSize As Long
    Property EntryCreateTime As DateTime = SPIBase.DBDateZero
    Property RootPathId As Guid
    Property Attr As WinAPIs.FileAttributes
    ''' <summary>True for a folder entry (its attributes carry the directory bit).</summary>
    ReadOnly Property Directory As Boolean
        Get
            ' Tests only the directory bit, so an entry whose attributes are Directory plus Hidden
            ' still counts as a folder.
            Return (Attr And WinAPIs.FileAttributes.Directory) <> 0
        End Get
    End Property
    Property OrigAttr As WinAPIs.FileAttributes
    Property ActnFlags As FileTaskRequest.FileActionsFlags
    Property HistFlags As ActionPath.FileHistoryFlags
    Property ArchVersion As Integer
    Property ArchiveType As SPIEnums.ArchInternalTypes
    Property RuleNumber As Short
    Property NextRelDate As DateTime = SPIBase.DBDateZero

    Property FileAction As SureSyncEnums.SyncActions
    Property DirAction As SureSyncEnums.SyncActions
    Property OrigDirAction As SureSyncEnums.SyncActions
    Property OrigFileAction As SureSyncEnums.SyncActions

    Property FileHistoryRow As SyncSQLDBLib.FileHistory
    Property SecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor

    Public Overrides Function ToString() As String
        Const cCRLF As String = vbCrLf
        Dim sb As New System.Text.StringBuilder(2048)
        With sb
            .AppendFormat("FileCacheEntry FileName={0}", FileName)
            ' HistoricalFileName is read from Globals rather than from this entry, so every
            ' entry's dump prints the same value.
            .AppendFormat(", HistoricalFileName={0}", Globals.HistoricalFileName)
            .AppendFormat(", Attr={0}", Attr.ToString)
            .AppendFormat(", OrigAttr={0}", OrigAttr.ToString)

            .Append(cCRLF)
            ' The dates appear twice in the dump: here with fixed formats (modification dates to
            ' milliseconds, creation to seconds), and again below in the current culture's default
            ' format.
            sb.AppendFormat("    AlterDate={0:yyyy-MM-dd HH:mm:ss.fff}", ModificationDate)
            sb.AppendFormat(", CreateDate={0:yyyy-MM-dd HH:mm:ss}", CreateDate)
            sb.AppendFormat(", OrigModDate={0:yyyy-MM-dd HH:mm:ss.fff}", OrigModDate)

            .Append(cCRLF)
            .AppendFormat("    ActnFlags={0}", ActnFlags.ToString)
            .AppendFormat(", ArchiveType={0}", ArchiveType.ToString)
            .AppendFormat(", ArchVersion={0}", ArchVersion)
            .AppendFormat(", AccessDate={0}", AccessDate)
            .AppendFormat(", AlterDate={0}", ModificationDate)
            .AppendFormat(", CreateDate={0}", CreateDate)
            .AppendFormat(", OrigModDate={0}", OrigModDate)

            .Append(cCRLF)
            .AppendFormat("    DirAction={0}", DirAction.ToString)
            .AppendFormat(", FileAction={0}", FileAction.ToString)
            .AppendFormat(", EntryCreateTime={0:yyyy-MM-dd HH:mm:ss}", EntryCreateTime)
            ' Only the presence of the history row is reported, not its contents, which keeps the
            ' dump short.
            .AppendFormat(", FileHistoryRow={0}", If(FileHistoryRow Is Nothing, "(Nothing)", "(Present)"))

            .Append(cCRLF)
            .AppendFormat("    FileSize={0:n0}", FileSize)
            .AppendFormat(", HistFlags={0}", HistFlags.ToString)
            .AppendFormat(", IdxRoot={0}", RootPathId)
            .AppendFormat(", NextRelDate={0:yyyy-MM-dd HH:mm:ss}", NextRelDate)
            .AppendFormat(", OrigDirAction={0}", OrigDirAction.ToString)
            .AppendFormat(", OrigFileAction={0}", OrigFileAction.ToString)

            .Append(cCRLF)
            .AppendFormat("    RuleNumber={0}", RuleNumber)
            .AppendFormat(", SecurityDescriptor={0}", If(SecurityDescriptor Is Nothing, "(Nothing)", "(Present)"))


        End With
        Return sb.ToString
    End Function

End Class

''' <summary>
''' Pairs one database FileAction row with a single cache entry. ArchiveVersions starts as an empty
''' list, so callers can add to it without a null check.
''' </summary>
Friend Class CacheEntryForRoot

    Property FileActionsRow As SyncSQLDBLib.FileAction
    Property FileCacheEntry As FileCacheEntry
    Property ArchiveVersions As New List(Of FileCacheEntry)

End Class

''' <summary>
''' Groups, under one file name, the database FileAction row and one FileCacheForRoot per root path.
''' </summary>
Friend Class FileCacheForName
    Property FileName As String
    ReadOnly Property FileNameUpper() As String
        Get
            ' Computed on every read with the invariant culture, so names compare the same way
            ' whatever the machine's locale; it throws if FileName is Nothing.
            Return FileName.ToUpperInvariant
        End Get
    End Property
    Property FileActionsRow As SyncSQLDBLib.FileAction
    Property CacheByRoot As New List(Of FileCacheForRoot)

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        With sb
            .AppendFormat("FileCacheForName FileNameUpper={0}", FileNameUpper)
            ' The action row may be absent, so its id fields are printed only when it exists.
            If FileActionsRow Is Nothing Then
                .Append(",FileActionsRow=(Nothing)")
            Else
                ' ParentFileId is nullable, so a row without a parent prints "(nothing)" instead
                ' of an empty value.
                If FileActionsRow.ParentFileId.HasValue Then
                    .AppendFormat(", ParentFileId={0}", FileActionsRow.ParentFileId)
                Else
                    .Append(", ParentFileId=(nothing)")
                End If
                .AppendFormat(", FileId={0:n0}", FileActionsRow.FileId)
            End If
            ' Each root group starts on a new line and writes all of its entries in turn, so one
            ' call dumps the whole tree under this name.
            For Each cacheEnt In CacheByRoot
                .Append(Environment.NewLine)
                .Append(cacheEnt.ToString)
            Next

        End With
        Return sb.ToString
    End Function

End Class

''' <summary>
''' Collects, for one root path id, the cache entries seen under that root; the list starts empty.
''' </summary>
Friend Class FileCacheForRoot
    Property RootPathId As Guid
    Property FileCacheEntries As New List(Of FileCacheEntry)

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        With sb
            .AppendFormat("FileCacheForRoot RootPathId={0}", RootPathId)
            .AppendFormat(", FileCacheEntries.Count={0:n0}", FileCacheEntries.Count)

            For Each cacheEnt In FileCacheEntries
                .Append(Environment.NewLine)
                .Append(cacheEnt.ToString)
            Next

        End With
        Return sb.ToString
    End Function

End Class

''' <summary>
''' Mutable per-file history state: error counts, archive version numbers, security-write switches,
''' and the same date, attribute and action fields as a cache entry.
''' </summary>
Friend Class FileHist
    Property Differ As FileDifferences
    Property ErrorCount As Integer
    Property OpenErrorCount As Integer
    Property ArchiveSelVer As Integer
    Property ArchiveFileVer As Integer
    Property ArchiveType As SPIEnums.ArchInternalTypes
    Property WriteSecurity As Boolean
    Property WriteSecurityAfter As Boolean
    Property AccessDate As DateTime = SPIBase.DBDateZero
    Property FileHistoryRow As SyncSQLDBLib.FileHistory
    Property EntryCreateTime As DateTime = SPIBase.DBDateZero
    Property FileName As String

    ''' <summary>
    ''' FileAction and DirAction start as Unknown, while OrigFileAction and OrigDirAction start at
    ''' their enum's zero value.
    ''' </summary>
    Property FileAction As SureSyncEnums.SyncActions = SureSyncEnums.SyncActions.Unknown
    Property DirAction As SureSyncEnums.SyncActions = SureSyncEnums.SyncActions.Unknown

    Property ModificationDate As DateTime = SPIBase.DBDateZero
    Property CreateDate As DateTime = SPIBase.DBDateZero
    Property FileSize As Long
    Property Attr As WinAPIs.FileAttributes
    Property OrigModDate As DateTime = SPIBase.DBDateZero
    Property OrigAttr As WinAPIs.FileAttributes
    Property OrigFileAction As SureSyncEnums.SyncActions
    Property OrigDirAction As SureSyncEnums.SyncActions
    Property Flags As ActionPath.FileHistoryFlags
    Property NextRelDate As DateTime = SPIBase.DBDateZero

    Property SecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor
    ''' <summary>
    ''' Resets every property so one instance can be reused for the next file. It sets
    ''' OrigFileAction to NoAction and OrigDirAction to NoDirAction rather than to Unknown, and
    ''' FileName to an empty string rather than Nothing, so a cleared instance differs from a newly
    ''' built one in those fields.
    ''' </summary>
    Sub Clear()
        AccessDate = SPIBase.DBDateZero
        ModificationDate = SPIBase.DBDateZero
        ArchiveFileVer = 0
        ArchiveSelVer = 0
        ArchiveType = SPIEnums.ArchInternalTypes.None
        Attr = 0
        CreateDate = SPIBase.DBDateZero
        Differ = FileDifferences.None
        DirAction = SureSyncEnums.SyncActions.Unknown
        EntryCreateTime = SPIBase.DBDateZero
        ErrorCount = 0
        FileAction = SureSyncEnums.SyncActions.Unknown
        FileHistoryRow = Nothing
        FileName = ""
        FileSize = 0L
        Flags = ActionPath.FileHistoryFlags.None
        NextRelDate = SPIBase.DBDateZero
        OpenErrorCount = 0
        OrigAttr = 0
        OrigModDate = SPIBase.DBDateZero
        OrigDirAction = SureSyncEnums.SyncActions.NoDirAction
        OrigFileAction = SureSyncEnums.SyncActions.NoAction
        SecurityDescriptor = Nothing
        WriteSecurity = False
        WriteSecurityAfter = False
    End Sub
End Class

End Namespace

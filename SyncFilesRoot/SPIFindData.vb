' Holds one file's find-data record and exposes its name, size, attributes and three timestamps as
' properties. Attach loads a record and normalises its times into the SPICommon range, optionally
' shifting them by the local time-zone offset. The raw ft* setters validate through
' cSPI.ValidFileTime instead. Clear, which New runs, puts the record into a known empty state.
' Duplicate builds a second instance by sending this record back through Attach.
Option Explicit On

Imports SPICommonLib

Namespace SyncFilesRoot
Friend Class SPIFindData

    Private Const ModuleName As String = "SPIFindData"

    ' SPIAgentItem
    Private FileData As SPIAgentSetLib.SPIAgentItem.SPI_FIND_DATA_MEMBER

#Region "Initialization and Disposal"

    Friend Sub Clear()
        ' Attribute fields get -1 (all bits set) rather than 0, while the times and sizes are
        ' zeroed, so a new instance reads as 1601-01-01 UTC and size 0.
        FileData.dwFileAttributes = -1
        FileData.dwExtAttributes = -1
        FileData.ftCreationTime = 0
        FileData.ftLastAccessTime = 0
        FileData.ftLastWriteTime = 0
        FileData.nFileSizeHigh = 0
        FileData.nFileSizeLow = 0
        FileData.cFileName = String.Empty
        FileData.cAlternateFileName = String.Empty
    End Sub

    ''' <summary>
    ''' ConvertToUTC and FixZone are alternatives: when ConvertToUTC is True the sub exits after
    ''' converting, so FixZone is ignored.
    ''' </summary>
    Friend Sub Attach(ByRef NewFindData As SPIAgentSetLib.SPIAgentItem.SPI_FIND_DATA_MEMBER, _
                      Optional ByRef ConvertToUTC As Boolean = False, _
                      Optional ByVal FixZone As Boolean = False)
        Try
            ' Update values
            FileData = NewFindData

            ' Check possible invalid values
            If FileData.ftLastWriteTime = 0 Then Exit Sub
            ' A record with a zero write time or an empty name is stored unchanged, with no range
            ' checks. A Nothing name throws here, and the Catch logs it and rethrows.
            If FileData.cFileName.Length = 0 Then Exit Sub
            ' If LastWrite is invalid, use CreatedDate
            If FileData.ftLastWriteTime < SPICommon.MinFileTime Then
                ' The creation time becomes the write-time fallback only when the write time is
                ' below the minimum. That creation time may itself still be out of range until the
                ' checks below run.
                FileData.ftLastWriteTime = FileData.ftCreationTime
            End If
            ' if any time is OutBound
            If FileData.ftLastWriteTime < SPICommon.MinFileTime OrElse FileData.ftLastWriteTime > SPICommon.MaxFileTime Then
                ' Out-of-range values are clamped to MinFileTime in both directions, so a time
                ' above MaxFileTime also drops to the minimum.
                FileData.ftLastWriteTime = SPICommon.MinFileTime
            End If
            If FileData.ftCreationTime < SPICommon.MinFileTime OrElse FileData.ftCreationTime > SPICommon.MaxFileTime Then
                FileData.ftCreationTime = SPICommon.MinFileTime
            End If
            If FileData.ftLastAccessTime < SPICommon.MinFileTime OrElse FileData.ftLastAccessTime > SPICommon.MaxFileTime Then
                FileData.ftLastAccessTime = SPICommon.MinFileTime
            End If

            ' Convert to UTC
            If ConvertToUTC Then
                ' The stored value is read as a UTC clock reading, relabelled as local, and then
                ' converted back with local-to-UTC rules. At an offset of +2h, a reading of 12:00
                ' becomes 10:00.
                FileData.ftLastWriteTime = Date.SpecifyKind(Date.FromFileTimeUtc(FileData.ftLastWriteTime), DateTimeKind.Local).ToFileTime()
                FileData.ftCreationTime = Date.SpecifyKind(Date.FromFileTimeUtc(FileData.ftCreationTime), DateTimeKind.Local).ToFileTime()
                FileData.ftLastAccessTime = Date.SpecifyKind(Date.FromFileTimeUtc(FileData.ftLastAccessTime), DateTimeKind.Local).ToFileTime()
                Exit Sub

            End If
            If FixZone Then
                ' FILETIME units and TimeSpan ticks are both 100 ns, so the offset subtracts
                ' directly. At +1h, 36,000,000,000 is removed from each time. The offset is taken
                ' for the current moment, not for each timestamp's own date.
                FileData.ftLastWriteTime -= System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
                FileData.ftCreationTime -= System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
                FileData.ftLastAccessTime -= System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
            End If
        Catch myException As Exception
            SPI_AssertErrAttach(myException)
            Throw
        End Try
    End Sub

#End Region

#Region "eXtended Properties Interface"
    Public Property FileName() As String
        Get
            ' Trailing spaces are trimmed on read only. The stored name keeps them.
            FileName = RTrim(FileData.cFileName)
        End Get
        Set(ByVal Value As String)
            FileData.cFileName = Value
        End Set
    End Property
    Public ReadOnly Property AlternateName() As String
        Get
            AlternateName = FileData.cAlternateFileName
        End Get
    End Property
    Public Property FileSize() As Long
        Get
            ' The 64-bit size is built from the separate high and low fields by the SPICommon
            ' helper. The setter splits it back the same way.
            FileSize = SPICommon.SPI_IntegersToLong(FileData.nFileSizeHigh, FileData.nFileSizeLow)
        End Get
        Set(ByVal Value As Long)
            SPICommon.SPI_LongToIntegers(FileData.nFileSizeHigh, FileData.nFileSizeLow, Value)
        End Set
    End Property
    Public Property Attributes() As WindowsAPIs.FileAttributes
        Get
            Attributes = FileData.dwFileAttributes
        End Get
        Set(ByVal Value As WindowsAPIs.FileAttributes)
            FileData.dwFileAttributes = Value
        End Set
    End Property
    Public Property ExtendedAttributes() As Integer
        Get
            ExtendedAttributes = FileData.dwExtAttributes
        End Get
        Set(ByVal Value As Integer)
            FileData.dwExtAttributes = Value
        End Set
    End Property
    Public ReadOnly Property Modified() As System.DateTime
        Get
            ' FILETIME always UTC
            Modified = System.DateTime.FromFileTimeUtc(FileData.ftLastWriteTime)
        End Get
    End Property
    Public ReadOnly Property Created() As System.DateTime
        Get
            ' FILETIME always UTC
            Return System.DateTime.FromFileTimeUtc(FileData.ftCreationTime)
        End Get
    End Property
    Public ReadOnly Property Accessed() As System.DateTime
        Get
            ' FILETIME always UTC
            Accessed = System.DateTime.FromFileTimeUtc(FileData.ftLastAccessTime)
        End Get
    End Property

    Public Property ftModified() As Long
        Get
            ftModified = FileData.ftLastWriteTime
        End Get
        Set(ByVal Value As Long)
            Dim ForcedInvalid As Boolean
            ' ValidFileTime returns the value to store and sets ForcedInvalid when it had to
            ' replace the input. The log line records the original input.
            FileData.ftLastWriteTime = cSPI.ValidFileTime(Value, ForcedInvalid)
            If ForcedInvalid Then
                cSPI.cSPILog.InsertMsg(String.Format("Invalid modification date of {0} forced valid. ", Value), True)
            End If
        End Set
    End Property
    Public Property ftCreated() As Long
        Get
            ftCreated = FileData.ftCreationTime
        End Get
        Set(ByVal Value As Long)
            Dim ForcedInvalid As Boolean
            FileData.ftCreationTime = cSPI.ValidFileTime(Value, ForcedInvalid)
            If ForcedInvalid Then
                cSPI.cSPILog.InsertMsg(String.Format("Invalid creation date of {0} forced valid. ", Value), True)
            End If
        End Set
    End Property
    Public Property ftAccessed() As Long
        Get
            ftAccessed = FileData.ftLastAccessTime
        End Get
        Set(ByVal Value As Long)
            Dim ForcedInvalid As Boolean
            FileData.ftLastAccessTime = cSPI.ValidFileTime(Value, ForcedInvalid)
            If ForcedInvalid Then
                cSPI.cSPILog.InsertMsg(String.Format("Invalid last access date of {0} forced valid. ", Value), True)
            End If
        End Set
    End Property

    Public Function Duplicate() As SPIFindData
        Dim SPIFind As SPIFindData
        SPIFind = New SPIFindData
        ' The copy passes through Attach with both flags False, so no zone shift is applied, but
        ' the range checks run again on the copy.
        SPIFind.Attach(FileData)
        Return SPIFind
    End Function
#End Region

    Public Sub New()
        Me.Clear()
    End Sub


End Class
End Namespace

' Holds the status values that a status window binds to, and raises PropertyChanged only when a
' value actually changes, so bound controls refresh. Most properties are a backing field plus a
' setter that compares the new value with the old one before notifying. Several setters also
' announce derived read-only properties, such as the formatted byte totals, tag visibility,
' background brushes and tooltips, whose getters compute their result from the fields. The two
' action arrays, PendingActions and FileActionStatuses, are replaced under the shared lock
' m_LockLists, because the byte-total getters walk FileActionStatuses while another caller may
' swap it. Incoming message text is split on an offline-paths marker into Messages and
' OfflineMsgs, and OfflineMsgs in turn drives OfflineMsgsVisibility.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports DorleTra
Imports PelneVex
Imports System.Windows
Imports System.Windows.Media
Imports SPIFileIOShared
Imports System.Text
Imports DorleTra.SPICommon
Imports SyncDBLib

Public Class FormDataSource
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Lock shared by the PendingActions and FileActionStatuses setters and by the two formatted
    ''' byte-total getters; it keeps an array from being replaced while another caller sums or walks
    ''' it.
    ''' </summary>
    Private m_LockLists As New Object
    ''' <summary>
    ''' An observable collection, so bound lists see items being added without any PropertyChanged;
    ''' the constructor seeds it with one entry, SPI_Msg(6482).
    ''' </summary>
    Public Property EndpointClients() As New ObservableCollection(Of String)
    Public Property EndpointClientVisibility() As Visibility
        Get
            Return _EndpointClientVisibility
        End Get
        Set(value As Visibility)
            ' Comparing before assigning means repeated writes of the same value raise no event;
            ' every setter in this class follows this rule.
            If value <> _EndpointClientVisibility Then
                _EndpointClientVisibility = value
                OnPropertyChanged("EndpointClientVisibility")
            End If
        End Set
    End Property
    Public Property AlertsButtonVisibility() As Visibility
        Get
            Return _AlertsButtonVisibility
        End Get
        Set(value As Visibility)
            If value <> _AlertsButtonVisibility Then
                _AlertsButtonVisibility = value
                OnPropertyChanged("AlertsButtonVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For String properties, the VB &lt;&gt; operator treats Nothing and "" as equal, so switching
    ''' between them raises no notification.
    ''' </summary>
    Public Property ServerName() As String
        Get
            ServerName = _ServerName
        End Get
        Set(value As String)
            ' Compares against the property getter, which returns the same _ServerName field that
            ' the other setters compare against directly.
            If value <> ServerName Then
                _ServerName = value
                OnPropertyChanged("ServerName")
            End If
        End Set
    End Property
    Public Property JobTypeName() As String
        Get
            JobTypeName = _JobTypeName
        End Get
        Set(value As String)
            If value <> _JobTypeName Then
                _JobTypeName = value
                OnPropertyChanged("JobTypeName")
            End If
        End Set
    End Property
    Public Property JobPackageLine() As String
        Get
            JobPackageLine = _JobPackageLine
        End Get
        Set(value As String)
            If value <> _JobPackageLine Then
                _JobPackageLine = value
                OnPropertyChanged("JobPackageLine")
            End If
        End Set
    End Property
    Public Property ScanFolderName() As String
        Get
            ScanFolderName = _ScanFolderName
        End Get
        Set(value As String)
            ' Both names are raised because ScanFolderNameTagVisibility is computed from
            ' _ScanFolderName and has no setter that could announce itself.
            If value <> _ScanFolderName Then
                _ScanFolderName = value
                OnPropertyChanged("ScanFolderName")
                OnPropertyChanged("ScanFolderNameTagVisibility")
            End If
        End Set
    End Property
    Public ReadOnly Property ScanFolderNameTagVisibility() As Visibility
        Get
            ' Len of Nothing is 0, so an unset folder name hides the tag; Hidden keeps the
            ' element's layout space, unlike Collapsed.
            If Len(_ScanFolderName) > 0 Then
                ScanFolderNameTagVisibility = Visibility.Visible
            Else
                ScanFolderNameTagVisibility = Visibility.Hidden
            End If
        End Get
    End Property

    Public Property Messages() As String
        Get
            Messages = _Messages
        End Get
        Set(value As String)
            ' A null value is turned into "" so that IndexOf and Substring below cannot throw.
            If value Is Nothing Then value = ""
            ' Splits the incoming text at the offline marker: the head stays in Messages and the
            ' tail goes to OfflineMsgs. Example: "Copying Offline paths: X" leaves Messages as
            ' "Copying ", and OfflineMsgs receives the text that starts Len(SPI_Msg(6153))
            ' characters past the marker's position.
            Dim iOff As Integer = value.IndexOf("Offline paths: ")
            ' OfflineMsgs is written on every call, before the equality check below, so it can
            ' change even when the remaining Messages text is unchanged.
            If iOff >= 0 Then
                OfflineMsgs = value.Substring(iOff + Len(SPI_Msg(6153)))
                ' A marker at position 0 leaves no ordinary message text, so Messages becomes
                ' empty.
                If iOff = 0 Then
                    value = ""
                Else
                    value = value.Substring(0, iOff)
                End If
            Else
                ' No marker means any earlier offline text is cleared, and the OfflineMsgs setter
                ' then collapses its panel.
                OfflineMsgs = ""
            End If

            If value <> _Messages Then
                _Messages = value
                OnPropertyChanged("Messages")
            End If
        End Set
    End Property
    Public Property OfflineMsgs() As String
        Get
            OfflineMsgs = _OfflineMsgs
        End Get
        Set(value As String)
            If value <> _OfflineMsgs Then
                _OfflineMsgs = value
                OnPropertyChanged("OfflineMsgs")
                ' Visibility follows the text: empty or Nothing collapses the offline area, and
                ' anything else shows it; callers normally do not need to set
                ' OfflineMsgsVisibility directly.
                If Len(_OfflineMsgs) = 0 Then
                    OfflineMsgsVisibility = Visibility.Collapsed
                Else
                    OfflineMsgsVisibility = Visibility.Visible
                End If
            End If
        End Set
    End Property
    Public Property OfflineMsgsVisibility() As Visibility
        Get
            Return _OfflineMsgsVisibility
        End Get
        Set(value As Visibility)
            If value <> _OfflineMsgsVisibility Then
                _OfflineMsgsVisibility = value
                OnPropertyChanged("OfflineMsgsVisibility")
            End If
        End Set
    End Property
    Public Property BytesTransmitted() As Long
        Get
            BytesTransmitted = _BytesTransmitted
        End Get
        Set(value As Long)
            ' Only BytesTransmittedFormatted is announced, because bindings display that formatted
            ' total rather than the raw field.
            If value <> _BytesTransmitted Then
                _BytesTransmitted = value
                OnPropertyChanged("BytesTransmittedFormatted")
            End If
        End Set
    End Property
    Public ReadOnly Property BytesTransmittedFormatted() As String
        Get
            ' The total is this field plus the BytesTransmitted of each entry in
            ' FileActionStatuses, summed under m_LockLists. Example: field 1000 and two entries
            ' with 200 and 300 give 1500, which is passed to cSPI.MELRADEX_FormatByteCount.
            Dim llTotal As Long = _BytesTransmitted
            SyncLock m_LockLists
                If FileActionStatuses IsNot Nothing Then
                    For Each fas As FileActionStatus In FileActionStatuses
                        llTotal += fas.BytesTransmitted
                    Next
                End If
            End SyncLock
            BytesTransmittedFormatted = cSPI.MELRADEX_FormatByteCount(llTotal, False, False, False)
        End Get
    End Property
    ''' <summary>
    ''' Fixed text that never changes, so no notification is ever raised for it.
    ''' </summary>
    Public ReadOnly Property BytesTransmittedTooltip As String
        Get
            Return "Bytes Transmitted reflects bytes sent when copying files and does not include journal reading. " & vbCrLf & _
                   "Transmission sizes are increased by network overhead and control messages, which is typically 15%. " & vbCrLf & _
                   "Transmission sizes are decreased by delta processing and compression. " & vbCrLf & _
                   "Copying to local, FTP, and UNC paths does not increment this counter. "
        End Get
    End Property
    Public Property BytesCopied() As Long
        Get
            BytesCopied = _BytesCopied
        End Get
        Set(value As Long)
            If value <> _BytesCopied Then
                _BytesCopied = value
                OnPropertyChanged("BytesCopiedFormatted")
            End If
        End Set
    End Property
    Public ReadOnly Property BytesCopiedFormatted() As String
        Get
            ' Uses the same summing scheme as BytesTransmittedFormatted, but over BytesCopied.
            Dim llTotal As Long = _BytesCopied
            SyncLock m_LockLists
                If FileActionStatuses IsNot Nothing Then
                    For Each fas As FileActionStatus In FileActionStatuses
                        llTotal += fas.BytesCopied
                    Next
                End If
            End SyncLock
            BytesCopiedFormatted = cSPI.MELRADEX_FormatByteCount(llTotal, False, False, False)
        End Get
    End Property
    Public Property JournalEventsTotal() As Long
        Get
            JournalEventsTotal = _JournalEventsTotal
        End Get
        Set(value As Long)
            If value <> _JournalEventsTotal Then
                _JournalEventsTotal = value
                OnPropertyChanged("JournalEventsTotal")
            End If
        End Set
    End Property
    Public Property JournalItemsProcessed() As Long
        Get
            JournalItemsProcessed = _JournalItemsProcessed
        End Get
        Set(value As Long)
            If value <> _JournalItemsProcessed Then
                _JournalItemsProcessed = value
                OnPropertyChanged("JournalItemsProcessed")
            End If
        End Set
    End Property
    Public Property JournalItemsSkipped() As Long
        Get
            JournalItemsSkipped = _JournalItemsSkipped
        End Get
        Set(value As Long)
            If value <> _JournalItemsSkipped Then
                _JournalItemsSkipped = value
                OnPropertyChanged("JournalItemsSkipped")
            End If
        End Set
    End Property
    Public Property NumScanned() As Integer
        Get
            NumScanned = _NumScanned
        End Get
        Set(value As Integer)
            If value <> _NumScanned Then
                _NumScanned = value
                OnPropertyChanged("NumScanned")
            End If
        End Set
    End Property
    Public Property NumAdded() As Integer
        Get
            NumAdded = _NumAdded
        End Get
        Set(value As Integer)
            If value <> _NumAdded Then
                _NumAdded = value
                OnPropertyChanged("NumAdded")
            End If
        End Set
    End Property
    Public Property NumReplaced() As Integer
        Get
            NumReplaced = _NumReplaced
        End Get
        Set(value As Integer)
            If value <> _NumReplaced Then
                _NumReplaced = value
                OnPropertyChanged("NumReplaced")
            End If
        End Set
    End Property
    Public Property NumDeleted() As Integer
        Get
            NumDeleted = _NumDeleted
        End Get
        Set(value As Integer)
            If value <> _NumDeleted Then
                _NumDeleted = value
                OnPropertyChanged("NumDeleted")
            End If
        End Set
    End Property
    Public Property NumAltered() As Integer
        Get
            NumAltered = _NumAltered
        End Get
        Set(value As Integer)
            If value <> _NumAltered Then
                _NumAltered = value
                OnPropertyChanged("NumAltered")
            End If
        End Set
    End Property
    Public Property NumExceptions() As Integer
        Get
            NumExceptions = _NumExceptions
        End Get
        Set(value As Integer)
            If value <> _NumExceptions Then
                ' The brush is assigned only when the count leaves zero; nothing clears it when
                ' the count later returns to zero.
                If _NumExceptions = 0 Then
                    _ExceptionsBackground = Application.Current.Resources("SPIExceptionBrush")
                    OnPropertyChanged("ExceptionsBackground")
                End If
                _NumExceptions = value
                OnPropertyChanged("NumExceptions")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changed only through the NumExceptions setter, which raises this property's notification
    ''' itself.
    ''' </summary>
    Public ReadOnly Property ExceptionsBackground As Brush
        Get
            Return _ExceptionsBackground
        End Get
    End Property
    Public Property NumUnresolvedAlerts() As Integer
        Get
            NumUnresolvedAlerts = _NumUnresolvedAlerts
        End Get
        Set(value As Integer)
            If value <> _NumUnresolvedAlerts Then
                ' The field is updated first so that the brush choice below sees the new count.
                _NumUnresolvedAlerts = value
                ' The brush rule is shared with NumWarnings. No warnings gives no brush. Warnings
                ' with zero unresolved alerts give SPIExceptionBrush. Warnings with unresolved
                ' alerts give SPIWarningBrush. Example: 3 warnings and 0 unresolved alerts pick
                ' SPIExceptionBrush. Only WarningsBackground is announced here.
                If _NumWarnings = 0 Then
                    _WarningsBackground = Nothing
                ElseIf _NumUnresolvedAlerts = 0 Then
                    _WarningsBackground = Application.Current.Resources("SPIExceptionBrush")
                Else
                    _WarningsBackground = Application.Current.Resources("SPIWarningBrush")
                End If
                OnPropertyChanged("WarningsBackground")
            End If
        End Set
    End Property
    Public Property NumWarnings() As Integer
        Get
            NumWarnings = _NumWarnings
        End Get
        Set(value As Integer)
            If value <> _NumWarnings Then
                ' As in NumUnresolvedAlerts, the count is stored before the brush is chosen, and
                ' both names are then raised.
                _NumWarnings = value
                If _NumWarnings = 0 Then
                    _WarningsBackground = Nothing
                ElseIf NumUnresolvedAlerts = 0 Then
                    _WarningsBackground = Application.Current.Resources("SPIExceptionBrush")
                Else
                    _WarningsBackground = Application.Current.Resources("SPIWarningBrush")
                End If
                OnPropertyChanged("WarningsBackground")
                OnPropertyChanged("NumWarnings")
            End If
        End Set
    End Property
    Public ReadOnly Property WarningsBackground As Brush
        Get
            Return _WarningsBackground
        End Get
    End Property

    Public Property FoldersScanned() As Integer
        Get
            FoldersScanned = _FoldersScanned
        End Get
        Set(value As Integer)
            If value <> _FoldersScanned Then
                _FoldersScanned = value
                OnPropertyChanged("FoldersScanned")
            End If
        End Set
    End Property
    Public Property FolderRootScans() As Integer
        Get
            FolderRootScans = _FolderRootScans
        End Get
        Set(value As Integer)
            If value <> _FolderRootScans Then
                _FolderRootScans = value
                OnPropertyChanged("FolderRootScans")
            End If
        End Set
    End Property
    Public Property FolderAndSubScans() As Integer
        Get
            FolderAndSubScans = _FolderAndSubScans
        End Get
        Set(value As Integer)
            If value <> _FolderAndSubScans Then
                _FolderAndSubScans = value
                OnPropertyChanged("FolderAndSubScans")
            End If
        End Set
    End Property
    Public Property FolderSingleScans() As Integer
        Get
            FolderSingleScans = _FolderSingleScans
        End Get
        Set(value As Integer)
            If value <> _FolderSingleScans Then
                _FolderSingleScans = value
                OnPropertyChanged("FolderSingleScans")
            End If
        End Set
    End Property
    Public Property NumLocks() As Integer
        Get
            NumLocks = _NumLocks
        End Get
        Set(value As Integer)
            If value <> _NumLocks Then
                _NumLocks = value
                OnPropertyChanged("NumLocks")
            End If
        End Set
    End Property
    Public Property NumActiveTasks() As Integer         ' This includes queued + active + .ReadyForScan folder scans
        Get
            NumActiveTasks = _NumActiveTasks
        End Get
        Set(value As Integer)
            If value <> _NumActiveTasks Then
                _NumActiveTasks = value
                OnPropertyChanged("NumActiveTasks")
            End If
        End Set
    End Property
    Public Property NumQueuedTasks() As Integer
        Get
            NumQueuedTasks = _NumQueuedTasks
        End Get
        Set(value As Integer)
            If value <> _NumQueuedTasks Then
                _NumQueuedTasks = value
                OnPropertyChanged("NumQueuedTasks")
            End If
        End Set
    End Property
    Public Property NumQueuedForRetry() As Integer
        Get
            NumQueuedForRetry = _NumQueuedForRetry
        End Get
        Set(value As Integer)
            If value <> _NumQueuedForRetry Then
                _NumQueuedForRetry = value
                OnPropertyChanged("NumQueuedForRetry")
            End If
        End Set
    End Property
    Public Property QueuedFolderScans() As Integer
        Get
            QueuedFolderScans = _QueuedFolderScans
        End Get
        Set(value As Integer)
            If value <> _QueuedFolderScans Then
                _QueuedFolderScans = value
                ' The queued-scan count appears inside RetryListToolTip, so a change announces the
                ' tooltip rather than this property.
                OnPropertyChanged("RetryListToolTip")
            End If
        End Set
    End Property
    Public Property QueuedJrnlEvents() As Integer
        Get
            QueuedJrnlEvents = _QueuedJrnlEvents
        End Get
        Set(value As Integer)
            If value <> _QueuedJrnlEvents Then
                _QueuedJrnlEvents = value
                OnPropertyChanged("QueuedJrnlEvents")
            End If
        End Set
    End Property
    Public Property QueuedFolderItems() As Integer
        Get
            QueuedFolderItems = _QueuedFolderItems
        End Get
        Set(value As Integer)
            If value <> _QueuedFolderItems Then
                _QueuedFolderItems = value
                OnPropertyChanged("QueuedFolderItems")
            End If
        End Set
    End Property
    Public Property ElapsedTimeDisplay As String                            ' Hours:Minutes
        Get
            ElapsedTimeDisplay = _ElapsedTimeDisplay
        End Get
        Set(value As String)
            If value <> _ElapsedTimeDisplay Then
                _ElapsedTimeDisplay = value
                OnPropertyChanged("ElapsedTimeDisplay")
            End If
        End Set
    End Property
    Public Property QueuedForRetry As String()
        Get
            Return _QueuedForRetry
        End Get
        Set(value As String())
            ' StringArraysMatch with ordinal comparison decides whether the list changed; a match
            ' returns early and raises nothing.
            If StringArraysMatch(value, _QueuedForRetry, StringComparison.Ordinal) Then Return
            _QueuedForRetry = value
            OnPropertyChanged("RetryListToolTip")
        End Set
    End Property
    ''' <summary>
    ''' Reading this property also rewrites RetryListTag and raises its change, so the tag label
    ''' always matches the tooltip the getter last produced.
    ''' </summary>
    Public ReadOnly Property RetryListToolTip() As String
        Get
            ' With no queued scans and no retry entries, the tag becomes SPI_Msg(5555) and Nothing
            ' is returned, so the binding shows no tooltip.
            If QueuedFolderScans = 0 Then
                If _QueuedForRetry Is Nothing OrElse _QueuedForRetry.Count = 0 Then
                    _RetryListTag = SPI_Msg(5555)
                    OnPropertyChanged("RetryListTag")
                    Return Nothing
                End If
            End If
            Dim sResult As String
            ' Example: 2 queued scans with retries {"a","b"} produce SPI_Msg(6237) formatted with
            ' 2, then a line break, then "a", CRLF, "b"; the tag becomes SPI_Msg(5556).
            If QueuedFolderScans > 0 Then
                sResult = String.Format(SPI_Msg(6237), QueuedFolderScans) + vbCrLf
            Else
                sResult = ""
            End If
            If _QueuedForRetry IsNot Nothing AndAlso _QueuedForRetry.Count > 0 Then
                sResult += String.Join(vbCrLf, _QueuedForRetry)
            End If
            _RetryListTag = SPI_Msg(5556)
            OnPropertyChanged("RetryListTag")
            Return sResult
        End Get
    End Property
    Public ReadOnly Property RetryListTag As String      ' Formatted like: Retries Queued:####
        Get
            Return _RetryListTag
        End Get
    End Property
    Public Property PendingActions() As FileActionStatus()
        Get
            Return _PendingActions
        End Get
        Set(value As FileActionStatus())
            ' The whole rebuild runs under m_LockLists. Return inside SyncLock still releases the
            ' lock. The ActionsQueuedToolTip and ActionsQueuedTag setters raise PropertyChanged
            ' while the lock is held, so their handlers run inside it.
            SyncLock m_LockLists
                _PendingActions = value
                ' A null or empty array clears the tooltip and sets the tag to SPI_Msg(5553).
                If _PendingActions Is Nothing OrElse _PendingActions.Count = 0 Then
                    ActionsQueuedToolTip = Nothing
                    ActionsQueuedTag = SPI_Msg(5553)
                    Return
                End If
                Dim sb As New StringBuilder(1024)
                With sb
                    For Each fas As FileActionStatus In _PendingActions
                        ' A line break is added only before an entry that will produce text, and
                        ' only when text is already written, so skipped entries leave no blank
                        ' lines.
                        If .Length > 0 AndAlso (fas.FileSize > 0 OrElse Len(fas.SourceRoot) > 0 OrElse (fas.DestRoots IsNot Nothing AndAlso fas.DestRoots.Length > 0)) Then .Append(vbCrLf)
                        ' The path is chosen in this order: source path plus size when FileSize >
                        ' 0, then source path when SourceRoot is set, then the first destination
                        ' root; an entry with none of these adds nothing.
                        If fas.FileSize > 0 Then
                            .AppendFormat("({0}) {1} {2}", fas.FileAction.ToString, fas.SourceRoot & fas.SubFolder & fas.FileName, cSPI.MELRADEX_FormatByteCount(fas.FileSize))
                        ElseIf Len(fas.SourceRoot) > 0 Then
                            .AppendFormat("({0}) {1}", fas.FileAction.ToString, fas.SourceRoot & fas.SubFolder & fas.FileName)
                        ElseIf fas.DestRoots IsNot Nothing AndAlso fas.DestRoots.Length > 0 Then
                            .AppendFormat("({0}) {1}", fas.FileAction.ToString, fas.DestRoots(0) & fas.SubFolder & fas.FileName)
                        End If
                    Next
                End With
                ' If every entry was skipped the builder is still empty, and this is handled the
                ' same way as an empty array.
                If sb.Length = 0 Then
                    ActionsQueuedToolTip = Nothing
                    ActionsQueuedTag = SPI_Msg(5553)
                Else
                    ActionsQueuedToolTip = sb.ToString
                    ActionsQueuedTag = SPI_Msg(5554)
                End If
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Also written by the PendingActions setter, which is the usual way this value changes.
    ''' </summary>
    Public Property ActionsQueuedToolTip() As String
        Get
            Return _ActionsQueuedToolTip
        End Get
        Set(value As String)
            If value <> _ActionsQueuedToolTip Then
                _ActionsQueuedToolTip = value
                OnPropertyChanged("ActionsQueuedToolTip")
            End If
        End Set
    End Property
    Public Property ActionsQueuedTag() As String
        Get
            Return _ActionsQueuedTag
        End Get
        Set(value As String)
            If value <> _ActionsQueuedTag Then
                _ActionsQueuedTag = value
                OnPropertyChanged("ActionsQueuedTag")
            End If
        End Set
    End Property
    Public Property FileActionStatuses() As FileActionStatus()
        Get
            ' Returns the current array reference without taking m_LockLists.
            Return _FileActionStatuses
        End Get
        Set(value As FileActionStatus())
            ' The array is replaced under the lock, and both formatted totals are announced after
            ' the lock is released, so their getters re-sum against the new array.
            SyncLock m_LockLists
                _FileActionStatuses = value
            End SyncLock
            OnPropertyChanged("BytesCopiedFormatted")
            OnPropertyChanged("BytesTransmittedFormatted")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, and handlers run on whichever thread
    ''' called the setter.
    ''' </summary>
    Private Sub OnPropertyChanged(PropName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))
    End Sub

    Private _EndpointClientVisibility As Visibility = Visibility.Collapsed
    Private _AlertsButtonVisibility As Visibility = Visibility.Collapsed
    Private _ServerName As String
    Private _JobTypeName As String
    ''' <summary>
    ''' Starts as a space, CR LF and a space, so the value spans two lines before any package line
    ''' is set.
    ''' </summary>
    Private _JobPackageLine As String = " " & Chr(13) & Chr(10) & " "
    Private _ScanFolderName As String
    ''' <summary>
    ''' Shown until the first write to Messages.
    ''' </summary>
    Private _Messages As String = "Initializing..."
    Private _OfflineMsgs As String = ""
    Private _OfflineMsgsVisibility As Visibility = Visibility.Collapsed
    Private _BytesTransmitted As Long
    Private _BytesCopied As Long
    Private _JournalEventsTotal As Long                          ' Current total of all journals being read
    Private _JournalItemsProcessed As Long                        ' Total number of files changes processed from this journal scan
    Private _JournalItemsSkipped As Long                        ' Total number of files changed skipped from this journal scan
    Private _NumScanned As Integer
    Private _NumAdded As Integer
    Private _NumReplaced As Integer
    Private _NumDeleted As Integer
    Private _NumAltered As Integer
    Private _NumExceptions As Integer
    ''' <summary>
    ''' Nothing means no background brush until NumExceptions first leaves zero.
    ''' </summary>
    Private _ExceptionsBackground As Brush = Nothing
    Private _NumUnresolvedAlerts As Integer
    Private _NumWarnings As Integer
    ''' <summary>
    ''' Nothing until NumWarnings or NumUnresolvedAlerts assigns a brush.
    ''' </summary>
    Private _WarningsBackground As Brush = Nothing
    Private _FoldersScanned As Integer
    Private _FolderRootScans As Integer
    Private _FolderAndSubScans As Integer
    Private _FolderSingleScans As Integer
    Private _NumLocks As Integer
    Private _NumActiveTasks As Integer                               ' Number of active folder scans or folders queued for a scan
    Private _NumQueuedTasks As Integer                             ' Number of tasks in the thread pool
    Private _NumQueuedForRetry As Integer
    Private _QueuedFolderScans As Integer
    Private _QueuedJrnlEvents As Integer
    Private _QueuedFolderItems As Integer                         ' Number of folder items queued to be processed across folder scan tasks
    Private _ElapsedTimeDisplay As String                        ' Amount of time elapsed for current scan
    Private _QueuedForRetry As String()                          ' List of items to be retried
    ''' <summary>
    ''' Replaced by SPI_Msg(5555) or SPI_Msg(5556) the first time RetryListToolTip is read.
    ''' </summary>
    Private _RetryListTag As String = "Retries Queued"
    Private _PendingActions As FileActionStatus()                ' Array of pending actions to copy/delete files
    Private _ActionsQueuedToolTip As String                     ' Tooltip to display queued files
    ''' <summary>
    ''' Replaced by SPI_Msg(5553) or SPI_Msg(5554) on the first write to PendingActions.
    ''' </summary>
    Private _ActionsQueuedTag As String = "Actions Queued"       ' Formatted like: Actions Queued:####
    Private _FileActionStatuses As FileActionStatus()           ' Array of active actions to copy/delete files
    ''' <summary>
    ''' Seeds EndpointClients with a single entry, so the bound list is not empty at startup.
    ''' </summary>
    Public Sub New()
        EndpointClients.Add(SPI_Msg(6482))
    End Sub
End Class

' Private helper types nested in FileTask hold per-task state for pause and resume, delta copies
' and service pings. PauseResumeState tracks one destination's last pause or resume request and
' the last block sequence it replied with, and its ToString gives a two-line log text.
' DeltaBufferQueueKey gives delta buffers a sort order, and CopyBlockServiceToPing builds a
' composite string key for each service and source pair.
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports PelneVex.MFTEnums

Partial Friend Class FileTask : Implements IDisposable
    Private Class PauseResumeState
        Public Property DestMachineName As String
        Public Property LastPauseResumeTime As DateTime
        Public Property LastRequestWasPause As Boolean
        Public Property ReplyRequestTime As DateTime
        Public Property LastBlockSequenceReplyReceived As Integer
        Public Property IsDeltaStateObject As Boolean
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder(2048)
            sb.AppendFormat("PauseResumeState DestMachineName={0}", Me.DestMachineName)
            sb.AppendFormat(", LastBlockSequenceReplyReceived={0:n0}", Me.LastBlockSequenceReplyReceived)
            sb.AppendFormat(", LastRequestWasPause={0}", Me.LastRequestWasPause)
            sb.Append(Environment.NewLine)
            ' Both times are converted to local time before formatting; the reply time shows only
            ' the time of day down to milliseconds, while the pause or resume time shows the full
            ' date to seconds.
            sb.AppendFormat("ReplyRequestTime={0:HH:mm:ss.fff}", Me.ReplyRequestTime.ToLocalTime)
            sb.AppendFormat(", LastPauseResumeTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastPauseResumeTime.ToLocalTime)
            sb.AppendFormat(", IsDeltaStateObject={0}", Me.IsDeltaStateObject)
            Return sb.ToString
        End Function
    End Class
    Private Class LocalDeltaCopyState
        Public Property SourceFileIO As FileIOItem
        Public Property FileBuffer As FileBuffer
    End Class
    Private Class DeltaBufferQueueKey : Implements IComparable(Of DeltaBufferQueueKey)

        Public Property RecursionLevel As Integer
        Public Property BlockOffset As Long
        Public Property BlockSeqNum As Long

        ''' <summary>
        ''' Sorts by RecursionLevel first, then BlockOffset, then BlockSeqNum, so a key with level 0
        ''' and offset 4096 comes before one with level 1 and offset 0.
        ''' </summary>
        Public Function CompareTo(other As DeltaBufferQueueKey) As Integer Implements IComparable(Of DeltaBufferQueueKey).CompareTo
            Dim compare As Integer = Me.RecursionLevel.CompareTo(other.RecursionLevel)
            If compare = 0 Then
                compare = Me.BlockOffset.CompareTo(other.BlockOffset)
                If compare = 0 Then
                    compare = Me.BlockSeqNum.CompareTo(other.BlockSeqNum)
                End If
            End If
            Return compare
        End Function
        Public Overrides Function ToString() As String
            Return String.Format("RecursionLevel={0:n0}, BlockSeqNum={1:n0}, BlockOffset={2:n0}", Me.RecursionLevel, Me.BlockSeqNum, Me.BlockOffset)
        End Function
    End Class
    Private Class CopyBlockServiceToPing
        Public Property SourceId As Guid
        Public Property ComService As ComServiceItem
        Public ReadOnly Property Key As String
            Get
                ' The separator keeps one service paired with different SourceId values as
                ' distinct keys.
                Return Me.ComService.ComServerNameUpper & "|" & Me.SourceId.ToString
            End Get
        End Property
    End Class

End Class

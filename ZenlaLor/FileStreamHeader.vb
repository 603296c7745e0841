' Holds one backup-stream header in managed form. The constructor copies four fields from a
' WIN32_STREAM_ID. StreamName, StreamOffset, IsDataStream, ProcessStream and StreamDescription
' keep their defaults until set separately. GetWin32StreamId packs the same four fields back into
' a new structure. ToString renders every property except IsDataStream as two text lines.
Imports PelneVex.WinAPIs

Public Class FileStreamHeader

  ''' <summary>
  ''' Only StreamId, attributes, size and name size come from the structure; the string properties
  ''' stay Nothing and the flags False until assigned.
  ''' </summary>
  Sub New(ByVal HdrStruc As WIN32_STREAM_ID)
    StreamId = HdrStruc.dwStreamId
    StreamAttributes = HdrStruc.dwStreamAttributes
    Size = HdrStruc.Size
    ' Stored exactly as dwStreamNameSize reports it, with no unit conversion, so it need not equal
    ' StreamName.Length.
    StreamNameLength = HdrStruc.dwStreamNameSize
  End Sub

  Public Property StreamId() As PelneVex.WinAPIs.StreamIds
    Get
      Return _StreamId
    End Get
    Set(ByVal value As PelneVex.WinAPIs.StreamIds)
      _StreamId = value
    End Set
  End Property
  Private _StreamId As PelneVex.WinAPIs.StreamIds

  Public Property StreamAttributes() As PelneVex.WinAPIs.StreamAttributes
    Get
      Return _StreamAttributes
    End Get
    Set(ByVal value As PelneVex.WinAPIs.StreamAttributes)
      _StreamAttributes = value
    End Set
  End Property
  Private _StreamAttributes As PelneVex.WinAPIs.StreamAttributes

  Public Property Size() As Long
    Get
      Return _Size
    End Get
    Set(ByVal value As Long)
      _Size = value
    End Set
  End Property
  Private _Size As Long

  Public Property StreamName() As String
    Get
      Return _StreamName
    End Get
    Set(ByVal value As String)
      _StreamName = value
    End Set
  End Property
  Private _StreamName As String

  Public Property StreamNameLength() As Integer
    Get
      Return _StreamNameLength
    End Get
    Set(ByVal value As Integer)
      _StreamNameLength = value
    End Set
  End Property
  Private _StreamNameLength As Integer

  Public Property StreamOffset() As Long
    Get
      Return _StreamOffset
    End Get
    Set(ByVal value As Long)
      _StreamOffset = value
    End Set
  End Property
  Private _StreamOffset As Long

  Public Property IsDataStream() As Boolean
    Get
      Return _IsDataStream
    End Get
    Set(ByVal value As Boolean)
      _IsDataStream = value
    End Set
  End Property
  Private _IsDataStream As Boolean

  Public Property ProcessStream() As Boolean
    Get
      Return _ProcessStream
    End Get
    Set(ByVal value As Boolean)
      _ProcessStream = value
    End Set
  End Property
  Private _ProcessStream As Boolean

  Public Property StreamDescription() As String
    Get
      Return _StreamDescription
    End Get
    Set(ByVal value As String)
      _StreamDescription = value
    End Set
  End Property
  Private _StreamDescription As String

  ''' <summary>
  ''' Mirrors the constructor, so a header built from a structure returns the same four values.
  ''' StreamName is ignored here, so changing it without updating StreamNameLength yields a
  ''' structure whose name size disagrees with the name.
  ''' </summary>
  Public Function GetWin32StreamId() As WIN32_STREAM_ID

    Dim retval As New WIN32_STREAM_ID
    With retval
      .dwStreamAttributes = Me.StreamAttributes
      .dwStreamId = Me.StreamId
      .dwStreamNameSize = Me.StreamNameLength
      .Size = Me.Size
    End With

    Return retval
  End Function

  Public Overrides Function ToString() As String
    Dim sb As New System.Text.StringBuilder
    sb.AppendFormat("FileStreamHeader Type={0}", Me.StreamDescription)
    sb.AppendFormat(", StreamId={0}", Me.StreamId.ToString)
    ' n0 groups digits by the current culture with no decimals, e.g. 1234567 prints as "1,234,567"
    ' under en-US.
    sb.AppendFormat(", Length={0:n0}", Me.Size)
    sb.AppendFormat(", Attributes={0}", Me.StreamAttributes)

    ' vbCrLf splits the output into a type-and-size line and a name-and-position line.
    sb.Append(vbCrLf)
    sb.AppendFormat("StreamName={0}", Me.StreamName)
    sb.AppendFormat(", StreamNameLength={0:n0}", Me.StreamNameLength)
    sb.AppendFormat(", Offset={0:n0}", Me.StreamOffset)
    sb.AppendFormat(", ProcessStream={0}", Me.ProcessStream)
    Return sb.ToString
  End Function
End Class

Imports System.Runtime.Serialization

''' <summary>
''' The library's exception: an error number, a severity and a category beside the message, and the
''' call stack where it was made (older name SPIException). MELRADEX_ErrAttach keeps one per thread.
''' </summary>
Public Class MELRADEXException
    Inherits Exception

    Private m_Message As String
    Private m_CreatedTrace As String

    Public Property ErrNumber As Int32
    Public Property EventSeverity As MELRADEXCommon.EventSeverity
    Public Property EventCategory As MELRADEXCommon.EventCategory
    Public Property Suffix As String = ""

    ''' <summary>Desc empty: the inner exception's message is used.</summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, Optional ByVal InnerException As Exception = Nothing, Optional ByVal ErrNumber As Int32 = 0,
                   Optional ByVal Desc As String = "", Optional ByVal EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None,
                   Optional ByVal EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None, Optional ByVal Suffix As String = "")
        Me.New(clsMELRADEX, False, InnerException, ErrNumber, Desc, EventSeverity, EventCategory, Suffix)
    End Sub

    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal NeedFileInfo As Boolean, ByVal InnerException As Exception, ByVal ErrNumber As Int32, ByVal Desc As String,
                   ByVal EventSeverity As MELRADEXCommon.EventSeverity, ByVal EventCategory As MELRADEXCommon.EventCategory, Optional ByVal Suffix As String = "")
        MyBase.New(Desc, InnerException)
        ' Int32.MinValue is the file-IO service's "no number" (CreatePathEvent's default): no error number.
        Me.ErrNumber = If(ErrNumber = Int32.MinValue, 0, ErrNumber)
        Me.EventSeverity = EventSeverity
        Me.EventCategory = EventCategory
        Me.Suffix = If(Suffix, "")
        m_Message = If(Len(Desc) = 0 AndAlso InnerException IsNot Nothing, InnerException.Message, If(Desc, ""))
        m_CreatedTrace = MELRADEXCommon.StackTrace(NeedFileInfo)
    End Sub

    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal Desc As String, ByVal ErrNumber As Int32)
        Me.New(clsMELRADEX, False, Nothing, ErrNumber, Desc, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, "")
    End Sub

    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal Desc As String, ByVal NeedFileInfo As Boolean, ByVal ErrNumber As Int32)
        Me.New(clsMELRADEX, NeedFileInfo, Nothing, ErrNumber, Desc, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, "")
    End Sub

    Public Sub New(ByVal Desc As String, ByVal InnerException As Exception)
        Me.New(Nothing, False, InnerException, 0, Desc, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, "")
    End Sub

    ''' <summary>The file-IO service's (016) order of the same values: severity and category first.</summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal EventSeverity As MELRADEXCommon.EventSeverity, ByVal EventCategory As MELRADEXCommon.EventCategory,
                   ByVal Desc As String, ByVal ErrNumber As Int32, ByVal Suffix As String, ByVal NeedFileInfo As Boolean, ByVal InnerException As Exception)
        Me.New(clsMELRADEX, NeedFileInfo, InnerException, ErrNumber, Desc, EventSeverity, EventCategory, Suffix)
    End Sub

    ''' <summary>Windows error numbers as the file-IO service (016) tests them against a negated ErrNumber (the Err_ names carry their numbers).</summary>
    Public Enum MELRADEXErrNumbers As Integer
        FileNotFound = 2                    ' ERROR_FILE_NOT_FOUND
        PathNotFound = 3                    ' ERROR_PATH_NOT_FOUND
        AccessDenied = 5                    ' ERROR_ACCESS_DENIED
        Err_21_DeviceNotReady = 21
        Err_53_NetworkPathNotFound = 53
        Err_64_NetPathNameNotFound = 64
        Err_1314_LogonTimeRestricted = 1314
        Err_1816_NotEnoughQuota = 1816
    End Enum

    ''' <summary>The stack trace to show where this exception was not thrown (another exception's).</summary>
    Public Sub SetStackTrace(ByVal Trace As String)
        m_CreatedTrace = If(Trace, "")
    End Sub

    Public Overrides ReadOnly Property Message As String
        Get
            Return m_Message
        End Get
    End Property

    ''' <summary>Where it was thrown, else where it was made.</summary>
    Public Overrides ReadOnly Property StackTrace As String
        Get
            Dim Thrown As String = MyBase.StackTrace
            Return If(Len(Thrown) > 0, Thrown, m_CreatedTrace)
        End Get
    End Property

    Public Sub SetMessage(ByVal Message As String)
        m_Message = If(Message, "")
    End Sub

    ''' <summary>
    ''' Adds a further error to this one (MELRADEX_ErrAttach with AddToSaved): its text goes on a new
    ''' line; a nonzero number and a higher severity (with its category) take over.
    ''' </summary>
    Public Sub AddNew(ByVal Exception As Exception, ByVal ErrNumber As Int32, ByVal Desc As String, ByVal EventSeverity As MELRADEXCommon.EventSeverity,
                      ByVal EventCategory As MELRADEXCommon.EventCategory, ByVal Suffix As String)
        Dim Text As String = If(Len(Desc) = 0 AndAlso Exception IsNot Nothing, Exception.Message, Desc)
        If Len(Suffix) > 0 Then Text = If(Len(Text) > 0, Text & " ", "") & Suffix
        If Len(Text) > 0 Then m_Message = If(Len(m_Message) > 0, m_Message & Environment.NewLine, "") & Text
        If ErrNumber <> 0 Then Me.ErrNumber = ErrNumber
        If EventSeverity > Me.EventSeverity Then
            Me.EventSeverity = EventSeverity
            Me.EventCategory = EventCategory
        End If
    End Sub

    ''' <summary>Puts Text in front of the message.</summary>
    Public Sub AddMessagePrefix(ByVal Text As String)
        m_Message = If(Text, "") & m_Message
    End Sub

    ''' <summary>Adds Text on a new line after the message.</summary>
    Public Sub AddMessage(ByVal Text As String)
        m_Message = If(Len(m_Message) > 0, m_Message & Environment.NewLine, "") & If(Text, "")
    End Sub

    Public Function Clone() As MELRADEXException
        Return CType(MemberwiseClone(), MELRADEXException)
    End Function

    ''' <summary>The exception's message, then the message of each inner exception that says more, one a line.</summary>
    Public Shared Function MELRADEX_ExceptionMessage(ByVal ex As Exception) As String
        If ex Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(ex.Message)
        Dim Inner As Exception = ex.InnerException
        Do While Inner IsNot Nothing
            If Not sb.ToString().Contains(Inner.Message) Then sb.Append(Environment.NewLine).Append(Inner.Message)
            Inner = Inner.InnerException
        Loop
        Return sb.ToString()
    End Function

End Class

''' <summary>The error of a MELRADEXException in a form that WCF services send back to their callers.</summary>
<DataContract>
Public Class MELRADEXExceptionData

    <DataMember> Public Property ErrNumber As Int32
    <DataMember> Public Property Message As String = ""
    <DataMember> Public Property EventSeverity As MELRADEXCommon.EventSeverity
    <DataMember> Public Property EventCategory As MELRADEXCommon.EventCategory

    Public Sub New()
    End Sub

    Public Sub New(ByVal ErrNumber As Int32, ByVal Message As String, ByVal EventSeverity As MELRADEXCommon.EventSeverity,
                   Optional ByVal EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None)
        Me.ErrNumber = ErrNumber
        Me.Message = Message
        Me.EventSeverity = EventSeverity
        Me.EventCategory = EventCategory
    End Sub

    ''' <summary>A plain exception is carried as an Exception-category warning, as MELRADEX_ErrAttach records it.</summary>
    Public Sub New(ByVal ex As Exception)
        Message = MELRADEXException.MELRADEX_ExceptionMessage(ex)
        If TypeOf ex Is MELRADEXException Then
            With CType(ex, MELRADEXException)
                ErrNumber = .ErrNumber
                EventSeverity = .EventSeverity
                EventCategory = .EventCategory
            End With
        Else
            EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning
            EventCategory = MELRADEXCommon.EventCategory.Exception
        End If
    End Sub

    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal ex As Exception)
        Me.New(ex)
    End Sub

    Public Function CreateMELRADEXException(ByVal clsMELRADEX As MELRADEXCommon) As MELRADEXException
        Return New MELRADEXException(clsMELRADEX, False, Nothing, ErrNumber, Message, EventSeverity, EventCategory, "")
    End Function

    Public Overrides Function ToString() As String
        Return Message
    End Function

End Class

''' <summary>
''' Holds an alert definition: a named destination address plus an SMTP profile key, stored as plain
''' strings with no validation.
''' </summary>
Public Class AlertDefn

    ''' <summary>
    ''' Free text; the setter does no address format check, so an empty or malformed value is stored
    ''' as given.
    ''' </summary>
    Private _AlertAddress As String

    Public Property AlertAddress() As String
        Get
            Return _AlertAddress
        End Get
        Set
            _AlertAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' String key; AlertFilter carries a property of the same name and type, and the link between
    ''' the two is left to calling code.
    ''' </summary>
    Private _AlertDefnId As String

    Public Property AlertDefnId() As String
        Get
            Return _AlertDefnId
        End Get
        Set
            _AlertDefnId = Value
        End Set
    End Property

    Private _AlertName As String

    Public Property AlertName() As String
        Get
            Return _AlertName
        End Get
        Set
            _AlertName = Value
        End Set
    End Property

    Private _AlterDate As Date

    Public Property AlterDate() As Date
        Get
            Return _AlterDate
        End Get
        Set
            _AlterDate = Value
        End Set
    End Property

    Private _AlterUser As String

    Public Property AlterUser() As String
        Get
            Return _AlterUser
        End Get
        Set
            _AlterUser = Value
        End Set
    End Property

    Private _Flags As Integer

    Public Property Flags() As Integer
        Get
            Return _Flags
        End Get
        Set
            _Flags = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a String key only; no profile object is loaded or verified here.
    ''' </summary>
    Private _SMTPProfileId As String

    Public Property SMTPProfileId() As String
        Get
            Return _SMTPProfileId
        End Get
        Set
            _SMTPProfileId = Value
        End Set
    End Property
End Class

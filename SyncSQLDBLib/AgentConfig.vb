''' <summary>
''' Holds an agent's configuration record as plain properties that store and return whatever is
''' assigned, with no validation, and refer to a Server object through a reference that a derived
''' class can override.
''' </summary>
Public Class AgentConfig

    ''' <summary>
    ''' Starts as Nothing, so code reading AgentConfigId on a new instance must allow a null string;
    ''' AgentConnection keeps a String property of the same name, but nothing here ties the two
    ''' together.
    ''' </summary>
    Private _AgentConfigId As String

    Public Property AgentConfigId() As String
        Get
            Return _AgentConfigId
        End Get
        Set
            _AgentConfigId = Value
        End Set
    End Property

    Private _AgentId As Integer

    Public Property AgentId() As Integer
        Get
            Return _AgentId
        End Get
        Set
            _AgentId = Value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unset AlterDate returns Date's default value rather than
    ''' Nothing, and callers cannot tell "never set" from that value.
    ''' </summary>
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

    ''' <summary>
    ''' BindingType, EncryptionType and Flags are raw integers; no enumeration or range check
    ''' applies, so any Integer, including a negative one, is stored as given.
    ''' </summary>
    Private _BindingType As Integer

    Public Property BindingType() As Integer
        Get
            Return _BindingType
        End Get
        Set
            _BindingType = Value
        End Set
    End Property

    Private _EncryptionType As Integer

    Public Property EncryptionType() As Integer
        Get
            Return _EncryptionType
        End Get
        Set
            _EncryptionType = Value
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

    Private _ListenAccessName As String

    Public Property ListenAccessName() As String
        Get
            Return _ListenAccessName
        End Get
        Set
            _ListenAccessName = Value
        End Set
    End Property

    ''' <summary>
    ''' PortNumber is not limited to a port range here; a value such as 70000 or -1 is kept
    ''' unchanged.
    ''' </summary>
    Private _PortNumber As Integer

    Public Property PortNumber() As Integer
        Get
            Return _PortNumber
        End Get
        Set
            _PortNumber = Value
        End Set
    End Property

    Private _Server As Server

    ''' <summary>
    ''' Overridable lets a derived class replace the getter and setter; the field starts as Nothing,
    ''' and setting it does not update AgentId or any other field.
    ''' </summary>
    Public Overridable Property Server() As Server
        Get
            Return _Server
        End Get
        Set
            _Server = Value
        End Set
    End Property

End Class

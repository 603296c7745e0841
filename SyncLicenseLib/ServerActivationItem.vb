' Represents one computer's activation entry for a product, exposing name, status, type, remaining
' days and bytes, and key as strings for binding. AllowActivate and AllowDeactivate are derived
' from IsActivated, Type, FromPrimaryLicense and ActivationFlags bits, and the IsActivated setter
' re-announces both so bound controls re-read them. RequestActivation and RequestDeactivation are
' flags that callers set and read. The SyncLicense given to the constructor is stored with the
' item.
Imports SyncLicenseLib.SyncLicense
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXLicenseLib4.cMELRADEXLicense4
Imports DorleTra.MELRADEXCommon

Public Class ServerActivationItem
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Defaults to the id cast from 38; AllowActivate applies its Workstation rule only to this
    ''' same id.
    ''' </summary>
    Private m_ProductId As DorleTra.MELRADEXCommon.ProductIds = CType(38, ProductIds)
    Private m_IsActivated As Boolean = False
    Private m_ComputerName As String = ""
    Private m_Status As String = ""
    Private m_Type As String = ""
    Private m_DaysRemaining As String = ""
    Private m_BytesRemaining As String = ""
    Private m_Key As String = ""
    Private m_cSyncLicense As SyncLicense
    Private _ActivationFlags As Activations_Flags
    Private _RequestActivation As Boolean
    Private _RequestDectivation As Boolean
    Private _FromPrimaryLicense As Boolean

    ''' <summary>
    ''' True only when not activated and Status is not exactly the string Deactivated, so a
    ''' Deactivated entry counts as neither activated nor unactivated. No change is announced under
    ''' this name.
    ''' </summary>
    Public ReadOnly Property IsUnactivated As Boolean
        Get
            Return (Not IsActivated) AndAlso (Status <> "Deactivated")
        End Get
    End Property


    Public Property Key As String
        Get
            Return m_Key
        End Get
        Set(value As String)
            m_Key = value

            OnPropertyChanged("Key")
        End Set
    End Property

    ''' <summary>
    ''' Setting this raises no PropertyChanged, and AllowActivate, which reads its bits, is
    ''' re-announced only from the IsActivated setter.
    ''' </summary>
    Public Property ActivationFlags As Activations_Flags
        Get
            Return Me._ActivationFlags
        End Get
        Set(value As Activations_Flags)
            _ActivationFlags = value
        End Set
    End Property


    Public Property ProductId As ProductIds
        Get
            Return m_ProductId
        End Get
        Set(value As ProductIds)
            m_ProductId = value

            OnPropertyChanged("ProductId")
            ' Both name properties are computed from the id, so they are announced together with
            ' it.
            OnPropertyChanged("ProductShortName")
            OnPropertyChanged("ProductFullName")
        End Set
    End Property

    Public ReadOnly Property ProductFullName As String
        Get
            Return MELRADEXCommonSource.cMELRADEX.MELRADEX_ProductNameAndVersionFromId(m_ProductId)
        End Get

    End Property

    Public ReadOnly Property ProductShortName As String
        Get
            Return MELRADEXCommonSource.cMELRADEX.MELRADEX_ProductNameFromId(m_ProductId)
        End Get
    End Property


    Public Property IsActivated As Boolean
        Get
            Return m_IsActivated
        End Get
        Set(value As Boolean)
            m_IsActivated = value

            OnPropertyChanged("IsActivated")
            ' Both Allow properties derive from IsActivated, so they are announced here for bound
            ' controls to re-read.
            OnPropertyChanged("AllowDeactivate")
            OnPropertyChanged("AllowActivate")
        End Set
    End Property

    Public Property RequestActivation As Boolean
        Get
            Return _RequestActivation
        End Get
        Set(value As Boolean)
            _RequestActivation = value

            OnPropertyChanged("RequestActivation")
        End Set
    End Property

    Public Property RequestDeactivation As Boolean
        Get
            Return _RequestDectivation
        End Get
        Set(value As Boolean)
            _RequestDectivation = value

            OnPropertyChanged("RequestDeactivation")
        End Set

    End Property

    Public ReadOnly Property AllowActivate As Boolean
        Get
            ' Allowed when not activated, Type is known or the item came from the primary license,
            ' and bit 16 of ActivationFlags is clear. Example: IsActivated False, Type Server,
            ' flags 0 gives True; flags 16 gives False; Type Unknown Type with FromPrimaryLicense
            ' False gives False.
            Dim bRet As Boolean = (Not IsActivated) AndAlso (Type <> "Unknown Type" OrElse FromPrimaryLicense) AndAlso ((CInt(ActivationFlags) And 16) = 0)

            ' For the default id only, a Workstation entry with bit 32 set is also refused, so
            ' flags 32 turn True into False; other types and products ignore bit 32.
            If ProductId = CType(38, ProductIds) Then
                If Type = "Workstation" AndAlso ((CInt(ActivationFlags) And 32) <> 0) Then
                    bRet = False
                End If

            End If

            Return bRet
        End Get
    End Property

    Public ReadOnly Property AllowDeactivate As Boolean
        Get
            ' Depends on IsActivated alone; Status and flags are not consulted.
            Dim bRet As Boolean = IsActivated

            Return bRet
        End Get
    End Property

    Public Property FromPrimaryLicense As Boolean
        Get
            Return _FromPrimaryLicense
        End Get
        Set(value As Boolean)
            _FromPrimaryLicense = value
        End Set
    End Property


    Public Property ComputerName As String
        Get
            Return m_ComputerName
        End Get
        Set(value As String)
            m_ComputerName = value

            OnPropertyChanged("ComputerName")
        End Set
    End Property

    Public Property Status As String
        Get
            Return m_Status
        End Get
        Set(value As String)
            m_Status = value

            OnPropertyChanged("Status")
        End Set
    End Property

    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value

            OnPropertyChanged("Type")
        End Set
    End Property

    Public Property DaysRemaining As String
        Get
            Return m_DaysRemaining
        End Get
        Set(value As String)
            m_DaysRemaining = value

            OnPropertyChanged("DaysRemaining")
        End Set
    End Property

    Public Property BytesRemaining As String
        Get
            Return m_BytesRemaining
        End Get
        Set(value As String)
            m_BytesRemaining = value

            OnPropertyChanged("BytesRemaining")
        End Set
    End Property

    Private Sub OnPropertyChanged(ByVal propname As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal cSyncLicense As SyncLicense)
        m_cSyncLicense = cSyncLicense

    End Sub

    ''' <summary>
    ''' Distinct bits let values combine, so Activated Or Unactivated is 5 and None is 0.
    ''' </summary>
    <Flags()> _
    Enum ActivationDisplayOptions
        None = 0
        Activated = 1
        Deactivated = 2
        Unactivated = 4
    End Enum


End Class

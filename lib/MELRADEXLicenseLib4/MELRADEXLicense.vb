Imports DorleTra
Imports ProductIds = DorleTra.MELRADEXCommon.ProductIds

''' <summary>
''' The licence classes. The licence key format and its validation are the maker's and are not
''' in this repository, so every licence string offered (primary, temporary or trial) is
''' refused as not valid: LoadLicenseString throws, and the callers' error paths run. The
''' summaries hold no licensed product: LicenseSummaries stays empty, and LicenseSummary(id)
''' gives a summary of zero licences for any product.
''' </summary>
Public Class MELRADEXLicense
    Implements IDisposable

    <Flags>
    Public Enum Activations_Flags
        NoFlags = 0
        NetUsed = 1
        ClientLic = 2
        CheckSStraySvc = 4
        Is_Temporary = 8
        ActivationApprovalPending = 16
        ActivationDeleteAuthorization = 32
        OpLicenseNotAllowed = 64
        OfflineRenweal = 128
        ' The activation dialog's (025) requests: add or delete this machine's activation.
        ActivationAddServerKey = 256
        ActivationDeleteServerKey = 512
    End Enum

    ''' <summary>The older name of Activations_Flags, for the members its callers use.</summary>
    <Flags>
    Public Enum SPI_ActiveMachineFlags
        OfflineRenweal = 128
    End Enum

    ''' <summary>One machine's activation of a product.</summary>
    Public Class SPI_ActiveMachine
        Public ActivationId As Guid
        Public ComputerName As String = ""
        Public SID As String = ""
        Public NICMAC As String = ""
        Public Flags As Activations_Flags
        Public ServerCount As Integer
        Public WorkstationCount As Integer
        Public Expiration As Date = #1/1/1900#
        Public IsLicensed As Boolean
        Public FromPrimaryLicense As Boolean
        Public FromTempLicense As Boolean
        Public Limit1 As Long
        Public Limit1Current As Long

        ''' <summary>The key of this machine in a summary's ActiveMachines.</summary>
        Public ReadOnly Property Key As String
            Get
                Return ComputerName
            End Get
        End Property
    End Class

    ''' <summary>The MELRADEX spelling of SPI_ActiveMachine.</summary>
    Public Class MELRADEX_ActiveMachine
        Inherits SPI_ActiveMachine
    End Class

    ''' <summary>The licences of one product and their use. #1/1/1900# means no expiration.</summary>
    Public Class SPI_LicenseSummary
        Public Servers As Integer
        Public Workstations As Integer
        Public TrialServers As Integer
        Public TrialWrksta As Integer
        Public TempServers As Integer
        Public TempWorkstations As Integer
        Public UsedServers As Integer
        Public UsedWrksta As Integer
        Public UsedUndetermined As Integer
        Public Expiration As Date = #1/1/1900#
        Public TempActivationDays As Integer
        Public ActivationRequired As Boolean
        Public LicOptions As Integer
        Public Limit1Each As Long
        Public Limit1Total As Long
        Public Limit1TotalCurrent As Long
        Public Limit2Each As Long
        Public Limit2Total As Long
        Public Limit2TotalCurrent As Long
        Public Limit3Each As Long
        Public Limit3Total As Long
        Public UpdatePending As Boolean
        Public ActiveMachines As Dictionary(Of String, SPI_ActiveMachine)

        ''' <summary>The machine with this network address, else this SID, else this name.</summary>
        Public Function FindActiveMachine(ByVal NICMAC As String, ByVal SID As String, ByVal ComputerName As String) As SPI_ActiveMachine
            If ActiveMachines Is Nothing Then Return Nothing
            Dim found As SPI_ActiveMachine = Nothing
            If Len(NICMAC) > 0 Then found = ActiveMachines.Values.FirstOrDefault(Function(m) String.Equals(m.NICMAC, NICMAC, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing AndAlso Len(SID) > 0 Then found = ActiveMachines.Values.FirstOrDefault(Function(m) String.Equals(m.SID, SID, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing AndAlso Len(ComputerName) > 0 Then ActiveMachines.TryGetValue(ComputerName, found)
            Return found
        End Function
    End Class

    Private ReadOnly m_LicenseSummaries As New Dictionary(Of ProductIds, SPI_LicenseSummary)
    ' Summaries handed out for products without licences; they are not licence summaries.
    Private ReadOnly m_Unlicensed As New Dictionary(Of ProductIds, SPI_LicenseSummary)
    ' The text last offered, kept as given (refused) so that writing it back loses nothing.
    Private m_PrimaryText As String = ""
    Private m_TempText As String = ""

    ''' <summary>Callers hand in their common object; nothing here needs it.</summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon)
    End Sub

    ''' <summary>
    ''' Offers a licence string (IsTemporary: the temporary licence). No string is valid here:
    ''' this always throws, and nothing is licensed.
    ''' </summary>
    Public Sub LoadLicenseString(ByVal LicenseString As String, Optional ByVal IsTemporary As Boolean = False)
        If IsTemporary Then m_TempText = If(LicenseString, "") Else m_PrimaryText = If(LicenseString, "")
        Throw New ApplicationException("The license is not valid. ")
    End Sub

    ''' <summary>Offers the temporary licence; an empty one is no licence, anything else is refused.</summary>
    Public Sub CreateTempLicenseDB(ByVal TempLicenseString As String)
        If Len(TempLicenseString) > 0 Then LoadLicenseString(TempLicenseString, True)
        m_TempText = ""
    End Sub

    ''' <summary>
    ''' Offers the licence files: the first of FileName, QuickFileName that exists, then
    ''' TempFileName. Refused as LoadLicenseString refuses; without a file, no licence is present.
    ''' </summary>
    Public Sub LoadLicenses(ByVal FileName As String, ByVal TempFileName As String, ByVal QuickFileName As String, ByVal AuditFileName As String)
        For Each f As String In {FileName, QuickFileName}
            If Len(f) > 0 AndAlso IO.File.Exists(f) Then LoadLicenseString(IO.File.ReadAllText(f))
        Next
        If Len(TempFileName) > 0 AndAlso IO.File.Exists(TempFileName) Then LoadLicenseString(IO.File.ReadAllText(TempFileName), True)
        Throw New ApplicationException("No licensing information is present. ")
    End Sub

    ''' <summary>Chooses the licence to use; with no licence loaded there is none.</summary>
    Public Function UseLicense(ByVal ApplyRules As Boolean) As Boolean
        Return m_LicenseSummaries.Count > 0
    End Function

    ''' <summary>The summary of ProductId: the licensed one, or one of zero licences.</summary>
    Public Function LicenseSummary(ByVal ProductId As ProductIds) As SPI_LicenseSummary
        Dim s As SPI_LicenseSummary = Nothing
        If m_LicenseSummaries.TryGetValue(ProductId, s) Then Return s
        If Not m_Unlicensed.TryGetValue(ProductId, s) Then
            s = New SPI_LicenseSummary
            m_Unlicensed.Add(ProductId, s)
        End If
        Return s
    End Function

    ''' <summary>The licensed products and their summaries.</summary>
    Public ReadOnly Property LicenseSummaries As Dictionary(Of ProductIds, SPI_LicenseSummary)
        Get
            Return m_LicenseSummaries
        End Get
    End Property

    Public ReadOnly Property PrimaryProductId As ProductIds
        Get
            Return m_LicenseSummaries.Keys.FirstOrDefault()
        End Get
    End Property

    ''' <summary>The licensed products whose licences call for activation.</summary>
    Public ReadOnly Property ProductsAllowingActivation As List(Of ProductIds)
        Get
            Return (From kv In m_LicenseSummaries Where kv.Value.ActivationRequired Select kv.Key).ToList()
        End Get
    End Property

    Public ReadOnly Property AllProductsAllowingActivation As List(Of ProductIds)
        Get
            Return ProductsAllowingActivation
        End Get
    End Property

    Public ReadOnly Property LicensedOrgName As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property LicensedOrgId As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property LicensedGroupName As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>The primary licence text as last offered.</summary>
    Public Function PrimaryLicenseXML() As String
        Return m_PrimaryText
    End Function

    ''' <summary>The temporary licence text as last offered.</summary>
    Public Function TempLicenseXML() As String
        Return m_TempText
    End Function

    ''' <summary>Recounts a product's used servers and workstations from its licensed activations.</summary>
    Public Sub ComputeUsageFromActivations(ByVal ProductId As ProductIds)
        Dim s As SPI_LicenseSummary = LicenseSummary(ProductId)
        s.UsedServers = 0
        s.UsedWrksta = 0
        If s.ActiveMachines Is Nothing Then Exit Sub
        For Each m As SPI_ActiveMachine In s.ActiveMachines.Values
            If m.IsLicensed Then
                s.UsedServers += m.ServerCount
                s.UsedWrksta += m.WorkstationCount
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the pending changes of the summaries: UpdatePending tells whether any was pending,
    ''' NumActivated counts licensed activations, NumNeedActivation the unlicensed ones. Returns
    ''' whether the licence needs updating; with no licensed product nothing does.
    ''' </summary>
    Public Function SaveLicenseChanges(ByRef UpdatePending As Boolean, ByRef NumActivated As Integer, ByRef NumNeedActivation As Integer) As Boolean
        NumActivated = 0
        NumNeedActivation = 0
        For Each s As SPI_LicenseSummary In m_LicenseSummaries.Values
            If s.UpdatePending Then UpdatePending = True
            s.UpdatePending = False
            If s.ActiveMachines IsNot Nothing Then
                For Each m As SPI_ActiveMachine In s.ActiveMachines.Values
                    If m.IsLicensed Then NumActivated += 1 Else NumNeedActivation += 1
                Next
            End If
        Next
        Return NumNeedActivation > 0
    End Function

    ''' <summary>Saves the licence changes to the files; with no licensed product there are none.</summary>
    Public Sub SaveLicenseChangesToFile(ByVal FileName As String, ByVal TempFileName As String, ByVal AuditFileName As String, ByRef AuditCount As Integer, ByRef AuditRemoved As Integer, ByVal Force As Boolean)
        AuditCount = 0
        AuditRemoved = 0
    End Sub

    ''' <summary>
    ''' Activation goes to the maker's licensing server, which is not to be had: refused, with
    ''' the reason in ResultError.
    ''' </summary>
    Public Function ActivateLicenses(ByVal LicenseXML As String, ByRef ResultError As String) As Boolean
        ResultError = "The license is not valid. "
        Return False
    End Function

    ''' <summary>The version check asks the maker's server, which is not to be had.</summary>
    Public Function ReportOnLatestVersion(ByRef UpdateAvailable As Boolean, ByVal CurrentVersion As String, ByVal Silent As Boolean) As String
        UpdateAvailable = False
        Throw New InvalidOperationException("The server that reports the latest versions is not available. ")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_LicenseSummaries.Clear()
        m_Unlicensed.Clear()
    End Sub
End Class

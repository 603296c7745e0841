Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared
Imports DorleTra.MELRADEXCommon

' Members of the status hub that its other files call and none of them defines.
Partial Public Class MELRADEXStatus

    ''' <summary>
    ''' The caller of the current request: its SourceId and SourceMachine headers and the WCF
    ''' session. Outside a WCF call (through the service bus) it is this machine's bus session.
    ''' </summary>
    Private Sub ExtractHeaderValues(ByRef SourceId As Guid, ByRef SessionId As String, ByRef SourceMachine As String)
        If OperationContext.Current Is Nothing Then
            SessionId = m_ServiceBusSessionId
            SourceMachine = MachineName.LocalMachine.ComputerNameUpper
            SourceId = Guid.Empty
        Else
            SessionId = OperationContext.Current.SessionId
            SourceMachine = If(MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceMachine"), "").ToUpperInvariant
            SourceId = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceId")
        End If
    End Sub

    ''' <summary>
    ''' Ends a subscriber's subscription (it shut down, or a send to it failed): the subscription
    ''' goes, and no publisher keeps it among its subscribers.
    ''' </summary>
    Private Sub DropSubscription(SubscriptionKey As Guid, SubscriberType As MELRADEXCommon.MELRADEXProgramIds)
        DeleteSubscription(SubscriptionKey, String.Format("Subscription of {0} dropped. ", SubscriberType))
        For Each Publisher As Subscription In SubscriptionDictionary.Values
            If Publisher.SubscriptionLock Is Nothing Then Continue For
            Using MELRADEXReaderWriterWait.CreateWriteLock(Publisher.SubscriptionLock)
                Publisher.SubscriberKeys.Remove(SubscriptionKey)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Merges a configuration that another computer sent (the XML of a DBAgentConfig) into this
    ''' computer's configuration and writes it (a program's MergeConfig call, or the bus's MergeConfigCallback).
    ''' </summary>
    Private Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatus.MergeConfig
        Dim RoutineId As Integer
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MergeConfig")
            Dim Config As New DBAgentConfig
            Using Reader As New IO.StringReader(ConnectionDB)
                Config.ReadXml(Reader, XmlReadMode.IgnoreSchema)
            End Using
            m_clsMELRADEXComConfig.MergeConfiguration(Config, JobDisplayId)
            m_clsMELRADEXComConfig.WriteXMLDatabase()
            Return Nothing
        Catch X As Exception
            MELRADEX_AssertNotify(X)
            Return New MELRADEXExceptionData(X)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function
    ''' <summary>The zero date of the hub's times (no time set).</summary>
    Private Shared ReadOnly t0 As DateTime = New DateTime(1900, 1, 1)

    ''' <summary>
    ''' Takes from a subscriber's packages (one per publisher) those with changes pending into
    ''' StatusPkgToSend, as copies, until MaxBytesToSend is reached (at least one package goes),
    ''' and marks the taken ones sent. OnlyFinal takes only final-status packages (the finished
    ''' triggers' subscriptions) and answers whether it took any; otherwise the answer is
    ''' whether packages with changes remain for the next send.
    ''' </summary>
    Private Function PreparePkgsForSub(OnlyFinal As Boolean, PublisherStatus As Dictionary(Of String, StatusPackage), SubscriberSet As Subscription,
                                       LastCommunicationTimeCutoff As Date, MaxBytesToSend As Integer, StatusPkgToSend As List(Of StatusPackage),
                                       Subscriptions As Dictionary(Of Guid, Subscription)) As Boolean
        Dim BytesTaken As Integer = 0
        Dim Remaining As Boolean = False
        For Each Pkg As StatusPackage In PublisherStatus.Values
            If Not Pkg.ChangesPending Then Continue For
            If OnlyFinal AndAlso (Pkg.Flags And CType(StatusPackage.StatusPackageFlags.FinalStatus, StatusPackage.StatusPkg_Flags)) = 0 Then Continue For
            Dim Size As Integer = Pkg.ClassSize
            If StatusPkgToSend.Count > 0 AndAlso BytesTaken + Size > MaxBytesToSend Then
                Remaining = True
                Exit For
            End If
            StatusPkgToSend.Add(ContractCopy.DeepCopy(Pkg))
            BytesTaken += Size
            Pkg.ChangesPending = False
            Pkg.StatusChange = StatusPackage.StatusChangeFlags.None
        Next
        If OnlyFinal Then Return StatusPkgToSend.Count > 0
        Return Remaining
    End Function

    ''' <summary>
    ''' A schedule or ruleset was deleted: its packages leave every subscriber's status.
    ''' </summary>
    Private Sub RemoveDeletedObjStatus(ObjChange As ObjectChange)
        For Each SubItem As Subscription In SubscriptionDictionary.Values
            If SubItem.SubscriptionLock Is Nothing OrElse SubItem.PublisherStatus Is Nothing Then Continue For
            Using MELRADEXReaderWriterWait.CreateWriteLock(SubItem.SubscriptionLock)
                For Each Key As String In SubItem.PublisherStatus.Keys.ToList
                    Dim Pkg As StatusPackage = SubItem.PublisherStatus(Key)
                    If (ObjChange.ScheduleId <> 0 AndAlso Key.StartsWith(CStr(ObjChange.ScheduleId) & "|")) OrElse
                       (ObjChange.RuleSetId <> Guid.Empty AndAlso Pkg.RuleSetId = ObjChange.RuleSetId) Then
                        SubItem.PublisherStatus.Remove(Key)
                    End If
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The licence exchange with the subscribers that hold or use endpoint licences (the
    ''' schedulers, the web application and the endpoints): each gets a licence update. A
    ''' failed send drops that subscription.
    ''' </summary>
    Private Sub SendLicenseUpdates()
        m_NeedClientLicenseExchange = False
        For Each SubItem As Subscription In SubscriptionDictionary.Values
            Select Case SubItem.Request.SubscriberType
                Case MELRADEXProgramIds.SyncSchedulerEnterprise, MELRADEXProgramIds.SyncSchedulerHub, MELRADEXProgramIds.WebApp, MELRADEXProgramIds.SSEndpoint
                    Try
                        SubItem.CallbackContext.CallbackLicenseUpdate(New LicenseUpdate)
                    Catch ex As Exception
                        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, 0, 0, ex, "")
                        DropSubscription(SubItem.Key, SubItem.Request.SubscriberType)
                    End Try
            End Select
        Next
    End Sub
End Class

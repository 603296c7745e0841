Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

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
    Private Sub DropSubscription(SubscriptionKey As Guid, SubscriberType As MELRADEXProgramIds)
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
    ''' computer's configuration and writes it.
    ''' </summary>
    Private Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
        Dim m As Integer
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            m = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MergeConfig")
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
            cMELRADEX.MELRADEX_RoutinePop(m)
        End Try
    End Function
End Class

' Sets up Entity Framework for SQL Server by registering the provider factory, provider services
' and an execution strategy. A Boolean kept in the logical call context decides which strategy
' each new operation gets, so callers can turn retries off for their own flow.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Runtime.Remoting.Messaging

Public Class MELRADEXEntityConfiguration
    Inherits DbConfiguration

    ''' <summary>
    ''' The value lives in the logical call context, so it follows the current flow into async
    ''' continuations, and an unset slot reads as False.
    ''' </summary>
    Public Shared Property SuspendExecutionStrategy() As Boolean
        Get
            Dim val = CallContext.LogicalGetData("SuspendExecutionStrategy")
            Return If(val Is Nothing, False, CBool(val))
        End Get
        Set(ByVal value As Boolean)
            Dim oldval = CallContext.LogicalGetData("SuspendExecutionStrategy")
            ' Stores and logs only on a real change, so setting False when nothing was ever stored
            ' does nothing.
            If ((oldval Is Nothing AndAlso value <> False) OrElse (oldval IsNot Nothing AndAlso CBool(oldval) <> value)) Then
                CallContext.LogicalSetData("SuspendExecutionStrategy", value)
                If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg($"SuspendExecutionStrategy={value}", True, True)
                End If
            End If
        End Set
    End Property

    Public Sub New()
        ' SQL Server is the only database the models use; its provider is registered here, not in
        ' each program's config file.
        SetProviderFactory("System.Data.SqlClient", System.Data.SqlClient.SqlClientFactory.Instance)
        SetProviderServices("System.Data.SqlClient", System.Data.Entity.SqlServer.SqlProviderServices.Instance)
        ' The factory is evaluated each time a strategy is needed, so flag changes apply to the
        ' next operation.
        SetExecutionStrategy("System.Data.SqlClient",
            Function() If(SuspendExecutionStrategy, CType(New DefaultExecutionStrategy(), IDbExecutionStrategy), New SPIDBExecutionStrategy(5, TimeSpan.FromSeconds(15))))
    End Sub
End Class

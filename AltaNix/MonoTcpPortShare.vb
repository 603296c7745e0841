Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel

''' <summary>
''' Stand-in for .NET's in-process sharing of a net.tcp port, under Mono only. On .NET the hosts of
''' one process (the agent's journal, file-IO and status services) listen on one configured port,
''' each on its own path; Mono gives every host a listener of its own, so the second host on the
''' port fails with "address already in use". Here each host listens on a free loopback port of its
''' own, and one listener on the configured port hands every connection to the host whose path the
''' connection's preamble names (the net.tcp framing's via record), then relays the bytes both ways.
''' </summary>
Friend NotInheritable Class MonoTcpPortShare
    Friend Shared ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Private Shared ReadOnly s_Lock As New Object
    ' Per configured port: its listener and the hosts' local ports by service path.
    Private Shared ReadOnly s_Listeners As New Dictionary(Of Integer, TcpListener)
    Private Shared ReadOnly s_Routes As New Dictionary(Of Integer, Dictionary(Of String, Integer))

    ''' <summary>Routes Address's path on its port to a free local port; returns the URI the host listens on.</summary>
    Friend Shared Function Register(Host As ServiceHost, Address As Uri) As Uri
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim LocalPort As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Dim Path As String = Address.AbsolutePath.ToUpperInvariant
        SyncLock s_Lock
            If Not s_Listeners.ContainsKey(Address.Port) Then
                ' Bound as Mono's net.tcp listener binds a host name.
                Dim Bind As IPAddress = If(String.Equals(Address.Host, "localhost", StringComparison.OrdinalIgnoreCase), IPAddress.Any, Dns.GetHostEntry(Address.Host).AddressList(0))
                Dim Listener As New TcpListener(Bind, Address.Port)
                Listener.Start()
                s_Listeners(Address.Port) = Listener
                s_Routes(Address.Port) = New Dictionary(Of String, Integer)
                Listener.BeginAcceptTcpClient(AddressOf Accepted, Listener)
            End If
            s_Routes(Address.Port)(Path) = LocalPort
        End SyncLock
        Dim Release As EventHandler = Sub(sender, e) Unregister(Address.Port, Path)
        AddHandler Host.Closed, Release
        AddHandler Host.Faulted, Release
        Return New UriBuilder(Address) With {.Host = "127.0.0.1", .Port = LocalPort}.Uri
    End Function

    Private Shared Sub Unregister(Port As Integer, Path As String)
        SyncLock s_Lock
            If Not s_Routes.ContainsKey(Port) Then Exit Sub
            s_Routes(Port).Remove(Path)
            If s_Routes(Port).Count = 0 Then
                s_Listeners(Port).Stop()
                s_Listeners.Remove(Port)
                s_Routes.Remove(Port)
            End If
        End SyncLock
    End Sub

    Private Shared Sub Accepted(Result As IAsyncResult)
        Dim Listener As TcpListener = CType(Result.AsyncState, TcpListener)
        Dim Client As TcpClient
        Try
            Client = Listener.EndAcceptTcpClient(Result)
            Listener.BeginAcceptTcpClient(AddressOf Accepted, Listener)
        Catch ex As Exception
            Exit Sub ' the listener was stopped
        End Try
        Threading.Tasks.Task.Run(Sub() Relay(Client, CType(Listener.LocalEndpoint, IPEndPoint).Port))
    End Sub

    ''' <summary>Reads the preamble up to the via record, connects to the host of that path and relays.</summary>
    Private Shared Sub Relay(Client As TcpClient, Port As Integer)
        Dim Backend As TcpClient = Nothing
        Try
            Dim Incoming As NetworkStream = Client.GetStream
            Dim Preamble As New MemoryStream
            ' Version record (3 bytes), mode record (2), via record: 0x02, 7-bit length, UTF-8.
            Dim Head(5) As Byte
            ReadExactly(Incoming, Head, 6, Preamble)
            If Head(0) <> 0 OrElse Head(3) <> 1 OrElse Head(5) <> 2 Then Throw New ProtocolException("net.tcp preamble expected")
            Dim Length As Integer = 0, Shift As Integer = 0, B(0) As Byte
            Do
                ReadExactly(Incoming, B, 1, Preamble)
                Length = Length Or ((B(0) And &H7F) << Shift)
                Shift += 7
            Loop While (B(0) And &H80) <> 0
            Dim Via(Length - 1) As Byte
            ReadExactly(Incoming, Via, Length, Preamble)
            Dim Path As String = New Uri(Text.Encoding.UTF8.GetString(Via)).AbsolutePath.ToUpperInvariant
            Dim LocalPort As Integer
            SyncLock s_Lock
                Dim Routes As Dictionary(Of String, Integer) = Nothing
                If Not s_Routes.TryGetValue(Port, Routes) OrElse Not Routes.TryGetValue(Path, LocalPort) Then Throw New EndpointNotFoundException(Path)
            End SyncLock
            Backend = New TcpClient
            Backend.Connect(IPAddress.Loopback, LocalPort)
            Dim Outgoing As NetworkStream = Backend.GetStream
            Outgoing.Write(Preamble.ToArray, 0, CInt(Preamble.Length))
            ' Either side ending ends both.
            Dim Up = Incoming.CopyToAsync(Outgoing)
            Dim Down = Outgoing.CopyToAsync(Incoming)
            Threading.Tasks.Task.WaitAny(Up, Down)
        Catch ex As Exception
        Finally
            Client.Close()
            If Backend IsNot Nothing Then Backend.Close()
        End Try
    End Sub

    Private Shared Sub ReadExactly(Source As Stream, Buffer() As Byte, Count As Integer, Copy As MemoryStream)
        Dim Done As Integer = 0
        While Done < Count
            Dim Got As Integer = Source.Read(Buffer, Done, Count - Done)
            If Got = 0 Then Throw New EndOfStreamException
            Done += Got
        End While
        Copy.Write(Buffer, 0, Count)
    End Sub
End Class

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports meltalin.Network

Public Class NetworkTests
    Private Const PacketSize As Integer = 4096

    ' The server side: function 1 joins its two arguments and answers with a cookie, function 3 gives
    ' back the request cookie and extra request stream, function 4 sends its argument as extra response
    ' stream, any other throws.
    Private Shared Function Serve(ByVal ClassID As Short, ByVal FunctionID As Short, ByVal Args As Object(), ByVal RequestCookie As Object, ByRef ResponseCookie As Object, ByVal ExtraRequestStream As Stream, ByVal ExtraResponseStream As Stream) As Object
        If FunctionID = 3 Then Return RequestCookie & New StreamReader(ExtraRequestStream).ReadToEnd
        If FunctionID = 4 Then
            Dim data = Text.Encoding.UTF8.GetBytes(CStr(Args(0)))
            ExtraResponseStream.Write(data, 0, data.Length)
            Return Nothing
        End If
        If FunctionID <> 1 Then Throw New InvalidOperationException("no function " & FunctionID)
        ResponseCookie = "served " & ClassID
        Return CStr(Args(0)) & CStr(Args(1))
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ' The server side answers one message per Receive, on the caller's thread.
    Private Class TServer
        Inherits TNetClient
        Public Sub New(ByVal Channel As INetChannel)
            MyBase.New(New TNetTransaction(Channel, PacketSize))
            MethodCallRequested = AddressOf Serve
        End Sub
        Public Sub Receive()
            TryReceive()
        End Sub
    End Class

    ' A stream whose writes wait until Release is set, so its reader stops in the middle.
    Private Class TSlowStream
        Inherits MemoryStream
        Public Release As New Threading.ManualResetEvent(False)
        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Release.WaitOne(10000)
            MyBase.Write(buffer, offset, count)
        End Sub
    End Class

    ' Runs a client call while the server answers it; both with a time limit, so a lost message
    ' fails the test instead of hanging it.
    Private Shared Function Exchange(Of T)(ByVal Server As TServer, ByVal ClientCall As Func(Of T)) As T
        Dim answer = Task.Run(ClientCall)
        Assert.True(Task.Run(AddressOf Server.Receive).Wait(10000), "the server got no message within 10 s")
        Assert.True(answer.Wait(10000), "the client got no answer within 10 s")
        Return answer.Result
    End Function

    ' Pings and calls from a client to a server over the given pair of channels.
    Private Shared Sub PingAndCall(ByVal ServerChannel As INetChannel, ByVal ClientChannel As INetChannel)
        Dim server As New TServer(ServerChannel)
        Dim client As New TNetClient(New TNetTransaction(ClientChannel, PacketSize))
        Assert.True(Exchange(server, Function() client.Ping()) >= 0)
        Dim cookie As Object = Nothing
        ' The long argument and result take several packets each way.
        Dim x As New String("x"c, 3 * PacketSize)
        Assert.Equal("ab" & x, Exchange(server, Function() client.CallFunction(7, 1, New Object() {"ab", x}, Nothing, cookie, Nothing, Nothing)))
        Assert.Equal("served 7", cookie)
        ' An exception of the server's function comes back as the call's exception.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Exchange(server, Function() client.CallFunction(7, 2, Nothing)))
        Assert.Contains("no function 2", ex.ToString)
        ' The handler reads the extra request stream from its start and gets the cookie set before.
        Dim extra As New MemoryStream(Text.Encoding.UTF8.GetBytes("data"))
        Assert.Equal("c data", Exchange(server, Function() client.CallFunction(7, 3, Nothing, "c ", cookie, extra, Nothing)))
        ' An extra request stream that was just written is sent whole, as its length says.
        extra = New MemoryStream
        extra.Write(Text.Encoding.UTF8.GetBytes("data"), 0, 4)
        Assert.Equal("c data", Exchange(server, Function() client.CallFunction(7, 3, Nothing, "c ", cookie, extra, Nothing)))
        client.SetCookie("set")
        Assert.Equal("set", Exchange(server, Function() client.CallFunction(7, 3, Nothing)))
        ' A procedure reaches the server with its arguments (function 1 throws without them).
        Exchange(server, Function()
                             client.CallProcedure(7, 1, "a", "b")
                             Return True
                         End Function)
        ClientChannel.Close()
        ServerChannel.Close()
    End Sub

    <Fact>
    Public Sub TcpPingAndCallFunction()
        Dim ep As New IPEndPoint(IPAddress.Loopback, FreePort())
        Dim serverChannel = TNetTcpChannel.Create(ep, PacketSize)
        Dim clientChannel = TNetTcpChannel.Open(ep, PacketSize)
        ' The server channel takes the connection on its own thread: wait until it has its stream.
        Dim stream = GetType(TNetTcpChannel).GetField("Stream", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim until = Now.AddSeconds(10)
        Do While stream.GetValue(serverChannel) Is Nothing AndAlso Now < until
            Threading.Thread.Sleep(10)
        Loop
        PingAndCall(serverChannel, clientChannel)
        ' Close stops listening: the end point can be taken again.
        TNetTcpChannel.Create(ep, PacketSize).Close()

        ' A created channel that reads before any peer has connected waits for the peer.
        serverChannel = TNetTcpChannel.Create(ep, PacketSize)
        Dim server As New TServer(serverChannel)
        Dim received = Task.Run(AddressOf server.Receive)
        Assert.False(received.Wait(200), "the server read before any peer connected")
        clientChannel = TNetTcpChannel.Open(ep, PacketSize)
        Assert.True(New TNetClient(New TNetTransaction(clientChannel, PacketSize)).Ping() >= 0)
        Assert.True(received.Wait(10000))
        clientChannel.Close()
        serverChannel.Close()

        ' Nothing listens on a fresh free port: opening it fails with the socket's error.
        Assert.Throws(Of SocketException)(Sub() TNetTcpChannel.Open(New IPEndPoint(IPAddress.Loopback, FreePort()), PacketSize))
    End Sub

    <Fact>
    Public Sub UdpPingAndCallFunction()
        ' The UDP channels use the given port and the one above it.
        Dim serverChannel As TNetUdpChannel = Nothing, clientChannel As TNetUdpChannel = Nothing
        Do While clientChannel Is Nothing
            Dim ep As New IPEndPoint(IPAddress.Loopback, FreePort())
            Try
                serverChannel = TNetUdpChannel.Create(ep, PacketSize)
                clientChannel = TNetUdpChannel.Open(ep, PacketSize)
            Catch ex As SocketException
                If serverChannel IsNot Nothing Then serverChannel.Close()
            End Try
        Loop
        PingAndCall(serverChannel, clientChannel)

        ' A peer at another address (as on another machine) pings a created channel and gets its answer.
        Dim serverEnd As New IPEndPoint(IPAddress.Loopback, FreePort())
        serverChannel = TNetUdpChannel.Create(serverEnd, PacketSize)
        Dim server As New TServer(serverChannel)
        Dim received = Task.Run(AddressOf server.Receive)
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
            peer.Client.ReceiveTimeout = 10000
            Dim ping = BitConverter.GetBytes(1).Concat({CByte(ENetMessageTyp.Ping)}).ToArray
            peer.Send(ping, ping.Length, serverEnd)
            Dim from As IPEndPoint = Nothing
            Assert.Equal(BitConverter.GetBytes(1).Concat({CByte(ENetMessageTyp.PingResult)}), peer.Receive(from))
        End Using
        Assert.True(received.Wait(10000))

        ' A client that receives on its own thread (or the thread pool) gets a whole answer although the
        ' server pings it while the caller is still reading that answer.
        Dim x As New String("x"c, 3 * PacketSize)
        clientChannel = TNetUdpChannel.Open(serverEnd, PacketSize)
        For Each UseThreadPool In {False, True}
            Dim client As New TNetClient(New TNetTransaction(clientChannel, PacketSize))
            ' A ping before receiving leaves no answer behind for the first receiving call.
            Assert.True(Exchange(server, Function() client.Ping()) >= 0)
            client.StartReceiving(UseThreadPool)
            Dim slow As New TSlowStream
            Dim answer = Task.Run(Function() client.CallFunction(7, 4, New Object() {x}, Nothing, Nothing, Nothing, slow))
            Assert.True(Task.Run(AddressOf server.Receive).Wait(10000))
            Assert.True(Task.Run(Function() server.Ping()).Wait(10000), "the receiving client did not answer the ping")
            slow.Release.Set()
            Assert.True(answer.Wait(10000))
            Assert.Equal(x, Text.Encoding.UTF8.GetString(slow.ToArray))
            client.StopReceiving()
        Next
        clientChannel.Close()
        serverChannel.Close()
    End Sub
End Class

Imports System.Net.Sockets

Namespace Network

    ''' <summary>
    ''' A TCP channel that is its own reader and writer. Create listens and adopts each incoming
    ''' connection in turn, while Open connects at once. Read and Write block until a stream exists.
    ''' </summary>
    Public Class TNetTcpChannel
        Implements INetChannel
        Implements INetChannelWriter
        Implements INetChannelReader

        Dim _MaxPacketSize As Integer

        Dim Stream As NetworkStream

        Dim Client As TcpClient
        Dim Listener As TcpListener

        ''' <summary>
        ''' SyncRoot guards Client, Stream and Closed, which the Listen thread changes while Close,
        ''' Read and Write use them.
        ''' </summary>
        Dim SyncRoot As New Object
        Dim Closed As Boolean
        ' Set once the channel has its stream (or is closed): a created channel gets it when a peer connects.
        Dim Connected As New System.Threading.ManualResetEvent(False)

        ''' <summary>
        ''' Open sets Connected right after connecting. Create leaves it unset until Listen accepts
        ''' a peer or Close runs.
        ''' </summary>
        Private Sub New(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer, ByVal Create As Boolean)
            _MaxPacketSize = PacketSize
            If Create Then
                Listener = New TcpListener(EndPoint)
                Listener.Start()
                Dim ClientThread As New System.Threading.Thread(AddressOf Listen)
                ' A background thread does not keep the process alive once foreground threads end.
                ClientThread.IsBackground = True
                ClientThread.Start()
            Else
                Client = New TcpClient()
                Client.Connect(EndPoint)
                Stream = Client.GetStream
                Connected.Set()
            End If
        End Sub

        ''' <summary>
        ''' Accepts connections until the listener fails or is stopped. Each new client replaces and
        ''' closes the previous one, so only the latest peer is served.
        ''' </summary>
        Private Sub Listen()
            Do
                Dim NewClient As TcpClient
                Try
                    ' Listener.Stop in Close makes AcceptTcpClient throw one of the exceptions
                    ' caught below, which ends this loop.
                    NewClient = Listener.AcceptTcpClient()
                Catch ex As SocketException
                    Exit Do
                Catch ex As ObjectDisposedException
                    Exit Do
                Catch ex As InvalidOperationException
                    Exit Do
                End Try
                SyncLock SyncRoot
                    ' If Close ran while this accept was completing, the just-accepted client is
                    ' closed instead of adopted.
                    If Closed Then
                        NewClient.Close()
                        Exit Do
                    End If
                    If Client IsNot Nothing Then Client.Close()
                    Client = NewClient
                    Stream = NewClient.GetStream
                    Connected.Set()
                End SyncLock
            Loop
        End Sub

        Public Overloads Shared Function Create(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer) As TNetTcpChannel
            Return New TNetTcpChannel(EndPoint, PacketSize, True)
        End Function

        Public Overloads Shared Function Open(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer) As TNetTcpChannel
            Return New TNetTcpChannel(EndPoint, PacketSize, False)
        End Function

        ''' <summary>
        ''' Sets Closed, stops the listener and closes the client. Setting Connected releases any
        ''' Read or Write still blocked waiting for a stream.
        ''' </summary>
        Public Sub Close() Implements INetChannel.Close
            SyncLock SyncRoot
                Closed = True
                If Listener IsNot Nothing Then Listener.Stop()
                If Client IsNot Nothing Then Client.Close()
                Connected.Set()
            End SyncLock
        End Sub

        ReadOnly Property Reader As INetChannelReader Implements INetChannel.Reader
            Get
                Return Me
            End Get
        End Property

        ReadOnly Property Writer As INetChannelWriter Implements INetChannel.Writer
            Get
                Return Me
            End Get
        End Property

        Private Sub CloseWriter() Implements INetChannelWriter.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize As Integer
            Get
                Return _MaxPacketSize
            End Get
        End Property

        ''' <summary>
        ''' Waits for a stream and takes a snapshot of it under the lock. The write itself runs
        ''' outside the lock so a long send does not stop Listen from swapping clients.
        ''' </summary>
        Private Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements INetChannelWriter.Write
            Dim S As NetworkStream
            Connected.WaitOne()
            SyncLock SyncRoot
                S = Stream
            End SyncLock
            S.Write(buffer, offset, count)
        End Sub

        Private Sub CloseReader() Implements INetChannelReader.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize2 As Integer
            Get
                Return _MaxPacketSize
            End Get
        End Property

        ''' <summary>
        ''' Returns what NetworkStream.Read returns: possibly fewer bytes than count, and 0 once the
        ''' peer has closed the connection.
        ''' </summary>
        Private Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements INetChannelReader.Read
            Dim S As NetworkStream
            Connected.WaitOne()
            SyncLock SyncRoot
                S = Stream
            End SyncLock
            Return S.Read(buffer, offset, count)
        End Function

        ''' <summary>
        ''' Reports True regardless of the socket's state.
        ''' </summary>
        ReadOnly Property IsConnected As Boolean Implements INetChannel.IsConnected
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ChannelType As ENetChannelType Implements INetChannel.ChannelType
            Get
                Return ENetChannelType.Socket
            End Get
        End Property
    End Class
End Namespace

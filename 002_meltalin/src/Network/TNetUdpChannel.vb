Imports System.Net.Sockets

Namespace Network

    ''' <summary>
    ''' A UDP channel that is its own reader and writer; each Write sends one datagram and each Read
    ''' takes one. Example: Create on port 5000 binds 5000, while Open to 5000 binds local port 5001
    ''' and connects to 5000, which is where the created side sends first.
    ''' </summary>
    Public Class TNetUdpChannel
        Implements INetChannel
        Implements INetChannelWriter
        Implements INetChannelReader

        Dim _MaxPacketSize As Integer

        Dim Client As UdpClient
        ''' <summary>
        ''' The peer address for the created side. Client.Receive updates it ByRef on each Read.
        ''' </summary>
        Dim RemoteEndPoint As System.Net.IPEndPoint
        ''' <summary>
        ''' True on the side made by Create, which is not connected and so must name the target on
        ''' every send.
        ''' </summary>
        Dim Created As Boolean

        Dim Listener As TcpListener

        Private Sub New(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer, ByVal Create As Boolean)
            _MaxPacketSize = PacketSize
            If Create Then
                Created = True
                Client = New UdpClient(EndPoint)
                ' Not connected: Read takes the peer from each datagram; until the first, it is taken to be at the next port.
                RemoteEndPoint = New System.Net.IPEndPoint(EndPoint.Address, EndPoint.Port + 1)
            Else
                ' Binding port + 1 makes the opener match the created side's default target. A
                ' port of 65535 gives 65536, which IPEndPoint rejects with
                ' ArgumentOutOfRangeException.
                Client = New UdpClient(New System.Net.IPEndPoint(System.Net.IPAddress.Any, EndPoint.Port + 1))
                Client.Connect(EndPoint)
                RemoteEndPoint = EndPoint
            End If
        End Sub

        Public Overloads Shared Function Create(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer) As TNetUdpChannel
            Return New TNetUdpChannel(EndPoint, PacketSize, True)
        End Function

        Public Overloads Shared Function Open(ByVal EndPoint As System.Net.IPEndPoint, ByVal PacketSize As Integer) As TNetUdpChannel
            Return New TNetUdpChannel(EndPoint, PacketSize, False)
        End Function

        Public Sub Close() Implements INetChannel.Close
            Client.Close()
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
        ''' The created side uses SendTo toward the last known sender, while the opened, connected
        ''' side uses Send. A count above the maximum datagram size fails with a SocketException.
        ''' </summary>
        Private Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements INetChannelWriter.Write
            If Created Then
                Client.Client.SendTo(buffer, offset, count, SocketFlags.None, RemoteEndPoint)
            Else
                Client.Client.Send(buffer, offset, count, SocketFlags.None)
            End If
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
        ''' Receive blocks for one datagram and sets RemoteEndPoint to its sender, so the created
        ''' side's later writes go to whoever sent last.
        ''' </summary>
        Private Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements INetChannelReader.Read
            Dim Data = Client.Receive(RemoteEndPoint)
            ' A datagram is read whole, as the rest of it would be lost: count does not cut it.
            Dim Length = Math.Min(Data.Length, buffer.Length - offset)
            ' Copies only what fits after offset: a 1500-byte datagram into a 1024-byte buffer at
            ' offset 0 returns 1024 and drops the remaining 476.
            Array.Copy(Data, 0, buffer, offset, Length)
            Return Length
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

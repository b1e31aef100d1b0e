Imports System.IO

Namespace Network

    ''' <summary>
    ''' Carries whole messages over a channel: each message is framed by its length (4 bytes) and sent
    ''' in packets of PacketSize bytes, every packet written from the start of one buffer (the UDP
    ''' channel sends one datagram per Write and copies each datagram to the start of the read buffer).
    ''' </summary>
    Public Class TNetTransaction
        Private _Channel As INetChannel
        Private WriteBuffer() As Byte
        Private ReadBuffer() As Byte

        Public Sub New(ByVal Channel As INetChannel, ByVal PacketSize As Integer)
            _Channel = Channel
            ReDim WriteBuffer(PacketSize - 1)
            ReDim ReadBuffer(PacketSize - 1)
        End Sub

        Public ReadOnly Property Channel As INetChannel
            Get
                Return _Channel
            End Get
        End Property

        ''' <summary>
        ''' The requesting side of a fast IPC channel gets its answer by reading right after writing.
        ''' </summary>
        Public ReadOnly Property IsFastIpcRequest As Boolean
            Get
                Return _Channel.ChannelType = ENetChannelType.Request
            End Get
        End Property

        ''' <summary>
        ''' Writes the whole content of ms as one message.
        ''' </summary>
        Public Sub Write(ByVal ms As MemoryStream)
            Dim Frame As New MemoryStream(CInt(ms.Length) + 4)
            Frame.Write(BitConverter.GetBytes(CInt(ms.Length)), 0, 4)
            ms.WriteTo(Frame)
            Frame.Position = 0
            Dim Count = Frame.Read(WriteBuffer, 0, WriteBuffer.Length)
            Do While Count > 0
                If Frame.Position = Frame.Length AndAlso TypeOf _Channel Is TNetFastIpcChannelRequest Then
                    CType(_Channel, TNetFastIpcChannelRequest).IsLastPacket = True
                End If
                _Channel.Writer.Write(WriteBuffer, 0, Count)
                Count = Frame.Read(WriteBuffer, 0, WriteBuffer.Length)
            Loop
        End Sub

        ''' <summary>
        ''' Reads one whole message into ms (cleared first) and sets its position to 0. ms is touched
        ''' only once the message is complete.
        ''' </summary>
        Public Sub Read(ByVal ms As MemoryStream)
            Dim Frame As New MemoryStream
            Dim Length As Integer = -1
            Do While Length < 0 OrElse Frame.Length < Length + 4
                Dim Wanted = If(Length < 0, 4, Length + 4) - CInt(Frame.Length)
                Dim Count = _Channel.Reader.Read(ReadBuffer, 0, Math.Min(ReadBuffer.Length, Wanted))
                If Count <= 0 Then Throw New IOException("The channel was closed.")
                Frame.Write(ReadBuffer, 0, Count)
                If Length < 0 AndAlso Frame.Length >= 4 Then Length = BitConverter.ToInt32(Frame.GetBuffer, 0)
            Loop
            ms.Position = 0
            ms.SetLength(0)
            ms.Write(Frame.GetBuffer, 4, Length)
            ms.Position = 0
        End Sub
    End Class
End Namespace

Imports meltalin.Api

Namespace Network

    ''' <summary>
    ''' Passes packets through a named memory-mapped file. An 8-byte header holds the packet size at
    ''' offset 0 and a thread ID at offset 4, followed by PacketSize data bytes. Each side signals
    ''' the other by posting registered messages to the other's thread queue. Write stores the data
    ''' after the header, posts DataAviable and blocks for a reply message, while Read blocks for a
    ''' message and copies the data if it was DataAviable.
    ''' </summary>
    Public Class _TNetFastIpcChannel
        Implements INetChannel
        Implements INetChannelWriter
        Implements INetChannelReader

        Dim Map As TMemoryMappedFile
        Dim View As TMemoryMappedFileView
        ''' <summary>
        ''' Two Int32 values: the packet size, then a thread ID.
        ''' </summary>
        Dim HeaderSize As Integer = 8
        Dim LocalThreadID As Integer = -1
        Dim RemoteThreadID As Integer = -1
        Dim PacketSize As Integer

        Dim ConfigView As TMemoryMappedFileView

        ''' <summary>
        ''' RegisterWindowMessage returns the same ID for the same string in every process of the
        ''' session, so both ends agree on these message numbers.
        ''' </summary>
        Dim MsgConnected As Integer
        Dim MsgDataAviable As Integer
        Dim MsgDataReaded As Integer

        ''' <summary>
        ''' Maps the registered IDs to small values. Kein stands for any message that is not one of
        ''' them.
        ''' </summary>
        Private Enum EMessage As Byte
            Kein = 0
            DataReaded = 1
            DataAviable = 2
            Connected = 3
        End Enum


        Dim LastMessage As EMessage
        ''' <summary>
        ''' The last MSG taken by GetMessage. Its wParam may carry the sender's thread ID.
        ''' </summary>
        Dim ReceivedMessage As MSG

        ''' <summary>
        ''' The creator sizes the map and writes its packet size and thread ID into the header. The
        ''' opener reads both back, so it must run after the creator has written them.
        ''' </summary>
        Private Sub New(ByVal PortName As String, ByVal PacketSize As Integer, ByVal Create As Boolean)
            Me.PacketSize = PacketSize
            Me.LocalThreadID = AppDomain.GetCurrentThreadId()
            Me.MsgConnected = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_connected")
            Me.MsgDataAviable = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_aviable")
            Me.MsgDataReaded = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_readed")
            If Create Then
                Map = TMemoryMappedFile.Create(Kernel32.MapProtection.PageReadWrite, HeaderSize + PacketSize, PortName)
                ConfigView = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize)
                ConfigView.WriteInteger(PacketSize, 0)
                ConfigView.WriteInteger(LocalThreadID, 4)
                View = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize + PacketSize)
            Else
                Map = TMemoryMappedFile.Open(Kernel32.MapAccess.FileMapAllAccess, PortName)
                ConfigView = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize)
                PacketSize = ConfigView.ReadInteger(0)
                Me.PacketSize = PacketSize
                RemoteThreadID = ConfigView.ReadInteger(4)
                View = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize + PacketSize)
            End If
        End Sub

        Public Overloads Shared Function Create(ByVal PortName As String, ByVal PacketSize As Integer) As _TNetFastIpcChannel
            Return New _TNetFastIpcChannel(PortName, PacketSize, True)
        End Function

        Public Overloads Shared Function Open(ByVal PortName As String) As _TNetFastIpcChannel
            Return New _TNetFastIpcChannel(PortName, -1, False)
        End Function


#Region "Base Channel Funktionen"

        Public Sub Close() Implements INetChannel.Close
            View.Close()
            Map.Close()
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

#End Region

#Region "Writer"
        Private Sub CloseWriter() Implements INetChannelWriter.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize As Integer
            Get
                Return PacketSize
            End Get
        End Property

        Private Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements INetChannelWriter.Write
            ' Skip and Take copy count bytes from offset, which are written after the header. The
            ' post carries this thread's ID in wParam so the reader learns whom to answer. The
            ' write then blocks until the peer posts any recognized message.
            View.Write(buffer.Skip(offset).Take(count).ToArray, HeaderSize)
            Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataAviable, AppDomain.GetCurrentThreadId, 0)
            WaitForMessage()
        End Sub
#End Region

#Region "Reader"
        Private Sub CloseReader() Implements INetChannelReader.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize2 As Integer
            Get
                Return PacketSize
            End Get
        End Property

        ''' <summary>
        ''' Translates the registered ID into EMessage. A nonzero wParam on a recognized message
        ''' becomes the new RemoteThreadID; a wParam of 0 keeps the current target.
        ''' </summary>
        Private Sub SetLastMessage()
            Select Case ReceivedMessage.message
                Case MsgDataAviable
                    LastMessage = EMessage.DataAviable
                Case MsgDataReaded
                    LastMessage = EMessage.DataReaded
                Case MsgConnected
                    LastMessage = EMessage.Connected
                Case Else
                    LastMessage = EMessage.Kein
            End Select
            If LastMessage <> EMessage.Kein AndAlso ReceivedMessage.wParam > 0 Then
                RemoteThreadID = ReceivedMessage.wParam
            End If
        End Sub

        ''' <summary>
        ''' GetMessage blocks on the calling thread's own queue, so the waiting thread must be the
        ''' one the peer posts to. Unrecognized messages are removed from the queue without being
        ''' dispatched.
        ''' </summary>
        Private Function WaitForMessage() As EMessage
            Do
                User32.GetMessage(ReceivedMessage, Nothing, 0, 0)
                SetLastMessage()
            Loop While LastMessage = EMessage.Kein
            Return LastMessage
        End Function

        ''' <summary>
        ''' Publishes the thread that last called Read at header offset 4, for the peer's
        ''' GetResponser. Until Read has run, ReadingThreadID is -1.
        ''' </summary>
        Friend Sub ConfigAsResponser()
            ConfigView.WriteInteger(ReadingThreadID, 4)
        End Sub

        Friend Sub GetResponser()
            RemoteThreadID = ConfigView.ReadInteger(4)
        End Sub

        Dim ReadingThreadID As Integer = -1
        ''' <summary>
        ''' Records the calling thread, then blocks for a message. On DataAviable it returns what
        ''' View.Read copies from the header offset, since offset and count are not passed on. Any
        ''' other recognized message gives -1.
        ''' </summary>
        Private Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements INetChannelReader.Read
            ReadingThreadID = AppDomain.GetCurrentThreadId()
            If WaitForMessage() = EMessage.DataAviable Then
                Return View.Read(buffer, HeaderSize)
            Else
                Return -1
            End If
        End Function
#End Region

        ''' <summary>
        ''' Reports True without checking the peer.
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

    ''' <summary>
    ''' The serving end of fast IPC. It creates the map, writes the packet size and, through
    ''' InitConnection, its thread ID. Read waits for a message, copies the data and acknowledges
    ''' with DataReaded. When a packet arrives with lParam 1, the acknowledgment is left to Write,
    ''' which then posts DataReadedAndWrited instead of DataAviable.
    ''' </summary>
    Public Class TNetFastIpcChannelResponse
        Implements INetChannel
        Implements INetChannelWriter
        Implements INetChannelReader

        Dim Map As TMemoryMappedFile
        Dim View As TMemoryMappedFileView
        Dim ConfigView As TMemoryMappedFileView
        Dim HeaderSize As Integer = 8
        Dim PacketSize As Integer
        Dim LocalThreadID As Integer = -1
        Dim RemoteThreadID As Integer = -1

        Dim MsgConnected As Integer
        Dim MsgDataAviable As Integer
        Dim MsgDataReaded As Integer
        ''' <summary>
        ''' Registered ID for the combined message that tells the requester its last packet was read
        ''' and an answer is ready.
        ''' </summary>
        Dim MsgDataReadedAndWrited As Integer

        Dim Inited As Boolean = False


        Dim LastMessage As ENetFastIpcChannelMessage
        Dim ReceivedMessage As MSG

        Public Sub New(ByVal PortName As String, ByVal PacketSize As Integer)
            Me.PacketSize = PacketSize
            Map = TMemoryMappedFile.Create(Kernel32.MapProtection.PageReadWrite, HeaderSize + PacketSize, PortName)
            ConfigView = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize)
            ConfigView.WriteInteger(PacketSize, 0)
            View = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize + PacketSize)
            Me.MsgConnected = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_connected")
            Me.MsgDataAviable = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_aviable")
            Me.MsgDataReaded = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_readed")
            Me.MsgDataReadedAndWrited = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_readed_and_writed")
        End Sub

        Public Sub InitConnection()
            InitConnection(AppDomain.GetCurrentThreadId)
        End Sub
        ''' <summary>
        ''' Writes the calling thread's ID at header offset 4, so a requester that opens the map
        ''' later, or calls its own InitConnection, posts here. The RequestThreadID argument is not
        ''' used.
        ''' </summary>
        Public Sub InitConnection(ByVal RequestThreadID As Integer)
            LocalThreadID = AppDomain.GetCurrentThreadId()
            ConfigView.WriteInteger(LocalThreadID, 4)
        End Sub

#Region "Channel"
        Public Sub Close() Implements INetChannel.Close
            View.Close()
            ConfigView.Close()
            Map.Close()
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
#End Region

#Region "Writer"

        ''' <summary>
        ''' Recognizes the same messages as the requester, plus DataReadedAndWrited. A nonzero
        ''' wParam, the requester's thread ID, becomes the posting target.
        ''' </summary>
        Private Sub SetLastMessage()
            Select Case ReceivedMessage.message
                Case MsgDataAviable
                    LastMessage = ENetFastIpcChannelMessage.DataAviable
                Case MsgDataReaded
                    LastMessage = ENetFastIpcChannelMessage.DataReaded
                Case MsgDataReadedAndWrited
                    LastMessage = ENetFastIpcChannelMessage.DataReadedAndWrited
                Case MsgConnected
                    LastMessage = ENetFastIpcChannelMessage.Connected
                Case Else
                    LastMessage = ENetFastIpcChannelMessage.Kein
            End Select
            If LastMessage <> ENetFastIpcChannelMessage.Kein AndAlso ReceivedMessage.wParam > 0 Then
                RemoteThreadID = ReceivedMessage.wParam
            End If
        End Sub

        Private Function WaitForMessage() As ENetFastIpcChannelMessage
            Do
                User32.GetMessage(ReceivedMessage, Nothing, 0, 0)
                SetLastMessage()
            Loop While LastMessage = ENetFastIpcChannelMessage.Kein
            Return LastMessage
        End Function

        Public Sub Close1() Implements INetChannelWriter.Close
            Close()
        End Sub

        Public ReadOnly Property MaxPacketSize As Integer
            Get
                Return PacketSize
            End Get
        End Property


        ''' <summary>
        ''' lParam 1 on the last received message means the requester flagged its last packet and is
        ''' blocked in Write. DataReadedAndWrited then serves as both the acknowledgment and the
        ''' data notice. Either way, this Write does not wait for a reply.
        ''' </summary>
        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements INetChannelWriter.Write
            View.Write(buffer.Skip(offset).Take(count).ToArray, HeaderSize)
            If ReceivedMessage.lParam <> 1 Then
                Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataAviable, 0, 0)
            Else
                Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataReadedAndWrited, 0, 0)
            End If
        End Sub
#End Region

#Region "Reader"
        Public Sub Close2() Implements INetChannelReader.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize2 As Integer
            Get
                Return PacketSize
            End Get
        End Property

        ''' <summary>
        ''' Runs InitConnection while Inited is False, then waits for any recognized message and
        ''' copies the data from after the header.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements INetChannelReader.Read
            If Not Inited Then InitConnection()
            WaitForMessage()
            Try
                Return View.Read(buffer, HeaderSize)
            Finally
                ' For a packet sent with lParam 1 no DataReaded is posted; the following Write's
                ' DataReadedAndWrited stands in for it.
                If ReceivedMessage.lParam = 1 Then
                Else
                    Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataReaded, 0, 0)
                End If
            End Try
        End Function
#End Region

        ReadOnly Property IsConnected As Boolean Implements INetChannel.IsConnected
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ChannelType As ENetChannelType Implements INetChannel.ChannelType
            Get
                Return ENetChannelType.Response
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The requesting end of fast IPC. It opens the map by name and reads the packet size and
    ''' responder thread ID from the header, so the responder must have created the map before this
    ''' runs.
    ''' </summary>
    Public Class TNetFastIpcChannelRequest
        Implements INetChannel
        Implements INetChannelWriter
        Implements INetChannelReader

        Dim Map As TMemoryMappedFile
        Dim View As TMemoryMappedFileView
        Dim ConfigView As TMemoryMappedFileView
        Dim HeaderSize As Integer = 8
        Dim PacketSize As Integer
        Dim RemoteThreadID As Integer = -1

        Dim MsgConnected As Integer
        Dim MsgDataAviable As Integer
        Dim MsgDataReaded As Integer

        Dim MsgDataReadedAndWrited As Integer

        ''' <summary>
        ''' Set by the caller before writing the final packet of a request. Write sends that packet
        ''' with lParam 1 and clears the flag.
        ''' </summary>
        Friend IsLastPacket As Boolean = False

        Dim LastMessage As ENetFastIpcChannelMessage
        Dim ReceivedMessage As MSG

        ''' <summary>
        ''' Rereads the responder's thread ID, for when the responder published it after this
        ''' channel opened the map.
        ''' </summary>
        Public Sub InitConnection()
            RemoteThreadID = ConfigView.ReadInteger(4)
        End Sub

        Public Sub New(ByVal PortName As String)
            Map = TMemoryMappedFile.Open(Kernel32.MapAccess.FileMapAllAccess, PortName)
            ConfigView = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize)
            PacketSize = ConfigView.ReadInteger(0)
            RemoteThreadID = ConfigView.ReadInteger(4)
            View = Map.MapView2(Kernel32.MapAccess.FileMapAllAccess, 0, HeaderSize + PacketSize)
            Me.MsgConnected = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_connected")
            Me.MsgDataAviable = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_aviable")
            Me.MsgDataReaded = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_readed")
            Me.MsgDataReadedAndWrited = User32.RegisterWindowMessage("meltalin.net.fastipc.msg.msg_data_readed_and_writed")
        End Sub

        Public Sub Close() Implements INetChannel.Close
            View.Close()
            ConfigView.Close()
            Map.Close()
        End Sub


#Region "Channel"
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
#End Region

#Region "Writer"

        Public Sub Close1() Implements INetChannelWriter.Close
            Close()
        End Sub

        Public ReadOnly Property MaxPacketSize As Integer
            Get
                Return PacketSize
            End Get
        End Property

        ''' <summary>
        ''' Posts DataAviable with this thread's ID, so the responder can answer it. For a normal
        ''' packet the wait ends on the responder's DataReaded. For a last packet the wait ends on
        ''' the reply's DataReadedAndWrited or DataAviable, since no DataReaded is posted for it.
        ''' </summary>
        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements INetChannelWriter.Write
            View.Write(buffer.Skip(offset).Take(count).ToArray, HeaderSize)
            If IsLastPacket Then
                IsLastPacket = False
                Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataAviable, AppDomain.GetCurrentThreadId, 1)
            Else
                Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataAviable, AppDomain.GetCurrentThreadId, 0)
            End If
            WaitForMessage()
        End Sub
#End Region

#Region "Reader"
        Public Sub Close2() Implements INetChannelReader.Close
            Close()
        End Sub

        Private ReadOnly Property MaxPacketSize2 As Integer
            Get
                Return PacketSize
            End Get
        End Property

        ''' <summary>
        ''' If Write's wait already consumed DataReadedAndWrited, the data is in the view, so no
        ''' second wait is needed. Resetting LastMessage to Kein makes the next Read wait.
        ''' DataReaded is posted only after the copy.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements INetChannelReader.Read
            If LastMessage <> ENetFastIpcChannelMessage.DataReadedAndWrited Then
                WaitForMessage()
            End If
            LastMessage = ENetFastIpcChannelMessage.Kein

            Read = View.Read(buffer, HeaderSize)
            Dim ret = User32.PostThreadMessage(RemoteThreadID, MsgDataReaded, AppDomain.GetCurrentThreadId, 0)
        End Function
#End Region

        ''' <summary>
        ''' Unlike the other classes, this ignores wParam, so the target stays the thread ID read
        ''' from the header.
        ''' </summary>
        Private Sub SetLastMessage()
            Select Case ReceivedMessage.message
                Case MsgDataAviable
                    LastMessage = ENetFastIpcChannelMessage.DataAviable
                Case MsgDataReaded
                    LastMessage = ENetFastIpcChannelMessage.DataReaded
                Case MsgDataReadedAndWrited
                    LastMessage = ENetFastIpcChannelMessage.DataReadedAndWrited
                Case MsgConnected
                    LastMessage = ENetFastIpcChannelMessage.Connected
                Case Else
                    LastMessage = ENetFastIpcChannelMessage.Kein
            End Select
        End Sub

        Private Function WaitForMessage() As ENetFastIpcChannelMessage
            Do
                User32.GetMessage(ReceivedMessage, Nothing, 0, 0)
                SetLastMessage()
            Loop While LastMessage = ENetFastIpcChannelMessage.Kein
            Return LastMessage
        End Function

        ReadOnly Property IsConnected As Boolean Implements INetChannel.IsConnected
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Request is reported here, where the responder reports Response.
        ''' </summary>
        ReadOnly Property ChannelType As ENetChannelType Implements INetChannel.ChannelType
            Get
                Return ENetChannelType.Request
            End Get
        End Property

    End Class

End Namespace

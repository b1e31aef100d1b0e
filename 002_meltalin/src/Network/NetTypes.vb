' Shared declarations for the network layer: a delegate that answers a remote call identified by
' class and function numbers, and enums for channel kinds, message kinds and fast-IPC channel
' signals. It also declares channel interfaces split into a reader and a writer, each with its own
' Close. ResponseCookie is ByRef, so a handler can return a second value beside its result.
Namespace Network
Public Delegate Function DMethodCallRequested(ByVal ClassID As Short, ByVal FunctionID As Short, ByVal Args As Object(), ByVal RequestCookie As Object, ByRef ResponseCookie As Object, ByVal ExtraRequestStream As System.IO.Stream, ByVal ExtraResponseStream As System.IO.Stream) As Object

Public Enum ENetChannelType As Byte
    Socket = 0
    Response = 1
    Request = 2
End Enum

Friend Enum ENetFastIpcChannelMessage As Byte
    Kein = 0
    DataReaded = 1
    DataAviable = 2
    DataReadedAndWrited = 3
    Connected = 4
End Enum

Public Enum ENetMessageTyp As Byte
    Ping = 1
    PingResult = 2
    CallFunctionRequest = 3
    CallFunctionResponse = 4
End Enum

Public Interface INetChannel
    ReadOnly Property Reader As INetChannelReader
    ReadOnly Property Writer As INetChannelWriter
    ReadOnly Property IsConnected As Boolean
    ReadOnly Property ChannelType As ENetChannelType
    Sub Close()
End Interface

Public Interface INetChannelReader
    Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
    Sub Close()
End Interface

Public Interface INetChannelWriter
    Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
    Sub Close()
End Interface
End Namespace

Imports meltalin.Api
Imports System.IO
Imports System.Threading

Namespace Network

    ''' <summary>
    ''' Runs request/response calls over a TNetTransaction and also serves calls from the peer.
    ''' Outgoing requests are built in RequestStream and their replies are read through
    ''' ReceiveReader from ReceiveStream. Incoming Ping and CallFunctionRequest messages are
    ''' answered through ResultStream, and call requests are handed to MethodCallRequested.
    ''' </summary>
    Public Class TNetClient
        Private _Transaction As TNetTransaction

        ''' <summary>
        ''' ResultStream and ResultWriter build every reply MessageReceived sends. The stream is
        ''' reused and emptied by ClearStream before each reply.
        ''' </summary>
        Dim ResultStream As New MemoryStream
        Dim ResultWriter As TSerializationWriter
        ''' <summary>
        ''' RequestStream is reused for each outgoing Ping or call and cleared before it is filled,
        ''' so only the current request is written.
        ''' </summary>
        Dim RequestStream As New MemoryStream
        Dim RequestWriter As TSerializationWriter

        ''' <summary>
        ''' ReceiveStream holds the latest call response, read from its start by ReceiveReader. On
        ''' fast IPC transactions the transaction reads into it directly; otherwise MessageReceived
        ''' copies the response body into it.
        ''' </summary>
        Dim ReceiveStream As MemoryStream
        Dim ReceiveReader As TSerializationReader
        ''' <summary>
        ''' ReceiveWaiter is set by MessageReceived when a reply arrives while the receive thread
        ''' runs, waking SendRequestAndWaitForResponse. AutoResetEvent releases one waiter per Set.
        ''' </summary>
        Dim ReceiveWaiter As AutoResetEvent

        ''' <summary>
        ''' Default cookie sent by the three-argument CallFunction. SetCookie sets it.
        ''' </summary>
        Dim RequestCookie As Object

        ''' <summary>
        ''' A zero-length array, since its upper bound is -1. It replaces Nothing arguments so
        ''' WriteArray gets an array in every case.
        ''' </summary>
        Dim EmptyArgs(-1) As Object

        Dim ReceiveThread As Threading.Thread
        Dim ReceiveStartWaiter As AutoResetEvent
        ''' <summary>
        ''' Chosen by StartReceiving. When True, each received message is handled on a thread-pool
        ''' thread instead of the reading thread.
        ''' </summary>
        Dim UseThreadPool As Boolean

        ''' <summary>
        ''' True only after StartReceiving has returned and until StopReceiving runs. It decides
        ''' whether a caller waits on ReceiveWaiter or reads its reply itself.
        ''' </summary>
        Dim IsReceiving As Boolean = False

        ''' <summary>
        ''' Invoked for each incoming CallFunctionRequest. Any exception it throws is sent back to
        ''' the caller as an error reply.
        ''' </summary>
        Public MethodCallRequested As DMethodCallRequested

        ''' <summary>
        ''' The readers and writers wrap the stream fields for the life of the instance, which is
        ''' why those streams are cleared and never replaced.
        ''' </summary>
        Public Sub New(ByVal Transaction As meltalin.Network.TNetTransaction)
            _Transaction = Transaction
            ResultWriter = New TSerializationWriter(ResultStream)
            ReceiveStream = New MemoryStream
            ReceiveReader = New TSerializationReader(ReceiveStream)
            ReceiveWaiter = New AutoResetEvent(False)
            RequestWriter = New TSerializationWriter(RequestStream)
        End Sub

        ReadOnly Property Transaction As TNetTransaction
            Get
                Return Me._Transaction
            End Get
        End Property

        ReadOnly Property IsConnected As Boolean
            Get
                Return Me._Transaction.Channel.IsConnected
            End Get
        End Property


        ''' <summary>
        ''' Sends a one-byte Ping and returns the round trip in milliseconds from
        ''' TPerformanceCounter ticks, or -1.0 if the channel is down after waiting. SyncLock Me
        ''' serializes concurrent Ping calls on this instance.
        ''' </summary>
        Public Function Ping() As Double
            SyncLock Me
                Dim Start = TPerformanceCounter.GetTicks
                ClearStream(RequestStream)
                RequestWriter.WriteByte(ENetMessageTyp.Ping)
                SendRequestAndWaitForResponse(RequestStream)
                If _Transaction.Channel.IsConnected Then
                    Return TPerformanceCounter.GetMiliSeconds(Start, TPerformanceCounter.GetTicks)
                End If
                Return -1.0
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes a finished request and returns once the reply has been handled, by one of three
        ''' paths. Fast IPC reads the reply straight into ReceiveStream on this thread. With a
        ''' receive thread running, it waits on ReceiveWaiter. Otherwise this thread reads one
        ''' message itself. BeginSync and EndSync hold the named mutex, when enabled, for the whole
        ''' exchange, and Finally releases it even if Write or Read throws.
        ''' </summary>
        Private Sub SendRequestAndWaitForResponse(ByVal ms As MemoryStream)
            BeginSync()
            Try
                _Transaction.Write(ms)
                If _Transaction.IsFastIpcRequest Then
                    ' This path bypasses MessageReceived, so the reply's leading type byte is
                    ' still in ReceiveStream. CallFunction skips that byte itself.
                    _Transaction.Read(ReceiveStream)
                Else
                    If IsReceiving Then
                        ' WaitOne(1000, False) returns False on timeout. The loop therefore
                        ' rechecks IsConnected each second instead of blocking on one unbounded
                        ' wait.
                        Do While IsConnected AndAlso Not ReceiveWaiter.WaitOne(1000, False)
                            'ist eigentlich nicht nötig, aber zur sicherheit
                        Loop
                    Else
                        ' Reads and dispatches exactly one message on the calling thread. For a
                        ' CallFunctionResponse, MessageReceived fills ReceiveStream before this
                        ' returns.
                        TryReceive()
                    End If
                End If
            Finally
                EndSync()
            End Try
        End Sub

        ''' <summary>
        ''' Sends the cookie stored by SetCookie, discards the response cookie and passes no extra
        ''' streams.
        ''' </summary>
        Public Function CallFunction(ByVal ClassID As Int16, ByVal FunctionID As Int16, ByVal Args() As Object) As Object
            Return CallFunction(ClassID, FunctionID, Args, RequestCookie, Nothing, Nothing, Nothing)
        End Function

        Public Function SetCookie(ByVal obj As Object)
            RequestCookie = obj
        End Function


        ''' <summary>
        ''' Request layout is type byte, cookie, ClassID and FunctionID as shorts, the argument
        ''' array, an Int32 extra length, then the extra bytes. The response is read as an error
        ''' flag (with a message string that is rethrown as Exception), the response cookie, the
        ''' result, an extra length and the extra bytes. Returns Nothing if the channel is down
        ''' before sending or after waiting.
        ''' </summary>
        Public Function CallFunction(ByVal ClassID As Int16, FunctionID As Int16, ByVal Args() As Object, ByVal RequestCookie As Object, ByRef ResponseCookie As Object, ByVal ExtraRequestStream As System.IO.Stream, ByVal ExtraResponseStream As System.IO.Stream) As Object
            If IsConnected = False Then Return Nothing
            If Args Is Nothing Then Args = EmptyArgs
            ClearStream(RequestStream)
            RequestWriter.WriteByte(ENetMessageTyp.CallFunctionRequest)
            RequestWriter.WriteObject(RequestCookie)
            RequestWriter.WriteShort(ClassID)
            RequestWriter.WriteShort(FunctionID)
            RequestWriter.WriteArray(Args, TypeCode.Object)
            If ExtraRequestStream Is Nothing Then
                ' MessageReceived reads this length on every request, so a zero must be written
                ' even without extra data.
                RequestWriter.WriteInteger(0)
            Else
                ' Rewinding copies the whole extra stream, wherever the caller left its position.
                RequestWriter.WriteInteger(ExtraRequestStream.Length)
                ExtraRequestStream.Position = 0
                CopyStreamData(ExtraRequestStream, RequestStream)
            End If
            SendRequestAndWaitForResponse(RequestStream)
            If _Transaction.Channel.IsConnected Then

                If _Transaction.IsFastIpcRequest Then
                    ' Skips the message type byte that the fast IPC path left at the start of
                    ' ReceiveStream.
                    ReceiveReader.GetByte()
                End If

                ' True marks a failed remote call. The remote exception text becomes the message
                ' of a local Exception.
                If ReceiveReader.GetBoolean Then
                    Dim s = ReceiveReader.GetString
                    Throw New Exception(s)
                End If
                ResponseCookie = ReceiveReader.GetObject
                Dim ResCode = ReceiveReader.GetObject
                Dim len As Integer
                len = ReceiveReader.GetInteger

                If (Not ExtraResponseStream Is Nothing) Then
                    ' LimitToRemaining clamps the declared length to the bytes left: a declared
                    ' 500 with 120 bytes remaining presizes to 120. SetLength only presizes,
                    ' because CopyStreamData then copies everything left in ReceiveStream.
                    ExtraResponseStream.SetLength(LimitToRemaining(ReceiveStream, len))
                    ExtraResponseStream.Position = 0
                    CopyStreamData(ReceiveStream, ExtraResponseStream)
                    ' Rewound so the caller reads the extra response data from its start.
                    ExtraResponseStream.Position = 0
                End If

                Return ResCode
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The Int32 IDs are narrowed to CallFunction's Int16 parameters, so they must lie within
        ''' -32768 to 32767. The result is discarded.
        ''' </summary>
        Public Sub CallProcedure(ByVal ClassID As Int32, ByVal ProcedureID As Int32)
            CallFunction(ClassID, ProcedureID, Nothing)
        End Sub
        ''' <summary>
        ''' With no trailing arguments, ParamArray supplies an empty array, not Nothing.
        ''' </summary>
        Public Sub CallProcedure(ByVal ClassID As Int32, ByVal ProcedureID As Int32, ByVal ParamArray Args() As Object)
            CallFunction(ClassID, ProcedureID, Args)
        End Sub

        ''' <summary>
        ''' Starts a dedicated thread that loops TryReceive while the channel is connected. It
        ''' blocks until that thread has signalled it is running, and only then sets IsReceiving.
        ''' </summary>
        Public Sub StartReceiving(ByVal UseThreadPool As Boolean)
            ReceiveStartWaiter = New AutoResetEvent(False)
            Me.UseThreadPool = UseThreadPool
            ReceiveThread = New Thread(New ThreadStart(AddressOf StartReceivingListenerThread))
            ReceiveThread.Start()
            ' The thread signals before its first read, so the event can be closed and dropped
            ' once this wait returns.
            ReceiveStartWaiter.WaitOne()
            ReceiveStartWaiter.Close()
            ReceiveStartWaiter = Nothing
            IsReceiving = True
        End Sub

        ''' <summary>
        ''' Clears IsReceiving first so later requests read their replies themselves, then aborts
        ''' the receive thread.
        ''' </summary>
        Public Sub StopReceiving()
            IsReceiving = False
            ReceiveThread.Abort()
        End Sub

        ''' <summary>
        ''' Body of the receive thread: signals StartReceiving, then reads and dispatches messages
        ''' until the channel reports disconnected.
        ''' </summary>
        Private Sub StartReceivingListenerThread()
            ReceiveStartWaiter.Set()
            Do While _Transaction.Channel.IsConnected
                TryReceive()
            Loop
        End Sub

        ''' <summary>
        ''' Reads one whole message from the transaction into a fresh stream and dispatches it,
        ''' either inline or on the thread pool.
        ''' </summary>
        Protected Sub TryReceive()
            ' Each message gets its own stream, as the caller or a pool worker may still read the last one.
            Dim ms As New MemoryStream
            _Transaction.Read(ms)

            If UseThreadPool Then
                ' UnsafeQueueUserWorkItem does not carry the ExecutionContext to the worker. Pool
                ' workers can run at the same time, so messages may be handled out of arrival
                ' order.
                System.Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf MessageReceivedThreadPool, ms)
            Else
                MessageReceived(ms)
            End If

        End Sub

        ''' <summary>
        ''' Adapts MessageReceived to the WaitCallback signature. The state is the MemoryStream
        ''' queued by TryReceive.
        ''' </summary>
        Private Sub MessageReceivedThreadPool(ByVal state As Object)
            MessageReceived(state)
        End Sub

        ''' <summary>
        ''' Reads the message type byte at the stream's current position, then parses the rest with
        ''' a local TSerializationReader. Message types not listed here are ignored.
        ''' </summary>
        Protected Friend Sub MessageReceived(ByVal ms As MemoryStream)
            Dim MessageTypy = CType(ms.ReadByte(), ENetMessageTyp)
            ' This local reader shadows the ReceiveReader field, so concurrent pool workers do not
            ' share one reader position.
            Dim ReceiveReader As New TSerializationReader(ms)
            Select Case MessageTypy
                ' A Ping is answered at once with a one-byte PingResult.
                Case ENetMessageTyp.Ping
                    ClearStream(ResultStream)
                    ResultWriter.WriteByte(ENetMessageTyp.PingResult)
                    _Transaction.Write(ResultStream)

                ' Only a waiting caller needs waking. Without a receive thread, or on fast IPC,
                ' the caller itself consumed this message.
                Case ENetMessageTyp.PingResult
                    If IsReceiving AndAlso Not _Transaction.IsFastIpcRequest Then
                        ReceiveWaiter.Set()
                    End If

                ' Parses the request in the layout CallFunction writes, runs MethodCallRequested
                ' and writes the matching response layout.
                Case ENetMessageTyp.CallFunctionRequest

                    ClearStream(ResultStream)
                    ResultWriter.WriteByte(ENetMessageTyp.CallFunctionResponse)

                    Dim RequestCookie = ReceiveReader.GetObject
                    Dim ClassID As Int16
                    Dim FunctionID As Int16
                    Dim Args() As Object
                    ClassID = ReceiveReader.GetShort()
                    FunctionID = ReceiveReader.GetShort
                    Args = ReceiveReader.GetArray(TypeCode.Object)

                    ' The capacity is clamped by LimitToRemaining, so a negative length gives 0
                    ' and an oversized one gives only the bytes left. CopyStreamData then takes
                    ' the rest of ms.
                    Dim RequestExtraStream As New MemoryStream(LimitToRemaining(ms, ReceiveReader.GetInteger))
                    CopyStreamData(ms, RequestExtraStream)
                    RequestExtraStream.Position = 0

                    Dim ResponseExtraStream As New MemoryStream

                    ' Declared without a type, so these are Object. ResponseCookie starts as
                    ' Nothing and is sent as Nothing if the handler leaves it unset.
                    Dim ResponseCookie
                    Dim ResCode

                    ' If MethodCallRequested is Nothing, Invoke throws NullReferenceException.
                    ' That exception is caught here and returned as an error reply like any
                    ' handler exception.
                    Try
                        ResCode = MethodCallRequested.Invoke(ClassID, FunctionID, Args, RequestCookie, ResponseCookie, RequestExtraStream, ResponseExtraStream)
                    Catch ex As Exception
                        ' The error reply carries only the flag and ex.ToString, with no cookie,
                        ' result or extra data. This matches what CallFunction reads after a True
                        ' flag.
                        ResultWriter.WriteBoolean(True)
                        ResultWriter.WriteString(ex.ToString)
                        _Transaction.Write(ResultStream)
                        Exit Sub
                    End Try

                    ResultWriter.WriteBoolean(False)
                    ResultWriter.WriteObject(ResponseCookie)
                    ResultWriter.WriteObject(ResCode)

                    ' The length goes before the bytes, mirroring the request layout.
                    ResultWriter.WriteInteger(ResponseExtraStream.Length)
                    ResponseExtraStream.Position = 0
                    CopyStreamData(ResponseExtraStream, ResultStream)

                    _Transaction.Write(ResultStream)

                ' On fast IPC the caller already read the response in
                ' SendRequestAndWaitForResponse, so this copy is skipped.
                Case ENetMessageTyp.CallFunctionResponse
                    If _Transaction.IsFastIpcRequest Then Exit Sub
                    ' The caller reads the response from ReceiveStream, from its start.
                    ClearStream(ReceiveStream)
                    CopyStreamData(ms, ReceiveStream)
                    ReceiveStream.Position = 0
                    ' Without a receive thread, the caller is running this inline through
                    ' TryReceive and continues when it returns, so no signal is needed.
                    If IsReceiving Then
                        ReceiveWaiter.Set()
                    End If

            End Select
        End Sub


        ''' <summary>
        ''' Rewinds and truncates. Without SetLength(0), a shorter message would leave the tail of
        ''' the previous one in the stream.
        ''' </summary>
        Private Sub ClearStream(ByVal Stream As MemoryStream)
            Stream.Position = 0
            Stream.SetLength(0)
        End Sub

        ''' <summary>
        ''' Clamps a declared length to the bytes between Position and the end. For example, with
        ''' Length 150, Position 80 and a declared 100, the result is 70; a declared 40 stays 40; a
        ''' declared -3 gives 0.
        ''' </summary>
        Private Shared Function LimitToRemaining(ByVal Stream As Stream, ByVal Length As Integer) As Integer
            Dim Remaining As Long = Math.Max(0L, Stream.Length - Stream.Position)
            If Length < 0 Then Return 0
            If Length > Remaining Then Return CInt(Remaining)
            Return Length
        End Function

        ''' <summary>
        ''' Copies from FromStream's current position to its end, writing at ToStream's current
        ''' position, through a 1 KB buffer.
        ''' </summary>
        Friend Shared Sub CopyStreamData(ByVal FromStream As Stream, ByVal ToStream As Stream)
            Dim arr(1023) As Byte
            CopyStreamData(FromStream, ToStream, arr)
        End Sub

        ''' <summary>
        ''' The chunk size is TempArray's length, so a caller can reuse one buffer. A zero-length
        ''' array makes the first Read return 0, so nothing is copied.
        ''' </summary>
        Friend Shared Sub CopyStreamData(ByVal FromStream As Stream, ByVal ToStream As Stream, ByVal TempArray() As Byte)
            Dim pos As Integer
            Dim len As Integer
            len = TempArray.Length
            pos = FromStream.Read(TempArray, 0, len)
            ' Loops until Read returns 0 at the end of the stream. Partial reads are handled
            ' because only pos bytes are written each time.
            Do While pos > 0
                ToStream.Write(TempArray, 0, pos)
                pos = FromStream.Read(TempArray, 0, len)
            Loop
        End Sub

#Region "Synchronizing"
        ''' <summary>
        ''' A named system mutex, present only after EnableBidirectionalRequests. Without it,
        ''' BeginSync and EndSync do nothing. Processes that open the same name share one mutex and
        ''' so serialize their exchanges.
        ''' </summary>
        Dim Mutex As Threading.Mutex

        ''' <summary>
        ''' Replaces any earlier mutex. It must be called before requests are sent for their
        ''' exchanges to be serialized.
        ''' </summary>
        Sub EnableBidirectionalRequests(ByVal Syncname As String)
            Mutex = New Threading.Mutex(False, Syncname)
        End Sub

        ''' <summary>
        ''' Waits for the mutex; EndSync must release it on the same thread, as
        ''' SendRequestAndWaitForResponse does.
        ''' </summary>
        Private Sub BeginSync()
            If Mutex Is Nothing Then Exit Sub
            Mutex.WaitOne()
        End Sub

        Private Sub EndSync()
            If Mutex Is Nothing Then Exit Sub
            Mutex.ReleaseMutex()
        End Sub
#End Region
    End Class
End Namespace

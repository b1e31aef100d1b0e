Imports meltalin
Imports System.IO
Imports System.Text
Imports System.Net

''' <summary>
''' Builds and sends service calls for one user. Every request made here carries the client's
''' default headers, default custom arguments, credential headers and output callback.
''' </summary>
Public Class TScriptClient
    ''' <summary>
    ''' SetAuthServerUrl later writes ServerUrl on this same object. Every TRequest created
    ''' afterwards reads that value when it opens its connection.
    ''' </summary>
    Public Sub New(Auth As TAuthentification)
        _Authentification = Auth
    End Sub
    Private _Authentification As TAuthentification
    Public ReadOnly Property Authentification As TAuthentification
        Get
            Return _Authentification
        End Get
    End Property
    ''' <summary>
    ''' CreateRequest copies these into each request's CustomArguments. A caller that sets the same
    ''' key on the request afterwards replaces the value.
    ''' </summary>
    Public DefaultCustomArguments As System.Collections.IDictionary = New Hashtable()
    Public OnOutputAvailable As TWebChannelOutputReader.DOutput
    ''' <summary>
    ''' These are copied into each request before the Username and Password headers are added with
    ''' Hashtable.Add. If this dictionary also holds either of those keys, CreateRequest throws.
    ''' </summary>
    Public Headers As System.Collections.IDictionary = New Hashtable()
    ''' <summary>
    ''' InvokeMethod calls methods on the server script stored under this name. ScriptCacheCode is
    ''' the source sent through Execute when the server reports that script as not available.
    ''' </summary>
    Public Property ScriptCacheName As String = "DefaultScript"
    Public Property ScriptCacheCode As String = ""
    Public Delegate Sub DCaptchaNeeded(CaptchaUrl As String)
    ''' <summary>
    ''' Opens the captcha page only for absolute http or https URLs. Relative paths and other
    ''' schemes are ignored without any message.
    ''' </summary>
    Private Sub DefaultOnCaptchaNeeded(Url As String)
        Dim u As Uri = Nothing
        If Uri.TryCreate(Url, UriKind.Absolute, u) AndAlso (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps) Then
            Process.Start(u.AbsoluteUri)
        End If
    End Sub
    ''' <summary>
    ''' Callers may replace or clear this handler. GetResponse reports a captcha and marks the
    ''' result failed only while this is not Nothing.
    ''' </summary>
    Public OnCaptchaNeeded As DCaptchaNeeded = AddressOf DefaultOnCaptchaNeeded
    Public Sub WriteLine(Text As String)
        ' Sends the text as an output message with the same two leading values GetResponse uses
        ' for its progress lines. Without a callback it does nothing.
        If OnOutputAvailable IsNot Nothing Then OnOutputAvailable(1, 0, CVert.DefaultEncoding.GetBytes(Text & vbNewLine))
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order. Client headers and default custom arguments are copied first,
    ''' then the credential headers are added. Last, args are stored under the keys "0", "1", …,
    ''' next to any named arguments the caller sets later.
    ''' </summary>
    Public Function CreateRequest(ServiceMethod As String, ParamArray args As Object()) As TRequest
        ' Constructing the TRequest already resolves ServerUrl and opens the POST request stream.
        ' The returned request therefore holds a connection and must be disposed, as every caller
        ' here does with Using.
        CreateRequest = New TRequest(ServiceMethod, Me)
        CreateRequest.OutputDelegate = OnOutputAvailable
        Dim h, c As DictionaryEntry
        For Each h In Headers
            CreateRequest.Headers(h.Key) = h.Value
        Next
        For Each c In DefaultCustomArguments
            CreateRequest.CustomArguments(c.Key) = c.Value
        Next
        CreateRequest.Headers.Add("Username", Authentification.Username)
        CreateRequest.Headers.Add("Password", Authentification.CryptedPassword)
        CreateRequest.SetArgumentsArray(args)
    End Function
    ''' <summary>
    ''' With FormatCode set, the response values "Code" and "code_ok" are also packed into
    ''' CodeCheckResult. Any exception, including a network failure, is written through WriteLine
    ''' and the function then returns Nothing.
    ''' </summary>
    Public Function Execute(Code As String, Optional FormatCode As Boolean = False) As TExecuteResult
        Try
            Using r = CreateRequest("ExecuteCode")
                r.Arguments("Code") = Code
                If FormatCode Then r.Arguments("FormatCode") = True
                Execute = r.GetResponse()

                If FormatCode Then
                    Dim cc As New TCodeCheckResult
                    cc.FormatedCode = Execute.Values("Code")
                    cc.OK = Execute.Values("code_ok")

                    Execute.CodeCheckResult = cc
                End If
            End Using
        Catch ex As Exception
            WriteLine(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' A SaveToScriptID of -1 means the code is not saved, and any other value is sent as the
    ''' "SaveToScriptID" argument. As with Execute, a failure is written out and Nothing is
    ''' returned.
    ''' </summary>
    Public Function CheckCode(Code As String, Optional SaveToScriptID As Integer = -1) As TCodeCheckResult
        Try
            Using r = CreateRequest("CheckCode")
                r.Arguments("Code") = Code
                If SaveToScriptID <> -1 Then
                    r.Arguments.Add("SaveToScriptID", SaveToScriptID)
                End If
                Dim res = r.GetResponse()
                CheckCode = New TCodeCheckResult
                CheckCode.FormatedCode = res.Values("Code")
                CheckCode.OK = res.Values("code_ok")
            End Using
        Catch ex As Exception
            WriteLine(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' This overload passes no custom arguments and an empty positional array. Its result is typed
    ''' Object but holds the TExecuteResult from the full overload.
    ''' </summary>
    Function InvokeMethod(Method As String) As Object
        Return InvokeMethod(Method, Nothing)
    End Function
    ''' <summary>
    ''' If the first answer contains "ScriptNotAvailable", the code in ScriptCacheCode is sent once
    ''' through Execute and the call is repeated. OK ends False only when the second answer still
    ''' reports the script missing. Exceptions are not caught here.
    ''' </summary>
    Function InvokeMethod(Method As String, CustomArguments As System.Collections.IDictionary, ParamArray Args As Object()) As TExecuteResult
        Dim OK = True
        Using r = CreateRequest("Invoke")
            r.Arguments("CacheName") = ScriptCacheName
            r.Arguments("Method") = Method
            r.SetArgumentsArray(Args)
            CopyCustomArguments(r, CustomArguments)
            InvokeMethod = r.GetResponse
        End Using
        If InvokeMethod.Values.Contains("ScriptNotAvailable") Then
            ' Execute's own result is not inspected; only the repeated Invoke answer decides the
            ' outcome.
            Execute(ScriptCacheCode)
            Using r = CreateRequest("Invoke")
                r.Arguments("CacheName") = ScriptCacheName
                r.Arguments("Method") = Method
                r.SetArgumentsArray(Args)
                CopyCustomArguments(r, CustomArguments)
                InvokeMethod = r.GetResponse
                If InvokeMethod.Values.Contains("ScriptNotAvailable") Then
                    OK = False
                End If
            End Using
        End If
        ' This replaces the OK value that GetResponse set, so it reflects only whether the script
        ' was found.
        InvokeMethod.OK = OK
    End Function
    ''' <summary>
    ''' A Nothing dictionary is accepted and adds nothing. Keys already on the request are
    ''' overwritten rather than duplicated.
    ''' </summary>
    Private Sub CopyCustomArguments(r As TRequest, CustomArguments As System.Collections.IDictionary)
        If CustomArguments Is Nothing Then Return
        For Each c As DictionaryEntry In CustomArguments
            r.CustomArguments(c.Key) = c.Value
        Next
    End Sub
    ''' <summary>
    ''' The response Result is read as a node list with one node per server. The node key becomes
    ''' ServerID, and its Acronym, Host and Path children fill the TServer. On any exception the
    ''' error is written out and Nothing is returned.
    ''' </summary>
    Function GetServers() As TServerList
        Try
            Using r = CreateRequest("GetServers")
                Dim res = r.GetResponse
                GetServers = New TServerList
                Dim l As TDataNodeList = res.Result
                For Each srv As TDataNode In l.Values
                    Dim s As New TServer
                    s.ServerID = srv.Key
                    s.Acronym = srv("Acronym").Value
                    s.Host = srv("Host").Value
                    s.Path = srv("Path").Value
                    GetServers.Add(s)
                Next
            End Using
        Catch ex As Exception
            WriteLine(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' GetServers itself goes to the current ServerUrl, so that address must already work. If the
    ''' list cannot be loaded or the acronym is not found, a message is written and ServerUrl stays
    ''' unchanged.
    ''' </summary>
    Sub SetAuthServerUrl(ServerAcronym As String)
        Dim Servers = GetServers()
        Dim Server = If(Servers Is Nothing, Nothing, Servers.FindByAcronym(ServerAcronym))
        If Server Is Nothing Then
            WriteLine("Server '" & ServerAcronym & "' not found")
            Exit Sub
        End If
        ' Path is appended directly between Host and the fixed page name. It must therefore start
        ' and end with a slash for the URL to be well formed.
        Authentification.ServerUrl = "http://" & Server.Host & Server.Path & "ws/wsScriptClient.aspx"
    End Sub
End Class

''' <summary>
''' Represents one POST call. TScriptClient.CreateRequest builds it, the caller fills its
''' dictionaries, GetResponse sends it, and Dispose releases it.
''' </summary>
Public Class TRequest
    Implements IDisposable
    Friend Sub New(Method As String, Client As TScriptClient)
        _Method = Method
        req = DirectCast(WebRequest.Create(Client.Authentification.ServerUrl), HttpWebRequest)
        req.Method = "POST"
        reqStream = req.GetRequestStream()
        Writer = New TWebChannelWriter(reqStream)
        Me.Client = Client
    End Sub
    Friend req As HttpWebRequest
    Friend reqStream As Stream
    Friend resp As HttpWebResponse
    Friend respStream As Stream
    Friend Client As TScriptClient
    Friend Writer As TWebChannelWriter
    Public Headers As System.Collections.IDictionary = New Hashtable()
    Public Arguments As System.Collections.IDictionary = New Hashtable()
    Public CustomArguments As System.Collections.IDictionary = New Hashtable()
    Friend Reader As TWebChannelReader
    ''' <summary>
    ''' Keys are the array positions written as strings. Hashtable.Add throws on a repeated key, so
    ''' two non-empty calls on one request fail.
    ''' </summary>
    Public Sub SetArgumentsArray(ParamArray args As Object())
        For i = 0 To args.Length - 1
            Arguments.Add(CStr(i), args(i))
        Next
    End Sub
    ''' <summary>
    ''' Writes headers, arguments, custom arguments and the method name, and ends the body before
    ''' asking for the response. It then reads the whole reply, and OnStreamAvailable forwards
    ''' stream sections to the output callback while reading.
    ''' </summary>
    Public Function GetResponse() As TExecuteResult
        If OutputDelegate IsNot Nothing Then OutputDelegate(1, 0, CVert.DefaultEncoding.GetBytes("start request '" & Method & "'..." & vbNewLine))
        Writer.Headers = Headers
        Writer.Arguments = Arguments
        Writer.CustomArguments = CustomArguments
        Writer.WriteCall(Method)
        Writer.End()
        resp = req.GetResponse()
        respStream = resp.GetResponseStream()
        Reader = New TWebChannelReader(respStream)
        Reader.OnStreamAvailable = AddressOf OnStreamAvailable
        Reader.OnDataAvailable = AddressOf OnDataAvailable
        Reader.Read()
        GetResponse = New TExecuteResult
        GetResponse.OK = True
        GetResponse.Headers = Reader.Headers
        GetResponse.Values = Reader.Arguments
        GetResponse.CustomValues = Reader.CustomArguments
        If OutputDelegate IsNot Nothing Then OutputDelegate(1, 0, CVert.DefaultEncoding.GetBytes("ready" & vbNewLine & vbNewLine))
        ' When the server flags a captcha and a handler is assigned, the handler receives the
        ' CaptchaUrl header and the result is marked failed. Without a handler, OK stays True.
        If GetResponse.Headers("CaptchaNeeded") Then
            If Client.OnCaptchaNeeded IsNot Nothing Then
                Client.WriteLine("Captcha needed")
                Client.OnCaptchaNeeded(GetResponse.Headers("CaptchaUrl"))
                GetResponse.OK = False
            End If
        End If
    End Function
    Private Function GetBytes(s As Stream, buf As Byte(), offset As Integer, Count As Integer) As Boolean
        Dim bcnt = 0
        Do
            Dim peek As Integer
            peek = s.Read(buf, offset + bcnt, Count - bcnt)
            bcnt += peek

            If bcnt = Count Then Return True
            If peek = 0 Then
                Return False
            End If

            If bcnt > Count Then
                Return False
            End If
        Loop
    End Function
    ''' <summary>
    ''' Each stream the reader reports is decoded as output messages for OutputDelegate. With no
    ''' delegate, the stream is not read here.
    ''' </summary>
    Friend Sub OnStreamAvailable(name As String, s As Stream)
        If OutputDelegate Is Nothing Then Return
        Dim r As New TWebChannelOutputReader(s, OutputDelegate)
        r.ReadOutputMessages()
    End Sub
    Public OutputDelegate As TWebChannelOutputReader.DOutput
#Region "IDisposable Support"
    Friend Sub OnDataAvailable(Reader As TWebChannelReader)

    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    Private _Method As String
    Public ReadOnly Property Method As String
        Get
            Return _Method
        End Get
    End Property
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.respStream.Dispose()
                Catch
                End Try

                Try
                    Me.resp.Close()
                Catch
                End Try

                Try
                    Me.reqStream.Dispose()
                Catch
                End Try

                Try
                    Me.req.Abort()
                Catch
                End Try
            End If
        End If
        ' The flag is set on every path, so repeated calls do nothing.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Imports System.Net
Imports lanmedor.ScriptClient

''' <summary>
''' Drives TScriptClient against the script server stand-in (stubs/ScriptServer), started once on a
''' free loopback port.
''' </summary>
Public Class ScriptClientTests
    ''' <summary>
    ''' The shared initializer runs once, when the class is first used, so every test in this class
    ''' talks to the same server on the same port.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = StartServer()

    Private Shared Function StartServer() As Integer
        ' Binding to port 0 makes the operating system pick a free port. The listener is stopped
        ' right after it reads the port, so the server can then bind that port itself.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Call New ScriptServer.TScriptServer(p).Start()
        Return p
    End Function

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test starts with its own empty list.
    ''' </summary>
    Private Output As New List(Of String)

    Private Function NewClient() As TScriptClient
        Dim a As New TAuthentification
        a.ServerUrl = "http://127.0.0.1:" & Port & "/ws/wsScriptClient.aspx"
        a.Username = "tester"
        a.Password = "secret"
        Dim c As New TScriptClient(a)
        ' Only messages of output type 0 are kept, decoded from bytes to text. All other types are
        ' dropped, so an error message counts only when it arrives as type 0.
        c.OnOutputAvailable = Sub(t, st, d) If t = 0 Then Output.Add(meltalin.CVert.BufferToString(d))
        Return c
    End Function

    <Fact>
    Public Sub GetServersAndSetAuthServerUrl()
        Dim c = NewClient()
        c.Authentification.ServerUrl = "http://127.0.0.1:" & Port & "/other/"
        ' The list is still fetched after the URL is pointed at another path. The lookup uses
        ' "LOCAL" while SetAuthServerUrl below gets "Local", so the acronym match is expected to
        ' ignore case.
        Dim s = c.GetServers.FindByAcronym("LOCAL")
        Assert.Equal("127.0.0.1:" & Port, s.Host)
        Assert.Equal(1, s.ServerID)
        c.SetAuthServerUrl("Local")
        Assert.Equal("http://127.0.0.1:" & Port & "/ws/wsScriptClient.aspx", c.Authentification.ServerUrl)
        ' an acronym the list lacks: reported, the URL stays
        c.SetAuthServerUrl("none")
        Assert.Equal("http://127.0.0.1:" & Port & "/ws/wsScriptClient.aspx", c.Authentification.ServerUrl)
    End Sub

    Private Const Calc As String = "function Add(a As Integer, b As Integer) As Integer {" & vbCrLf & "return a + b;" & vbCrLf & "}"

    <Fact>
    Public Sub ExecuteStreamsOutputInOrder()
        Dim Code = "if (true) {" & vbCrLf & "writeline('one');" & vbCrLf & "writeline('two');" & vbCrLf & "}"
        Dim r = NewClient().Execute(Code, True)
        ' Each writeline arrives as its own message with a trailing CrLf, in the order the script
        ' ran them.
        Assert.Equal(New String() {"one" & vbCrLf, "two" & vbCrLf}, Output.ToArray)
        Assert.True(r.CodeCheckResult.OK)
        ' The formatted code capitalizes keywords and indents the block body by two spaces.
        Assert.Equal("If (True) {" & vbCrLf & "  writeline('one');" & vbCrLf & "  writeline('two');" & vbCrLf & "}", r.CodeCheckResult.FormatedCode)
        ' a client that takes no output
        Dim c = NewClient()
        c.OnOutputAvailable = Nothing
        Assert.True(c.Execute(Code, True).CodeCheckResult.OK)
    End Sub

    <Fact>
    Public Sub CheckCodeGoodAndBad()
        Dim c = NewClient()
        Dim r = c.CheckCode(Calc)
        Assert.True(r.OK)
        Assert.StartsWith("Function Add(a As Integer, b As Integer) As Integer {" & vbCrLf & "  Return a + b;", r.FormatedCode)
        Assert.Empty(Output)
        Assert.False(c.CheckCode("var x as Integer = ;").OK)
        ' The check error arrives as exactly one type-0 message. Column 20 is the ';' in "var x as
        ' Integer = ;", counting from 1.
        Assert.Contains("(Line: 1, Column: 20,", Assert.Single(Output))
    End Sub

    <Fact>
    Public Sub InvokeMethodOfExecutedScript()
        Dim c = NewClient()
        c.Execute(Calc)
        ' Add comes from the script this client executed last, so 2 + 3 gives 5.
        Assert.Equal(5, c.InvokeMethod("Add", Nothing, 2, 3).Result)
        ' a cache name the server has no script for: the client executes ScriptCacheCode and retries
        c.ScriptCacheName = "Calc"
        c.DefaultCustomArguments("CacheName") = "Calc"
        c.ScriptCacheCode = Calc
        Dim r = c.InvokeMethod("Add", Nothing, 4, 5)
        Assert.True(r.OK)
        Assert.Equal(9, r.Result)
        ' a function the kept script lacks: still missing after the re-execute
        Assert.False(c.InvokeMethod("Mul", Nothing, 4, 5).OK)
    End Sub
End Class

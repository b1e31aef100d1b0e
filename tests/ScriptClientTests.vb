Imports System.Net
Imports lanmedor.ScriptClient

''' <summary>
''' Drives TScriptClient against the script server stand-in (stubs/ScriptServer), started once on a
''' free loopback port.
''' </summary>
Public Class ScriptClientTests
    Private Shared ReadOnly Port As Integer = StartServer()

    Private Shared Function StartServer() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Call New ScriptServer.TScriptServer(p).Start()
        Return p
    End Function

    Private Output As New List(Of String)

    Private Function NewClient() As TScriptClient
        Dim a As New TAuthentification
        a.ServerUrl = "http://127.0.0.1:" & Port & "/ws/wsScriptClient.aspx"
        a.Username = "tester"
        a.Password = "secret"
        Dim c As New TScriptClient(a)
        c.OnOutputAvailable = Sub(t, st, d) If t = 0 Then Output.Add(meltalin.CVert.BufferToString(d))
        Return c
    End Function

    <Fact>
    Public Sub GetServersAndSetAuthServerUrl()
        Dim c = NewClient()
        c.Authentification.ServerUrl = "http://127.0.0.1:" & Port & "/other/"
        Dim s = c.GetServers.FindByAcronym("LOCAL")
        Assert.Equal("127.0.0.1:" & Port, s.Host)
        Assert.Equal(1, s.ServerID)
        c.SetAuthServerUrl("Local")
        Assert.Equal("http://127.0.0.1:" & Port & "/ws/wsScriptClient.aspx", c.Authentification.ServerUrl)
    End Sub
End Class

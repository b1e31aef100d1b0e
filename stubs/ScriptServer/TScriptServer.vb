' Stand-in for the game's script web service ws/wsScriptClient.aspx. It reads each call of
' lanmedor.ScriptClient with TWebChannelReader and answers with TWebChannelWriter; every answer
' is computed from the request. Any user name is accepted and no captcha is asked for.
Imports System.Net

Public Class TScriptServer
    Private Listener As New HttpListener
    Public ReadOnly Port As Integer
    ''' <summary>Scripts kept by CheckCode with SaveToScriptID: id, code.</summary>
    Private Scripts As New SortedDictionary(Of Integer, String)

    Public Sub New(Port As Integer)
        Me.Port = Port
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    ''' <summary>Starts listening and answers calls one after the other on a background thread.</summary>
    Public Sub Start()
        Listener.Start()
        Dim t As New Threading.Thread(AddressOf Run)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Run()
        Do While Listener.IsListening
            Dim ctx As HttpListenerContext = Listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Dim r As New TWebChannelReader(ctx.Request.InputStream)
        r.Read()
        Dim w As New TWebChannelWriter(ctx.Response.OutputStream)
        Try
            Select Case r.Method
                Case "GetServers" : w.Arguments("Result") = GetServers()
                Case "Invoke"
                    If r.Arguments("Method") = "GetScripts" Then
                        w.CustomArguments("Result") = GetScripts()
                    Else
                        AnswerScriptCall(r, w)
                    End If
                Case Else : AnswerScriptCall(r, w)
            End Select
        Catch ex As Exception
            WriteOutput(w, ex.ToString & vbNewLine)
        End Try
        w.End()
    End Sub

    ''' <summary>ExecuteCode, CheckCode, Invoke of a script function, GetScriptClasses: they need meltalin.scripting.</summary>
    Partial Private Sub AnswerScriptCall(r As TWebChannelReader, w As TWebChannelWriter)
    End Sub

    ''' <summary>Sends Text to the client as one output message of type 0.</summary>
    Private Sub WriteOutput(w As TWebChannelWriter, Text As String)
        Dim ms As New IO.MemoryStream
        Call New TWebChannelOutputWriter(ms).Write(0, 0, CVert.StringToBuffer(Text))
        w.WriteStream("Output", ms.ToArray)
    End Sub

    ''' <summary>This stand-in is the only server: key ServerID, Acronym, Host with port, Path.</summary>
    Private Function GetServers() As TDataNodeList
        Dim l As New TDataNodeList
        Dim s = l.Add("1")
        s.Items.Add("Acronym", "local")
        s.Items.Add("Host", "127.0.0.1:" & Port)
        s.Items.Add("Path", "/")
        Return l
    End Function

    ''' <summary>The scripts CheckCode kept, keyed by script id, with code and name.</summary>
    Private Function GetScripts() As TDataNodeList
        Dim l As New TDataNodeList
        SyncLock Scripts
            For Each e In Scripts
                Dim s = l.Add(CStr(e.Key))
                s.Items.Add("code", e.Value)
                s.Items.Add("name", "Script " & e.Key)
            Next
        End SyncLock
        Return l
    End Function
End Class

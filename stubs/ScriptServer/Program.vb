' Stand-in for the game's script web service ws/wsScriptClient.aspx: starts TScriptServer on
' 127.0.0.1 at the port given on the command line and runs until the process is ended.
Module Program
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("usage: ScriptServer.exe <port>")
            Return
        End If
        Dim Server As New TScriptServer(CInt(args(0)))
        Server.Start()
        Console.WriteLine("script server stand-in listening on http://127.0.0.1:" & Server.Port & "/ws/wsScriptClient.aspx")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

' Example: sends a script file to the script web service with lanmedor.ScriptClient, checks it and
' calls one of its functions.
' usage: ScriptClientExample.exe <server url> <script file> <function> [arguments...]
Imports lanmedor.ScriptClient

Module Program
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: ScriptClientExample.exe <server url> <script file> <function> [arguments...]")
            Return
        End If
        Dim Auth As New TAuthentification
        Auth.ServerUrl = args(0)
        Auth.Username = "example"
        Auth.Password = "secret"

        Dim Client As New TScriptClient(Auth)
        Client.OnOutputAvailable = Sub(Type, SubType, Data) Console.Write(meltalin.CVert.BufferToString(Data))

        Dim Code = IO.File.ReadAllText(args(1))
        Dim Executed = Client.Execute(Code, True)
        Console.WriteLine("executed, code ok: " & Executed.CodeCheckResult.OK)
        Console.WriteLine("formatted code:" & vbNewLine & Executed.CodeCheckResult.FormatedCode)

        Dim Check = Client.CheckCode(Code)
        Console.WriteLine("check, code ok: " & Check.OK)

        Client.ScriptCacheCode = Code
        Dim Invoked = Client.InvokeMethod(args(2), Nothing, args.Skip(3).ToArray())
        Console.WriteLine(args(2) & " returned: " & CStr(Invoked.Result))
    End Sub
End Module

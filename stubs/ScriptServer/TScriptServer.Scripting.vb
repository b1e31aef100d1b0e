' Stand-in for the game's script web service ws/wsScriptClient.aspx: the calls that need the
' script language. meltalin.scripting formats, compiles and runs the code.
Imports meltalin.scripting

Partial Public Class TScriptServer
    ''' <summary>Runs of ExecuteCode by cache name, for Invoke.</summary>
    Private Cache As New Dictionary(Of String, TScriptContext)

    Shared Sub New()
        ScriptLib.Init()
    End Sub

    ''' <summary>Script output (and compiler messages) as type 0 output messages of the reply.</summary>
    Private Class TReplyOutput
        Inherits TScriptOutput
        Public Writer As TWebChannelWriter
        Public Server As TScriptServer
        Protected Overrides Sub InternalWrite(msg As String)
            Server.WriteOutput(Writer, msg)
        End Sub
    End Class

    Private Sub AnswerScriptCall(r As TWebChannelReader, w As TWebChannelWriter)
        Dim Output As New TReplyOutput With {.Writer = w, .Server = Me}
        Select Case r.Method
            Case "ExecuteCode"
                Dim Code As String = r.Arguments("Code")
                If r.Arguments("FormatCode") Then Code = New TFormatScriptSource().Format(Code)
                Dim Script = Compile(Code, Output)
                w.Arguments("Code") = Code
                w.Arguments("code_ok") = Script IsNot Nothing
                If Script Is Nothing Then Return
                Dim ctx As New TScriptContext(Script, Output)
                ctx.Init()
                ctx.Execute()
                w.Arguments("Result") = Not ctx.HasError
                SyncLock Cache
                    Cache(If(r.CustomArguments("CacheName"), "DefaultScript")) = ctx
                End SyncLock
            Case "CheckCode"
                Dim Code As String = New TFormatScriptSource().Format(r.Arguments("Code"))
                w.Arguments("Code") = Code
                w.Arguments("code_ok") = Compile(Code, Output) IsNot Nothing
                If r.Arguments.Contains("SaveToScriptID") Then
                    SyncLock Scripts
                        Scripts(r.Arguments("SaveToScriptID")) = Code
                    End SyncLock
                End If
            Case "Invoke"
                Dim ctx As TScriptContext = Nothing
                SyncLock Cache
                    Cache.TryGetValue(r.Arguments("CacheName"), ctx)
                End SyncLock
                If ctx Is Nothing Then
                    w.Arguments("ScriptNotAvailable") = True
                    Return
                End If
                Dim Member = DirectCast(ctx.Script.GlobalScriptClass.GetMember(r.Arguments("Method")), TScriptObjectMemberCustom)
                If Member Is Nothing Then w.Arguments("ScriptNotAvailable") = True : Return
                Dim Args As New List(Of Object)
                Do While r.Arguments.Contains(CStr(Args.Count))
                    Args.Add(r.Arguments(CStr(Args.Count)))
                Loop
                ctx.SetOutput(Output)
                w.Arguments("Result") = ctx.CallMethod(Member, Args.ToArray)
            Case "GetScriptClasses"
                w.Arguments("Result") = GetScriptClasses()
            Case Else
                WriteOutput(w, "unknown method " & r.Method & vbNewLine)
        End Select
    End Sub

    ''' <summary>The compiled script, or Nothing when the tokenizer or the parser found an error (written to Output).</summary>
    Private Function Compile(Code As String, Output As TScriptOutput) As TScriptCode
        Dim c As New TCodeCompiler
        Dim Script = c.CreateCode(c.GetTokens(Code).IncludeTokens, Output)
        If c.HasError Then Return Nothing
        Return Script
    End Function

    ''' <summary>VB declarations of the classes scripts see, with their members (types as Object).</summary>
    Private Function GetScriptClasses() As String
        Dim IsName = Function(n As String) Text.RegularExpressions.Regex.IsMatch(n, "^[A-Za-z_]\w*$")
        Dim sb As New Text.StringBuilder
        For Each soc In ScriptLib.GetAllObjects().Where(Function(c) IsName(c.Name))
            sb.AppendLine("Public Class [" & soc.Name & "]")
            Dim Seen As New HashSet(Of String)
            For Each m As TScriptObjectMember In soc.GetMembers
                m.InitParams()
                Dim Params = If(m.ScriptParameters, New TScriptParameterInfo() {})
                If m.IsConstructor OrElse Not IsName(m.Name) OrElse Not Seen.Add(m.Name.ToLower & "/" & Params.Length) Then Continue For
                sb.AppendLine("    Public Function [" & m.Name & "](" & String.Join(", ", Params.Select(Function(p) "[" & p.Name & If(p.Name.ToLower = m.Name.ToLower, "_", "") & "] As Object")) & ") As Object")
                sb.AppendLine("        Return Nothing")
                sb.AppendLine("    End Function")
            Next
            sb.AppendLine("End Class")
        Next
        Return sb.ToString
    End Function
End Class

Imports meltalin.scripting

Public Class ScriptingTests
    ''' <summary>
    ''' Collects everything a script writes, as a host's output does.
    ''' </summary>
    Private Class TTestOutput
        Inherits TScriptOutput
        Public Text As New System.Text.StringBuilder
        Protected Overrides Sub InternalWrite(msg As String)
            Text.Append(msg)
        End Sub
    End Class

    ''' <summary>
    ''' Tokenizes and compiles Source as a host does; the compiler is handed back for its errors.
    ''' </summary>
    Private Shared Function Compile(Source As String, Output As TScriptOutput, Optional Compiler As TCodeCompiler = Nothing) As TScriptCode
        ScriptLib.Init()
        If Compiler Is Nothing Then Compiler = New TCodeCompiler
        Return Compiler.CreateCode(Compiler.GetTokens(Source).IncludeTokens, Output)
    End Function

    Private Shared Function Run(Source As String) As String
        Dim o As New TTestOutput
        Dim ctx As New TScriptContext(Compile(Source, o), o)
        ctx.Init()
        ctx.Execute()
        Return o.Text.ToString
    End Function

    <Fact>
    Public Sub RunsScript()
        Assert.Equal("Hello universe!" & vbCrLf, Run("WriteLine('Hello universe!');"))
    End Sub
End Class

Imports meltalin.scripting

Public Class ScriptingTests
    ''' <summary>
    ''' Collects everything a script writes, as a host's output does.
    ''' </summary>
    Friend Class TTestOutput
        Inherits TScriptOutput
        ''' <summary>
        ''' Every message the script writes is appended here, in order, and the tests compare this
        ''' text.
        ''' </summary>
        Public Text As New System.Text.StringBuilder
        Protected Overrides Sub InternalWrite(msg As String)
            Text.Append(msg)
        End Sub
    End Class

    Public Sub New()
        ScriptLib.Init()
    End Sub

    ''' <summary>
    ''' Tokenizes and compiles Source as a host does.
    ''' </summary>
    Private Shared Function Compile(Source As String, Output As TScriptOutput, Optional Compiler As TCodeCompiler = Nothing) As TScriptCode
        ' A caller passes its own compiler when it needs HasError or LastLookup after compiling.
        If Compiler Is Nothing Then Compiler = New TCodeCompiler
        Return Compiler.CreateCode(Compiler.GetTokens(Source).IncludeTokens, Output)
    End Function

    ''' <summary>
    ''' Run does not check for compile errors. A failing compile shows up only in the text it
    ''' returns or in Execute.
    ''' </summary>
    Private Shared Function Run(Source As String) As String
        Dim o As New TTestOutput
        Dim ctx As New TScriptContext(Compile(Source, o), o)
        ctx.Init()
        ctx.Execute()
        Return o.Text.ToString
    End Function

    <Fact>
    Public Sub RunsScript()
        Dim src As String = String.Join(vbLf, {
            "class Counter {",
            "  var count as Integer = 0;",
            "  function New(start as Integer) { count = start; }",
            "  function Add(n as Integer) as Integer {",
            "    this.count = count + n;",
            "    return count;",
            "  }",
            "}",
            "function Square(x as Integer) as Integer { return x * x; }",
            "var i as Integer;",
            "var n as Integer;",
            "var total as Integer = 0;",
            "var text as String = 'a' & ""b"";",
            "var items[] as Integer = (2, 3);",
            "for (i = 1 to 4) { total = total + i; }",
            "for (each n in items) { total = total + n * 10; }",
            "while (total < 100) { total = total + 30; }",
            "if (total > 200) { WriteLine('big'); } else { WriteLine('total ' & total); }",
            "var c as Counter = new Counter(5);",
            "WriteLine(text & Square(3) & ' ' & c.Add(2) & ' ' & (7 - 1) / 2);"})
        ' The for loop adds 1 to 4, giving 10, and the items add 20 + 30, giving 60. The while
        ' loop adds 30 twice, giving 120, which is not > 200. Counter(5).Add(2) gives 7, Square(3)
        ' gives 9, and (7 - 1) / 2 gives 3.
        Assert.Equal("total 120" & vbCrLf & "ab9 7 3" & vbCrLf, Run(src))
    End Sub

    <Fact>
    Public Sub SyntaxErrorIsReportedAndNotRun()
        Dim o As New TTestOutput
        Dim comp As New TCodeCompiler
        Dim code As TScriptCode = Compile("WriteLine('first');" & vbCrLf & "var x as Integer = ;", o, comp)
        Assert.True(comp.HasError)
        ' The error is on the second line at column 20, counted from 1.
        Assert.Contains("(Line: 2, Column: 20,", o.Text.ToString)
        Dim ctx As New TScriptContext(code, o)
        ctx.Init()
        ' Code that failed to compile does not run even partly, so the first line's output never
        ' appears.
        Assert.ThrowsAny(Of Exception)(Sub() ctx.Execute())
        Assert.DoesNotContain("first", o.Text.ToString)
    End Sub

    <Fact>
    Public Sub FormatIndentsAndIsStable()
        Dim f As New TFormatScriptSource
        Dim src As String = String.Join(vbLf, {
            "if (x>3) {",
            "while (y<>x) {",
            "   WriteLine( 'big' );",
            "}",
            "} else {",
            "var  y as integer=2*x;",
            "}"})
        Dim expected As String = String.Join(vbLf, {
            "If (x > 3) {",
            "  While (y <> x) {",
            "    WriteLine('big');",
            "  }",
            "} Else {",
            "  Var y As integer = 2 * x;",
            "}"})
        Assert.Equal(expected, f.Format(src))
        ' Formatting already formatted text changes nothing.
        Assert.Equal(expected, f.Format(expected))
    End Sub

    <Fact>
    Public Sub HostVariableAndHostCall()
        Dim o As New TTestOutput
        Dim comp As New TCodeCompiler
        ' Limit is declared to the compiler as 10 before compiling, so doubled becomes 20 once
        ' Execute has run. Scale(3, 4) then gives 3 * 4 + 20 = 32.
        comp.DefinedVariables.Declare("Limit", 10, ScriptLib.GetScriptObjectClass(GetType(Integer)))
        Dim code As TScriptCode = Compile("var doubled as Integer = Limit * 2;" & vbLf &
            "function Scale(a as Integer, b as Integer) as Integer { return a * b + doubled; }", o, comp)
        Dim ctx As New TScriptContext(code, o)
        ctx.Init()
        ctx.Execute()
        Assert.Equal(32, ctx.CallMethod(code.GlobalScriptClass.GetMember("Scale"), New Object() {3, 4}))
    End Sub

    <Fact>
    Public Sub LastLookupNamesTheVariableType()
        Dim comp As New TCodeCompiler
        ' The source stops after "txt.", and the compiler records the variable it looked up last.
        Compile("var txt as String = 'x';" & vbLf & "txt.", New TTestOutput, comp)
        Dim v As Expressions.TCodeExpressionVar = Assert.IsType(Of Expressions.TCodeExpressionVar)(comp.LastLookup)
        Assert.Equal("txt", v.Name)
        Assert.Equal("String", v.Type.Name)
        Assert.Contains(v.Type.GetMembers().Cast(Of TScriptObjectMember), Function(m) m.Name = "Substring")
    End Sub

    <Fact>
    Public Sub TokensKeepTheSourceAndTheirPlace()
        Dim src As String = "x = 'it''s' & ""a"";" & vbCrLf & vbTab & "if (x <> y) { z = 3.25; }"
        Dim t As New Tokenizer.TScriptTokenizer(src, Nothing, Nothing)
        Dim toks As Tokenizer.TCodeToken() = t.GetTokenFile().Tokens
        Assert.False(t.HasError)
        ' Every character, spaces and tabs included, belongs to some token, so joining the token
        ' values rebuilds the source.
        Assert.Equal(src, String.Concat(toks.Select(Function(k) k.Value)))
        ' Token 4 follows x, a space, = and a space, and the doubled quote in it unquotes to a
        ' single quote.
        Assert.Equal("it's", toks(4).ValueUnquoted)
        Dim ne As Tokenizer.TCodeToken = toks.First(Function(k) k.Value = "<>")
        Assert.True(ne.IsOperator)
        ' Line is counted from 0 here, so the second line is 1. Column 7 is the zero-based place
        ' of '<>' after the tab. Index counts from the start of the whole source.
        Assert.Equal({1, 7, src.IndexOf("<>")}, {ne.Line, ne.Column, ne.Index})
        Assert.Equal(Tokenizer.ECodeToken.ltNumber, toks.First(Function(k) k.Value = "3.25").Token)
        ' An unclosed string and a character that is not an operator must both set HasError.
        For Each bad As String In {"x = 'open;", "x = 1 ! 2;"}
            Dim tb As New Tokenizer.TScriptTokenizer(bad, Nothing, Nothing)
            tb.GetTokenFile()
            Assert.True(tb.HasError, bad)
        Next
    End Sub

    <Fact>
    Public Sub IncludeAsksTheHost()
        Dim o As New TTestOutput
        Dim comp As New TCodeCompiler
        ' The host gives tokens only for "lib" and Nothing for any other name. The included
        ' tokenizer gets File.State. Twice(4) gives 8.
        Dim inc As Tokenizer.DScriptTokenizerGetIncludeSource =
            Function(Name, File) If(Name = "lib", New Tokenizer.TScriptTokenizer("function Twice(a as Integer) as Integer { return a * 2; }", File.State, Nothing).GetTokenFile().Tokens, Nothing)
        Dim code As TScriptCode = comp.CreateCode(comp.GetTokens("#include 'lib';" & vbLf & "WriteLine(Twice(4));", inc).IncludeTokens, o)
        Dim ctx As New TScriptContext(code, o)
        ctx.Init()
        ctx.Execute()
        Assert.Equal("8" & vbCrLf, o.Text.ToString)
    End Sub
End Class

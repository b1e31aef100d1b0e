Imports meltalin.scripting

''' <summary>
''' Faults that running scripts showed: one test per rule.
''' </summary>
Public Class ScriptFaultTests
    ''' <summary>
    ''' ScriptLib.Init runs before each test, because xUnit builds a new instance of the class for
    ''' every test.
    ''' </summary>
    Public Sub New()
        ScriptLib.Init()
    End Sub

    ''' <summary>
    ''' Compiles (which must succeed) and runs the lines; gives the output and the context.
    ''' </summary>
    Private Shared Function Run(Lines As String(), Optional ByRef Context As TScriptContext = Nothing) As String
        ' The lines are joined with vbLf. A compile error fails the assert and shows the written
        ' output as its message.
        Dim o As New ScriptingTests.TTestOutput
        Dim comp As New TCodeCompiler
        Dim code As TScriptCode = comp.CreateCode(comp.GetTokens(String.Join(vbLf, Lines)).IncludeTokens, o)
        Assert.False(comp.HasError, o.Text.ToString)
        ' Context is handed back ByRef so a test can read globals after the run. Init must come
        ' before Execute.
        Context = New TScriptContext(code, o)
        Context.Init()
        Context.Execute()
        Return o.Text.ToString
    End Function

    ''' <summary>
    ''' Compiles the lines, which must fail; gives the errors written.
    ''' </summary>
    Private Shared Function CompileErrors(Lines As String()) As String
        Dim o As New ScriptingTests.TTestOutput
        Dim comp As New TCodeCompiler
        comp.CreateCode(comp.GetTokens(String.Join(vbLf, Lines)).IncludeTokens, o)
        Assert.True(comp.HasError)
        Return o.Text.ToString
    End Function

    Private Shared Function GlobalResult(ctx As TScriptContext) As Object
        ' The tests expect the top-level return value to be kept in this global.
        Return ctx.GlobalVarStorage.Get("GlobalResult", ctx.Output)
    End Function

    <Fact>
    Public Sub UntypedParameterAndTopLevelReturnValue()
        Dim ctx As TScriptContext = Nothing
        ' Twice is used before its header and its parameter has no type. Twice(21) gives 42, and
        ' the top-level return stores 5.
        Assert.Equal("42" & vbCrLf, Run({
            "WriteLine(Twice(21));",
            "return 5;",
            "function Twice(a) as Integer { return a * 2; }"}, ctx))
        Assert.Equal(5, GlobalResult(ctx))
        ' Like an Object, an untyped parameter has no default member to call with parentheses.
        Assert.Contains("Objekt hat keine Standardeigenschaft (Line: 1, Column: 27,", CompileErrors({"function F(a) { WriteLine(a(0)); }"}))
    End Sub

    <Fact>
    Public Sub ExitLeavesTheCall()
        ' n goes 1, 2, 3. When n > 2, exit function leaves the whole call, not just the loop, so
        ' 'skipped' is never written.
        Assert.Equal("n=3" & vbCrLf, Run({
            "var n as Integer = 0;",
            "function Count() { while (true) { n = n + 1; if (n > 2) { exit function; } } WriteLine('skipped'); }",
            "Count();",
            "WriteLine('n=' & n);"}))
        ' A function called before its header, behind one that exits early.
        Assert.Equal("2" & vbCrLf, Run({
            "WriteLine(B());",
            "function A() { exit function; }",
            "function B() as Integer { return 2; }"}))
    End Sub

    <Fact>
    Public Sub TypedVariablesWithoutValueStartAtTheTypeDefault()
        ' Fields and variables without a value start at the type default: the String prints as
        ' nothing between the brackets and has Length 0, the Integer is 0 and the Boolean is
        ' False.
        Assert.Equal("[]0 False" & vbCrLf & "0" & vbCrLf & "0" & vbCrLf, Run({
            "class K { var s as String; var i as Integer; var b as Boolean; function Show() { WriteLine('[' & s & ']' & i & ' ' & b); WriteLine(s.Length); } }",
            "var k as K = new K();",
            "k.Show();",
            "var t as String;",
            "WriteLine(t.Length);"}))
    End Sub

    <Fact>
    Public Sub ByRefArgumentKeepsTheValueSetInTheCall()
        Assert.Equal("7" & vbCrLf, Run({
            "function SetIt(byref v as Integer) { v = 7; }",
            "var a as Integer = 1;",
            "SetIt(a);",
            "WriteLine(a);"}))
    End Sub

    <Fact>
    Public Sub CatchWithoutVariableAndTryWithoutCatch()
        ' The catch with no variable takes the error. The try with no catch swallows its error, so
        ' the run still reaches 'end'.
        Assert.Equal("caught" & vbCrLf & "end" & vbCrLf, Run({
            "try { WriteLine(CInt('x')); } catch { WriteLine('caught'); }",
            "try { WriteLine(CInt('x')); }",
            "WriteLine('end');"}))
    End Sub

    <Fact>
    Public Sub DecimalConstantIgnoresTheCulture()
        Dim old As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A fixed culture is set, and Finally puts the old one back so the change cannot leak into
        ' other tests on this thread. 3.5 * 2 gives 7.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Assert.Equal("7" & vbCrLf, Run({"WriteLine(3.5 * 2);"}))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    <Fact>
    Public Sub TopLevelReturnAfterAFunctionEndsTheScript()
        Dim ctx As TScriptContext = Nothing
        ' return 9 ends the script at the top level, even though a function call ran before it.
        Assert.Equal("hello" & vbCrLf, Run({
            "function Hello() { WriteLine('hello'); }",
            "Hello();",
            "return 9;",
            "WriteLine('not reached');"}, ctx))
        Assert.Equal(9, GlobalResult(ctx))
    End Sub

    <Fact>
    Public Sub NotAndMinusTakeAGroup()
        ' not (2 > 3) is True, and -(2 + 3) * 2 gives -10.
        Assert.Equal("-10" & vbCrLf, Run({
            "var a as Integer = 2;",
            "var b as Integer = 3;",
            "if (not (a > b)) { WriteLine(-(a + b) * 2); }"}))
    End Sub

    <Fact>
    Public Sub NewAsArgumentKeepsTheArgumentsAfterIt()
        ' The constructor call inside the argument list must not take the later argument: 4 + 2
        ' gives 6. In the second script, 4 * 2 gives 8.
        Assert.Equal("6" & vbCrLf, Run({
            "class C { var f as Integer; function New(a as Integer) { f = a; } function Get() as Integer { return f; } }",
            "function Sum(c as C, b as Integer) as Integer { return c.Get() + b; }",
            "WriteLine(Sum(new C(4), 2));"}))
        ' A member called on the object that new creates.
        Assert.Equal("8" & vbCrLf, Run({
            "class C { var f as Integer; function New(a as Integer) { f = a; } function Get() as Integer { return f; } }",
            "WriteLine(new C(4).Get() * 2);"}))
    End Sub

    <Fact>
    Public Sub UnknownTypeInADeclarationIsACompileErrorAtTheType()
        For Each Lines In {({"WriteLine('x');", "var q as Nosuch;"}), ({"class K {", "  var f as Nosuch; }", "WriteLine('start');"}),
                           ({"class K {", "  function F() as Nosuch { } }"})}
            ' In every case Nosuch sits on the second line, and the expected column is its
            ' zero-based IndexOf plus one. For "var q as Nosuch;" that is 9 + 1 = 10.
            Assert.Contains("Type 'Nosuch' not found (Line: 2, Column: " & (Lines(1).IndexOf("Nosuch") + 1) & ",", CompileErrors(Lines))
        Next
    End Sub

    <Fact>
    Public Sub MethodNamesThatDifferOnlyInCase()
        ' Both methods stay callable: Add(1) gives 1 and add(2, 3) gives 5, and concatenating them
        ' gives "15".
        Assert.Equal("15" & vbCrLf, Run({
            "class P { function Add(a as Integer) as Integer { return a; } function add(a as Integer, b as Integer) as Integer { return a + b; } }",
            "var p as P = new P();",
            "WriteLine(p.Add(1) & p.add(2, 3));"}))
    End Sub

    <Fact>
    Public Sub WritingAReadOnlyMemberIsAReportedError()
        ' Compiling succeeds. The assignment fails only at run time, the error is written first,
        ' and the script stops there.
        Dim Text As String = Run({"var s as String = 'abc';", "s.Length = 1;", "WriteLine('after');"})
        Assert.StartsWith("Laufzeitfehler: Dieses Member ist schreibgeschützt", Text)
        Assert.DoesNotContain("after", Text)
    End Sub

    <Fact>
    Public Sub TryCatchesAfterAnInnerTryAndAFailingCall()
        ' The inner catch handles the first failure. The failure of CInt('y') goes to the outer
        ' catch. F's failure leaves the call and is caught by the caller, so neither 'in f' nor
        ' 'after' is written.
        Assert.Equal("inner" & vbCrLf & "outer" & vbCrLf & "caught" & vbCrLf, Run({
            "function F() { WriteLine(CInt('x')); WriteLine('in f'); }",
            "try { try { WriteLine(CInt('x')); } catch { WriteLine('inner'); } WriteLine(CInt('y')); } catch { WriteLine('outer'); }",
            "try { F(); WriteLine('after'); } catch { WriteLine('caught'); }"}))
    End Sub

    <Fact>
    Public Sub FailingHostCallsLeaveTheContextAsItWas()
        Dim ctx As TScriptContext = Nothing
        Run({"function Fail() { WriteLine(CInt('x')); }", "function Two() as Integer { return 2; }"}, ctx)
        ' A hundred failing host calls must each throw to the host. The call to Two afterwards
        ' still returns 2, so the failures left nothing behind that breaks a later call.
        For i As Integer = 1 To 100
            Assert.ThrowsAny(Of Exception)(Function() ctx.CallMethod(ctx.Script.GlobalScriptClass.GetMember("Fail"), New Object() {}))
        Next
        Assert.Equal(2, ctx.CallMethod(ctx.Script.GlobalScriptClass.GetMember("Two"), New Object() {}))
    End Sub
End Class

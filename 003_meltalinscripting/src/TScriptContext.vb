' Runs compiled script commands and holds the interpreter state for one run. Execute copies the
' script's command list into an array and drives ExecuteInternal, a loop that calls Process on the
' command at _Position and then advances, unless a command called JumpTo; the loop stops on a
' return, an error, ExitScript or a timeout. CallMethod saves the position, variable scope,
' internal storage and current instance on a call stack. It then builds a new scope chained to the
' instance and global storage, runs a nested ExecuteInternal from the method's begin command, and
' restores the saved state. BeginTry also runs a nested loop, so a failure is caught instead of
' thrown. Init must run before any call, because it creates the global storage that CallMethod
' chains to.
Imports meltalin.scripting.Expressions
Imports meltalin.scripting.Commands
Imports meltalin.scripting.Types
Public Class TScriptContext
    ''' <summary>
    ''' Thread-static, so each thread sees the context it is running. Execute sets it and clears it
    ''' in Finally, so it is Nothing outside a run.
    ''' </summary>
    <ThreadStatic()>
    Private Shared _Current As TScriptContext

    Public Shared ReadOnly Property Current As TScriptContext
        Get
            Return _Current
        End Get
    End Property

    ''' <summary>
    ''' The instance whose method is running. CallMethod sets it and restores the caller's value
    ''' afterwards, and it stays Nothing for calls without an instance.
    ''' </summary>
    Private _GetCurrentClassInstance As CObject
    Friend Function GetCurrentClassInstance() As CObject
        Return _GetCurrentClassInstance
    End Function

    ''' <summary>
    ''' Keyed by class name, so a context holds one shared instance per class name.
    ''' </summary>
    Private SharedClassInstanceHash As New Hashtable

    Private _GlobalDefaultClassInstance As CObject
    Public ReadOnly Property GlobalDefaultClassInstance As Types.CObject
        Get
            ' Created on first access from the global script class and then reused.
            If _GlobalDefaultClassInstance Is Nothing Then
                _GlobalDefaultClassInstance = GetSharedClassInstance(Script.GlobalScriptClass)
            End If
            Return _GlobalDefaultClassInstance
        End Get
    End Property

    ''' <summary>
    ''' On a miss the instance is created, its shared initialization runs, and only then is it
    ''' stored, so later calls with the same class return the same object.
    ''' </summary>
    Friend Function GetSharedClassInstance(Type As TScriptObjectClassCustom) As Types.CObject
        Dim o As CObject = DirectCast(SharedClassInstanceHash(Type.Name), CObject)
        If o Is Nothing Then
            o = Type.CreateBaseInstance(Me)
            Type.InitializeInstanceShared(Me, o)
            SharedClassInstanceHash.Add(Type.Name, o)
        End If
        Return o
    End Function

    Public UsedMemory As Integer
    ''' <summary>
    ''' Per-call scratch table. CallMethod swaps in a new Hashtable for each call and gives the
    ''' caller's table back afterwards.
    ''' </summary>
    Friend InternalStorage As New Hashtable

    ''' <summary>
    ''' Both overloads allow everything; a subclass can override them to refuse a member or class.
    ''' </summary>
    Public Overridable Function CheckSecurity(mem As TScriptObjectMember) As Boolean
        Return True
    End Function

    Public Overridable Function CheckSecurity(soc As TScriptObjectClass) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every overload sets HasError, which makes ExecuteInternal stop after the current command.
    ''' </summary>
    Public Sub WriteError(msg As String)
        WriteOutputLine("Laufzeitfehler: " & msg)
        Me.HasError = True
    End Sub

    Public Sub WriteError(msg As String, tok As meltalin.scripting.Tokenizer.TCodeToken)
        WriteOutputLine(String.Format("Laufzeitfehler: {0} (Zeile: {1}, Spalte: {2}, Index: {3},  Token: '{4}').", msg, tok.Line + 1, tok.Column + 1, tok.Index, tok.Value))
        Me.HasError = True
    End Sub

    Public Sub WriteError(ex As Exception)
        WriteOutputLine(ex.ToString)
        Me.HasError = True
    End Sub

    Private _Script As TScriptCode
    Public ReadOnly Property Script As TScriptCode
        Get
            Return _Script
        End Get
    End Property

    Private _Output As TScriptOutput
    Public ReadOnly Property Output As TScriptOutput
        Get
            Return _Output
        End Get
    End Property

    Public Sub SetOutput(Output As TScriptOutput)
        _Output = Output
    End Sub

    ''' <summary>
    ''' Init is not called here. It must be called before CallMethod, which chains each new scope to
    ''' the global storage.
    ''' </summary>
    Public Sub New(Script As TScriptCode, Output As TScriptOutput)
        _Script = Script
        _Output = Output
        _Global = New meltalin.scripting.Types.CScriptGlobal(Me)
    End Sub

    Private _Global As New meltalin.scripting.Types.CScriptGlobal(Me)
    Public ReadOnly Property [Global] As meltalin.scripting.Types.CScriptGlobal
        Get
            Return _Global
        End Get
    End Property

    Public Sub WriteOutput(msg As String)
        _Output.Write(msg)
    End Sub

    Public Overridable Sub WriteOutputLine(msg As String)
        _Output.WriteLine(msg)
    End Sub

    Private _VarStorage As TVarStorage
    Private _GlobalVarStorage As TVarStorage

    Public ReadOnly Property VarStorage As TVarStorage
        Get
            Return _VarStorage
        End Get
    End Property

    Public ReadOnly Property GlobalVarStorage As TVarStorage
        Get
            Return _GlobalVarStorage
        End Get
    End Property

    Private _Position As Integer = 0
    Public ReadOnly Property Position As Integer
        Get
            Return _Position
        End Get
    End Property


    ''' <summary>
    ''' Set by JumpTo so the loop keeps the new position instead of adding one to it.
    ''' </summary>
    Private Jumped As Boolean = False

    ''' <summary>
    ''' ExecuteInternal sees Jumped after the current command and runs NewPos next instead of the
    ''' following command.
    ''' </summary>
    Public Sub JumpTo(NewPos As Integer)
        _Position = NewPos
        Jumped = True
    End Sub

    ''' <summary>
    ''' ExecuteInternal keeps looping only while this is False.
    ''' </summary>
    Friend ExitScript As Boolean = False

    Private CallStack As New Stack
    Private _CallStackCount As Integer = 0
    Private _CallStackCountRemove As Integer = 0

    ''' <summary>
    ''' Counts call nesting. When the count reaches 100, it writes an error, which sets HasError,
    ''' and returns False. Each successful push is matched by CallStackCountPop in CallMethod.
    ''' </summary>
    Friend Function CallStackCountPush() As Boolean
        _CallStackCount += 1
        If _CallStackCount >= 100 Then
            WriteError("Rekursionstiefe überschritten.")
            Return False
        End If
        Return True
    End Function

    Friend Sub CallStackCountPop()
        _CallStackCount -= 1
    End Sub

    ''' <summary>
    ''' No caller expression is passed, so ByRef parameters are not written back.
    ''' </summary>
    Public Function CallMethod(Mem As TScriptObjectMemberCustom, Args As Object(), Optional Instance As CObject = Nothing) As Object
        Return CallMethod(Mem, Nothing, Args, Instance)
    End Function


    ''' <summary>
    ''' Takes the member from the call expression, so ByRef arguments can be written back into that
    ''' expression's parameters.
    ''' </summary>
    Public Function CallMethod(Caller As TCodeExpressionObjectMember, Args As Object(), Optional Instance As CObject = Nothing) As Object
        Return CallMethod(Caller.Member, Caller, Args, Instance)
    End Function

    Private Function CallMethod(mem As TScriptObjectMemberCustom, Caller As TCodeExpressionObjectMember, Args As Object(), Optional Instance As CObject = Nothing) As Object
        ' The method's begin command: its Index locates the first body command, and its
        ' DefinedVariables holds the local declarations.
        Dim cb As TCodeCommandCallBegin = mem.CallCmd
        If Not Me.CallStackCountPush() Then Return Nothing 'Rekursionstiefe auslösen.
        ' Snapshot of everything the call replaces; the Finally block restores each part.
        Dim cs As New TScriptCallStackItem(Me._Position, Me.VarStorage, Me.InternalStorage, _GetCurrentClassInstance)
        Me.CallStack.Push(cs)
        Me.InternalStorage = New Hashtable
        ' An explicit Instance wins; otherwise the instance part of the call expression is
        ' evaluated.
        If Instance Is Nothing AndAlso Caller IsNot Nothing AndAlso Caller.Instance IsNot Nothing Then
            Instance = DirectCast(Caller.Instance.Get(Me), CObject)
        End If
        Dim st As TVarStorage
        If Instance Is Nothing Then
            st = New TVarStorage
        Else
            st = Instance.VarStorage
        End If
        ' Builds the lookup chain for the call: locals first, then the instance's variables (or an
        ' empty storage), then globals.
        st.SetSubStorage(Me._GlobalVarStorage)
        Me._VarStorage = New TVarStorage(st)
        ' Fresh copies of the declared locals give each call its own values. Parameters are then
        ' assigned by position, so Args needs at least as many items as ScriptParameters.
        cb.DefinedVariables.CopyTo(Me._VarStorage)
        For n As Integer = 0 To mem.ScriptParameters.Length - 1
            Me._VarStorage.Set(mem.ScriptParameters(n).Name, Args(n), Me.Output)
        Next
        Me._Position = cb.Index + 1
        Me._GetCurrentClassInstance = Instance
        Dim nst As TVarStorage = Nothing
        ' Finally restores the caller's stack depth, instance, scope and internal storage even
        ' when the body throws.
        Try
            Me.ExecuteInternal()
        Finally
            Me.CallStack.Pop()
            Me.CallStackCountPop()
            Me._GetCurrentClassInstance = cs.ClassInstance
            ' Keeps the callee's scope so ByRef values can still be read after the caller's scope
            ' is back.
            nst = Me._VarStorage
            Me._VarStorage = cs.VarStorage
            Me.InternalStorage = cs.InternalStorage
        End Try
        ' For each ByRef parameter whose argument is assignable, the callee's final value is
        ' written into the caller's argument.
        If Caller IsNot Nothing Then
            For n As Integer = 0 To mem.ScriptParameters.Length - 1
                If mem.ScriptParameters(n).ByRef AndAlso Not Caller.Parameters(n).IsReadonly Then
                    Caller.Parameters(n).Set(Me, nst.Get(mem.ScriptParameters(n).Name, Me.Output))
                End If
            Next
        End If
        ' The caller resumes at the command that made the call, and its loop then steps past it.
        Me._Position = cs.CallPosition
        Dim ret As Object = Nothing
        ' Only methods with a result type return a value. The value stored by EndCall is converted
        ' to ResultType and cleared so it cannot reach a later call.
        If mem.ResultType IsNot Nothing Then
            ret = Me.LastReturnArgument
            Me.LastReturnArgument = Nothing
            ret = ScriptLib.ChangeType(ret, mem.ResultType)
        End If
        ' A call that ran past the timeout returns Nothing.
        If Not Me.CheckZeit() Then Return Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Set by EndCall or EndTryCatchFinally. ExecuteInternal clears it and leaves its loop, which
    ''' ends only the innermost nested run.
    ''' </summary>
    Friend ReturnExecute As Boolean = False
    Friend LastReturnArgument As Object

    Public Sub EndCall()
        EndCall(Nothing)
    End Sub

    ''' <summary>
    ''' Stores the value for CallMethod and ends the current nested loop after this command.
    ''' </summary>
    Public Sub EndCall(ReturnArgument As Object)
        LastReturnArgument = ReturnArgument
        ReturnExecute = True
    End Sub

    Private __HasError As Boolean = False
    Public Property HasError As Boolean
        Get
            Return __HasError
        End Get
        Set(value As Boolean)
            __HasError = value
        End Set
    End Property


    Private _ScriptName As String = "Unknown"
    Public Property ScriptName As String
        Get
            Return _ScriptName
        End Get
        Set(value As String)
            _ScriptName = value
        End Set
    End Property

    Friend StartTickCount As Long

    Private timeOffsetTicks As Long = 0

    ''' <summary>
    ''' Restarts the timeout clock from zero.
    ''' </summary>
    Public Sub ResetExecutionTime()
        StartTickCount = TPerformanceCounter.GetTicks
        timeOffsetTicks = 0
    End Sub

    ''' <summary>
    ''' Records the elapsed ticks so ResumeExecutionTime can move the start forward, leaving the
    ''' pause uncounted. For example, a start of 1000 paused at 1500 stores 500; resuming at 9000
    ''' sets the start to 8500.
    ''' </summary>
    Public Sub PauseExecutionTime()
        Dim newTicks As Long = TPerformanceCounter.GetTicks
        timeOffsetTicks = newTicks - StartTickCount
    End Sub

    Public Sub ResumeExecutionTime()
        StartTickCount = TPerformanceCounter.GetTicks - timeOffsetTicks
    End Sub

    ''' <summary>
    ''' A zero or negative ScriptTimeout disables the limit. Otherwise the elapsed milliseconds are
    ''' compared with the timeout, and on overrun a message is written and HasError is set.
    ''' </summary>
    Friend Function CheckZeit() As Boolean
        If ScriptTimeout <= 0 Then Return True
        _ExecutionTime = TPerformanceCounter.GetMiliSeconds(StartTickCount, TPerformanceCounter.GetTicks)
        If _ExecutionTime > ScriptTimeout Then
            Output.WriteLine("Zeitüberschreitung. Abbruch. " & cnt)
            Me.HasError = True
            Return False
        End If
        Return True
    End Function

    Friend ReadOnly Property HasScriptException As Boolean
        Get
            Return LastScriptException IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' When False, a try command throws instead of running its body.
    ''' </summary>
    Private _AllowTryCatch As Boolean = True

    Public Property AllowTryCatch As Boolean
        Get
            Return _AllowTryCatch
        End Get
        Set(value As Boolean)
            _AllowTryCatch = value
        End Set
    End Property

    ''' <summary>
    ''' True while a try body runs. ExecuteInternal then stores a failure in LastScriptException and
    ''' returns instead of wrapping and throwing it.
    ''' </summary>
    Private CatchException As Boolean = False
    Private LastScriptException As Exception

    ''' <summary>
    ''' The try body runs in a nested loop from the next command. A failure there is stored
    ''' instead of thrown, then bound to ExceptionExpression, with a jump to NextPosition unless
    ''' it is -1. Finally clears the stored failure so it cannot reach an enclosing try, and
    ''' restores the enclosing try's catch state.
    ''' </summary>
    Friend Sub BeginTry(TryCommand As TCodeCommandTryBegin)
        If Not _AllowTryCatch Then Throw New Exception("Try-Catch ist nicht erlaubt.")
        Dim prevCatchException As Boolean = CatchException
        CatchException = True
        Try
            _Position += 1
            ExecuteInternal()
            If HasScriptException Then
                If TryCommand.ExceptionExpression IsNot Nothing Then TryCommand.ExceptionExpression.Set(Me, Me.LastScriptException)
                LastScriptException = Nothing
                CatchException = False
                If TryCommand.NextPosition <> -1 Then
                    Me.JumpTo(TryCommand.NextPosition)
                End If
            End If
        Finally
            LastScriptException = Nothing
            CatchException = prevCatchException
        End Try
    End Sub

    ''' <summary>
    ''' Ends the current try body's loop and drops any pending failure.
    ''' </summary>
    Friend Sub EndTryCatchFinally()
        CatchException = False
        LastScriptException = Nothing
        ReturnExecute = True
    End Sub

    ''' <summary>
    ''' CallMethod and BeginTry also run this loop nested. All runs share _Position, so an outer
    ''' loop continues from wherever the inner one left it.
    ''' </summary>
    Private Sub ExecuteInternal()
        While _Position < __LineCount AndAlso Not ExitScript
            cnt += 1
            PerfCount += 1
            Try
                __Lines(_Position).Process(Me)
            Catch ex2 As Threading.ThreadAbortException
            Catch ex As Exception
                ' Inside a try body the failure is kept for BeginTry, and the loop returns without
                ' moving past the failing command.
                If CatchException Then
                    LastScriptException = ex
                    Return
                End If
                If Not (TypeOf ex Is Threading.ThreadAbortException) Then
                    ' Outside a try, the failure is wrapped with the command's file, 1-based line
                    ' and column, and token, then rethrown.
                    Dim cmd As TCodeCommand = __Lines(Position)
                    Throw New Exception(String.Format("Das Script hat einen Laufzeitfehler verursacht. Zeile: {1}, Spalte: {2}, Token: '{3}', Script: '{0}'", cmd.Token.File.Name, cmd.Token.Line + 1, cmd.Token.Column + 1, cmd.Token.Value), ex)
                End If
            End Try
            If CatchException AndAlso HasScriptException Then Return
            ' The clock is read only every 100 commands; a timeout ends the loop.
            If PerfCount >= 100 Then
                PerfCount = 0
                If Not CheckZeit() Then Exit While
            End If
            ' A return ends only this loop, and clearing the flag lets the outer loop continue.
            If ReturnExecute Then
                ReturnExecute = False
                Exit While
            End If
            If Me.HasError Then Exit While
            If Jumped Then
                Jumped = False
            Else
                _Position += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Refuses a script whose compilation failed. The loop reads only the array snapshot taken
    ''' here.
    ''' </summary>
    Public Sub Execute(StartLine As Integer)
        If Script.HasError Then
            Throw New Exception("Script kann bei fehlgeschlagener Kompilierung nicht gestartet werden.")
        End If
        Try
            _Current = Me
            _Position = StartLine
            StartTickCount = TPerformanceCounter.GetTicks
            __Lines = Script.Lines.ToArray()
            __LineCount = Script.Lines.Count
            ExecuteInternal()
            ' Measured only when the loop returns without throwing.
            _ExecutionTime = TPerformanceCounter.GetMiliSeconds(StartTickCount, TPerformanceCounter.GetTicks)
        Finally
            _Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' cnt counts every command run in this context and is never reset; PerfCount runs up to 100
    ''' between clock checks.
    ''' </summary>
    Private cnt As Long
    Private PerfCount As Integer = 0


    Private __Lines() As TCodeCommand
    Private __LineCount As Integer

    Private _ExecutionTime As Double
    Public ReadOnly Property ExecutionTime As Double
        Get
            Return _ExecutionTime
        End Get
    End Property


    ''' <summary>
    ''' In milliseconds; the default is 10 seconds.
    ''' </summary>
    Private _ScriptTimeout As Integer = 10000

    Public Property ScriptTimeout As Integer
        Get
            Return _ScriptTimeout
        End Get
        Set(value As Integer)
            _ScriptTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the global storage from the script's declared variables and makes it the current
    ''' scope.
    ''' </summary>
    Public Sub Init()
        _GlobalVarStorage = New TVarStorage
        Script.DefinedVariables.CopyTo(_GlobalVarStorage)
        _VarStorage = _GlobalVarStorage
    End Sub

    Public Sub Execute()
        Execute(0)
    End Sub

End Class

''' <summary>
''' Subclasses supply InternalWrite; WriteLine appends CRLF to the message.
''' </summary>
Public MustInherit Class TScriptOutput

    Protected MustOverride Sub InternalWrite(msg As String)

    Public Sub WriteLine(msg As String)
        InternalWrite(msg & vbCrLf)
    End Sub

    Public Sub Write(msg As String)
        InternalWrite(msg)
    End Sub
End Class

Imports meltalin.scripting.Commands
Imports meltalin.scripting.Tokenizer
Imports meltalin.scripting.Expressions

Namespace Compiler
''' <summary>
''' Parses one filtered, linked token list in three passes and appends commands to Script.Lines,
''' with all jumps stored as line indexes.
''' </summary>
Public Class TScriptParser


    Private Script As TScriptCode


    ''' <summary>
    ''' Set by ParseExpressionMember to the instance expression of the latest member lookup.
    ''' </summary>
    Friend LastLookup As TCodeExpression

    'Wenn nicht geparst wurde, dann currenttoken=nichts
    'Ansonsten zeigt currenttoken auf das letzte beantwortete Token
    Private CurrentToken As TCodeToken

    'Variables of the main Scope
    Public GlobalVariables As TVarStorage

    'FunctionStack
    Private FunctionStack As New Stack

    'Tokens
    Private Tokens As New ArrayList

    Private PreProcessorItems As New Generic.List(Of meltalin.scripting.Commands.TCodeCommandPreProcessorItem)


    ''' <summary>
    ''' Top of the function stack. The bottom item pushed by ReadDeclaredClasses stands for
    ''' top-level code.
    ''' </summary>
    Public ReadOnly Property CurrentFunctionStackItem As TScriptParserFunctionStackItem
        Get
            Return FunctionStack.Peek
        End Get
    End Property


    ''' <summary>
    ''' Open loops and calls of the current function, innermost last; CreateExit searches from the
    ''' end. Each Create method that adds a block removes it after its closing command.
    ''' </summary>
    Public Sub AddBlock(ByVal Block As meltalin.scripting.Commands.IEndOfBlock)
        CurrentFunctionStackItem.BlockStack.Add(Block)
    End Sub
    Public Sub RemoveBlock()
        CurrentFunctionStackItem.BlockStack.RemoveAt(CurrentFunctionStackItem.BlockStack.Count - 1)
    End Sub

    Public ReadOnly Property HasError As Boolean
        Get
            Return Script.HasError
        End Get
    End Property


    'Delimites the String into Words/Tokens
    Friend Sub SetTokens(ByVal TokenList As TCodeToken())
        'Erster Add Pass
        For Each ct As TCodeToken In TokenList
            ' Whitespace and line ends are dropped here, so NextToken and LastToken during parsing
            ' jump straight between meaningful tokens.
            If (ct.Token <> ECodeToken.syWhiteSpace AndAlso ct.Token <> ECodeToken.SyEndOfLine) Then Tokens.Add(ct)
        Next

        'Connecting the tokens
        ConnectTokens(Tokens)
    End Sub

    'Connecting Tokens
    Private Sub ConnectTokens(ByVal TokenList As ArrayList)
        'Token verbinden
        For Each ct As TCodeToken In TokenList
            ' Links are cleared first because the same tokens are linked again over a different
            ' list; otherwise old links would survive at the ends.
            ct.LastToken = Nothing
            ct.NextToken = Nothing
        Next

        ' Starts at 1 so each pair is linked once. The first token keeps LastToken Nothing and the
        ' last keeps NextToken Nothing, which GetNextToken uses to detect the end.
        For i As Integer = 1 To TokenList.Count - 1
            Dim t2 As TCodeToken = TokenList(i)
            Dim t1 As TCodeToken = TokenList(i - 1)

            t1.NextToken = t2
            t2.LastToken = t1
        Next
    End Sub

    'Read
    Private Sub ReadDeclaredClasses()
        'Create the global Class
        Script.GlobalScriptClass = New TScriptObjectClassCustom("Global")
        Script.DeclaredClasses.Add(Script.GlobalScriptClass.Name, Script.GlobalScriptClass)

        'Init function Stack
        FunctionStack.Push(New TScriptParserFunctionStackItem)
        ' This bottom stack item serves top-level code for the whole parse.
        ' CurrentFunctionStackItem peeks a Stack, which throws when empty, so nothing may use it
        ' before this push.
        CurrentFunctionStackItem.CurrentType = Script.GlobalScriptClass

        Dim name As String
        Dim TC As TScriptObjectClassCustom

        'Add Class token
        For Each Token As TCodeToken In Tokens
            ' Only a class keyword followed by a name counts. For a duplicate name the error
            ' points at the name, the first declaration stays registered, and the scan goes on.
            If (Token.Token = ECodeToken.kwClass AndAlso Token.NextTokenIs(ECodeToken.ltString)) Then
                name = Token.NextToken.Value
                If (Script.FindClass(name) Is Nothing) Then
                    TC = New TScriptObjectClassCustom(name)
                    Script.DeclaredClasses.Add(name, TC)
                Else
                    WriteError(String.Format("{0} wurde schon deklariert.", name), Token.NextToken)
                End If
            End If
        Next

        'Reset position
        ResetTokenPosition()
    End Sub

    ''' <summary>
    ''' Deklariert alle Funktionen, Klassenattribute und variablen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadDeclaredMembers()
        'Init Current Class as Global
        CurrentClass = Script.GlobalScriptClass

        ' Brace depth: 0 is top level, 1 is directly inside a class body. Fields are taken only at
        ' depth 1 of a non-global class, so dims inside call bodies and at top level are left to
        ' the statement pass.
        Dim Level As Integer = 0
        'Want to select the next Token
        While GetNextToken() IsNot Nothing
            'Lookup current Token
            Dim Token As TCodeToken = CurrentToken

            'Level
            If (Token.Token = ECodeToken.brBigBraceBegin) Then Level += 1 'If we find an "{" Char, we increase the Level
            If (Token.Token = ECodeToken.brBigBraceEnd) Then Level -= 1 'If we find an "}" Char, we decrease the Level
            ' Checked before the class keyword below, so a class keyword at depth 0 first resets
            ' to Global and then selects its own class.
            If (Level = 0) Then CurrentClass = Script.GlobalScriptClass 'If we arrive at Lvl 0, we switch to GlobalClass

            'Class
            If (Token.Token = ECodeToken.kwClass) Then
                'Found new Class
                CurrentClass = Script.GetDeclaredClass(Token.NextToken.Value, True)
                ' Skips the class name so it is not examined as a statement token.
                GetNextToken()
                Continue While
            End If

            'Call
            ' The function keyword of an exit function statement is no header.
            If ((Token.Token = ECodeToken.kwCall AndAlso (Token.LastToken Is Nothing OrElse Token.LastToken.Token <> ECodeToken.kwExit)) OrElse (Token.Token = ECodeToken.kwPublic AndAlso Token.NextTokenIs(ECodeToken.kwCall))) Then
                'Found new Function
                ReadCall()
                Continue While
            End If

            'Attribute
            If (Token.Token = ECodeToken.kwDim AndAlso CurrentClass IsNot Script.GlobalScriptClass AndAlso Level = 1) Then
                'Found new Attribute/Variable
                Dim tok As TCodeToken = Nothing
                Dim InitExp As TCodeExpression = Nothing
                Dim ErgType As TScriptObjectClass = Nothing
                ' A field that cannot be read ends this pass at once.
                If (ReadField(tok, InitExp, ErgType)) Then
                    'Have to create new field
                    Dim tc As TScriptObjectMemberCustom = TScriptObjectMemberCustom.CreateField(CurrentClass, tok.Value, ErgType, InitExp)
                Else
                    'Attribute was not found
                    Exit Sub
                End If
            End If
        End While

        'On global/main level
        CurrentClass = Script.GlobalScriptClass

        'Resetting values
        ResetTokenPosition()
    End Sub

    Public Sub ReadInheritedMembers()
    End Sub

    ''' <summary>
    ''' Three passes over the same tokens: class names first, so any type can be used before its
    ''' declaration; then call headers and class fields, so calls resolve before the body appears;
    ''' then the statements. Each pass rewinds the token position.
    ''' </summary>
    Public Function Parse(ByVal TokenList As TCodeToken(), ByVal GlobalVariables As TVarStorage, ByVal ParseOutput As TScriptOutput) As TScriptCode
        'Delimites the String into Words/Tokens
        SetTokens(TokenList)

        ' Script has to exist before the tokens get their _Script reference and before any
        ' WriteError or HasError, which both go through Script.
        Script = New TScriptCode(ParseOutput)

        'Tokens eintragen
        For Each t1 As TCodeToken In Tokens
            t1._Script = Script
        Next


        'Get auf die Globalen Variablen
        Me.GlobalVariables = GlobalVariables
        Script.GlobalVariables = GlobalVariables
        ' Top-level dims declare into the global storage. CreateCall swaps in a function scope and
        ' sets this back afterwards.
        Script._DefinedVariables = GlobalVariables

        'Class read
        ReadDeclaredClasses()

        'Deklaration von Klassen, Funktionen und Attributen
        'Global Klasse parsen
        ReadDeclaredMembers()

        'Klasse mit neuen Scope
        'parsen als main Klasse
        ParseCodeBock()

        'Connecting the tokens
        ConnectTokens(New ArrayList(TokenList))

        'Saving the tokens in the Script
        Script._Tokens = TokenList

        'PreProcessor
        Script._PreProcessorLines = PreProcessorItems.ToArray

        Script.Init()

        Return Script
    End Function

    ''' <summary>
    ''' Expects "{" next. On success ParseCodeBock stops with CurrentToken on the matching "}", and
    ''' callers use NextTokenIs from there to look past the block.
    ''' </summary>
    Public Sub ParseCodeBockWithBraces()
        Dim n As TCodeToken = GetNextToken()
        If (n.Token = ECodeToken.brBigBraceBegin) Then
            ParseCodeBock()
            'Wenn wir jetzt beendet haben, aber nicht beim }
            If (CurrentToken IsNot Nothing AndAlso CurrentToken.Token <> ECodeToken.brBigBraceEnd) Then
                WriteError("} erwartet", CurrentToken)

            ElseIf (_IsEndOfDocument) Then
                WriteError("} erwartet", Tokens(Tokens.Count - 1))
            End If
        Else
            WriteError("{ erwartet", n)
        End If
    End Sub

    Public Sub ParseCodeBock()
        ' Stops at the first error, so later statements are not parsed and errors do not pile up.
        While ParseCodeLine()
            If Me.HasError Then Exit Sub
        End While
    End Sub

    ''' <summary>
    ''' Returns False at the end of the document and on "}", which stays as CurrentToken. A "}" at
    ''' top level therefore also ends the main block.
    ''' </summary>
    Public Function ParseCodeLine() As Boolean
        Dim Tok As TCodeToken = GetNextToken()
        If (Tok Is Nothing) Then Return False

        Select Case Tok.Token
            Case ECodeToken.kwDim
                CreateDim(Tok)

            Case ECodeToken.ltString, ECodeToken.ctThis, ECodeToken.ctGlobal
                'Variable, Konstante, Funktionsaufruf etc..
                GetLastToken()
                Dim t1 As TCodeExpression = ParseSingleExpression()

                ' With nothing after the expression (end of document), neither an assignment nor a
                ' call is emitted for it.
                If (CanGetNextToken) Then
                    If (CurrentToken.NextToken.Token = ECodeToken.blEquals) Then
                        'If blEquals is Found 
                        'It has to be an assign
                        CreateAssign(t1)
                    Else
                        'Otherwise creating an invoke
                        CreateMethodCall(Tok, t1)
                    End If
                End If

            Case ECodeToken.kwWhile
                CreateWhile(Tok)

            Case ECodeToken.kwIf
                CreateIf(Tok)

            ' Prefix ++x as a statement: step +1, prefix flag True, and the variable name taken
            ' from the token after ++.
            Case ECodeToken.syAddAdd
                GetNextToken()
                CreateMethodCall(Tok, New TCodeExpressionIncrepmentDecrepment(Tok, 1, True, CurrentToken.Value))

            Case ECodeToken.sySubSub
                GetNextToken()
                CreateMethodCall(Tok, New TCodeExpressionIncrepmentDecrepment(Tok, -1, True, CurrentToken.Value))

            Case ECodeToken.kwCall
                'gibts keine parameter, weil wir parseparameters aufrufen
                CreateCall()

            Case ECodeToken.kwPublic
                ' public only has meaning before call. Any other public is passed over with
                ' nothing emitted.
                If (Tok.NextTokenIs(ECodeToken.kwCall)) Then 'In public decl. gefunden -> anderer Parameter
                    CreateCall()
                End If

            Case ECodeToken.kwFor
                'ein FOR block öffnen
                If (Tok.NextToken.NextTokenIs(ECodeToken.kwEach)) Then
                    'foreach-Token. For Each
                    CreateForEach()
                Else
                    CreateFor()
                End If

            Case ECodeToken.kwDo
                'öffnen eines DO-Blocks: DO ... LOOP
                CreateDo()

            Case ECodeToken.kwExit
                'exit
                CreateExit()

            Case ECodeToken.kwReturn
                'returncode
                CreateReturn()

            Case ECodeToken.kwTry
                'try block: try { ..block.. } catch { .. } finally { ... }
                CreateTry()

            Case ECodeToken.syPreProcessor
                CreatePreProcessorItem()

            Case ECodeToken.brBigBraceEnd
                'zuende
                Return False

            Case ECodeToken.kwClass
                GetNextToken()
                ' The class body is parsed with CurrentClass set, which makes dims there Class
                ' level (no command) and calls inside it members of this class.
                CurrentClass = Script.GetDeclaredClass(CurrentToken.Value, True)
                ParseCodeBockWithBraces()
                CurrentClass = Script.GlobalScriptClass

            Case Else
                ' A statement may also start with a cast token. It is rewound, parsed as one
                ' expression and always emitted as an expression call.
                If (Tok.IsCast) Then
                    'Kann evt. ein Assing sein: (int) x = y
                    GetLastToken()
                    Dim t1 As TCodeExpression = ParseSingleExpression()
                    CreateMethodCall(Tok, t1)
                End If
        End Select

        Return True
    End Function

    Public ReadOnly Property CanGetNextToken As Boolean
        Get
            Return CurrentToken IsNot Nothing AndAlso CurrentToken.NextToken IsNot Nothing
        End Get
    End Property

    Private Sub AddNewLine(ByVal cmd As meltalin.scripting.Commands.TCodeCommand)
        Script.Lines.Add(cmd)
        ' Index is the position in Script.Lines, and every jump field (Position, PositionOfFalse,
        ' PositionEnd and the like) holds such an index. A jump set to Lines.Count before more
        ' lines are added points at the next command to be added, or past the end.
        cmd.Index = Script.Lines.Count - 1
    End Sub
    Private Sub WriteError(ByVal msg As String)
        Script.WriteParseError(msg)
    End Sub

    Private Sub WriteError(ByVal msg As String, ByVal tok As TCodeToken)
        Script.WriteParseError(msg, tok)
    End Sub

    'Creating Type
    ''' <summary>
    ''' Creating members for the class
    ''' </summary>
    ''' <remarks></remarks>
    Public CurrentClass As TScriptObjectClassCustom
    'Definition der Funktion, die gerade beschrieben wird
    Public CurrentFunction As TScriptObjectMemberCustom


    ''' <summary>
    ''' Set when reading past the last token. It is cleared by ResetTokenPosition and by
    ''' GetLastToken.
    ''' </summary>
    Private _IsEndOfDocument As Boolean = False

#Region "Tokenizer"
    Private Sub CreatePreProcessorItem()
        Dim PreTok As TCodeToken = CurrentToken
        Dim NameTok As TCodeToken = GetNextToken()
        Dim params As New ArrayList
        ' Collects the tokens after the name up to, but not including, the end-of-command token,
        ' or up to the end of the document. These items go to PreProcessorItems, not into
        ' Script.Lines.
        While Not CurrentToken.NextTokenIs(ECodeToken.syEndOfCommand)
            Dim tok As TCodeToken = GetNextToken()
            If (tok Is Nothing) Then Exit While
            params.Add(tok)
        End While
        Dim prm As TCodeToken() = params.ToArray(GetType(TCodeToken))

        Dim cmd As New meltalin.scripting.Commands.TCodeCommandPreProcessorItem(PreTok, NameTok.Value, prm)
        PreProcessorItems.Add(cmd)
    End Sub

    ''' <summary>
    ''' Layout: TryBegin, try body, TryEnd, catch body, finally body. PositionCatch is the first
    ''' catch line, TryEnd.PositionEnd is the first line after the catch body, and Position is the
    ''' first finally line. Without a catch, PositionCatch is not set here; without a finally,
    ''' Position is the first line after the catch body.
    ''' </summary>
    Private Sub CreateTry()
        'try {  }
        Dim StartTok As TCodeToken = CurrentToken
        Dim ExpBegin As New meltalin.scripting.Commands.TCodeCommandTryBegin(StartTok)
        AddNewLine(ExpBegin)

        ParseCodeBockWithBraces()

        'catch { }
        Dim ExpCatch As New meltalin.scripting.Commands.TCodeCommandTryEnd(StartTok)
        AddNewLine(ExpCatch)

        ' CurrentToken is the "}" of the try body, so this looks at the word after it.
        If (CurrentToken.NextTokenIs(ECodeToken.kwCatch)) Then
            GetNextToken()

            'TryCall zuweisen
            If (CurrentToken.NextTokenIs(ECodeToken.brBraceBegin)) Then
                GetNextToken()
                ExpBegin.ExceptionExpression = ParseSingleExpression()
                GetNextToken()
            End If

            ' Taken before parsing, so it is the index of the first catch-body command.
            ExpBegin.PositionCatch = Script.Lines.Count
            ParseCodeBockWithBraces()
        End If

        ExpCatch.PositionEnd = Script.Lines.Count
        ExpBegin.Position = Script.Lines.Count

        'Wir prüfen, ob ein finally vorhanden ist
        If (CurrentToken.NextTokenIs(ECodeToken.kwFinally)) Then
            GetNextToken()

            'Finally-Block an sich parsen
            ParseCodeBockWithBraces()
        End If
    End Sub

    ''' <summary>
    ''' Inside a call, searches Script.Lines backwards for the nearest CallBegin rather than using
    ''' the block stack. Outside a call (top-level code, even after a function definition) return
    ''' ends the whole script through ExitApplication, with a value if one
    ''' follows. Inside a call with a result type the value is required; without a result type only
    ''' ";" or "}" may follow.
    ''' </summary>
    Private Sub CreateReturn()
        Dim StartTok As TCodeToken = CurrentToken

        Dim Exp As TCodeExpression = Nothing
        Dim StartIndex As Integer = -1
        For i As Integer = Script.Lines.Count - 1 To 0 Step -1
            If (CurrentFunction IsNot Nothing AndAlso TypeOf Script.Lines(i) Is meltalin.scripting.Commands.TCodeCommandCallBegin) Then
                StartIndex = i
                Exit For
            End If
        Next

        'Den Rückgabewert berechnen
        If (StartIndex = -1) Then
            'Wir wollen doch hier den Wert zurückgeben.
            If (Not CurrentToken.NextTokenIs(ECodeToken.syEndOfCommand)) Then
                Exp = ParseExpression()
            End If

            'Hier exit Methode benutzen
            Dim ExpExit As New meltalin.scripting.Commands.TCodeCommandExitApplication(StartTok, Exp)
            AddNewLine(ExpExit)
        Else
            'Eine Funktion wurde begonnen
            With CType(Script.Lines(StartIndex), meltalin.scripting.Commands.TCodeCommandCallBegin)

                If (.Member.ResultType IsNot Nothing) Then
                    'Diese Funktion hat einen Rückgabewert, demnach müssen wir den Wert lesen.
                    Exp = ParseExpression()

                    If (Exp Is Nothing) Then
                        'Kein Wert wurde returned=> Error
                        WriteError("Funktion erwartet einen Rückgabewert", StartTok)
                        Exit Sub
                    End If
                Else
                    'Keinen Rückgabewert erwartet wurde aber einer gefunden
                    'Meistens ist es ein "}" oder ";"
                    If (Not CurrentToken.NextTokenIs(ECodeToken.syEndOfCommand) AndAlso Not CurrentToken.NextTokenIs(ECodeToken.brBigBraceEnd)) Then
                        WriteError("Funktion hat keinen Rückgabewert", StartTok)
                        Exit Sub
                    End If
                End If

                'CallEnd definieren
                Dim ce As New meltalin.scripting.Commands.TCodeCommandCallEnd(StartTok, Exp)
                ' Each return adds its own CallEnd pointing back at the CallBegin. CreateCall adds
                ' the closing one separately.
                ce.PositionOfBeginCall = StartIndex
                AddNewLine(ce)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Syntax: do { ... } while (cond). DoEnd keeps the DoBegin index and DoBegin.Position gets the
    ''' DoEnd index, so each can find the other.
    ''' </summary>
    Private Sub CreateDo()
        Dim StartTok As TCodeToken = CurrentToken
        'Creating the Begin Block ( DO )
        Dim ExpBegin As New meltalin.scripting.Commands.TCodeCommandDoBegin(StartTok)
        AddNewLine(ExpBegin)

        'Push Trycall
        AddBlock(ExpBegin)

        ParseCodeBockWithBraces()
        ' Moves from the "}" of the body onto the while word.
        GetNextToken()

        'Testen ob while vorhanden ist
        If (CurrentToken.Token <> ECodeToken.kwWhile) Then
            WriteError("WHILE erwartet", CurrentToken)
            Exit Sub
        End If

        'While (Token einlesen
        Dim WhileToken As TCodeToken = GetNextToken()

        'Expression berechnen
        Dim ce As TCodeExpression = ParseExpression()
        ' Steps onto the ")" closing the condition.
        GetNextToken()

        'Close the command
        Dim Expe As New meltalin.scripting.Commands.TCodeCommandDoEnd(WhileToken, ExpBegin.Index, ce)
        AddNewLine(Expe)

        'Set the Position in the Expression
        ExpBegin.Position = Expe.Index

        'Pop TryCall
        RemoveBlock()
    End Sub

    ''' <summary>
    ''' exit while, exit call, exit for and exit do end the innermost block of that kind; exit for
    ''' also ends a for-each. A plain exit followed by the end-of-command token ends the innermost
    ''' block of any kind. Only blocks of the current call are searched, because CreateCall starts a
    ''' new stack item.
    ''' </summary>
    Private Sub CreateExit()
        Dim StartTok As TCodeToken = CurrentToken

        'Lookup Function Stack
        Dim Fst As ArrayList = CurrentFunctionStackItem.BlockStack

        Dim TypeToEnd As System.Type = Nothing
        Dim Ende As meltalin.scripting.Commands.IEndOfBlock = Nothing
        Dim ExpExit As meltalin.scripting.Commands.TCodeCommandExit

        Select Case GetNextToken.Token
            Case ECodeToken.kwWhile
                TypeToEnd = GetType(meltalin.scripting.Commands.TCodeCommandWhile)

            Case ECodeToken.kwCall
                TypeToEnd = GetType(meltalin.scripting.Commands.TCodeCommandCallBegin)

            Case ECodeToken.kwFor
                TypeToEnd = GetType(meltalin.scripting.Commands.TCodeCommandForBegin)

            Case ECodeToken.kwDo
                TypeToEnd = GetType(meltalin.scripting.Commands.TCodeCommandDoBegin)

            Case Else
                If (CurrentToken.Token <> ECodeToken.syEndOfCommand) Then
                    WriteError("Unbekannter Exit-Typ", CurrentToken)
                    Exit Sub
                End If

                'Standard-Prozedur, den Letzen Block beenden.
                If Fst.Count > 0 Then Ende = Fst(Fst.Count - 1)

        End Select

        'Suche
        If (Ende Is Nothing) Then
            For i As Integer = Fst.Count - 1 To 0 Step -1
                Dim tp As System.Type = Fst(i).GetType
                If (tp Is TypeToEnd OrElse (TypeToEnd Is GetType(meltalin.scripting.Commands.TCodeCommandForBegin) AndAlso tp Is GetType(meltalin.scripting.Commands.TCodeCommandForEachBegin))) Then
                    'hier für das ende ausbrechen
                    Ende = Fst(i)
                    Exit For
                End If
            Next

        End If

        'Wenn kein Ende gefunden wurde, dann Funktionsabbruch
        If (Ende Is Nothing) Then
            WriteError("Exit nicht möglich", StartTok)
            Exit Sub
        End If

        'Hier Break create
        ExpExit = New meltalin.scripting.Commands.TCodeCommandExit(StartTok, Ende)
        AddNewLine(ExpExit)
    End Sub

    ''' <summary>
    ''' Syntax: for (i = a to b [step s]) { ... }. Emits ForInit, ForBegin, body and ForEnd. ForEnd
    ''' holds the ForBegin index and ForBegin.Position holds the ForEnd index.
    ''' </summary>
    Private Sub CreateFor()
        'Klammer auf einlesen
        Dim StartTok As TCodeToken = GetNextToken()

        '= einlesen
        Dim VarName As String
        Dim InitExp, EndExp, StepExp As TCodeExpression

        GetNextToken()
        VarName = CurrentToken.Value

        'Klammer auf überspringen
        GetNextToken()
        ' The token after the name, the "=" of the syntax, was stepped over before the init
        ' expression.
        InitExp = ParseExpression()

        'TO überspringen
        GetNextToken()

        'Check ob To vorhanden ist
        If (CurrentToken.Token <> ECodeToken.kwTo) Then
            WriteError("TO erwartet", CurrentToken)
            Exit Sub
        End If

        EndExp = ParseExpression()
        ' Lands either on step or on the closing ")".
        GetNextToken()

        'Testen ob ein Step vorhanden ist
        If (CurrentToken.Token = ECodeToken.kwStep) Then
            'Step vorhanden
            StepExp = ParseExpression()
            GetNextToken()
        Else
            ' With no step the loop counts by the Integer 1.
            StepExp = New TCodeExpressionConst(StartTok, CInt(1))
        End If

        'Init
        Dim ExpInit As New meltalin.scripting.Commands.TCodeCommandForInit(StartTok, VarName, InitExp, EndExp, StepExp)
        AddNewLine(ExpInit)

        'Begin
        Dim ExpBegin As New meltalin.scripting.Commands.TCodeCommandForBegin(StartTok, VarName)
        AddNewLine(ExpBegin)

        'Push Trycall
        AddBlock(ExpBegin)

        'parse the codeblock
        ParseCodeBockWithBraces()

        'Ende der For Blocks einlesen
        Dim ExpEnd As New meltalin.scripting.Commands.TCodeCommandForEnd(StartTok, VarName, ExpBegin.Index)
        AddNewLine(ExpEnd)

        'Setzen des Blocks in der Cmd
        ExpBegin.Position = ExpEnd.Index

        'Pop TryCall
        RemoveBlock()
    End Sub

    ''' <summary>
    ''' Syntax: for (each item in expr) { ... }, and StartTok is the each token. ForEachInit,
    ''' ForEachBegin, body and ForEachEnd are linked by index like the counted loop.
    ''' </summary>
    Private Sub CreateForEach()
        'Klammer auf überspringen
        GetNextToken()

        'Das foreach-Token
        Dim StartTok As TCodeToken = GetNextToken()

        'Name der Laufvariablen
        Dim VarName As String
        Dim CollectionAccess As TCodeExpression

        'Init -er muster: FOR EACH item IN var[1].array { block }; die each und in tokens werden hier beachtet!
        '           var_item                            var_array_wert              block                           var_item-obj
        '[A]        ForEachInit                         ForEachBegin                block                           ForEachEnd
        GetNextToken() 'übergehen des items-tokens
        VarName = CurrentToken.Value
        GetNextToken() 'Zum in-token
        If (CurrentToken.Token <> ECodeToken.kwIn) Then WriteError("IN erwartet", CurrentToken) : Exit Sub
        CollectionAccess = ParseExpression() 'Den inner-for-ausdruck einlesen
        GetNextToken() 'überspringen.

        'For-Each Init 
        Dim ExpInit As New meltalin.scripting.Commands.TCodeCommandForEachInit(StartTok, VarName, CollectionAccess)
        AddNewLine(ExpInit)

        'For-Each Begin
        Dim ExpBegin As New meltalin.scripting.Commands.TCodeCommandForEachBegin(StartTok, VarName)
        AddNewLine(ExpBegin)

        'Push Trycall
        AddBlock(ExpBegin)

        'Parsing the codeblock
        ParseCodeBockWithBraces()

        'Ende der For Blocks einlesen
        Dim ExpEnd As New meltalin.scripting.Commands.TCodeCommandForEachEnd(StartTok, ExpBegin.Index)
        AddNewLine(ExpEnd)

        'Setzen des Blocks in der Cmd
        ExpBegin.Position = ExpEnd.Index

        'Pop TryCall
        RemoveBlock()
    End Sub

    ''' <summary>
    ''' Header form: [public] call name(params) [as Type]. Both the declaration pass and the
    ''' statement pass run this for every header.
    ''' </summary>
    Private Function ReadCall() As TScriptObjectMemberCustom
        'MethodReferenz auslesen
        Dim Public_IsPublic As Boolean = False
        If (CurrentToken.Token = ECodeToken.kwPublic) Then Public_IsPublic = True : GetNextToken()
        Dim Token As TCodeToken = GetNextToken() 'Name
        GetNextToken() 'Klammer auf überspringen
        Dim params As TScriptParameterInfo() = ParseParameters()
        If params Is Nothing Then Return Nothing
        ' For "()" params is empty, and Dim with upper bound -1 gives types a length of 0.
        Dim types(params.Length - 1) As TScriptObjectClass
        For i As Integer = 0 To params.Length - 1
            types(i) = params(i).Type
        Next

        'Rückgabetyp
        Dim rel As TScriptObjectClass = Nothing
        If (CurrentToken.NextTokenIs(ECodeToken.kwAs)) Then
            GetNextToken() '-> as übergehen
            GetNextToken() '-> datentypen übergehen
            rel = Script.FindClass(CurrentToken.Value)
            If (rel Is Nothing) Then
                WriteError("Type '" & CurrentToken.Value & "' not found", CurrentToken)
                Return Nothing
            Else
                ' The type token text is rewritten to the name ScriptLib.GetVBValueName returns
                ' for the found class.
                CurrentToken.SetValue(ScriptLib.GetVBValueName(rel.Name))
            End If
        End If

        'Bestehende Funktion
        Dim _Result As TScriptObjectMemberCustom = CurrentClass.GetMember(Token.Value, types, Token, True)

        ' When GetMember returns a member, no method is created and the public flag is not
        ' applied.
        If (_Result Is Nothing) Then
            'If the function was not found we create a 
            '  a new method definition
            _Result = TScriptObjectMemberCustom.CreateMethod(CurrentClass, Token.Value, params, rel)
            _Result.Public = Public_IsPublic
        End If

        'Rückgabewert
        Return _Result
    End Function

    ''' <summary>
    ''' Forms: dim name as Type [= expr], dim name as new Type(args), and dim name[dims] as Type,
    ''' where an initializer after "=" is allowed only without dims. The ByRef results may be partly
    ''' set even when False is returned.
    ''' </summary>
    Public Function ReadField(ByRef NameToken As TCodeToken, ByRef InitExpression As TCodeExpression, ByRef Type As TScriptObjectClass) As Boolean
        'Die Werte im Buffer müssen bei Fehlern gelöscht werden, da der Token ansonsten unbekannte Werte annehmen kann

        'Variablen, Type etc.
        NameToken = GetNextToken() 'Name

        If CurrentToken IsNot Nothing AndAlso CurrentToken.Token = ECodeToken.ltString Then
            'Constatante generieren
            Dim mn As String
            Dim TypeToken As TCodeToken = Nothing

            'Dateien (ARRAYS)
            If CurrentToken.NextTokenIs(ECodeToken.brSmallBraceBegin) Then

                GetNextToken() 'Überspringen der BrSmallBraceBegin
                Dim arg_nam As TCodeExpression() = ParseArguments()
                ' An empty index list leaves CurrentToken already on the closing bracket, because
                ' the empty operand stopped on it. Only a non-empty list needs this extra step.
                If arg_nam.Length <> 0 Then GetNextToken() 'Überspringen des Braceend.

                GetNextToken() 'Zum as gehen
                GetNextToken() 'Zum Datentyp gehen

                'Speichern des Tokens/mögliche konvertierung
                Dim NextToken As TCodeToken = CurrentToken
                mn = NextToken.Value

                'Konstruktordefinition
                '------------------------
                Dim arg_def As meltalin.scripting.Expressions.TCodeExpression() = Nothing
                If CurrentToken.NextTokenIs(ECodeToken.blEquals) Then

                    ' Explicit dimensions and an initializer list exclude each other.
                    If arg_nam.Length <> 0 Then WriteError("Eine Zuweisung ist bei explizieten Dimensionierung nicht möglich", CurrentToken.NextToken) : Return False

                    GetNextToken() 'Zum = gehen
                    GetNextToken() 'Zum Constructor gehen
                    arg_def = ParseArguments()
                    GetNextToken() 'Zum Ende der Args gehen (Braceend.)
                End If

                InitExpression = New TCodeExpressionCreateArray(NameToken, mn, arg_def, arg_nam)

                'Variable
                NextToken.SetValue(meltalin.scripting.ScriptLib.GetVBValueName(CType(InitExpression, meltalin.scripting.Expressions.TCodeExpressionCreateArray).ElementeType.Name))

                'Der definierte Bezeichner eines Arrays steht immer fest
                mn = "Array"
            Else

                If CurrentToken.NextTokenIs(ECodeToken.kwAs) Then
                    ' With as new, the constructor call becomes the initializer, so a following
                    ' "=" is an error.
                    If CurrentToken.NextToken.NextTokenIs(ECodeToken.kwNew) Then
                        GetNextToken() 'Zum as gehen
                        Dim Tok As TCodeToken = GetNextToken() 'Zum new gehen

                        mn = CurrentToken.NextToken.Value
                        InitExpression = CreateConstruktur(Tok)

                    Else ' Variable als [ADDR] von scriptobject

                        GetNextToken() 'Zum as gehen.
                        TypeToken = GetNextToken() 'Zum Bezeichner gehen.
                        mn = TypeToken.Value

                    End If

                Else
                    'Error: AS erwartet
                    GetNextToken()
                    WriteError("AS erwartet", CurrentToken)
                    Return False
                End If

                'Predefiniton für members
                If CurrentToken.NextTokenIs(ECodeToken.blEquals) Then
                    If InitExpression Is Nothing Then
                        GetNextToken() 'gleichheitszeichen übergehen
                        InitExpression = ParseExpression()
                    Else
                        'error: zuweisung bereits klar!
                        WriteError("Anweisungsende erwartet", CurrentToken.NextToken)
                        Return False
                    End If
                End If

            End If

            Type = Script.GetScriptObjectClass(mn)
            If Type Is Nothing Then
                WriteError("Type '" & mn & "' not found", TypeToken)
                Return False
            End If

            If TypeToken IsNot Nothing Then TypeToken.SetValue(meltalin.scripting.ScriptLib.GetVBValueName(Type.Name))
            Return True
        Else
            WriteError("Bezeichner erwartet", NameToken)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Emits CallBegin, the body and a closing CallEnd, with CallBegin.Position and
    ''' CallEnd.PositionOfBeginCall pointing at each other. A fresh function stack item keeps exit
    ''' and this inside the body bound to this call.
    ''' </summary>
    Private Sub CreateCall()
        'Definition der Funktion lesen, diese sind existent.
        Dim Start As TCodeToken = CurrentToken.NextToken
        Dim [cObj] As TScriptObjectMemberCustom = ReadCall()
        ' ReadCall has written the error for an unknown parameter or result type.
        If [cObj] Is Nothing Then Exit Sub

        'CallBegin definieren.
        Dim cbExp As New meltalin.scripting.Commands.TCodeCommandCallBegin(Start, [cObj])
        AddNewLine(cbExp)


        'Update Scope-Layer
        FunctionStack.Push(New TScriptParserFunctionStackItem)

        'Pushing the functionStack
        CurrentFunctionStackItem.CurrentType = CurrentClass

        'Push Callbegin
        AddBlock(cbExp)

        'Clear Scope
        '----------------------
        Dim CC As TScriptObjectClassCustom = CType([cObj].ScriptObjectClass, TScriptObjectClassCustom)
        ' The function scope is a new storage over the class variables, which get GlobalVariables
        ' as sub-storage. Parameters are declared into it, untyped when the header gives no type.
        CC.DefindedVariables.SetSubStorage(GlobalVariables)
        Script._DefinedVariables = New TVarStorage(CC.DefindedVariables)

        'Parameter definieren
        Dim cObj2 As TScriptObjectMemberCustom = cbExp.Member
        For i As Integer = 0 To cObj2.ScriptParameters.Length - 1
            'Parameter-Info
            Script.DefinedVariables.Declare(cObj2.ScriptParameters(i).Name, Nothing, cObj2.ScriptParameters(i).Type)
        Next

        'Parsen der Funktion
        CurrentFunction = [cObj]

        'Code-Block parsen
        ParseCodeBockWithBraces()

        'Error abfangen
        If (HasError) Then Exit Sub

        'Codeblock-Ende hinzufügen
        cbExp.DefinedVariables = Script._DefinedVariables
        ' Scope goes back to the globals, not to any enclosing call scope.
        Script._DefinedVariables = GlobalVariables
        ' This CallEnd carries no value and is placed after the last body command.
        Dim ceExp As New meltalin.scripting.Commands.TCodeCommandCallEnd(CurrentToken, Nothing)
        ceExp.PositionOfBeginCall = cbExp.Index
        AddNewLine(ceExp)
        cbExp.Position = ceExp.Index

        'Function-callobject setzen für verbindungen
        cObj2.CallCmd = cbExp

        'Pop TryCall
        RemoveBlock()
        FunctionStack.Pop()

        'Fertig, Parsing Beendet =)
        CurrentFunction = Nothing
    End Sub

    ''' <summary>
    ''' CurrentToken starts on "(". Each round steps onto the next parameter and then onto the ","
    ''' or ")" after it. For (a as int, byref b) the ordinals are 0 and 1, and "()" gives an empty
    ''' array. A parameter with an unknown type makes the whole result Nothing.
    ''' </summary>
    Private Function ParseParameters() As TScriptParameterInfo()
        'Kein parameter übergeben, Klammer zu vorhanden. 
        Dim index As Integer = -1
        Dim prm As New ArrayList
        While CurrentToken.Token <> ECodeToken.brBraceEnd
            index += 1
            GetNextToken()

            'Wenn keine Klammer nocheinmal wieder geschlossen ist
            If (CurrentToken.Token = ECodeToken.brBraceEnd) Then Exit While

            'Parameter an sich parsen
            Dim pi As TScriptParameterInfo = ParseParameter(index)
            If pi Is Nothing Then Return Nothing
            prm.Add(pi)

            'Zum nächsten Token gehen
            GetNextToken()
        End While

        'Return
        Return prm.ToArray(GetType(TScriptParameterInfo))
    End Function

    ''' <summary>
    ''' Leaves CurrentToken on the last token of the parameter: the name, or its type.
    ''' </summary>
    Private Function ParseParameter(ByVal Ordinal As Integer) As TScriptParameterInfo
        'Bei Call:
        'variable1 as Number, variable2 as string
        Dim IsByRef As Boolean = False

        If CurrentToken.Token = ECodeToken.kwByRef Then
            IsByRef = True
            GetNextToken()
        End If

        Dim pn As String
        Dim pt As String
        Dim rel As TScriptObjectClass
        'Name auslesen
        pn = CurrentToken.Value
        pt = ""
        rel = Nothing

        If (CurrentToken.NextTokenIs(ECodeToken.kwAs)) Then
            GetNextToken() '-> As überspringen
            GetNextToken() '-> Datentyp überspringen
            pt = CurrentToken.Value
            rel = Script.GetScriptObjectClass(pt)
            If (rel Is Nothing) Then
                WriteError("Type '" & pt & "' not found.", CurrentToken)
                Return Nothing
            Else
                CurrentToken.SetValue(ScriptLib.GetVBValueName(rel.Name))
            End If
        End If

        'Return new parameter
        Return New TScriptParameterInfo(pn, rel, IsByRef, Ordinal)
    End Function

    Private Sub CreateDim(ByVal DimTok As TCodeToken)
        Dim InitExp As TCodeExpression = Nothing
        Dim NameTok As TCodeToken = Nothing
        Dim Typ As TScriptObjectClass = Nothing

        If ReadField(NameTok, InitExp, Typ) Then
            ' At Class level the field already came from the declaration pass, so no command is
            ' emitted.
            Select Case Level
                Case TScriptParser.ELevel.Class
                    'Nothing

                Case Else
                    'Ausgabe definieren.
                    AddNewLine(New meltalin.scripting.Commands.TCodeCommandDim(NameTok, NameTok.Value, InitExp, Typ))

                    If TypeOf InitExp Is meltalin.scripting.Expressions.TCodeExpressionCreateArray Then
                        'ArrayType in DefinedVariables setzen
                        'ArrayDim.Element
                        Script.DefinedVariables.GetEntry(NameTok.Value).ArrayElementType = (CType(InitExp, Expressions.TCodeExpressionCreateArray).ElementeType)
                    End If
            End Select
        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Global (0) and GlobalFunction (1) are top-level code outside and inside a call; Class (2)
    ''' and ClassFunction (3) are the same inside a class body.
    ''' </summary>
    Public Enum ELevel
        [Global] = 0
        GlobalFunction = 1
        [Class] = 2
        ClassFunction = 3
    End Enum

    Public ReadOnly Property Level As ELevel
        Get
            If CurrentClass.IsGlobal Then
                If CurrentFunction Is Nothing Then
                    Return ELevel.Global
                Else
                    Return ELevel.GlobalFunction
                End If
            Else
                If CurrentFunction Is Nothing Then
                    Return ELevel.Class
                Else
                    Return ELevel.ClassFunction
                End If
            End If
        End Get
    End Property


    Private Sub CreateWhile(ByVal WhileTok As TCodeToken)
        If WhileTok.NextTokenIs(ECodeToken.brBraceBegin) Then
            GetNextToken()
            Dim exp As TCodeExpression = ParseExpression()
            GetNextToken()

            'While-Beginn setzen
            Dim cm As New meltalin.scripting.Commands.TCodeCommandWhile(WhileTok, exp)
            AddNewLine(cm)


            'Push Trycall
            AddBlock(cm)

            ParseCodeBockWithBraces()

            'While-End eintragen
            Dim cme As New meltalin.scripting.Commands.TCodeCommandEndWhile(CurrentToken)
            AddNewLine(cme)

            'Setzen der Positionen
            cm.Position = cme.Index
            cme.PositionOfWhile = cm.Index

            'Pop TryCall
            RemoveBlock()
        Else
            WriteError("( erwartet", WhileTok)
        End If
    End Sub

    ''' <summary>
    ''' Layout for if (a) {A} elseif (b) {B} else {C}, with one command per body: 0 If a, 1 A, 2
    ''' EndOfTrueBlock, 3 If b, 4 B, 5 EndOfTrueBlock, 6 C. If a jumps on false to 3, If b to 6, and
    ''' both EndOfTrueBlocks to 7, the first line after the chain.
    ''' </summary>
    Private Sub CreateIf(ByVal IfTok As TCodeToken)
        If Not IfTok.NextTokenIs(ECodeToken.brBraceBegin) Then
            WriteError("( erwartet", IfTok)
            Exit Sub
        End If

        'Sammler von Ends
        Dim lst As New ArrayList
        Dim ene As meltalin.scripting.Commands.TCodeCommandIfEndOfTrueBlock

        'If-Ausdruck einlesen
        GetNextToken()
        Dim exp As TCodeExpression = ParseExpression()
        GetNextToken()

        Dim cm1 As meltalin.scripting.Commands.TCodeCommandIf = New meltalin.scripting.Commands.TCodeCommandIf(IfTok, exp)
        AddNewLine(cm1)

        ParseCodeBockWithBraces()
        Dim cm As meltalin.scripting.Commands.TCodeCommandIf = cm1

        'Elseifs
        '--------
        Do While CurrentToken.NextTokenIs(ECodeToken.kwElseIf)
            'Ende der TrueBlocks erstellen
            ene = New meltalin.scripting.Commands.TCodeCommandIfEndOfTrueBlock(CurrentToken)
            lst.Add(ene)
            AddNewLine(ene)

            'Elseif-Bedingung lesen
            GetNextToken()
            If Not CurrentToken.NextTokenIs(ECodeToken.brBraceBegin) Then
                WriteError("( erwartet", CurrentToken.NextToken)
                Return
            End If

            'Bedingung einlesen
            GetNextToken()
            exp = ParseExpression()
            GetNextToken()

            'Neuen Block erstellen.
            cm = New meltalin.scripting.Commands.TCodeCommandIf(CurrentToken, exp)
            AddNewLine(cm)

            'Codeblock parsen
            cm1.PositionOfFalse = cm.Index
            ParseCodeBockWithBraces()

            cm1 = cm
        Loop

        'Else?
        If CurrentToken.NextTokenIs(ECodeToken.kwElse) Then
            'Ende der TrueBlocks erstellen
            ene = New meltalin.scripting.Commands.TCodeCommandIfEndOfTrueBlock(CurrentToken)
            lst.Add(ene)
            AddNewLine(ene)

            cm1.PositionOfFalse = Script.Lines.Count
            'Parsing else
            GetNextToken()
            ParseCodeBockWithBraces()

        Else
            ' Without else, a false last condition jumps just past its block, and the last branch
            ' needs no EndOfTrueBlock.
            cm1.PositionOfFalse = Script.Lines.Count

        End If

        'Alle Endkommandos provisorisch Eintragen
        For Each etb As meltalin.scripting.Commands.TCodeCommandIfEndOfTrueBlock In lst
            ' Set only now, when Lines.Count is the line after the whole chain.
            etb.Position = Script.Lines.Count
        Next
    End Sub

    ''' <summary>
    ''' Tok is the "=" and becomes the token of the assign command.
    ''' </summary>
    Private Sub CreateAssign(ByVal Left As TCodeExpression)
        'Linke seite wurde schon geparst
        Dim Tok As TCodeToken = GetNextToken() 'Alle "MEMBER"operatoren (.,%,$,!) können hier erkannt werden

        'Rechte seite parsen
        Dim Right As TCodeExpression = ParseExpression()

        If (Right IsNot Nothing) Then
            'Erfolgreich, Command einsetzen
            AddNewLine(New meltalin.scripting.Commands.TCodeCommandAssign(Tok, Left, Right))
        Else
            'Error
            WriteError("Rechte Zuweisung konnte nicht ausgewertet werden.", Tok)
        End If
    End Sub

    ''' <summary>
    ''' A bare field or property of a typed member is rejected as a statement. Other expressions are
    ''' emitted without this check.
    ''' </summary>
    Private Sub CreateMethodCall(ByVal FirstTok As TCodeToken, ByVal mc As TCodeExpression)
        If (TypeOf mc Is TCodeExpressionTypedMember) Then
            'Cast checken, ob ein Funktionsaufruf möglich ist
            With CType(mc, TCodeExpressionTypedMember)
                If (.Member.MemberType <> Reflection.MemberTypes.Method) Then
                    WriteError("Zuweisung erforderlich", mc.Token)
                    Exit Sub
                End If
            End With
        End If

        'Zuweisung nur für funktionen möglich
        AddNewLine(New meltalin.scripting.Commands.TCodeCommandExpressionCall(FirstTok, mc))
    End Sub
#End Region

    ''' <summary>
    ''' A leading "(" parses a nested expression as one operand and steps over its ")", so a group
    ''' is resolved before the rank passes.
    ''' </summary>
    Public Function ParseExpression() As TCodeExpression
        If HasError Then Return Nothing

        'Erste Expression einlesen
        Dim x As TCodeExpression

        'Check for Brace
        If CurrentToken.NextTokenIs(ECodeToken.brBraceBegin) Then
            GetNextToken()
            x = ParseExpression()
            GetNextToken()
        Else
            x = ParseSingleExpression() 'Expression
        End If

        'Liste erstellen, für Orderung
        Dim ExpressionList As New ArrayList
        ExpressionList.Add(x)

        ' Collected as operand, operator, operand, ... for CompressExpressionList.
        While CurrentToken.NextTokenIsOperator()
            GetNextToken() 'Operator übergehen

            'Add Operator Token
            ExpressionList.Add(CurrentToken)

            'Expression einlesen
            If CurrentToken.NextTokenIs(ECodeToken.brBraceBegin) Then
                GetNextToken()
                x = ParseExpression()
                GetNextToken()
            Else
                x = ParseSingleExpression() 'Expression
            End If
            ExpressionList.Add(x)
        End While

        'Komprimieren von the List=> Ausdrücke bilden
        Return CompressExpressionList(ExpressionList)
    End Function

    Public Function CompressExpressionList(ByVal List As ArrayList) As TCodeExpression
        ' Passes run from tightest to loosest binding. For a + b * c > d and e, b * c is folded
        ' first, then the sum, then the comparison, then the and.
        CompressExpressionList(List, EOperatorRang.Mult) ' */%
        CompressExpressionList(List, EOperatorRang.Add) ' +-
        CompressExpressionList(List, EOperatorRang.Liste) ' > >= < <> etc.
        CompressExpressionList(List, EOperatorRang.Bool) ' and or xor

        ' ParseExpression always adds at least one entry. A single remaining entry may still be
        ' Nothing when its operand could not be parsed.
        If List.Count = 0 Then Return Nothing
        If List.Count = 1 Then Return CType(List(0), TCodeExpression)

        ' An operator whose rank is none of the four is never folded, so more than one entry
        ' remains and this generic exception is thrown.
        Throw New Exception("Fehler")
    End Function

    Public Sub CompressExpressionList(ByVal List As ArrayList, ByVal Rang As EOperatorRang)
        'Listen komprimieren
        If List.Count <= 1 Then Exit Sub
        ' The list alternates operand, operator, operand, so operators sit at odd indexes starting
        ' at 1. A match folds the triple into the left slot and removes two entries, which leaves
        ' the next operator at the same index. That keeps a chain left-associative: [a, -, b, -,
        ' c] becomes [(a-b), -, c] and then [((a-b)-c)].
        Dim idx As Integer = 1
        While True
            'Term prüfen
            Dim Tok As TCodeToken = List(idx)

            'Rang Testen
            If Tok.OperatorRang = Rang Then
                Dim Ex1 As TCodeExpression = List(idx - 1) 'links text
                Dim Ex2 As TCodeExpression = List(idx + 1) 'rechts text

                List(idx - 1) = TCodeExpressionOperator.CreateExpression(Tok, Ex1, Tok.Value, Ex2)
                List.RemoveAt(idx)
                List.RemoveAt(idx)
            Else
                idx += 2
            End If

            'Finished test
            If idx >= (List.Count - 1) Then Exit While
        End While
    End Sub

    Public Function FindScriptFunction(ByVal Name As String) As TScriptObjectMemberCustom
        Return CurrentClass.GetMember(Name)
    End Function

    ''' <summary>
    ''' Prefix order: not may come before a minus, not the other way round. A minus before a number
    ''' literal is folded into the constant. Other operands are wrapped first in Negative and then
    ''' in Not, giving Not(Negative(x)). The operand may be a group, as in not (a > b).
    ''' </summary>
    Public Function ParseSingleExpression() As TCodeExpression
        'Erster Durchlauf
        If HasError Then Return Nothing

        Dim Tok As TCodeToken = GetNextToken() 'getting next token
        Dim Negative As Boolean = False 'boolean for negative
        Dim Not_ As Boolean = False 'boolean for not

        If Tok.Token = ECodeToken.btNot Then Not_ = True : Tok = GetNextToken()

        'Negative
        If Tok.Token = ECodeToken.mtSub Then Negative = True : Tok = GetNextToken()

        'Falls kein Token mehr gefunden wurde => Error
        If Tok Is Nothing Then Return Nothing

        Dim ex As TCodeExpression

        Select Case Tok.Token

            Case ECodeToken.ltString
                ' name(args) is the default member of a declared variable, or otherwise a call by
                ' that name.
                If Tok.NextTokenIs(ECodeToken.brBraceBegin) Then
                    'Funktionsaufruf oder Standardeigenschaft
                    GetNextToken()
                    Dim args As TCodeExpression() = ParseArguments()
                    If HasError Then Return Nothing
                    GetNextToken()

                    If Script.DefinedVariables.IsDeclared(Tok.Value) Then
                        'Standardeigenschaft der Variablen
                        ' An untyped variable (a parameter without type) is an Object, as in TVarStorage.Set.
                        Dim VarType As TScriptObjectClass = Script.DefinedVariables.GetEntry(Tok.Value).Type
                        Dim cls As TScriptObjectClass = Script.FindClass(If(VarType Is Nothing, "Object", VarType.Name))
                        Dim member As TScriptObjectMember = cls.GetDefaultMember(args)
                        If member Is Nothing Then
                            WriteError("Objekt hat keine Standardeigenschaft", Tok)
                            Return Nothing
                        End If
                        ex = New TCodeExpressionTypedMember(Tok, New TCodeExpressionVar(Tok, Tok.Value), member.Name, args, cls.Name, False)
                    Else
                        ex = New TCodeExpressionTypedMember(Tok, Nothing, Tok.Value, args, "", False)
                    End If
                Else
                    ' A plain name must be a declared variable, optionally followed by an index
                    ' list, or a class name followed by "."; anything else is an error.
                    If Script.DefinedVariables.IsDeclared(Tok.Value) Then
                        ex = New TCodeExpressionVar(Tok, Tok.Value)
                        If HasError Then Return Nothing

                        'Array-Zugriff
                        If Tok.NextTokenIs(ECodeToken.brSmallBraceBegin) Then
                            GetNextToken()
                            Dim idx As TCodeExpression() = ParseArguments()
                            If HasError Then Return Nothing
                            ex = New TCodeExpressionArray(Tok, ex, idx)
                            GetNextToken()
                        End If
                    Else
                        'Zugriff auf einen Klassenmember
                        Dim cls As TScriptObjectClass = Script.FindClass(Tok.Value)
                        If Not (cls IsNot Nothing AndAlso Tok.NextTokenIs(ECodeToken.syPoint)) Then
                            WriteError(String.Format("Es gibt keine Variable mit dem Namen '{0}'", Tok.Value))
                            Return Nothing
                        End If
                        ' Rewrites the token text to the class name as found.
                        Tok.SetValue(cls.Name)
                        GetNextToken()
                        ex = ParseExpressionMember(Nothing, Tok.Value)
                    End If
                End If


            Case ECodeToken.ltQuotedString
                'Klammer  Ausdrücke
                ex = New TCodeExpressionConst(Tok, Tok.ValueUnquoted)

            Case ECodeToken.ltNumber
                'Number
                'Negativ => Sub, oder einfach Negative Zahl
                Dim sv As String = Tok.Value.Replace(".", ",")
                If sv.IndexOf(",") = -1 Then
                    'Integer/Long
                    Dim v As Integer = CInt(sv)
                    If Negative Then v = 0 - v : Negative = False
                    ex = New TCodeExpressionConst(Tok, v)
                Else
                    'Double
                    Dim v As Double = Double.Parse(Tok.Value, Globalization.CultureInfo.InvariantCulture)
                    If Negative Then v = -v : Negative = False
                    ex = New TCodeExpressionConst(Tok, v)
                End If

            Case ECodeToken.brBraceBegin
                ' A group as operand of not or minus; a leading group is taken by ParseExpression itself.
                ex = ParseExpression()
                Tok = GetNextToken()

            Case ECodeToken.kwNew
                ex = CreateConstruktur(Tok)

            Case ECodeToken.ctTrue
                'Cast -> TRUE
                ex = New TCodeExpressionTrue(Tok) 'Constante generieren

            Case ECodeToken.ctFalse
                'Cast -> FALSE
                ex = New TCodeExpressionFalse(Tok) 'Constante generieren
            Case ECodeToken.ctNothing
                'Cast -> NOTHING
                ex = New TCodeExpressionNothing(Tok) 'Constante generieren

            Case ECodeToken.ctThis
                'Cast -> THIS
                ex = New TCodeExpressionThis(Tok, Me.CurrentFunctionStackItem.CurrentType) 'Constante generieren


            Case ECodeToken.ctGlobal
                'Cast -> GLOBAL
                'Lookup next Token Class
                If (Tok.NextTokenIs(ECodeToken.syPoint)) Then
                    'global.neXTTOKEN
                    'NeXtTOKEN not checked

                    If (CurrentToken.NextToken Is Nothing OrElse CurrentToken.NextToken.NextToken Is Nothing) Then
                        WriteError("Bezeichner erwartet", CurrentToken)
                        Return Nothing
                    Else


                        ' If the name after the dot is a global variable, the dot and the name are
                        ' consumed here. Otherwise only the Global object is built, and the member
                        ' loop below reads ".name" as its member.
                        If (GlobalVariables.IsDeclared(CurrentToken.NextToken.NextToken.Value)) Then
                            GetNextToken() 'first get at the point
                            GetNextToken() 'get at the name
                            'the variable is declared
                            Tok = CurrentToken
                            ex = New TCodeExpressionGlobalVar(Tok, Tok.Value)
                        Else
                            ex = New TCodeExpressionGlobal(Tok) 'Constante generieren
                        End If

                    End If

                Else
                    WriteError("'.' expected", Tok) 'Fehler generieren
                    Return Nothing
                End If

            Case ECodeToken.syAddAdd
                GetNextToken()
                ex = New TCodeExpressionIncrepmentDecrepment(Tok, 1, True, CurrentToken.Value)

            Case ECodeToken.sySubSub
                GetNextToken()
                ex = New TCodeExpressionIncrepmentDecrepment(Tok, -1, True, CurrentToken.Value)

            Case ECodeToken.syADDR
                GetNextToken()
                Tok = CurrentToken
                If (Script.DefinedVariables.IsDeclared(Tok.Value)) Then
                    ex = New TCodeExpressionVar(Tok, Tok.Value)
                    If Not (CurrentToken.NextTokenIs(ECodeToken.syPoint)) Then
                        WriteError("Member expected")
                        Return Nothing
                    End If
                    While CurrentToken.NextTokenIs(ECodeToken.syPoint) OrElse CurrentToken.NextTokenIs(ECodeToken.brBraceBegin)
                        GetNextToken()
                        ex = ParseExpressionMember(ex)
                        If (HasError) Then Return Nothing
                    End While
                Else
                    ex = New TCodeExpressionTypedMember(Tok, Nothing, Tok.Value, Nothing, "", True)
                End If
                ex = New TCodeExpressionAddressOf(Tok, CType(ex, TCodeExpressionTypedMember))

            Case Else
                If (Tok.IsCast) Then
                    ' ctype(expr, Type) form. Other casts take one parenthesised expression.
                    If (Tok.Token = ECodeToken.caType) Then
                        'TYPE
                        GetNextToken()
                        Dim _Group As TCodeExpression = ParseExpression()
                        GetNextToken()
                        If (CurrentToken.Token <> ECodeToken.syComma) Then
                            WriteError("Typ erwartet", CurrentToken)
                            Return Nothing
                        End If
                        Dim _Type As TCodeToken = GetNextToken()
                        GetNextToken()
                        ex = New TCodeExpressionCType(Tok, _Group, _Type.Value)

                    Else

                        GetNextToken()
                        Dim _Group As TCodeExpression = ParseExpression()
                        GetNextToken()
                        ex = TCodeExpressionCast.CreateExpression(Tok, _Group)
                    End If
                Else
                    ' An empty operand right before ")" or the closing bracket returns Nothing
                    ' without error; ParseArguments treats that as an empty list.
                    If CurrentToken.Token <> ECodeToken.brBraceEnd AndAlso CurrentToken.Token <> ECodeToken.brSmallBraceEnd Then
                        'Bezeichner fehlt!
                        WriteError("Bezeichner erwartet", Tok)
                    End If
                    Return Nothing
                End If

        End Select

        'Check after error
        If HasError Then Return Nothing

        ' Member access and calls chain: x.a.b(c) adds one member per round.
        While CurrentToken.NextTokenIs(ECodeToken.syPoint) OrElse CurrentToken.NextTokenIs(ECodeToken.brBraceBegin)
            GetNextToken() 'übergehen
            ex = ParseExpressionMember(ex)
            If (HasError) Then Return Nothing
        End While

        ' Postfix ++ and -- are seen only right after the first token, as in x++. They replace the
        ' whole expression with an increment of the variable named by that token.
        If Tok.NextTokenIs(ECodeToken.syAddAdd) Then
            GetNextToken()
            ex = New TCodeExpressionIncrepmentDecrepment(Tok.NextToken, 1, False, Tok.Value)
        ElseIf Tok.NextTokenIs(ECodeToken.sySubSub) Then
            GetNextToken()
            ex = New TCodeExpressionIncrepmentDecrepment(Tok.NextToken, -1, False, Tok.Value)
        End If

        If Negative Then
            ex = New TCodeExpressionNegative(Tok.LastToken, ex)
        End If

        If Not_ Then
            ex = New TCodeExpressionNot(Tok.LastToken, ex)
        End If

        Return ex
    End Function

    ''' <summary>
    ''' Reads the member name after the "." and builds a call, an indexed member or a plain member.
    ''' LastLookup keeps the instance expression of the latest lookup.
    ''' </summary>
    Public Function ParseExpressionMember(ByVal SubMember As TCodeExpression, Optional ByVal TypeString As String = "") As TCodeExpression
        LastLookup = SubMember
        Dim tk_name As TCodeToken = GetNextToken() ' =="objektname" 

        If (tk_name Is Nothing OrElse Not tk_name.IsLiteral) Then
            'Error
            WriteError("Bezeichner erwartet", tk_name)
            Return Nothing
        End If

        'Funktionsaufruf?
        If (tk_name.NextTokenIs(ECodeToken.brBraceBegin)) Then
            GetNextToken() ' ziehen auf die klammer zu
            Dim arg As TCodeExpression() = ParseArguments()
            Dim exp As TCodeExpression = CreateMemberExpression(tk_name, tk_name.Value, SubMember, arg, TypeString)

            If (HasError) Then Return Nothing

            ' Empty parentheses are accepted only on methods or custom members.
            If (arg.Length = 0) Then
                Dim exp2 As TCodeExpressionObjectMember = CType(exp, TCodeExpressionObjectMember)
                If Not (exp2.IsCustom) Then
                    If (exp2.Member.MemberType <> Reflection.MemberTypes.Method) Then
                        WriteError("Klammern werden nur bei Funktionen oder bei Eigenschaften mit Parametern erwartet.", CurrentToken)
                    End If
                End If
            End If

            GetNextToken()
            Return exp
        ElseIf tk_name.NextTokenIs(ECodeToken.brSmallBraceBegin) Then
            'Arrays
            GetNextToken() ' ziehen auf die klammer zu
            Dim arg As TCodeExpression() = ParseArguments()
            Dim exp As New TCodeExpressionArray(tk_name, CreateMemberExpression(tk_name, tk_name.Value, SubMember, Nothing, TypeString), arg)
            GetNextToken()
            Return exp
        Else
            Return CreateMemberExpression(tk_name, tk_name.Value, SubMember, Nothing, TypeString)
        End If
    End Function

    ''' <summary>
    ''' The instance expression decides the type name used to resolve the member: the member result
    ''' type, the this type, the global type, the class that new creates, the ctype target, the element type of an array
    ''' variable, or the declared variable type. With none of these, an untyped ObjectMember is
    ''' built.
    ''' </summary>
    Private Function CreateMemberExpression(ByVal Token As TCodeToken, ByVal MemberName As String, ByVal SubMember As TCodeExpression, ByVal ArgExp As TCodeExpression(), Optional ByVal TypeString As String = "") As TCodeExpression
        Dim result As TCodeExpression = Nothing

        ' No instance but a type name means Class.member, as built from a class name in
        ' ParseSingleExpression.
        If ((SubMember Is Nothing) AndAlso (TypeString <> "")) Then
            result = New TCodeExpressionTypedMember(Token, Nothing, MemberName, ArgExp, TypeString, False)
        Else
            If (TypeOf SubMember Is TCodeExpressionTypedMember) Then
                'Set result type
                result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, CType(SubMember, TCodeExpressionTypedMember).Member.ResultType.Name, False)
            ElseIf (TypeOf SubMember Is TCodeExpressionThis) Then
                'Set result type
                result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, CType(SubMember, TCodeExpressionThis).Type.Name, False)
            ElseIf (TypeOf SubMember Is TCodeExpressionGlobal) Then
                'Set result type
                result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, CType(SubMember, TCodeExpressionGlobal).Type.Name, False)
            ElseIf (TypeOf SubMember Is TCodeExpressionCreateScriptObject) Then
                'Set result type
                result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, SubMember.Type.Name, False)
            ElseIf (TypeOf SubMember Is TCodeExpressionCType) Then
                'Set result type
                result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, CType(SubMember, TCodeExpressionCType).ScriptObjectClass.Name, False)
            ElseIf (TypeOf SubMember Is TCodeExpressionArray) Then
                'Set result type
                Dim arr As TCodeExpressionArray = CType(SubMember, TCodeExpressionArray)

                'Get typ of ArrayElement
                If (TypeOf arr._Instance Is TCodeExpressionVar) Then
                    Dim ac As TCodeExpressionVar = CType(arr._Instance, TCodeExpressionVar)
                    Dim type As TScriptObjectClass = Script.DefinedVariables.GetEntry(ac.Name).ArrayElementType
                    If type IsNot Nothing Then
                        'We can get the type of the array element
                        result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, type.Name, False)
                        ' Skips the untyped fallback below.
                        GoTo None
                    End If
                End If
                'If it is not possible to obtain previously
                result = New TCodeExpressionObjectMember(Token, SubMember, MemberName, ArgExp)


            ElseIf (TypeOf SubMember Is TCodeExpressionVar) Then
                'Typ auf Variable prüfen vor member expression

                Dim ce As TCodeExpressionVar = CType(SubMember, TCodeExpressionVar)
                Dim e As TVarStorageEntry = Token.Script.DefinedVariables.GetEntry(ce.Name)

                If (e Is Nothing) Then
                    Token.Script.WriteParseError("Variable not defined", Token)
                    Return Nothing
                Else
                    If (e.Type Is Nothing) Then
                        'Wenn für eine Variable kein TYP gilt=> Obj. Member
                        result = New TCodeExpressionObjectMember(Token, SubMember, MemberName, ArgExp)

                    Else
                        'Wir können den Member direkt bestimmen.
                        result = New TCodeExpressionTypedMember(Token, SubMember, MemberName, ArgExp, e.Type.Name, False)
                    End If


                End If

            Else
                result = New TCodeExpressionObjectMember(Token, SubMember, MemberName, ArgExp)
            End If

        End If
None:
        Return result
    End Function

    Public Function _ParseSingleExpression(ByVal SubMember As TCodeExpression) As TCodeExpression
        Dim ex As TCodeExpression = Nothing 'expression

        'Erster Durchlauf
        If HasError Then Return Nothing

        Dim Tok As TCodeToken = GetNextToken() 'getting next token
        Dim Negative As Boolean = False 'boolean for negative
        Dim Not_ As Boolean = False 'boolean for not

        If Tok.Token = ECodeToken.btNot Then Not_ = True : GetNextToken()

        'Negative
        If Tok.Token = ECodeToken.mtSub Then Negative = True : Tok = GetNextToken()

        'Falls kein Token mehr gefunden wurde => Error
        If Tok Is Nothing Then Return Nothing

        Select Case Tok.Token
            Case ECodeToken.ltString
                'Nach neuem Bezeichner suchen
                'Kein neuer Type?
                If Tok.NextTokenIs(ECodeToken.brBraceBegin) OrElse SubMember IsNot Nothing OrElse Script.FindClass(Tok.Value) IsNot Nothing Then
                Else
                    ex = New TCodeExpressionVar(Tok, Tok.Value)
                    If HasError Then Return Nothing
                End If

            Case ECodeToken.ltQuotedString
                'Klammer  Ausdrücke
                Dim c As String = Tok.Value
                Dim char_ As Char = c.Chars(0)
                ' Strips the first and last character and collapses doubled delimiters, so the
                ' token 'it''s' gives it's.
                ex = New TCodeExpressionConst(Tok, c.Substring(1, c.Length - 2).Replace(char_ & char_, char_))

            Case ECodeToken.ltNumber
                'Number
                'Negativ => Sub, oder einfach Negative Zahl
                Dim sv As String = Tok.Value.Replace(".", ",")
                If sv.IndexOf(",") = -1 Then
                    'Integer/Long
                    Dim v As Integer = CInt(sv)
                    If Negative Then v = 0 - v : Negative = False
                    ex = New TCodeExpressionConst(Tok, v)
                Else
                    'Double
                    Dim v As Double = CDbl(sv)
                    If Negative Then v = -v : Negative = False
                    ex = New TCodeExpressionConst(Tok, v)
                End If

            Case ECodeToken.ctTrue
                'Cast -> TRUE
                ex = New TCodeExpressionTrue(Tok) 'Constante generieren

            Case ECodeToken.ctFalse
                'Cast -> FALSE
                ex = New TCodeExpressionFalse(Tok) 'Constante generieren

            Case ECodeToken.ctNothing
                'Cast -> NOTHING
                ex = New TCodeExpressionNothing(Tok) 'Constante generieren

            Case ECodeToken.syAddAdd
                GetNextToken()
                ex = New TCodeExpressionIncrepmentDecrepment(Tok, 1, True, CurrentToken.Value)


            Case ECodeToken.sySubSub
                GetNextToken()
                ex = New TCodeExpressionIncrepmentDecrepment(Tok, -1, True, CurrentToken.Value)


            Case ECodeToken.kwNew
                ex = CreateConstruktur(Tok)


            Case Else
                If CurrentToken.Token <> ECodeToken.brBraceEnd AndAlso CurrentToken.Token <> ECodeToken.brSmallBraceEnd Then
                    WriteError("Bezeichner erwartet", Tok)
                End If
                Return Nothing
        End Select

        'Funktionsaufruf?
        If (Tok.NextTokenIs(ECodeToken.brBraceBegin)) Then
            GetNextToken() ' ziehen auf die klammer zu
            Dim arg As TCodeExpression() = ParseArguments()
            If (SubMember Is Nothing) Then
                'Lookup
                Dim name As String = Tok.Value
                Dim member As TScriptObjectMember = Script.FindGlobalMember(name, arg, Tok, True, False)

                If (member Is Nothing) Then
                    ex = New TCodeExpressionScriptMember(Tok, name, arg)
                Else
                    ex = New TCodeExpressionTypedMember(Tok, Nothing, Tok.Value, arg, member.ScriptObjectClass.Name, False)
                End If
            Else
                ex = New TCodeExpressionObjectMember(Tok, SubMember, Tok.Value, arg)
            End If

            If CurrentToken.NextTokenIs(ECodeToken.syPoint) Then GetNextToken()

        ElseIf Tok.NextTokenIs(ECodeToken.brSmallBraceBegin) Then
            'Arrays
            GetNextToken() ' ziehen auf die klammer zu
            Dim arg As TCodeExpression() = ParseArguments()
            If SubMember Is Nothing Then
                'Lookup
                ex = New TCodeExpressionArray(Tok, ex, arg)
            Else
                ex = New TCodeExpressionArray(Tok, SubMember, arg)
            End If
            GetNextToken()
        ElseIf Tok.NextTokenIs(ECodeToken.syPoint) Then
            GetNextToken()
            If CurrentToken.NextTokenIs(ECodeToken.ltString) Then
                'Lookup für object expression.
                'Wenn der Objekt-bezeichner noch nicht bestimmt ist, das nehmen wir jetzt =)
                Dim ObjExp As TCodeExpression
                If SubMember Is Nothing Then
                    ObjExp = ex
                Else
                    ObjExp = SubMember
                End If

                Dim nt As TCodeToken = GetNextToken()
                'Funktionsaufruf?
                If (nt.NextTokenIs(ECodeToken.brBraceBegin)) Then
                    GetNextToken() ' ziehen auf die klammer zu
                    Dim arg As TCodeExpression() = ParseArguments()
                    ex = _CreateMemberExpression(nt, ObjExp, nt.Value, arg, Tok.Value)

                    GetNextToken()
                Else
                    ex = _CreateMemberExpression(nt, ObjExp, nt.Value, Nothing, Tok.Value)
                End If

                'Wenn punkt-operator vorhanden ist => weiteren aufruf
                If CurrentToken.NextTokenIs(ECodeToken.syPoint) Then
                    'Weitere EVALS
                    GetNextToken()
                End If

            Else
                WriteError("Objektmember erwartet", CurrentToken)
            End If

        ElseIf Tok.NextTokenIs(ECodeToken.syAddAdd) Then
            GetNextToken()
            ex = New TCodeExpressionIncrepmentDecrepment(Tok, 1, False, Tok.Value)


        ElseIf Tok.NextTokenIs(ECodeToken.sySubSub) Then
            GetNextToken()
            ex = New TCodeExpressionIncrepmentDecrepment(Tok, -1, False, Tok.Value)


        Else
            If SubMember IsNot Nothing Then
                ex = _CreateMemberExpression(Tok, SubMember, Tok.Value, Nothing)
            End If
        End If

        If Negative Then
            ex = New TCodeExpressionNegative(Tok.LastToken, ex)
        End If

        If Not_ Then
            ex = New TCodeExpressionNot(Tok.LastToken, ex)
        End If

        Return ex
    End Function

    ''' <summary>
    ''' Returns an empty array for "()" with CurrentToken still on "(", so the caller's next step
    ''' reads ")". Arguments stop at the first one that parses to Nothing.
    ''' </summary>
    Public Function ParseArguments() As TCodeExpression()

        Dim Erg As New ArrayList

        If CurrentToken.NextTokenIs(ECodeToken.brBraceEnd) Then Return _
            New TCodeExpressionConst() {}

        'Wenn eine Klammer vorhanden ist, nur wieder schließen und kein PARSE
        Dim ce As TCodeExpression = ParseExpression()

        ' Also covers an empty index list, where the empty operand already moved CurrentToken onto
        ' the closing bracket.
        If ce Is Nothing Then Return New TCodeExpressionConst() {}
        Erg.Add(ce)
        While CurrentToken.NextTokenIs(ECodeToken.syComma)
            GetNextToken()
            ce = ParseExpression()
            If ce Is Nothing Then Exit While
            Erg.Add(ce)
        End While
        Return CType(Erg.ToArray(GetType(TCodeExpression)), TCodeExpression())
    End Function

    ''' <summary>
    ''' Types a variable instance the same way as CreateMemberExpression. Without an instance,
    ''' TypeString names the type.
    ''' </summary>
    Public Function _CreateMemberExpression(ByVal Token As TCodeToken, _
                                             ByVal Instance As TCodeExpression, _
                                             ByVal MemberName As String, _
                                             ByVal Parameters As TCodeExpression(), _
                                             Optional ByVal TypeString As String = "") As TCodeExpression

        Dim ex As TCodeExpression = Nothing

        If Instance Is Nothing Then
            ex = New TCodeExpressionTypedMember(Token, Nothing, MemberName, Parameters, TypeString, False)
        ElseIf TypeOf Instance Is TCodeExpressionVar Then
            'Type auf Variable prüfen vor member expression
            Dim ce As TCodeExpressionVar = CType(Instance, TCodeExpressionVar)
            Dim e As TVarStorageEntry = Token.Script.DefinedVariables.GetEntry(ce.Name)
            If e Is Nothing Then
                Token.Script.WriteParseError("Variable not defined", Token)
            Else
                If e.Type Is Nothing Then
                    'Wenn für eine Variable kein TYP gilt=> Obj. Member
                    ex = New TCodeExpressionObjectMember(Token, Instance, Token.Value, Parameters)
                Else
                    'Wir können den Member direkt bestimmen.
                    ex = New TCodeExpressionTypedMember(Token, Instance, Token.Value, Parameters, e.Type.Name, False)
                End If
            End If
        Else
            ex = New TCodeExpressionObjectMember(Token, Instance, MemberName, Parameters)
        End If

        Return ex
    End Function

    ''' <summary>
    ''' new T(args): a class declared in the script becomes a script object creation. Any other name
    ''' becomes a call of the constructor (".ctor") on the type named T.
    ''' </summary>
    Public Function CreateConstruktur(ByVal NewToken As TCodeToken) As TCodeExpression
        GetNextToken()
        Dim name As String
        Dim name_tok As TCodeToken = CurrentToken
        name = CurrentToken.Value
        GetNextToken()
        Dim cnst As TCodeExpression() = ParseArguments()
        GetNextToken() ' onto the closing bracket, as after every argument list
        Dim cls As TScriptObjectClassCustom = Script.GetDeclaredClass(name, False)

        If cls Is Nothing Then
            Return New TCodeExpressionTypedMember(name_tok, Nothing, Reflection.ConstructorInfo.ConstructorName, cnst, name, False)
        Else
            Return New TCodeExpressionCreateScriptObject(name_tok, cls, cnst)
        End If
    End Function

#Region "Tokenizer part for the compiler"

    'variables
    'the variable _IsEndOfDocument
    'is a boolean value
    '*)store the information, if we are at the end, of the document

    Private Function GetNextToken() As TCodeToken
        ' CurrentToken is Nothing both before the first read and after the last one. This flag
        ' tells the two apart, so reading past the end does not restart at token 0.
        If _IsEndOfDocument Then Return Nothing

        If CurrentToken Is Nothing Then
            CurrentToken = GetToken(0)
        ElseIf CurrentToken.NextToken Is Nothing Then
            'End of file
            CurrentToken = Nothing
            _IsEndOfDocument = True
            Return Nothing
        Else
            CurrentToken = CurrentToken.NextToken
        End If

        Return CurrentToken
    End Function
    ''' <summary>
    ''' After this the next GetNextToken starts again at token 0.
    ''' </summary>
    Public Sub ResetTokenPosition()
        _IsEndOfDocument = False
        CurrentToken = Nothing
    End Sub
    Private Function GetLastToken() As TCodeToken
        If CurrentToken Is Nothing Then Return Nothing
        ' Stepping back from the first token leaves CurrentToken Nothing, and the next
        ' GetNextToken returns token 0 again, so a one-step rewind also works at the start. At the
        ' end of the document CurrentToken is already Nothing and no rewind happens.
        CurrentToken = CurrentToken.LastToken
        _IsEndOfDocument = False
        Return CurrentToken
    End Function
    ''' <summary>
    ''' Past the end this returns Nothing, so an empty token list gives Nothing at the first read.
    ''' </summary>
    Public Function GetToken(ByVal idx As Integer) As TCodeToken
        If idx > Tokens.Count - 1 Then Return Nothing
        Return CType(Tokens(idx), TCodeToken)
    End Function
#End Region

End Class
End Namespace

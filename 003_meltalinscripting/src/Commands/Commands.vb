' Defines the commands a script runs as: each keeps the token it was parsed from and overrides
' Process to act on a TScriptContext, by evaluating expressions, storing variables or calling
' Context.JumpTo to move execution to another command position. Block commands are linked by
' integer positions that are set through properties after construction, not passed to the
' constructors. A While and its EndWhile point at each other, an If points at its false branch,
' and the end of an If's true block points past the other branches. Commands that only carry data
' keep the base Process, which does nothing.
Imports meltalin.scripting.Expressions

Namespace Commands

''' <summary>
''' Base of every command; Script is read from the token, so a command belongs to whatever script
''' its token came from.
''' </summary>
Public MustInherit Class TCodeCommand
    Private _Script As TScriptCode
    Private _Token As Tokenizer.TCodeToken
    ''' <summary>
    ''' Starts at -1 and stays there until the owner assigns the command's index.
    ''' </summary>
    Private _Index As Integer = -1

    Public Sub New(ByVal Token As Tokenizer.TCodeToken)
        _Token = Token
    End Sub

    Public ReadOnly Property Script() As TScriptCode
        Get
            Return _Token.Script
        End Get
    End Property

    Public ReadOnly Property Token() As meltalin.scripting.Tokenizer.TCodeToken
        Get
            Return _Token
        End Get
    End Property

    ''' <summary>
    ''' Empty by default, so data-only commands such as jumps, jump positions and blanks run as
    ''' no-ops.
    ''' </summary>
    Public Overridable Sub Process(ByVal Context As TScriptContext)
    End Sub

    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

End Class

Public Class TCodeCommandExpressionCall
    Inherits TCodeCommand
    Private _CallExpression As TCodeExpression
    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal CallExpression As TCodeExpression)
        MyBase.New(Token)
        _CallExpression = CallExpression
    End Sub

    Public ReadOnly Property CallExpression() As TCodeExpression
        Get
            Return _CallExpression
        End Get
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Evaluates the call for its side effects only; the returned value is discarded.
        _CallExpression.Get(Context)
    End Sub
End Class


Public Class TCodeCommandPreProcessorItem
    Inherits TCodeCommand
    Private _Name As String
    Private _Tokens As meltalin.scripting.Tokenizer.TCodeToken()

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Name As String, ByVal Tokens As meltalin.scripting.Tokenizer.TCodeToken())
        MyBase.New(Token)
        _Name = Name
        _Tokens = Tokens
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Tokens() As meltalin.scripting.Tokenizer.TCodeToken()
        Get
            Return _Tokens
        End Get
    End Property

    ''' <summary>
    ''' Running a preprocessor item does nothing; its name and tokens are only carried as data.
    ''' </summary>
    Public Overrides Sub Process(ByVal Context As TScriptContext)

    End Sub

End Class

Public Class TCodeCommandDim
    Inherits TCodeCommand
    Private _InitExpression As TCodeExpression
    Private _Name As String

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Name As String, ByVal InitExpression As TCodeExpression, ByVal Type As TScriptObjectClass)
        MyBase.New(Token)
        _Name = Name
        _InitExpression = InitExpression
        Dim DefaultObj As Object
        ' Declaration happens here, at parse time: a second Dim of the same name only writes a
        ' parse error and leaves the first declaration in place.
        If Token.Script.DefinedVariables.IsDeclared(Name, False) Then
            Token.Script.WriteParseError(String.Format("'{0}' is already declared", Name), Token)
        Else

            ' For a custom type DefaultObj stays Nothing, so the variable is declared with no
            ' native default.
            If Not Type.IsCustom Then
                DefaultObj = ScriptLib.GetDefaultValue(Type.TypeNative)
            End If
            Token.Script.DefinedVariables.Declare(Name, DefaultObj, Type)
        End If

    End Sub


    Public ReadOnly Property InitExpression() As TCodeExpression
        Get
            Return _InitExpression
        End Get
    End Property

    ''' <summary>
    ''' Varname
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Without an initialiser Process writes nothing to the context's storage at run time.
        If _InitExpression IsNot Nothing Then
            'Initialisierung
            Context.VarStorage.Set(_Name, _InitExpression.Get(Context), Context.Output)
        End If
    End Sub
End Class

Public Class TCodeCommandAssign
    Inherits TCodeCommand
    Private _Left As TCodeExpression
    Private _Right As TCodeExpression
    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
        MyBase.New(Token)
        _Left = Left
        _Right = Right
    End Sub

    Public ReadOnly Property Left() As TCodeExpression
        Get
            Return _Left
        End Get
    End Property
    Public ReadOnly Property Right() As TCodeExpression
        Get
            Return _Right
        End Get
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Right is evaluated before Left.Set runs, so for x = x + 1 the old x is read first and
        ' the sum is then written.
        Left.Set(Context, Right.Get(Context))
    End Sub
End Class

Public Class TCodeCommandBlank
    Inherits TCodeCommand
    Public Sub New(ByVal Token As Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub

End Class


Public Class TCodeCommandJumpPosition
    Inherits TCodeCommand
    Private _JumpPosition As String

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal JumpPosition As String)
        MyBase.New(Token)
        _JumpPosition = JumpPosition
    End Sub

    Public ReadOnly Property JumpPosition() As String
        Get
            Return _JumpPosition
        End Get
    End Property

End Class


Public Class TCodeCommandJump
    Inherits TCodeCommand
    Private _JumpPosition As String

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal JumpPosition As String)
        MyBase.New(Token)
        _JumpPosition = JumpPosition
    End Sub

    Public ReadOnly Property JumpPosition() As String
        Get
            Return _JumpPosition
        End Get
    End Property

End Class

Public Class TCodeCommandWhile
    Inherits TCodeCommand
    Implements IEndOfBlock

    Private _Expression As TCodeExpression
    Private _PositionOfEndWhile As Integer
    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Expression As TCodeExpression)
        MyBase.New(Token)
        _Expression = Expression
    End Sub

    Public ReadOnly Property Expression() As TCodeExpression
        Get
            Return _Expression
        End Get
    End Property

    Public Property Position() As Integer Implements IEndOfBlock.Position
        Get
            Return _PositionOfEndWhile
        End Get
        Set(ByVal value As Integer)
            _PositionOfEndWhile = value
        End Set
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' The condition goes through CBool, so Nothing counts as False and a value CBool cannot
        ' convert throws; on False execution skips the loop body.
        If Not CBool(_Expression(Context)) Then
            ' One past the EndWhile: with While at 3 and EndWhile at 7, a false condition resumes
            ' at 8, so the loop is left instead of re-entering the EndWhile jump.
            Context.JumpTo(_PositionOfEndWhile + 1)
        End If
    End Sub

End Class

Public Class TCodeCommandEndWhile
    Inherits TCodeCommand
    Private _PositionOfWhile As Integer

    Public Sub New(ByVal Token As Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub

    Public Property PositionOfWhile() As Integer
        Get
            Return _PositionOfWhile
        End Get
        Set(ByVal value As Integer)
            _PositionOfWhile = value
        End Set
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Jumps back to the While itself, not past it, so the condition is tested again; with
        ' While at 3, every pass through the EndWhile returns to 3.
        Context.JumpTo(_PositionOfWhile)
    End Sub

End Class

Public Class TCodeCommandExpresssion
    Inherits TCodeCommand
    Public Sub New(ByVal Token As Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub

End Class


Public Class TCodeCommandIf
    Inherits TCodeCommand
    Private _Expression As TCodeExpression
    'Positionen im Script-Klasse.
    Private _PositionOfFalse As Integer = -1

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Expression As TCodeExpression)
        MyBase.New(Token)
        _Expression = Expression
    End Sub

    Public ReadOnly Property Expression() As TCodeExpression
        Get
            Return _Expression
        End Get
    End Property

    ''' <summary>
    ''' Position des ElseIf oder Else bereich
    ''' </summary>
    Public Property PositionOfFalse() As Integer
        Get
            Return _PositionOfFalse
        End Get
        Set(ByVal value As Integer)
            _PositionOfFalse = value
        End Set
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)

        If Not CBool(_Expression.Get(Context)) Then
            ' On True the If falls through into its true block; on False it jumps straight to the
            ' ElseIf or Else position.
            Context.JumpTo(_PositionOfFalse)
        End If
    End Sub

End Class

Public Class TCodeCommandIfEndOfTrueBlock
    Inherits TCodeCommand
    Private _Position As Integer = -1

    Public Sub New(ByVal Token As Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub


    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
        End Set
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Reached at the end of a true block, it jumps unconditionally to Position so the
        ' remaining ElseIf and Else parts are not run.
        Context.JumpTo(_Position)
    End Sub

End Class

Public Class TCodeCommandCallBegin
    Inherits TCodeCommand
    Implements IEndOfBlock

    Private _Member As TScriptObjectMemberCustom
    ''' <summary>
    ''' Variable storage for this member, assigned from outside through DefinedVariables.
    ''' </summary>
    Private _DefinedVariables As TVarStorage
    Private _PositionOfEndCall As Integer

    Public Sub New(ByVal Token As Tokenizer.TCodeToken, ByVal Member As TScriptObjectMemberCustom)
        MyBase.New(Token)
        _Member = Member
    End Sub

    Public ReadOnly Property Member() As TScriptObjectMemberCustom
        Get
            Return _Member
        End Get
    End Property

    Public Property DefinedVariables() As TVarStorage
        Get
            Return _DefinedVariables
        End Get
        Set(ByVal value As TVarStorage)
            _DefinedVariables = value
        End Set
    End Property

    Public Property Position() As Integer Implements IEndOfBlock.Position
        Get
            Return _PositionOfEndCall
        End Get
        Set(ByVal value As Integer)
            _PositionOfEndCall = value
        End Set
    End Property

    Public Overrides Sub Process(ByVal Context As TScriptContext)

        ' Running straight into the member's definition skips its body: execution resumes one past
        ' the end-call position, e.g. at 13 for an end at 12.
        Context.JumpTo(_PositionOfEndCall + 1)

    End Sub

End Class




End Namespace

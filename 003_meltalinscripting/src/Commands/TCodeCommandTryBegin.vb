' Opens a try block. Its Process registers it with the context through BeginTry, and it carries
' the line positions of its catch and finally parts.
Namespace Commands
Public Class TCodeCommandTryBegin
    Inherits TCodeCommand
    Implements IEndOfBlock


    ''' <summary>
    ''' A value of -1 marks a try without a catch part, and NextPosition relies on this.
    ''' </summary>
    Private _PositionCatch As Integer = -1
    Private _PositionFinally As Integer


    Private _ExceptionExpression As meltalin.scripting.Expressions.TCodeExpression


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Context.BeginTry(Me)
    End Sub


    Public Property PositionCatch() As Integer
        Get
            Return Me._PositionCatch
        End Get
        Set(ByVal Value As Integer)
            Me._PositionCatch = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives the catch line when one exists, otherwise the finally line. Example: catch 12 and
    ''' finally 15 give 12; catch -1 gives 15.
    ''' </summary>
    Public ReadOnly Property NextPosition() As Integer
        Get
            If (_PositionCatch <> -1) Then Return _PositionCatch
            Return _PositionFinally
        End Get
    End Property


    ''' <summary>
    ''' Exposed to IEndOfBlock as the finally line, not the catch line.
    ''' </summary>
    Public Property Position() As Integer Implements IEndOfBlock.Position
        Get
            Return Me._PositionFinally
        End Get
        Set(ByVal Value As Integer)
            Me._PositionFinally = Value
        End Set
    End Property


    Public Property ExceptionExpression As meltalin.scripting.Expressions.TCodeExpression
        Get
            Return _ExceptionExpression
        End Get
        Set(ByVal Value As meltalin.scripting.Expressions.TCodeExpression)
            _ExceptionExpression = Value
        End Set
    End Property
End Class
End Namespace

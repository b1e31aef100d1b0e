' Returns from the current script call at any point in its body, with or without a value. When
' present, the return expression is evaluated in the context before EndCall receives the value.
Namespace Commands
Public Class TCodeCommandCallReturn
    Inherits TCodeCommand


    Private _ReturnExpression As meltalin.scripting.Expressions.TCodeExpression
    ''' <summary>
    ''' Line of the enclosing call's begin, filled in after construction through
    ''' PositionOfBeginCall.
    ''' </summary>
    Private _PositionOfBeginCall As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, Optional ByVal ReturnExpression As meltalin.scripting.Expressions.TCodeExpression = Nothing)
        MyBase.New(Token)
        Me._ReturnExpression = ReturnExpression
    End Sub


    Public ReadOnly Property ReturnExpression As meltalin.scripting.Expressions.TCodeExpression
        Get
            Return _ReturnExpression
        End Get
    End Property


    Public Property PositionOfBeginCall As Integer
        Get
            Return _PositionOfBeginCall
        End Get
        Set(ByVal Value As Integer)
            _PositionOfBeginCall = Value
        End Set
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        If (_ReturnExpression Is Nothing) Then
            Context.EndCall()
        Else
            Context.EndCall(_ReturnExpression.Get(Context))
        End If
    End Sub
End Class
End Namespace

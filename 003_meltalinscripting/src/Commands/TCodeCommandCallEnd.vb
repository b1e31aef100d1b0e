' Ends the current script call, optionally handing back a value. When a result expression exists
' it is evaluated against the context first, and only then does Context.EndCall receive the value;
' without one the parameterless EndCall is used.
Namespace Commands
Public Class TCodeCommandCallEnd
    Inherits TCodeCommand


    ''' <summary>
    ''' Line of the matching call begin, assigned through the property after the command is built.
    ''' </summary>
    Private _PositionOfBeginCall As Integer
    Private _ResultExpression As meltalin.scripting.Expressions.TCodeExpression


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, Optional ByVal ResultExpression As meltalin.scripting.Expressions.TCodeExpression = Nothing)
        MyBase.New(Token)

        _ResultExpression = ResultExpression
    End Sub


    Public Property PositionOfBeginCall() As Integer
        Get
            Return Me._PositionOfBeginCall
        End Get
        Set(ByVal Value As Integer)
            Me._PositionOfBeginCall = Value
        End Set
    End Property


    Public ReadOnly Property ResultExpression As meltalin.scripting.Expressions.TCodeExpression
        Get
            Return _ResultExpression
        End Get
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        If (_ResultExpression Is Nothing) Then
            Context.EndCall()
        Else
            Context.EndCall(_ResultExpression.Get(Context))
        End If
    End Sub


End Class
End Namespace

' Closes a do loop by testing its condition at the bottom, so the body runs once before the first
' test.
Namespace Commands
Public Class TCodeCommandDoEnd
    Inherits TCodeCommand


    Private _Expression As meltalin.scripting.Expressions.TCodeExpression
    Private _PositionOfBeginDo As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal PositionOfBeginDo As Integer, ByVal Expression As meltalin.scripting.Expressions.TCodeExpression)
        MyBase.New(Token)

        _Expression = Expression
        _PositionOfBeginDo = PositionOfBeginDo
    End Sub


    Public Property PositionOfBeginDo() As Integer
        Get
            Return Me._PositionOfBeginDo
        End Get
        Set(ByVal Value As Integer)
            Me._PositionOfBeginDo = Value
        End Set
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' While the condition is true, control resumes at the line after DoBegin; when it is
        ' false, control falls through past the loop. CBool of Nothing is False, so a null result
        ' ends the loop.
        If (CBool(_Expression.Get(Context))) Then Context.JumpTo(_PositionOfBeginDo + 1)
    End Sub
End Class
End Namespace

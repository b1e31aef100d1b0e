' Ends a try-catch-finally construct by closing it in the context and then jumping to PositionEnd.
Namespace Commands
Public Class TCodeCommandTryEnd
    Inherits TCodeCommand


    ''' <summary>
    ''' Stays -1 until it is assigned through PositionEnd after construction.
    ''' </summary>
    Private _PositionEnd As Integer = -1


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Context.EndTryCatchFinally()
        Context.JumpTo(_PositionEnd)
    End Sub


    Public Property PositionEnd() As Integer
        Get
            Return Me._PositionEnd
        End Get
        Set(ByVal Value As Integer)
            Me._PositionEnd = Value
        End Set
    End Property
End Class
End Namespace

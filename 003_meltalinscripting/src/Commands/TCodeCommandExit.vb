Namespace Commands
Public Class TCodeCommandExit
    Inherits TCodeCommand


    Private _EndOfBlock As IEndOfBlock


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal EndOfBlock As IEndOfBlock)
        MyBase.New(Token)

        _EndOfBlock = EndOfBlock
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Leaves a loop by continuing after its end line; a call is left on its CallEnd, which
        ' returns from the call.
        Context.JumpTo(_EndOfBlock.Position + If(TypeOf _EndOfBlock Is TCodeCommandCallBegin, 0, 1))
    End Sub
End Class
End Namespace

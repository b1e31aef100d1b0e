Namespace Commands
Public Class TCodeCommandExit
    Inherits TCodeCommand


    Private _EndOfBlock As IEndOfBlock


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal EndOfBlock As IEndOfBlock)
        MyBase.New(Token)

        _EndOfBlock = EndOfBlock
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Leaves any block implementing IEndOfBlock by continuing after its end line.
        Context.JumpTo(_EndOfBlock.Position + 1)
    End Sub
End Class
End Namespace

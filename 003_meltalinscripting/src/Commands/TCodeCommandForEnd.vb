' Closes a numeric for loop by adding the stored Step to the loop variable and returning to
' ForBegin for the bound check.
Namespace Commands
Public Class TCodeCommandForEnd
    Inherits TCodeCommand


    Private _VarName As String


    Private _PositionOfBeginFor As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal VarName As String, ByVal PositionOfBeginFor As Integer)
        MyBase.New(Token)

        _VarName = VarName
        _PositionOfBeginFor = PositionOfBeginFor
    End Sub


    Public ReadOnly Property PositionOfBeginFor() As Integer
        Get
            Return Me._PositionOfBeginFor
        End Get
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        ' Storage is keyed by the ForBegin line, the same key ForBegin reads as its Index.
        Dim storage As TCodeCommandForStorage = Context.InternalStorage(PositionOfBeginFor)
        Dim v As Double = CDbl(Context.VarStorage.Get(_VarName, Context.Output))
        ' Example: v = 2 with Step 0.5 becomes 2.5; with Step -1 it becomes 1.
        v = v + storage.Step
        Context.VarStorage.Set(_VarName, v, Context.Output)

        Context.JumpTo(_PositionOfBeginFor)
    End Sub
End Class
End Namespace

' Evaluates the for-each collection once and hands its enumerator to the ForEachBegin on the next
' line.
Namespace Commands
Public Class TCodeCommandForEachInit
    Inherits TCodeCommand


    Private _VarName As String
    Private _Collection As meltalin.scripting.Expressions.TCodeExpression


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal VarName As String, ByVal Collection As meltalin.scripting.Expressions.TCodeExpression)
        MyBase.New(Token)

        _VarName = VarName
        _Collection = Collection
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Dim storage As New TCodeCommandForStorage()

        Dim l As ICollection = Me._Collection.Get(Context)
        ' Nothing or an empty collection skips the loop: the next line is cast to IEndOfBlock, and
        ' control goes past its end position.
        If (l Is Nothing OrElse l.Count = 0) Then
            Context.JumpTo(DirectCast(Script.Lines(Index + 1), IEndOfBlock).Position + 1)
            Exit Sub
        End If

        storage.Enumerator = l.GetEnumerator()
        ' The storage is keyed by Index + 1, the slot ForEachBegin reads under its own Index.
        Context.InternalStorage(Index + 1) = storage
    End Sub
End Class
End Namespace

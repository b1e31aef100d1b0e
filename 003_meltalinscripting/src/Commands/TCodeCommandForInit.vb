' Starts a numeric for loop. From, To and Step are each evaluated once, the bounds are stored for
' the ForBegin on the next line, and the loop variable gets its start value.
Namespace Commands
Public Class TCodeCommandForInit
    Inherits TCodeCommand


    Private _VarName As String
    Private _FromExpression As meltalin.scripting.Expressions.TCodeExpression
    Private _ToExpression As meltalin.scripting.Expressions.TCodeExpression
    Private _StepExpression As meltalin.scripting.Expressions.TCodeExpression


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal VarName As String, ByVal FromExpression As meltalin.scripting.Expressions.TCodeExpression, ByVal ToExpression As meltalin.scripting.Expressions.TCodeExpression, ByVal StepExpression As meltalin.scripting.Expressions.TCodeExpression)
        MyBase.New(Token)

        _VarName = VarName
        _FromExpression = FromExpression
        _ToExpression = ToExpression
        _StepExpression = StepExpression
    End Sub


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Dim storage As New TCodeCommandForStorage()

        Dim f As Double = CDbl(_FromExpression.Get(Context))
        storage.To = CDbl(_ToExpression.Get(Context))
        storage.Step = CDbl(_StepExpression.Get(Context))

        ' A zero step is reported through WriteError, and nothing is stored or assigned.
        If (storage.Step = 0) Then
            Context.WriteError("Die Schrittweite darf nicht 0 sein.", Token)
            Exit Sub
        End If

        ' Stored at Index + 1 so that ForBegin finds it under its own Index.
        Context.InternalStorage(Index + 1) = storage
        ' Example: From 1 To 3 Step 1 sets the variable to 1, while From 3 To 1 Step -1 sets 3 and
        ' counts down.
        Context.VarStorage.Set(_VarName, f, Context.Output)
    End Sub
End Class
End Namespace

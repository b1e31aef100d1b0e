' Stops the whole script, optionally leaving a result in the global variable GlobalResult.
Namespace Commands
Public Class TCodeCommandExitApplication
    Inherits TCodeCommand


    Private _ResultExpression As meltalin.scripting.Expressions.TCodeExpression


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, Optional ByVal ResultExpression As meltalin.scripting.Expressions.TCodeExpression = Nothing)
        MyBase.New(Token)

        _ResultExpression = ResultExpression
    End Sub


    Public ReadOnly Property ResultExpression As meltalin.scripting.Expressions.TCodeExpression
        Get
            Return _ResultExpression
        End Get
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        If (_ResultExpression IsNot Nothing) Then
            Dim o As Object = _ResultExpression.Get(Context)
            ' GlobalResult is declared on first use, so a result can be stored even if the script
            ' never declared it; a later exit overwrites it.
            If (Not Context.GlobalVarStorage.IsDeclared("GlobalResult")) Then
                Context.GlobalVarStorage.Declare("GlobalResult")
            End If
            Context.GlobalVarStorage.Set("GlobalResult", o, Context.Output)
        End If
        ' The exit flag is set, and then control moves straight to the last script line.
        Context.ExitScript = True
        Context.JumpTo(Context.Script.Lines.Count - 1)
    End Sub


End Class
End Namespace

Namespace Expressions
''' <summary>
''' "this": the instance whose method is running.
''' </summary>
Public Class TCodeExpressionThis
    Inherits TCodeExpression
    Private _Type As TScriptObjectClass

    Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Type As TScriptObjectClass)
        MyBase.New(Token)
        _Type = Type
    End Sub

    ''' <summary>
    ''' Always True, so "this" is never a target that script code can assign to.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadonly() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
        ' Read from the context at each evaluation, so the expression gives whichever instance is
        ' current when it runs.
        Return Context.GetCurrentClassInstance()
    End Function

    Public Overrides ReadOnly Property Type() As TScriptObjectClass
        Get
            ' The class given at construction, known before any instance exists.
            Return _Type
        End Get
    End Property
End Class
End Namespace

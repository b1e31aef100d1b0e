' Expression node that returns a value fixed at construction and ignores the context. Assigning to
' it throws and IsReadonly is True. Its script type comes from the runtime type of the value.
Namespace Expressions
Public Class TCodeExpressionConst
	Inherits TCodeExpression
	Private _Value As Object
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Value As Object)
		MyBase.New(Token)
		_Value = Value
	End Sub

	Public ReadOnly Property Value() As Object
		Get
			Return _Value
		End Get
	End Property

	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		Return _Value
	End Function

	Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
		Throw New Exception("Konstanten können nachträglich keine Werte mehr zugewiesen werden")
	End Sub

	Public Overrides Function ToString() As String
		Return _Value
	End Function
	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			' A Nothing constant has no runtime type, so the script class for Object is used
			' instead.
			If _Value Is Nothing Then Return Token.Script.GetScriptObjectClass(GetType(Object))
			Return Token.Script.GetScriptObjectClass(_Value.GetType)
		End Get
	End Property
End Class
End Namespace

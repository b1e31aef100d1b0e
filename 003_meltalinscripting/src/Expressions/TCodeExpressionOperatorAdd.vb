' Addition node whose Get adds the two operand values with late-bound +, evaluating left first.
' Its writer form prints left, a "+" line, then right.
Imports meltalin.scripting.Expressions
Imports System.IO
Namespace Expressions
Public Class TCodeExpressionOperatorAdd
	Inherits TCodeExpressionOperator
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
		MyBase.new(Token, Left, Right)
	End Sub
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		' The result type follows the runtime operands, so 2 + 3 stays an Integer even though Type
		' reports Double.
		Return Left.Get(Context) + Right.Get(Context)
	End Function
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			Return Token.Script.GetScriptObjectClass(GetType(Double))
		End Get
	End Property
	Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
		Left.ToString(writer)
		writer.WriteLine("+")
		Right.ToString(writer)
	End Sub
End Class
End Namespace

Imports meltalin.scripting.Expressions
Imports System.IO
Namespace Expressions
''' <summary>
''' "/" always gives floating point, e.g. 7 / 2 = 3.5. Integer division is
''' TCodeExpressionOperatorDivInt.
''' </summary>
Public Class TCodeExpressionOperatorDiv
	Inherits TCodeExpressionOperator
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
		MyBase.new(Token, Left, Right)
	End Sub
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		' Both operands are late-bound Objects and Left is evaluated first; two integer operands
		' still give a Double, so 1 / 0 yields Infinity rather than an exception.
		Return Left.Get(Context) / Right.Get(Context)
	End Function
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			' Fixed to Double whatever the operands are, resolved through the script that owns the
			' token.
			Return Token.Script.GetScriptObjectClass(GetType(Double))
		End Get
	End Property
	Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
		Left.ToString(writer)
		' WriteLine puts the operator on its own line between the operand dumps, and no
		' parentheses are written.
		writer.WriteLine("/")
		Right.ToString(writer)
	End Sub
End Class
End Namespace

' Less-than node that converts each operand with CDbl and reports whether the left one is smaller.
' Its writer form prints left, a "<" line, then right.
Imports meltalin.scripting.Expressions
Imports System.IO
Namespace Expressions
Public Class TCodeExpressionOperatorLess
	Inherits TCodeExpressionOperator
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
		MyBase.new(Token, Left, Right)
	End Sub
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		' Left is evaluated before right. Nothing converts to 0, so Nothing < 1 is True.
		Return CDbl(Left.Get(Context)) < CDbl(Right.Get(Context))
	End Function
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			Return Token.Script.GetScriptObjectClass(GetType(Boolean))
		End Get
	End Property
	Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
		Left.ToString(writer)
		writer.WriteLine("<")
		Right.ToString(writer)
	End Sub
End Class
End Namespace

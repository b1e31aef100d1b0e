' Base class for binary operator nodes. It stores both operands, reports itself as read-only, and
' throws on Set. CreateExpression maps an operator symbol to its concrete node, where "/" and ":"
' both give division and "&" gives string concatenation. GetConvertType and ConvertType give
' subclasses one shared rule for bringing two operand values to a common type.
Imports meltalin.scripting.Expressions
Namespace Expressions
Public MustInherit Class TCodeExpressionOperator
	Inherits TCodeExpression
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
		MyBase.new(Token)
		_Left = Left
		_Right = Right
	End Sub
	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Shared Function CreateExpression(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Left As TCodeExpression, ByVal op As String, ByVal Right As TCodeExpression) As TCodeExpressionOperator
		' ToUpper lets keyword operators such as mod or Xor match in any case, and any symbol not
		' listed throws.
		Select Case op.ToUpper
			Case "+"
				Return New TCodeExpressionOperatorAdd(Token, Left, Right)
			Case "-"
				Return New TCodeExpressionOperatorSub(Token, Left, Right)
			Case "*"
				Return New TCodeExpressionOperatorMul(Token, Left, Right)
			Case "/"
				Return New TCodeExpressionOperatorDiv(Token, Left, Right)
			Case ":"
				Return New TCodeExpressionOperatorDiv(Token, Left, Right)
			Case "\"
				Return New TCodeExpressionOperatorDivInt(Token, Left, Right)
			Case "MOD"
				Return New TCodeExpressionOperatorMod(Token, Left, Right)
			Case "^"
				Return New TCodeExpressionOperatorExp(Token, Left, Right)
			Case "="
				Return New TCodeExpressionOperatorEquals(Token, Left, Right)
			Case "<"
				Return New TCodeExpressionOperatorLess(Token, Left, Right)
			Case "<="
				Return New TCodeExpressionOperatorLessOrEquals(Token, Left, Right)
			Case ">="
				Return New TCodeExpressionOperatorGreatorOrEquals(Token, Left, Right)
			Case ">"
				Return New TCodeExpressionOperatorGreater(Token, Left, Right)
			Case "<>"
				Return New TCodeExpressionOperatorUnEquals(Token, Left, Right)
			Case "IS"
				Return New TCodeExpressionOperatorIs(Token, Left, Right)
			Case "AND"
				Return New TCodeExpressionOperatorAnd(Token, Left, Right)
			Case "OR"
				Return New TCodeExpressionOperatorOr(Token, Left, Right)
			Case "XOR"
				Return New TCodeExpressionOperatorXor(Token, Left, Right)
			Case "&"
				Return New TCodeExpressionAddString(Token, Left, Right)
			Case Else
				Throw New Exception("Unbekannter Operator '" & op & "'")
		End Select
	End Function

	''' <summary>
	''' Converts both values in place to the common type. If GetConvertType returns Nothing, the
	''' values are left as GetConvertType may have changed them.
	''' </summary>
	Protected Sub ConvertType(ByRef obj1 As Object, ByRef obj2 As Object)
		Dim typ As Type = GetConvertType(obj1, obj2)
		If typ Is Nothing Then Exit Sub
		obj1 = Convert.ChangeType(obj1, typ)
		obj2 = Convert.ChangeType(obj2, typ)
	End Sub

	''' <summary>
	''' The common type is picked by rank. The same type on both sides wins first, then Object if
	''' either side is a reference type other than String, then Int64, Double, Single, Int32 (also
	''' chosen for Int16), Byte and Boolean, checking the left operand before the right at each
	''' rank. For example, Int32 and Double give Double, Int64 and Double give Int64, and String and
	''' Int32 give Int32. A pair that matches no rank, such as String and Decimal, gives Nothing.
	''' </summary>
	Protected Function GetConvertType(ByRef obj1 As Object, ByRef obj2 As Object) As Type
		' A Nothing operand next to a String becomes an empty string and no conversion follows, so
		' Nothing and "x" become "" and "x". Nothing paired with any other value, or two Nothings,
		' throws.
		If obj1 Is Nothing OrElse obj2 Is Nothing Then
			If TypeOf (obj1) Is String Then
				obj2 = ""
				Return Nothing
			End If
			If TypeOf (obj2) Is String Then
				obj1 = ""
				Return Nothing
			End If
			Throw New Exception("Konvertierung für Operatorenanwendung nicht möglich.")
		End If
		Dim t1 As Type = obj1.GetType
		Dim t2 As Type = obj2.GetType
		If t1 Is t2 Then Return t1
		If IsObject(t1) OrElse IsObject(t2) Then Return GetType(Object)
		If t1 Is GetType(Int64) Then Return GetType(Int64)
		If t2 Is GetType(Int64) Then Return GetType(Int64)
		If t1 Is GetType(Double) Then Return GetType(Double)
		If t2 Is GetType(Double) Then Return GetType(Double)
		If t1 Is GetType(Single) Then Return GetType(Single)
		If t2 Is GetType(Single) Then Return GetType(Single)
		If t1 Is GetType(Int16) Then Return GetType(Int32)
		If t2 Is GetType(Int16) Then Return GetType(Int32)
		If t1 Is GetType(Int32) Then Return GetType(Int32)
		If t2 Is GetType(Int32) Then Return GetType(Int32)
		If t1 Is GetType(Byte) Then Return GetType(Byte)
		If t2 Is GetType(Byte) Then Return GetType(Byte)
		If t1 Is GetType(Boolean) Then Return GetType(Boolean)
		If t2 Is GetType(Boolean) Then Return GetType(Boolean)
	End Function
	''' <summary>
	''' Strings count as values here, so they take part in the numeric ranking instead of forcing
	''' Object.
	''' </summary>
	Private Function IsObject(ByVal t As Type) As Boolean
		Return (t.IsValueType = False AndAlso t IsNot GetType(String))
	End Function

	Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
		Throw New Exception("Konstanten können nachträglich keine Werte mehr zugewiesen werden")
	End Sub
End Class
End Namespace

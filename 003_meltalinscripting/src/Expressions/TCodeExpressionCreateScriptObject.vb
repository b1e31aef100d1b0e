' Expression node that creates an instance of a custom script class. The constructor that matches
' the argument expressions is resolved once, when the node is built. Each Get then creates a base
' instance, initializes it, runs that constructor if one was found and copies ByRef arguments
' back.
Namespace Expressions
Public Class TCodeExpressionCreateScriptObject
	Inherits TCodeExpressionObjectMember
	Private _Type As TScriptObjectClassCustom
	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal soc As TScriptObjectClassCustom, ByVal Parameters() As TCodeExpression)
		MyBase.New(Token)
		_Type = soc
		_Member = soc.GetConstructor(Parameters)
		_Parameters = Parameters
	End Sub

	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		Dim args() As Object
		Dim erg As Types.CObject = _Type.CreateBaseInstance(Context)
		_Type.InitializeInstance(Context, erg)
		' If no matching constructor was found, the instance is returned initialized but without
		' any constructor call.
		If Not _Member Is Nothing Then
			args = GetParameters(Context, Member.ScriptParameters)
			_Type.CallConstructor(Context, erg, Me, args)
			SetParameters(Context, args, Member)
		End If
		Return erg
	End Function
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			Return _Type
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return MemberName
	End Function
End Class
End Namespace

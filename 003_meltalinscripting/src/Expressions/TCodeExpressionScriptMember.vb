' Call node for a script-defined method. Get converts the arguments to the parameter types of the
' member in _Member and passes the call to Context.CallMethod with no instance. It then passes the
' arguments to SetParameters.
Namespace Expressions
Public Class TCodeExpressionScriptMember
	Inherits TCodeExpressionObjectMember
	''' <summary>
	''' This field is separate from the base field, which stays Nothing because the one-argument
	''' base constructor is used. MemberName is overridden to return this one.
	''' </summary>
	Private _MemberName As String

	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal MemberName As String, ByVal Parameters() As TCodeExpression)
		MyBase.new(Token)
		_MemberName = MemberName
		_Parameters = Parameters
		_Instance = Instance
	End Sub

	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property MemberName() As String
		Get
			Return _MemberName
		End Get
	End Property
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		' Relies on _Member being set by other code after construction, because this class never
		' assigns it.
		Dim args() As Object = GetParameters(Context, Member.ScriptParameters)
		Dim erg As Object = Context.CallMethod(Me, args, Nothing)
		SetParameters(Context, args, Member)
		Return erg
	End Function
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			If _Member Is Nothing Then Return Token.Script.GetScriptObjectClass(GetType(Object))
			Return _Member.ResultType
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return MemberName
	End Function


End Class
End Namespace

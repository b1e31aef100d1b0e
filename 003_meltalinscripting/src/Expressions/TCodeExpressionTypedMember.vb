' Member-access node that binds its member while the script is parsed. Both constructors lead into
' _New. Without a type name, the member is looked up among the global members, and a member of the
' CScriptGlobal class gets a global-instance node as its instance. With a type name, the class is
' found first and the member is then picked by name and arguments. Lookup failures become parse
' errors and leave the node without parameters or instance.
Imports meltalin.scripting.Tokenizer
Imports meltalin.scripting.Types
Namespace Expressions
Public Class TCodeExpressionTypedMember
	Inherits TCodeExpressionObjectMember
	Sub New(ByVal Token As TCodeToken, ByVal Instance As TCodeExpression, ByVal MemberName As String, ByVal Parameters() As TCodeExpression, Optional ByVal TypeString As String = "", Optional ByVal IgnoreArguments As Boolean = False)
		MyBase.New(Token)
		_New(Token, Instance, MemberName, Parameters, TypeString, IgnoreArguments)
	End Sub
	''' <summary>
	''' This constructor takes an already bound member. _Member is set first, so _New skips the
	''' lookup and uses the member's own class name as the type.
	''' </summary>
	Sub New(ByVal Token As TCodeToken, ByVal Instance As TCodeExpression, ByVal Member As TScriptObjectMember, ByVal Parameters() As TCodeExpression, Optional ByVal IgnoreArguments As Boolean = False)
		MyBase.New(Token)

		_Member = Member
		_New(Token, Instance, _Member.Name, Parameters, Member.ScriptObjectClass.Name, IgnoreArguments)

	End Sub
	Public Overloads Sub _New(ByVal Token As TCodeToken, ByVal Instance As TCodeExpression, ByVal MemberName As String, ByVal Parameters() As TCodeExpression, Optional ByVal TypeString As String = "", Optional ByVal IgnoreArguments As Boolean = False)
		Dim soc As TScriptObjectClass

		If TypeString = "" Then
			' IgnoreArguments reaches only this global lookup; the typed lookup below does not
			' receive it.
			If _Member Is Nothing Then _Member = Token.Script.FindGlobalMember(MemberName, Parameters, Token, False, IgnoreArguments)
			If _Member Is Nothing Then
				Token.Script.WriteParseError(String.Format("Global member '{0}' not found", MemberName), Token)
				Exit Sub
			End If

			If _Member.ScriptObjectClass.TypeNative Is GetType(CScriptGlobal) Then
				Instance = New TCodeExpressionGlobalClassInstanceNative(Token)
			End If
			' The token text is replaced with the member's declared name.
			Token.SetValue(_Member.Name)
			TypeString = Member.ScriptObjectClass.Name
		Else
			soc = Token.Script.FindClass(TypeString)
			If soc Is Nothing Then
				Token.Script.WriteParseError(String.Format("Type '{0}' not found", TypeString), Token)
				Exit Sub
			End If

			If _Member Is Nothing Then _Member = soc.GetMember(MemberName, Parameters, Token, False)

			' A constructor token shows the class name, and a member named Item keeps its source
			' text.
			If MemberName = ".ctor" Then
				Token.SetValue(soc.Name)
			ElseIf Not _Member Is Nothing AndAlso _Member.Name <> "Item" Then
				Token.SetValue(_Member.Name)
			End If
			' When no member was found, _Parameters and _Instance stay Nothing, although a ".ctor"
			' token has already been renamed.
			If _Member Is Nothing Then Exit Sub
		End If
		_Parameters = Parameters
		_Instance = Instance
	End Sub
	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			' Requires a bound member. Writability follows that member, unlike the base class,
			' which is always read-only.
			Return _Member.IsReadonly
		End Get
	End Property
	Public Overrides ReadOnly Property MemberName() As String
		Get
			Return _Member.Name
		End Get
	End Property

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

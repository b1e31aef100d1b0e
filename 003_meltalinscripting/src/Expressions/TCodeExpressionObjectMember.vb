' Expression node for access to a member, used both as a value through Get and as an assignment
' target through Set. The member is either bound when the node is built, or left Nothing and
' looked up at run time from the instance's type name through FindMember. Both paths first resolve
' the instance and then check security and that an instance is present. Next, GetParameters
' converts the argument expressions to the member's parameter types, the member is invoked, and
' SetParameters copies ByRef results back.
Imports meltalin.scripting.Types
Namespace Expressions
Public Class TCodeExpressionObjectMember
	Inherits TCodeExpression
	''' <summary>
	''' This is the bound member. When it is Nothing, Get and Set look the member up from the
	''' runtime instance on each call.
	''' </summary>
	Protected _Member As TScriptObjectMember
	Private _MemberName As String
	Protected _Instance As TCodeExpression
	Protected _Parameters() As TCodeExpression

	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal Instance As TCodeExpression, ByVal MemberName As String, ByVal Parameters() As TCodeExpression)
		MyBase.new(Token)
		_Instance = Instance
		_MemberName = MemberName
		_Parameters = Parameters
	End Sub

	Public Overridable ReadOnly Property IsCustom() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overridable ReadOnly Property Member() As TScriptObjectMember
		Get
			Return _Member
		End Get
	End Property
	Public Overridable ReadOnly Property MemberName() As String
		Get
			Return _MemberName
		End Get
	End Property

	Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken)
		MyBase.New(Token)
	End Sub
	Public Overrides ReadOnly Property IsReadonly() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overridable ReadOnly Property Instance() As TCodeExpression
		Get
			Return _Instance
		End Get
	End Property
	Public ReadOnly Property Parameters() As TCodeExpression()
		Get
			Return _Parameters
		End Get
	End Property
	''' <summary>
	''' Evaluates the argument expressions from left to right and converts each one to its parameter
	''' type with ScriptLib.ChangeType. It returns Nothing when there are no argument expressions,
	''' and ParamInfo needs at least as many entries as _Parameters.
	''' </summary>
	Friend Function GetParameters(ByVal Context As TScriptContext, ByVal ParamInfo() As TScriptParameterInfo) As Object()
		Dim Args() As Object = Nothing
		Dim Zahlvalue As Object
		Dim c As Integer
		If _Parameters IsNot Nothing Then
			ReDim Args(_Parameters.Length() - 1)
			For c = 0 To _Parameters.Length() - 1
				Zahlvalue = _Parameters(c).Get(Context)
				Args(c) = ScriptLib.ChangeType(Zahlvalue, ParamInfo(c).Type)
			Next
		End If
		Return Args
	End Function
	''' <summary>
	''' Writes a value back only for a ByRef parameter whose argument expression is writable.
	''' Constants and operator nodes are skipped. Script members are skipped
	''' too: TScriptContext.CallMethod has already written their values back.
	''' </summary>
	Protected Sub SetParameters(ByVal Context As TScriptContext, ByVal Args() As Object, ByVal mem As TScriptObjectMember)
		Dim c As Integer

		If _Parameters IsNot Nothing Then
			For c = 0 To _Parameters.Length() - 1
				If mem.ScriptParameters(c).ByRef AndAlso _Parameters(c).IsReadonly = False AndAlso Not TypeOf mem Is TScriptObjectMemberCustom Then
					_Parameters(c).Set(Context, Args(c))
				End If
			Next
		End If
	End Sub
	Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
		Dim Instance As Object
		Dim Args() As Object
		Dim Erg As Object

		' A member found at run time goes into this local and is never stored in _Member, so the
		' lookup repeats on each evaluation.
		Dim Member As TScriptObjectMember = _Member

		' The instance expression is evaluated only for unbound or non-static members, so a bound
		' static member runs with Instance left Nothing. With no instance expression, only a
		' member of the CScriptGlobal class receives Context.Global.
		If _Member Is Nothing OrElse _Member.IsStatic = False Then
			If _Instance Is Nothing Then
				If Me.Member.ScriptObjectClass.TypeNative Is GetType(CScriptGlobal) Then
					Instance = Context.Global
				End If
			Else
				Instance = _Instance.Get(Context)
			End If
		End If

		If Member Is Nothing Then Member = FindMember(Context, Instance)
		If Member Is Nothing Then Exit Function

		' If the security check fails, Get returns Nothing without running the member.
		If Context.CheckSecurity(Member) = False Then Exit Function
		CheckNeedsInstance(Instance, Member)
		Args = GetParameters(Context, Member.ScriptParameters)
		Erg = Member.GetValue(Context, Me, Instance, Args)
		SetParameters(Context, Args, Member)
		' If this time check fails, the result is discarded and Nothing is returned, although the
		' member has already run and ByRef arguments were already written back.
		If Context.CheckZeit = False Then Exit Function

		Return Erg
	End Function
	''' <summary>
	''' Run-time lookup for Get and Set. A missing instance or class is written as an error and
	''' gives Nothing.
	''' </summary>
	Private Function FindMember(ByVal Context As TScriptContext, ByVal Instance As Object) As TScriptObjectMember
		If Instance Is Nothing Then
			Context.WriteError("Der Objektverweis wurde nicht auf eine Objektinstanz festgelegt.", Token)
			Return Nothing
		End If
		' The class is looked up by the instance's short .NET type name, without its namespace.
		Dim cls As TScriptObjectClass = Token.Script.FindClass(Instance.GetType.Name)
		If cls Is Nothing Then
			Context.WriteError((String.Format("Typ {0} existiert nicht", Instance.GetType.Name)), Token)
			Return Nothing
		End If
		' The overload is chosen from the member name and the argument expressions.
		Return cls.GetMember(MemberName, _Parameters, Token, False)
	End Function
	''' <summary>
	''' Applies only when an instance expression exists. If that expression gave Nothing for a
	''' non-static member, an exception is thrown whose message has the form "instance.member():
	''' ...".
	''' </summary>
	Private Sub CheckNeedsInstance(ByVal inst As Object, ByVal Member As TScriptObjectMember)
		If _Instance Is Nothing Then Exit Sub
		If inst Is Nothing AndAlso Member.IsStatic = False Then
			Throw New Exception(String.Format("{0}.{1}(): Objektverweis wurde nicht auf eine Objektinstanz festgelegt.", _Instance.ToString, ToString))
		End If
	End Sub
	Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
		Dim Instance As Object
		Dim Args() As Object
		Dim Member As TScriptObjectMember = _Member

		If _Member Is Nothing OrElse _Member.IsStatic = False Then
			If _Instance Is Nothing Then
				If Me.Member.ScriptObjectClass.TypeNative Is GetType(CScriptGlobal) Then
					Instance = Context.Global
				End If
			Else
				Instance = _Instance.Get(Context)
			End If
		End If

		If Member Is Nothing Then Member = FindMember(Context, Instance)
		If Member Is Nothing Then Exit Sub

		' A read-only member is reported as a script error instead of throwing, and its arguments
		' are never evaluated.
		If Member.IsReadonly Then
			Context.WriteError("Dieses Member ist schreibgeschützt", Token)
			Exit Sub
		End If

		If Context.CheckSecurity(Member) = False Then Exit Sub

		CheckNeedsInstance(Instance, Member)
		Args = GetParameters(Context, Member.ScriptParameters)
		Member.SetValue(Context, Me, Instance, Value, Args)
		SetParameters(Context, Args, Member)
	End Sub
	Public Overrides ReadOnly Property Type() As TScriptObjectClass
		Get
			' An unbound member reports Object as its type, because the real member is known only
			' at run time.
			If _Member Is Nothing Then Return Token.Script.GetScriptObjectClass(GetType(Object))
			Return _Member.ResultType
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return MemberName
	End Function
End Class
End Namespace

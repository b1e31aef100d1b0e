' Exposes .NET types and their reflected fields, properties, methods and constructors to the
' scripting engine so scripts can look them up by name and read, write or call them.
' TScriptObjectClassNative builds two name tables in AddMembers: one exact-case, and one
' case-insensitive that also holds alias keys. AddMembers must run before any lookup, because
' every lookup reads those tables. Overload resolution first tries an exact reflection match on
' parameter types, then falls back to the first overload with the right parameter count.
' TScriptObjectMemberNative wraps one MemberInfo and forwards get, set and invoke to reflection,
' building its parameter descriptions lazily in InitParams.
Imports meltalin.scripting.Types

Public Class TScriptObjectClassNative
	Inherits TScriptObjectClass

#Region "Members"
	''' <summary>
	''' Keys are each member's script name after any ScriptAlias renaming, compared with exact case.
	''' Each value is a TScriptObjectMember array of every overload sharing that name, in the order
	''' reflection returned them.
	''' </summary>
	Private Hash As Hashtable
	''' <summary>
	''' Holds the same arrays as Hash but keyed case-insensitively, plus one extra key per alias
	''' pointing at its owner's array.
	''' </summary>
	Private HashCase As Hashtable
	Private bf As Reflection.BindingFlags = Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.FlattenHierarchy Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.OptionalParamBinding

	''' <summary>
	''' Flattens every overload array into one list. The order follows Hashtable enumeration, so it
	''' is not grouped or sorted by name.
	''' </summary>
	Public Overrides Function GetMembers() As TScriptObjectMemberList
		Dim hashone As DictionaryEntry
		Dim l As New TScriptObjectMemberList
		For Each hashone In Hash
			l.AddRange(CType(hashone.Value, ICollection))
		Next
		Return l
	End Function

	''' <summary>
	''' Finds the indexer used for default access: a property whose reflected name is Item, even
	''' when aliased, and whose script parameter count equals the number of index expressions. For
	''' example, obj(i) matches Item(index). Returns Nothing when no such property exists.
	''' </summary>
	Public Overrides Function GetDefaultMember(ByVal Params() As Expressions.TCodeExpression) As TScriptObjectMember
		Dim list() As TScriptObjectMember, i As TScriptObjectMember
		For Each list In Hash.Values
			For Each i In list
				'dient dazu, das richtige item raus zu suchen
				If i.MemberType = Reflection.MemberTypes.Property Then
					' ScriptParameters is only filled once InitParams has run on the member.
					If i.ScriptParameters.Length = Params.Length Then
						If i.NameOriginal = "Item" Then
							Return i
						End If
					End If
				End If
			Next
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Tries the exact-case table first, then the case-insensitive and alias table. Only the first
	''' overload is returned, which is the first reflected member added under that name.
	''' </summary>
	Public Overrides Function GetMember(ByVal Name As String) As TScriptObjectMember
		Dim list() As TScriptObjectMember
		list = CType(Hash.Item(Name), TScriptObjectMember())
		If list Is Nothing Then
			list = CType(HashCase.Item(Name), TScriptObjectMember())
		End If
		If list Is Nothing Then
			Return Nothing
		End If
		Return list(0)
	End Function

	''' <summary>
	''' Skips the exact table entirely and picks the overload by parameter count alone.
	''' </summary>
	Public Overrides Function GetMemberCaseInSentensive(ByVal Name As String, ByVal ParamCount As Integer) As TScriptObjectMember
		Dim list() As TScriptObjectMember
		list = CType(HashCase.Item(Name), TScriptObjectMember())
		If list Is Nothing Then Return Nothing
		Return FindByParamCount(list, ParamCount)
	End Function

	Public Overrides Function GetMember(ByVal Name As String, ByVal Params() As TScriptObjectClass, ByVal Token As Tokenizer.TCodeToken, Optional ByVal NoError As Boolean = False) As TScriptObjectMember
		'If Member is not found, it will record an Error,
		Dim member() As TScriptObjectMember = GetMemberArray(Name)
		If member Is Nothing Then
			If Not NoError Then
				Token.Script.WriteParseError(String.Format("Type '{0}' has no member '{1}'", Me.Name, Name), Token)
			End If
			Return Nothing
		End If
		' Only the first entry's kind decides whether an exact type match is attempted. Fields and
		' constructors go straight to the count fallback.
		If member(0).MemberType = Reflection.MemberTypes.Method Then
			' Name is passed to reflection as given, so when it is an alias or differs in case,
			' GetMethod finds nothing and the count fallback decides.
			Dim mi As Reflection.MethodInfo = FindMethod(Name, Params)
			If Not mi Is Nothing Then
				Return GetScriptMember(mi)
			End If
		ElseIf member(0).MemberType = Reflection.MemberTypes.Property Then
			Dim mi As Reflection.PropertyInfo = FindProperty(Name, Params)
			If Not mi Is Nothing Then
				Return GetScriptMember(mi)
			End If
		End If

		' A Params of Nothing is treated as zero arguments.
		Dim cnt As Integer = 0
		If Not Params Is Nothing Then
			cnt = Params.Length
		End If

		' Reaching here means reflection found no exact type match, so the first overload with a
		' matching count wins, even if its parameter types differ.
		Dim found As TScriptObjectMember = FindByParamCount(member, cnt)
		If found IsNot Nothing Then Return found
		If Not NoError Then
			Token.Script.WriteParseError("No method found with these amount of parameters.", Token)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Returns the first overload whose script parameter count equals cnt. A member whose
	''' ScriptParameters is still Nothing (InitParams not run yet, or a field) matches only cnt 0.
	''' Example: [Foo(), Foo(a, b)] after InitParams with cnt 2: the first has an empty array, so 0
	''' ≠ 2; the second has length 2 and is returned.
	''' </summary>
	Private Shared Function FindByParamCount(ByVal member() As TScriptObjectMember, ByVal cnt As Integer) As TScriptObjectMember
		For Index As Integer = 0 To member.Length - 1
			If (member(Index).ScriptParameters Is Nothing) AndAlso (cnt = 0) Then
				Return member(Index)
			End If
			If member(Index).ScriptParameters IsNot Nothing AndAlso member(Index).ScriptParameters.Length = cnt Then
				' this could be the next member
				Return member(Index)
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Maps a MethodInfo back to its wrapper by scanning every member. Both the reflected name and
	''' the very same MethodInfo reference must match.
	''' </summary>
	Private Function GetScriptMember(ByVal mi As Reflection.MethodInfo) As TScriptObjectMember
		Dim m As TScriptObjectMemberNative
		For Each m In GetMembers()
			If m.MemberType = Reflection.MemberTypes.Method AndAlso m.NameOriginal = mi.Name AndAlso DirectCast(m, TScriptObjectMemberNative).asMethod Is mi Then
				Return m
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Same reverse mapping for properties, matched on the PropertyInfo reference.
	''' </summary>
	Private Function GetScriptMember(ByVal pi As Reflection.PropertyInfo) As TScriptObjectMember
		Dim m As TScriptObjectMemberNative
		For Each m In GetMembers()
			If m.MemberType = Reflection.MemberTypes.Property AndAlso m.NameOriginal = pi.Name AndAlso DirectCast(m, TScriptObjectMemberNative).asProperty Is pi Then
				Return m
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' GetMethod with a type array does the exact public signature match. A Nothing result sends
	''' the caller to the count fallback.
	''' </summary>
	Private Function FindMethod(ByVal Name As String, ByVal Params() As TScriptObjectClass) As Reflection.MethodInfo
		Dim p As Type()
		p = GetParamTypes(Params)
		If p Is Nothing Then Return Nothing
		Return TypeNative.GetMethod(Name, p)
	End Function

	''' <summary>
	''' Property lookup by name and index parameter types. This works the same way as FindMethod.
	''' </summary>
	Private Function FindProperty(ByVal Name As String, ByVal Params() As TScriptObjectClass) As Reflection.PropertyInfo
		Dim p As Type()
		p = GetParamTypes(Params)
		If p Is Nothing Then Return Nothing
		Return TypeNative.GetProperty(Name, p)
	End Function


	''' <summary>
	''' Turns each script argument class into its native Type. A Params of Nothing yields an empty
	''' array, which asks reflection for the parameterless overload.
	''' </summary>
	Private Function GetParamTypes(ByVal Params() As TScriptObjectClass) As Type()
		If Params Is Nothing Then Return New Type() {}
		Dim p As Type()
		ReDim p(Params.Length - 1)
		For index As Integer = 0 To Params.Length - 1
			p(index) = Params(index).TypeNative
		Next
		Return p
	End Function

	Private Function GetMemberArray(ByVal Name As String) As TScriptObjectMember()
		Dim list() As TScriptObjectMember
		list = CType(Hash.Item(Name), TScriptObjectMember())
		If Not list Is Nothing Then Return list
		Return CType(HashCase.Item(Name), TScriptObjectMember())
	End Function
#End Region

	''' <summary>
	''' Runs at most once per instance, because the non-Nothing Hash acts as the guard. It has three
	''' passes: build Hash grouped by script name, copy the groups and their aliases into HashCase,
	''' then mark which members are declared on this type itself.
	''' </summary>
	Friend Sub AddMembers()
		Dim hashone As DictionaryEntry

		If Not Hash Is Nothing Then
			Return
		End If
		Hash = New Hashtable
		' Keys in this table compare ignoring case, so "tostring" finds "ToString".
		HashCase = New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
		Dim mi As Reflection.MemberInfo
		' Search for Constructors and public members. Searching for Instance/Static is not checked because for ex. Integer.Parse is static, but should be used that way
		For Each mi In TypeNative.GetMembers(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance)
			' Events and nested types are skipped here, so _New only ever receives the four kinds
			' it handles.
			If mi.MemberType = Reflection.MemberTypes.Field OrElse mi.MemberType = Reflection.MemberTypes.Property OrElse mi.MemberType = Reflection.MemberTypes.Method OrElse mi.MemberType = Reflection.MemberTypes.Constructor Then
				Dim s As String = mi.Name
				' Accessor methods such as get_Length are dropped while the Length property itself
				' is kept and wrapped.
				If Left(s, 4) <> "get_" AndAlso Left(s, 4) <> "set_" Then
					' We don´t want these "special" properties... 
					Dim sm As TScriptObjectMember
					' CreateScriptMember is an optional hook that lets the library supply its own
					' member wrapper instead of the native one.
					If ScriptLib.CreateScriptMember Is Nothing Then
						sm = New TScriptObjectMemberNative(mi, Me)
					Else
						sm = ScriptLib.CreateScriptMember.Invoke(mi, Me)
					End If

					' Grouping uses the script name, so a member renamed by ScriptAlias is stored
					' under its new name.
					Dim s2 As String = sm.Name
					'one name can represent multiple members, so it records a list
					If Hash.Contains(s2) Then
						' Arrays cannot grow, so the group is copied into an ArrayList, appended
						' to, and converted back. This keeps reflection order, which
						' FindByParamCount relies on to pick the first match.
						Dim ls As New ArrayList(CType(Hash.Item(s2), ICollection))
						ls.Add(sm)
						Hash.Item(s2) = ls.ToArray(GetType(TScriptObjectMember))
					Else
						Hash.Add(s2, New TScriptObjectMember() {sm})
					End If
				End If
			End If
		Next
		For Each hashone In Hash
			' Add to HashCase
			HashCase.Add(CType(hashone.Key, String), hashone.Value)

			Dim list() As TScriptObjectMember = CType(hashone.Value, TScriptObjectMember())
			For Each item As TScriptObjectMember In list
				For Each alias2 As String In item.Aliases
					' Item assignment rather than Add means an alias that equals an existing key
					' replaces that key's array. The last writer wins.
					HashCase.Item(alias2) = hashone.Value
				Next
			Next
		Next

		' A second reflection query with DeclaredOnly lists only the members this type declares
		' itself.
		Dim decls() As Reflection.MemberInfo = TypeNative.GetMembers(Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance)
		For Each hashone In Hash
			Dim list() As TScriptObjectMember = CType(hashone.Value, TScriptObjectMember())
			For Each item As TScriptObjectMemberNative In list
				' Inherited members get False here. IsOverloads depends on this flag.
				item._IsDeclared = decls.Contains(item.asMember)
			Next
		Next
	End Sub

	''' <summary>
	''' Only sets the name and aliases. Member tables are built later by AddMembers.
	''' </summary>
	Sub New(ByVal t As Type)
		_TypeNative = t
		_Name = t.Name
		Dim a As Attribute
		Dim sa As ScriptAlias
		' When UseName is set, the type's real name is kept as an alias so scripts can still use
		' it. Alias2 adds one more alias. If several ScriptAlias attributes exist, each later one
		' replaces the alias list.
		For Each a In t.GetCustomAttributes(True)
			If TypeOf a Is ScriptAlias Then
				sa = CType(a, ScriptAlias)
				Dim sl As New TStringList
				If sa.UseName <> "" Then
					_Name = sa.UseName
					sl.Add(t.Name)
				End If
				If sa.Alias2 <> "" Then
					sl.Add(sa.Alias2)
				End If
				_Aliases = CType(sl.ToArray(GetType(String)), String())
			End If
		Next
	End Sub

	Public Overrides ReadOnly Property IsNative() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Filters the flattened member list down to fields only.
	''' </summary>
	Public Overrides Function GetFields() As TScriptObjectMemberList
		Dim mem As TScriptObjectMember
		Dim l As New TScriptObjectMemberList
		For Each mem In GetMembers()
			If mem.MemberType = Reflection.MemberTypes.Field Then
				l.Add(mem)
			End If
		Next
		Return l
	End Function

	''' <summary>
	''' Conversion is allowed toward any native class, or from a class wrapping Object to any class.
	''' </summary>
	Public Overrides Function CanConvertTo(ByVal t As TScriptObjectClass) As Boolean
		If t.IsNative Then Return True
		If TypeNative Is GetType(Object) Then Return True
		Return False
	End Function
End Class

''' <summary>
''' Abstract description of one script-visible member: its name, aliases, result type, parameters
''' and flags, plus abstract read, write and call entry points.
''' </summary>
Public MustInherit Class TScriptObjectMember
#Region "Members"
	''' <summary>
	''' Defaults to True, so members never marked by AddMembers count as declared.
	''' </summary>
	Friend _IsDeclared As Boolean = True
	Protected _ResultType As TScriptObjectClass
	Private _ScriptObjectClass As TScriptObjectClass
	Protected _Name As String
	''' <summary>
	''' Starts as an empty array so Aliases can be enumerated without a Nothing check.
	''' </summary>
	Protected _Aliases() As String = New String() {}
	Protected _ScriptParameters() As TScriptParameterInfo
	''' <summary>
	''' Members are read-only unless a subclass clears this flag. The native wrapper does so only
	''' for writable fields and properties.
	''' </summary>
	Protected _IsReadonly As Boolean = True
	Protected _IsStatic As Boolean = False
	Protected _MemberType As Reflection.MemberTypes


	''' <summary>
	''' The CallExp overloads receive the calling expression. The Internal variants work from
	''' context, target and index alone.
	''' </summary>
	Public MustOverride Function GetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object, ByVal Index() As Object) As Object
	Public MustOverride Function GetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object, ByVal Index() As Object) As Object
	Public MustOverride Sub SetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object, ByVal Value As Object, ByVal Index() As Object)
	Public MustOverride Sub SetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object, ByVal Value As Object, ByVal Index() As Object)
	Public MustOverride Sub InitParams()

	Public Overridable ReadOnly Property IsDeclared() As Boolean
		Get
			Return _IsDeclared
		End Get
	End Property
#End Region

	Public ReadOnly Property IsNative() As Boolean
		Get
			Return _ScriptObjectClass.IsNative
		End Get
	End Property

	''' <summary>
	''' Convenience overloads that pass Nothing as the index or argument array.
	''' </summary>
	Public Function GetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object) As Object
		Return GetValue(Context, CallExp, obj, Nothing)
	End Function

	Public Function GetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object) As Object
		Return GetValueInternal(Context, obj, Nothing)
	End Function

	Public Sub SetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object, ByVal Value As Object)
		SetValue(Context, CallExp, obj, Value, Nothing)
	End Sub

	Public Sub SetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object, ByVal Value As Object)
		SetValueInternal(Context, obj, Value, Nothing)
	End Sub

	Public Sub New(ByVal soc As TScriptObjectClass, ByVal Name As String)
		_ScriptObjectClass = soc
		_Name = Name
	End Sub

	Public ReadOnly Property ResultType() As TScriptObjectClass
		Get
			Return _ResultType
		End Get
	End Property

	''' <summary>
	''' False when there is no result type, or when the result class is named "Void", as a method
	''' returning nothing would produce.
	''' </summary>
	Public ReadOnly Property HasResult() As Boolean
		Get
			Return Not (ResultType Is Nothing OrElse ResultType.Name = "Void")
		End Get
	End Property

	Public ReadOnly Property IsConstructor() As Boolean
		Get
			Return MemberType = System.Reflection.MemberTypes.Constructor
		End Get
	End Property

	Public ReadOnly Property ScriptObjectClass() As TScriptObjectClass
		Get
			Return _ScriptObjectClass
		End Get
	End Property


	Public ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	''' <summary>
	''' The native wrapper overrides this to return the reflected name. That name differs from Name
	''' when ScriptAlias renamed the member.
	''' </summary>
	Public Overridable ReadOnly Property NameOriginal() As String
		Get
			Return _Name
		End Get
	End Property

	Public ReadOnly Property Aliases() As String()
		Get
			Return _Aliases
		End Get
	End Property


	Public ReadOnly Property ScriptParameters() As TScriptParameterInfo()
		Get
			Return _ScriptParameters
		End Get
	End Property


	Public ReadOnly Property IsReadonly() As Boolean
		Get
			Return _IsReadonly
		End Get
	End Property

	Public ReadOnly Property IsStatic() As Boolean
		Get
			Return _IsStatic
		End Get
	End Property

	Public ReadOnly Property MemberType() As Reflection.MemberTypes
		Get
			Return _MemberType
		End Get
	End Property
End Class

Public Class TScriptObjectMemberNative
	Inherits TScriptObjectMember

	Private Member As Reflection.MemberInfo

	''' <summary>
	''' Stays Nothing for fields, which leaves InitParams without work and ScriptParameters Nothing.
	''' </summary>
	Protected _Parameters() As Reflection.ParameterInfo

	Public Overrides ReadOnly Property NameOriginal() As String
		Get
			Return Member.Name
		End Get
	End Property

	Public ReadOnly Property Parameters() As System.Reflection.ParameterInfo()
		Get
			Return _Parameters
		End Get
	End Property

	Public ReadOnly Property DeclaringType() As System.Type
		Get
			Return Member.DeclaringType
		End Get
	End Property

	Public Function GetCustomAttributes(ByVal attributeType As System.Type, ByVal inherit As Boolean) As Object()
		Return Member.GetCustomAttributes(attributeType, inherit)
	End Function

	Public Function GetCustomAttributes(ByVal inherit As Boolean) As Object()
		Return Member.GetCustomAttributes(inherit)
	End Function

	Public Function IsDefined(ByVal attributeType As System.Type, ByVal inherit As Boolean) As Boolean
		Return Member.IsDefined(attributeType, inherit)
	End Function

	Public ReadOnly Property ReflectedType() As System.Type
		Get
			Return Member.ReflectedType
		End Get
	End Property

	''' <summary>
	''' Shared by both constructors: it fills the result type, parameters and read-only and static
	''' flags for the member's kind, then applies ScriptAlias.
	''' </summary>
	Private Sub _New(ByVal Member As Reflection.MemberInfo)
		Me.Member = Member
		_MemberType = Member.MemberType
		Select Case Member.MemberType
			Case Reflection.MemberTypes.Field
				_ResultType = ScriptLib.GetScriptObjectClass(asField.FieldType)
				_IsReadonly = asField.IsInitOnly OrElse asField.IsLiteral
				_IsStatic = asField.IsStatic
			Case Reflection.MemberTypes.Property
				_ResultType = ScriptLib.GetScriptObjectClass(asProperty.PropertyType)
				_Parameters = asProperty.GetIndexParameters()
				_IsReadonly = Not asProperty.CanWrite
				If asProperty.CanRead Then
					' GetGetMethod(True) also returns a non-public getter. A write-only property
					' is judged by its public setter.
					_IsStatic = asProperty.GetGetMethod(True).IsStatic
				Else
					_IsStatic = asProperty.GetSetMethod.IsStatic
				End If
			Case Reflection.MemberTypes.Method
				_ResultType = ScriptLib.GetScriptObjectClass(asMethod.ReturnType)
				_Parameters = asMethod.GetParameters
				_IsReadonly = True
				_IsStatic = asMethod.IsStatic
			Case Reflection.MemberTypes.Constructor
				' A constructor's result is an instance of the type that declares it.
				_ResultType = ScriptLib.GetScriptObjectClass(asConstructor.DeclaringType)
				_Parameters = asConstructor.GetParameters
				_IsReadonly = True
				_IsStatic = asConstructor.IsStatic
			Case Else
				' Any member kind other than field, property, method or constructor is rejected
				' with an exception.
				Throw New Exception("TScriptObjectMember.New(): " & Member.MemberType.ToString & " wird nicht unterstützt")
		End Select
		Dim a As Attribute
		Dim sa As ScriptAlias
		' Renaming and alias rules match those in TScriptObjectClassNative.New.
		For Each a In Member.GetCustomAttributes(True)
			If TypeOf a Is ScriptAlias Then
				sa = CType(a, ScriptAlias)
				Dim sl As New TStringList
				If sa.UseName <> "" Then
					_Name = sa.UseName
					sl.Add(Member.Name)
				End If
				If sa.Alias2 <> "" Then
					sl.Add(sa.Alias2)
				End If
				_Aliases = CType(sl.ToArray(GetType(String)), String())
			End If
		Next
	End Sub

	''' <summary>
	''' Builds ScriptParameters once: it returns early when there is nothing to describe or when the
	''' work is already done.
	''' </summary>
	Public Overrides Sub InitParams()
		If _Parameters Is Nothing Then Return
		If _ScriptParameters IsNot Nothing Then Return
		' With zero parameters this creates an empty array, not Nothing, so FindByParamCount
		' treats the member as having exactly zero parameters.
		ReDim _ScriptParameters(_Parameters.Length - 1)
		Dim index As Integer
		For index = 0 To _Parameters.Length - 1
			' CreateScriptParam is an optional hook for supplying a custom parameter description.
			If ScriptLib.CreateScriptParam Is Nothing Then
				_ScriptParameters(index) = New TScriptParameterInfo(_Parameters(index).Name, ScriptLib.GetScriptObjectClass(_Parameters(index).ParameterType), _Parameters(index).ParameterType.IsByRef, index)
			Else
				' ByRef is set from the parameter type, so Out parameters and plain ByRef
				' parameters are both recorded as True. Ordinal is the zero-based position.
				_ScriptParameters(index) = ScriptLib.CreateScriptParam.Invoke(_Parameters(index).Name, ScriptLib.GetScriptObjectClass(_Parameters(index).ParameterType), _Parameters(index).ParameterType.IsByRef, index)
			End If
		Next
	End Sub

	Sub New(ByVal Member As Reflection.MemberInfo, ByVal ScriptObjectClass As TScriptObjectClassNative)
		MyBase.New(ScriptObjectClass, Member.Name)
		_New(Member)
	End Sub

	''' <summary>
	''' Looks the member up by name and requires exactly one match. An overloaded name throws, so
	''' overloads must use the MemberInfo constructor.
	''' </summary>
	Sub New(ByVal t As Type, ByVal MemberName As String, ByVal ScriptObjectClass As TScriptObjectClassNative)
		MyBase.New(ScriptObjectClass, MemberName)
		Dim members() As Reflection.MemberInfo = t.GetMember(MemberName)
		If members.Length = 0 Then
			Throw New Exception("TScriptObjectMember.New(): Member " & MemberName & " wurde nicht gefunden")
		End If
		If members.Length <> 1 Then
			Throw New Exception("TScriptObjectMember.New(): Member " & MemberName & " ist nicht eindeutig. Bitte verwenden sie nicht diesen Constructor zum instanzieren dieses Objektes")
		End If
		_New(members(0))
	End Sub

	Public ReadOnly Property asProperty() As System.Reflection.PropertyInfo
		Get
			Return CType(Member, Reflection.PropertyInfo)
		End Get
	End Property

	Public ReadOnly Property asField() As System.Reflection.FieldInfo
		Get
			Return CType(Member, Reflection.FieldInfo)
		End Get
	End Property

	Public ReadOnly Property asMethod() As System.Reflection.MethodInfo
		Get
			Return CType(Member, Reflection.MethodInfo)
		End Get
	End Property

	Public ReadOnly Property asConstructor() As System.Reflection.ConstructorInfo
		Get
			Return CType(Member, Reflection.ConstructorInfo)
		End Get
	End Property

	Public ReadOnly Property asMember() As System.Reflection.MemberInfo
		Get
			Return Member
		End Get
	End Property

	''' <summary>
	''' For properties this returns the getter when readable, otherwise the setter. Fields and
	''' constructors yield Nothing, so the flags below are False for them.
	''' </summary>
	Private Function GetMethodInfo() As Reflection.MethodInfo
		If MemberType = Reflection.MemberTypes.Method Then
			Return asMethod
		ElseIf MemberType = Reflection.MemberTypes.Property Then
			If asProperty.CanRead Then
				Return asProperty.GetGetMethod()
			Else
				Return asProperty.GetSetMethod()
			End If
		End If
		Return Nothing
	End Function

	''' <summary>
	''' True for a virtual method that opens a new vtable slot, i.e. its first overridable
	''' declaration. IsOverrides takes the same virtual case without the new-slot bit.
	''' </summary>
	Public ReadOnly Property IsOverridable() As Boolean
		Get
			Dim m As Reflection.MethodInfo = GetMethodInfo()
			If m Is Nothing Then Return False
			Return m.IsVirtual AndAlso (m.Attributes And Reflection.MethodAttributes.VtableLayoutMask) <> 0
		End Get
	End Property

	''' <summary>
	''' False when this member itself is declared here and overrides. Otherwise True if another
	''' member with the same script name is declared here and overrides. Example: an inherited
	''' Foo(x) next to a declared overriding Foo() yields True.
	''' </summary>
	Public ReadOnly Property IsOverloads() As Boolean
		Get
			If IsDeclared AndAlso IsOverrides Then Return False
			Dim m As TScriptObjectMemberNative
			For Each m In ScriptObjectClass.GetMembers
				If m IsNot Me AndAlso m.Name = Name Then
					If m.IsDeclared AndAlso m.IsOverrides Then
						Return True
					End If
				End If
			Next
			Return False
		End Get
	End Property

	Public ReadOnly Property IsOverrides() As Boolean
		Get
			Dim m As Reflection.MethodInfo = GetMethodInfo()
			If m Is Nothing Then Return False
			Return m.IsVirtual AndAlso (m.Attributes And Reflection.MethodAttributes.VtableLayoutMask) = 0
		End Get
	End Property


	Public ReadOnly Property IsMustOverride() As Boolean
		Get
			Dim m As Reflection.MethodInfo = GetMethodInfo()
			If m Is Nothing Then Return False
			Return m.IsAbstract
		End Get
	End Property

	''' <summary>
	''' The native path ignores both CallExp and Context.
	''' </summary>
	Public Overrides Function GetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object, ByVal Index() As Object) As Object
		Return GetValueInternal(Context, obj, Index)
	End Function

	''' <summary>
	''' Index doubles as the index arguments of a property and the argument array of a method or
	''' constructor. Fields ignore it, and constructors ignore obj.
	''' </summary>
	Public Overrides Function GetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object, ByVal Index() As Object) As Object
		Dim l As Object = Nothing
		Select Case Member.MemberType
			Case System.Reflection.MemberTypes.Field
				l = asField.GetValue(obj)
			Case System.Reflection.MemberTypes.Property
				l = asProperty.GetValue(obj, Index)
			Case System.Reflection.MemberTypes.Method
				l = asMethod.Invoke(obj, Index)
			Case System.Reflection.MemberTypes.Constructor
				l = asConstructor.Invoke(Index)
		End Select
		' No cast is needed, because the member already maps...
		Return l
	End Function

	Public Overrides Sub SetValue(ByVal Context As TScriptContext, ByVal CallExp As Expressions.TCodeExpressionObjectMember, ByVal obj As Object, ByVal Value As Object, ByVal Index() As Object)
		SetValueInternal(Context, obj, Value, Index)
	End Sub

	''' <summary>
	''' Fields and properties are written through reflection. Assigning to a method throws.
	''' </summary>
	Public Overrides Sub SetValueInternal(ByVal Context As TScriptContext, ByVal obj As Object, ByVal Value As Object, ByVal Index() As Object)
		Select Case Member.MemberType
			Case System.Reflection.MemberTypes.Field
				asField.SetValue(obj, Value)
			Case System.Reflection.MemberTypes.Property
				asProperty.SetValue(obj, Value, Index)
			Case System.Reflection.MemberTypes.Method
				Throw New Exception("TScriptObjectMember.SetValue(): Einer Methode kann kein Wert zugewiesen werden")
		End Select
	End Sub
End Class

''' <summary>
''' Describes one parameter for the script side: its name, script type, whether it is passed by
''' reference, and its zero-based position.
''' </summary>
Public Class TScriptParameterInfo
	Public Name As String
	Public [ByRef] As Boolean = False
	Public Ordinal As Integer
	Private _Type As TScriptObjectClass

	Private ReadOnly Property TypeName() As String
		Get
			Return Type.Name
		End Get
	End Property

	Public Sub New(ByVal Name As String, ByVal Type As TScriptObjectClass, ByVal [ByRef] As Boolean, ByVal Ordinal As Integer)
		Me.Name = Name
		_Type = Type
		Me.ByRef = [ByRef]
		Me.Ordinal = Ordinal
	End Sub

	Public ReadOnly Property Type() As TScriptObjectClass
		Get
			Return _Type
		End Get
	End Property

End Class


''' <summary>
''' Bundles four values into one record. The constructor stores them unchanged and adds no behavior
''' of its own.
''' </summary>
Public Class TScriptCallStackItem
	Public CallPosition As Integer
	Public VarStorage As TVarStorage
	Public InternalStorage As Hashtable
	Public ClassInstance As CObject

	Public Sub New(ByVal CallPosition As Integer, ByVal VarStorage As TVarStorage, ByVal InternalStorage As Hashtable, ByVal ClassInstance As CObject)
		Me.CallPosition = CallPosition
		Me.VarStorage = VarStorage
		Me.InternalStorage = InternalStorage
		Me.ClassInstance = ClassInstance
	End Sub

End Class

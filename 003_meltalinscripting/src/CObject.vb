' Models classes written in script: TScriptObjectClassCustom keeps each member name mapped to a
' list of overloads, and TScriptObjectMemberCustom creates methods and fields and reads, writes or
' invokes them on Types.CObject instances. Each field made by CreateField is declared in the
' class's DefindedVariables and gets a slot index. Every instance stores its field values at level
' 0 of its own VarStorage under that index. Constructing an object first runs CreateBaseInstance,
' which evaluates field initializers and links the global storage beneath the instance storage,
' and only then calls the constructor. TScriptObjectClass is the abstract base declaring the
' lookup contract, plus interface helpers for classes backed by a native type.
Imports System.Collections.Generic

Public Class TScriptObjectClassCustom
    Inherits TScriptObjectClass

    ''' <summary>
    ''' Filled by CreateField; the position each name gets here is the slot index instances use at
    ''' level 0 of their VarStorage.
    ''' </summary>
    Public DefindedVariables As New TVarStorage
    ''' <summary>
    ''' Maps each exact member name to its overload list, kept in the order AddMember added them.
    ''' </summary>
    Private MemberHash As New Hashtable
    ''' <summary>
    ''' Fallback for lookups whose case differs from the declared name; its values are the same list
    ''' objects as in MemberHash, so overloads added later under the exact name appear through both
    ''' tables.
    ''' </summary>
    Private MemberHashCase As New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)

    Sub New(Name As String)
        _Name = Name
        ' Every instance of a script class is a Types.CObject, so that is the native type reported
        ' for the class.
        Me._TypeNative = GetType(meltalin.scripting.Types.CObject)
    End Sub

    Function CreateBaseInstance(Context As TScriptContext) As Types.CObject

        Dim res As New Types.CObject(Me)
        InitializeInstance(Context, res)

        Return res
    End Function

    Sub InitializeInstance(Context As TScriptContext, obj As Types.CObject)

        ' When CallStackCountPush returns False the method leaves at once: no initializer runs, no
        ' global storage is linked and no pop is needed.
        If Not Context.CallStackCountPush() Then Exit Sub
        Dim f As TScriptObjectMemberCustom
        Dim val As Object
        ' Fields without an InitExpression are skipped; static and instance fields are both
        ' initialized here.
        For Each f In GetFields()
            If f.InitExpression IsNot Nothing Then
                val = f.InitExpression.Get(Context)
                obj.VarStorage.Set(0, f.VarIndex, val, Context.Output)
            End If
        Next
        obj.VarStorage.SetSubStorage(Context.GlobalVarStorage)
        Context.CallStackCountPop()
    End Sub
    ''' <summary>
    ''' Like InitializeInstance, but runs only initializers of fields marked IsStatic and leaves the
    ''' call-stack counter untouched.
    ''' </summary>
    Sub InitializeInstanceShared(Context As TScriptContext, obj As Types.CObject)
        Dim f As TScriptObjectMemberCustom
        Dim val As Object
        For Each f In GetFields()
            If f.InitExpression IsNot Nothing Then
                If f.IsStatic Then
                    val = f.InitExpression.Get(Context)
                    obj.VarStorage.Set(0, f.VarIndex, val, Context.Output)
                End If
            End If
        Next
        obj.VarStorage.SetSubStorage(Context.GlobalVarStorage)
    End Sub
    Sub CallConstructor(Context As TScriptContext, obj As Types.CObject, Caller As Expressions.TCodeExpressionCreateScriptObject,
                        Args() As Object)
        Context.CallMethod(Caller, Args, obj)
    End Sub
    Sub AddMember(mem As TScriptObjectMemberCustom)
        Dim l As TScriptObjectMemberList
        l = MemberHash(mem.Name)
        If l Is Nothing Then
            l = New TScriptObjectMemberList
            MemberHash.Add(mem.Name, l)
            ' A name differing only in case from an existing member misses the exact lookup
            ' above. The case-insensitive table then keeps the list of the first such name.
            If Not MemberHashCase.ContainsKey(mem.Name) Then MemberHashCase.Add(mem.Name, l)
        End If
        ' Nothing checks for duplicate parameter counts, so count-based lookups return the
        ' overload added first.
        l.Add(mem)
    End Sub

    Overrides Function GetDefaultMember(Params() As Expressions.TCodeExpression) As TScriptObjectMember
        ' Script classes have no default member.
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks a constructor by parameter count only. With two argument expressions, the first
    ''' constructor whose ScriptParameters has length 2 wins; a missing array counts as 0 on both
    ''' sides. Candidates come from GetMembers, whose order across names follows Hashtable
    ''' enumeration.
    ''' </summary>
    Function GetConstructor(Params() As Expressions.TCodeExpression) As TScriptObjectMember
        Dim ParamsDefined, CommandParamsDefined As Integer
        For Each mem As TScriptObjectMemberCustom In GetMembers()
            If mem.IsConstructor Then
                ParamsDefined = 0
                If mem.ScriptParameters IsNot Nothing Then
                    ParamsDefined = mem.ScriptParameters.Length
                End If
                CommandParamsDefined = 0
                If Params IsNot Nothing Then CommandParamsDefined = Params.Length
                If ParamsDefined = CommandParamsDefined Then
                    Return mem
                End If

            End If
        Next
        Return Nothing
    End Function
    Overrides Function GetMember(Name As String) As TScriptObjectMember
        Dim l As TScriptObjectMemberList

        ' Exact case wins; the case-insensitive table is consulted only when no member has exactly
        ' this name.
        l = MemberHash(Name)
        If l Is Nothing Then
            l = MemberHashCase(Name)
        End If

        If l Is Nothing Then
            Return Nothing
        ElseIf l.Count = 0 Then
            Return Nothing
        Else
            ' With overloads, the first one added is returned regardless of parameters.
            Return l(0)
        End If
    End Function

    ''' <summary>
    ''' Argument types in Params are not compared, only their count. Example: with Add(a) and Add(a,
    ''' b) declared, Params of length 2 returns Add(a, b).
    ''' </summary>
    Overrides Function GetMember(Name As String, Params() As TScriptObjectClass, Token As Tokenizer.TCodeToken, _
                                 Optional NoError As Boolean = False) As TScriptObjectMember

        Dim l As TScriptObjectMemberList
        l = MemberHash(Name)

        If l Is Nothing Then
            l = MemberHashCase(Name)
        End If

        If l Is Nothing OrElse l.Count = 0 Then
            If NoError Then
                Return Nothing
            Else
                ' After reporting the error the method falls through and returns Nothing.
                Token.Script.WriteParseError("'" & Name & "' not found.", Token)
            End If
        Else
            ' If the name exists but no overload has the requested count, Nothing is returned with
            ' no error, even when NoError is False.
            Dim ParamsDefined, CommandParamsDefined As Integer
            For Each mem As TScriptObjectMemberCustom In l
                ParamsDefined = 0
                If mem.ScriptParameters IsNot Nothing Then
                    ParamsDefined = mem.ScriptParameters.Length
                End If
                CommandParamsDefined = 0
                If Params IsNot Nothing Then CommandParamsDefined = Params.Length
                If ParamsDefined = CommandParamsDefined Then
                    Return mem
                End If
            Next
        End If
        Return Nothing
    End Function

    Overrides Function GetMemberCaseInSentensive(Name As String, ParamCount As Integer) As TScriptObjectMember
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' A new flat list on every call; order within one name is insertion order, across names
    ''' whatever the Hashtable enumerates.
    ''' </summary>
    Overrides Function GetMembers() As TScriptObjectMemberList
        Dim res As New TScriptObjectMemberList
        Dim kvp As DictionaryEntry

        Dim mlist As TScriptObjectMemberList
        For Each kvp In MemberHash
            mlist = kvp.Value
            res.AddRange(mlist)
        Next

        Return res
    End Function

    Overrides ReadOnly Property IsNative As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on each call by filtering GetMembers, so InitializeInstance repeats this scan for
    ''' every new instance.
    ''' </summary>
    Overrides Function GetFields() As TScriptObjectMemberList
        Dim res As New TScriptObjectMemberList
        For Each mem As TScriptObjectMember In GetMembers()
            If mem.MemberType = Reflection.MemberTypes.Field Then
                res.Add(mem)
            End If
        Next

        Return res
    End Function

    ReadOnly Property IsGlobal As Boolean
        Get
            ' Case-sensitive, so a class named "global" does not count.
            Return Name = "Global"
        End Get
    End Property

    ''' <summary>
    ''' A script class converts only to itself, by reference identity with no inheritance check, or
    ''' to a native class whose TypeNative is exactly Object.
    ''' </summary>
    Overrides Function CanConvertTo(t As TScriptObjectClass) As Boolean

        If t.IsNative Then
            Return t.TypeNative Is GetType(Object)
        Else
            Return Me Is t
        End If
    End Function

End Class

Public Class TScriptObjectMemberCustom

    Inherits TScriptObjectMember

    ''' <summary>
    ''' Slot of a field at level 0 of an instance's VarStorage; stays -1 for methods and
    ''' constructors.
    ''' </summary>
    Public VarIndex As Integer = -1
    Public [Public] As Boolean = False

    Public CallCmd As Commands.TCodeCommandCallBegin
    Public InitExpression As meltalin.scripting.Expressions.TCodeExpression

    Public Shared Function CreateMethod(soc As TScriptObjectClassCustom, _
                                        Name As String, _
                                        Parameters As TScriptParameterInfo(), _
                                        Optional ResultType As TScriptObjectClass = Nothing _
                                        ) As TScriptObjectMemberCustom

        Dim res As New TScriptObjectMemberCustom(soc, Name)
        res._ScriptParameters = Parameters
        res._MemberType = Reflection.MemberTypes.Method
        res._ResultType = ResultType

        ' ToLower makes "New", "NEW" and "new" all constructors, though AddMember files them under
        ' distinct exact-case keys.
        If Name.ToLower = "new" Then
            res._MemberType = Reflection.MemberTypes.Constructor
        End If

        soc.AddMember(res)
        Return res
    End Function



    Public Shared Function CreateField(
                                       soc As TScriptObjectClassCustom, _
                                       Name As String, _
                                       Optional ResultType As TScriptObjectClass = Nothing, _
                                       Optional InitExpression As meltalin.scripting.Expressions.TCodeExpression = Nothing _
                                       ) As TScriptObjectMemberCustom

        Dim res As New TScriptObjectMemberCustom(soc, Name)
        res._MemberType = Reflection.MemberTypes.Field
        res._ResultType = ResultType
        res._IsReadonly = False
        res.InitExpression = InitExpression

        soc.AddMember(res)

        ' Declaring after AddMember lets GetEntryPosition look the name up at level 0 and receive
        ' VarIndex; GetValue and SetValue use that slot for every instance.
        soc.DefindedVariables.Declare(res.Name, Nothing, res.ResultType)
        soc.DefindedVariables.GetEntryPosition(res.Name, 0, res.VarIndex)

        Return res
    End Function

    ''' <summary>
    ''' Private, so members exist only through CreateMethod and CreateField, which also register
    ''' them with their class.
    ''' </summary>
    Private Sub New(soc As TScriptObjectClassCustom, Name As String)
        MyBase.New(soc, Name)
    End Sub

    ''' <summary>
    ''' A constructor ignores obj, builds a fresh initialized instance, runs the constructor through
    ''' CallExp with Index as arguments and returns the new object. A field reads its slot from obj,
    ''' and a method is called with Nothing as instance. Event and Property have empty cases, so
    ''' they end at ThrowEnumException.
    ''' </summary>
    Overrides Function GetValue(Context As TScriptContext, CallExp As Expressions.TCodeExpressionObjectMember, _
                                obj As Object, Index() As Object) As Object

        ' obj must be a Types.CObject or Nothing; any other type makes this conversion throw.
        Dim [cobj] As Types.CObject = obj

        Select Case MemberType
            Case Reflection.MemberTypes.Constructor
                [cobj] = DirectCast(ScriptObjectClass, TScriptObjectClassCustom).CreateBaseInstance(Context)
                Context.CallMethod(CallExp, Index, [cobj])
                Return [cobj]
            Case Reflection.MemberTypes.Field
                Return [cobj].VarStorage.Get(0, Me.VarIndex)
            Case Reflection.MemberTypes.Event
            Case Reflection.MemberTypes.Property
            Case Reflection.MemberTypes.Method
                Return Context.CallMethod(CallExp, Index, Nothing)
        End Select

        meltalinFunctions.ThrowEnumException(MemberType)

    End Function

    ''' <summary>
    ''' Same dispatch as GetValue but without a call expression: CallMethod receives this member,
    ''' and methods get obj as their instance.
    ''' </summary>
    Overrides Function GetValueInternal(Context As TScriptContext, obj As Object, Index() As Object) As Object

        Dim [cobj] As Types.CObject = obj
        Select Case MemberType
            Case Reflection.MemberTypes.Constructor
                [cobj] = DirectCast(ScriptObjectClass, TScriptObjectClassCustom).CreateBaseInstance(Context)
                Context.CallMethod(Me, Index, [cobj])
                Return [cobj]
            Case Reflection.MemberTypes.Field
                Return [cobj].VarStorage.Get(0, Me.VarIndex)
            Case Reflection.MemberTypes.Event
            Case Reflection.MemberTypes.Property
            Case Reflection.MemberTypes.Method
                Return Context.CallMethod(Me, Index, [cobj])
        End Select
        meltalinFunctions.ThrowEnumException(MemberType)
    End Function

    Overrides Sub InitParams()

    End Sub

    ''' <summary>
    ''' Only fields can be assigned; every other member kind ends at ThrowEnumException.
    ''' </summary>
    Overrides Sub SetValue(Context As TScriptContext, CallExp As scripting.Expressions.TCodeExpressionObjectMember, obj As Object, Value As Object, Index() As Object)
        Dim [cobj] As Types.CObject = obj

        Select Case MemberType
            Case Reflection.MemberTypes.Field
                [cobj].VarStorage.Set(0, Me.VarIndex, Value, Context.Output)

            Case Else
                meltalinFunctions.ThrowEnumException(MemberType)

        End Select
    End Sub

    Overrides Sub SetValueInternal(Context As TScriptContext, obj As Object, Value As Object, Index() As Object)
        Dim [cobj] As Types.CObject = obj

        Select Case MemberType
            Case Reflection.MemberTypes.Field
                [cobj].VarStorage.Set(0, Me.VarIndex, Value, Context.Output)

            Case Else
                meltalinFunctions.ThrowEnumException(MemberType)

        End Select
    End Sub
End Class

Public MustInherit Class TScriptObjectClass
    Protected _Aliases() As String = {}
    Protected _TypeNative As Type
    Protected _Name As String

    MustOverride ReadOnly Property IsNative As Boolean

    MustOverride Function GetMembers() As TScriptObjectMemberList
    MustOverride Function GetDefaultMember(Params() As Expressions.TCodeExpression) As TScriptObjectMember
    MustOverride Function GetMember(Name As String) As TScriptObjectMember
    MustOverride Function GetMemberCaseInSentensive(Name As String, ParamCount As Integer) As TScriptObjectMember

    MustOverride Function GetMember(Name As String, Params() As TScriptObjectClass, Token As Tokenizer.TCodeToken, _
                                    Optional NoError As Boolean = False) As TScriptObjectMember

    MustOverride Function GetFields() As TScriptObjectMemberList
    MustOverride Function CanConvertTo(ToType As TScriptObjectClass) As Boolean

    ''' <summary>
    ''' Converts argument expressions to classes with ScriptLib.ExpressionArrayToType, then uses the
    ''' subclass's type-based overload.
    ''' </summary>
    Function GetMember(Name As String, Params() As Expressions.TCodeExpression,
                   Token As Tokenizer.TCodeToken, _
                                 Optional NoError As Boolean = False) As TScriptObjectMember
        Return GetMember(Name, ScriptLib.ExpressionArrayToType(Params), Token, NoError)
    End Function


    ''' <summary>
    ''' Returns the interfaces a native, non-enum type adds itself, minus any inherited by another
    ''' in the set. Example: for a class deriving directly from Object that implements IList,
    ''' ICollection and IEnumerable, the last two are found through IList.GetInterface and dropped,
    ''' leaving IList.
    ''' </summary>
    Function GetInterfacesExcludeSubInterfaces() As Type()

        If Me.TypeNative.IsEnum Then Return {}
        If Not Me.IsNative Then Return {}
        Dim res() As Type = Me.TypeNative.GetInterfaces()
        If res.Length = 0 Then Return res
        Dim lst As New List(Of Type)
        Dim switch As Boolean
        For Each inf As Type In res
            ' Interfaces the base type already implements are skipped; with no base type every
            ' candidate stays.
            If Me.TypeNative.BaseType Is Nothing OrElse Not Me.TypeNative.BaseType.GetInterfaces.Contains(inf) Then
                switch = True
                For Each inf2 As Type In res
                    ' Matching is by simple name, so an interface is dropped whenever any listed
                    ' interface inherits one with the same name.
                    If inf2.GetInterface(inf.Name) IsNot Nothing Then

                        switch = False
                    End If
                Next
                If switch Then
                    lst.Add(inf)
                End If
            End If
        Next

        Return lst.ToArray
    End Function
    ''' <summary>
    ''' Like GetInterfacesExcludeSubInterfaces but keeps sub-interfaces; only those the base type
    ''' implements are removed.
    ''' </summary>
    Function GetInterfaces() As Type()

        If Me.TypeNative.IsEnum Then Return {}
        If Not Me.IsNative Then Return {}
        Dim res() As Type = Me.TypeNative.GetInterfaces()
        If res.Length = 0 Then Return res
        Dim lst As New List(Of Type)
        Dim switch As Boolean
        For Each inf As Type In res
            If Me.TypeNative.BaseType Is Nothing OrElse Not Me.TypeNative.BaseType.GetInterfaces.Contains(inf) Then
                switch = True
                If switch Then
                    lst.Add(inf)
                End If
            End If
        Next

        Return lst.ToArray
    End Function

    Protected Sub New()


    End Sub

    ReadOnly Property Aliases As String()
        Get
            Return _Aliases
        End Get
    End Property


    ReadOnly Property TypeNative As Type
        Get
            Return _TypeNative
        End Get
    End Property


    ReadOnly Property IsCustom As Boolean
        Get
            Return Not IsNative
        End Get
    End Property

    ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
End Class

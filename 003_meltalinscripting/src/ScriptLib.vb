Imports System.Reflection
Imports System.Linq
Imports meltalin.scripting.Types
Imports meltalin.scripting.Tokenizer
Imports meltalin.scripting.Compiler
Imports meltalin.scripting.Commands
Imports meltalin.scripting.Expressions

''' <summary>
''' Static-only registry; the private constructor prevents instances, and every lookup below assumes
''' Init has already created the hash tables, otherwise they are Nothing and the call throws.
''' </summary>
Public NotInheritable Class ScriptLib
    ''' <summary>
    ''' Keyed by each class's Name and matched case-sensitively; GetAllObjects and InitParameters
    ''' enumerate this table, so aliases, which live only in the case-insensitive table, never cause
    ''' a class to be visited twice.
    ''' </summary>
    Private Shared _ScriptObjectClassList As System.Collections.Hashtable
    ''' <summary>
    ''' Holds the same classes under their names plus every alias, with case-insensitive keys;
    ''' lookups fall back to it when the exact table misses.
    ''' </summary>
    Private Shared _ScriptObjectClassListCase As System.Collections.Hashtable
    Private Shared DefaultValueHashTable As New Hashtable
    ''' <summary>
    ''' Classes whose members can be called without a qualifying object, searched in the order they
    ''' were added; each TScriptCode copies this list when constructed, so entries added later reach
    ''' only scripts created afterwards.
    ''' </summary>
    Friend Shared StaticMethodTypes As New System.Collections.ArrayList
    ''' <summary>
    ''' When set before registration, RegisterType builds classes through this factory instead of
    ''' creating a TScriptObjectClassNative.
    ''' </summary>
    Public Shared CreateScriptObject As DCreateScriptObject
    Public Shared CreateScriptMember As DCreateScriptMember
    Public Shared CreateScriptParam As DCreateScriptParam

    Private Sub New()

    End Sub
    ''' <summary>
    ''' Maps each parameter expression to its static type, keeping positions; Nothing in gives
    ''' Nothing out, and an empty array gives an empty array because the upper bound Length - 1 is
    ''' -1.
    ''' </summary>
    Friend Shared Function ExpressionArrayToType(ByVal Params() As TCodeExpression) As TScriptObjectClass()
        If (Params Is Nothing) Then Return Nothing
        Dim res(Params.Length - 1) As TScriptObjectClass
        For i As Integer = 0 To Params.Length - 1
            res(i) = Params(i).Type
        Next
        Return res
    End Function

    ''' <summary>
    ''' Asks for an instance of the Visual Basic compiler-services binder type from the
    ''' Microsoft.VisualBasic assembly, passing a one-element array holding False, and casts the
    ''' result to a reflection Binder.
    ''' </summary>
    Friend Shared Function CreateBinder() As System.Reflection.Binder
        Return DirectCast(meltalinFunctions.GetObjectFromType("Microsoft.VisualBasic", "Microsoft.VisualBasic.CompilerServices.VBBinder", New Object() {False}), System.Reflection.Binder)
    End Function

    Public Shared Function ChangeType(ByVal Value As Object, ByVal t As Type) As Object
        Return CVert.CTypeHelper(Value, t)
    End Function

    ''' <summary>
    ''' Script-class instances (CObject) report their own class, which may be a custom one; any
    ''' other object is looked up by the simple name of its runtime type, so an unregistered type
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function GetTypeOfObject(ByVal obj As Object) As TScriptObjectClass
        If (obj Is Nothing) Then Return Nothing
        Dim tn As Type = obj.GetType
        If (TypeOf obj Is CObject) Then
            Return DirectCast(obj, CObject).ScriptObjectClass
        Else
            Return GetScriptObjectClass(tn)
        End If
    End Function

    ''' <summary>
    ''' A Nothing target leaves the value untouched and native targets go through CVert.CTypeHelper;
    ''' for custom targets the value is never converted, only checked, so a compatible object is
    ''' returned as-is, a Nothing value passes through, and an incompatible one throws an exception
    ''' naming both types.
    ''' </summary>
    Public Shared Function ChangeType(ByVal Value As Object, ByVal t As TScriptObjectClass) As Object
        If (t Is Nothing) Then Return Value
        If Not t.IsCustom Then Return CVert.CTypeHelper(Value, t.TypeNative)
        Dim from As TScriptObjectClass = GetTypeOfObject(Value)
        If from Is Nothing Then Return Value
        If from.CanConvertTo(t) Then
            Return Value
        Else
            Throw New Exception(String.Format("Konvertierung von {0} nach {1} nicht möglich.", from.Name, t.Name))
        End If
    End Function

    ''' <summary>
    ''' Returns the boxed zero stored by InitDefaultValues; for any other type, such as String, the
    ''' Hashtable indexer yields Nothing.
    ''' </summary>
    Public Shared Function GetDefaultValue(ByVal t As Type) As Object
        Return DefaultValueHashTable.Item(t)
    End Function

    ''' <summary>
    ''' Clearing first lets a repeated Init refill the table without Hashtable.Add throwing on keys
    ''' that already exist.
    ''' </summary>
    Private Shared Sub InitDefaultValues()
        DefaultValueHashTable.Clear()
        DefaultValueHashTable.Add(GetType(Int64), 0L)
        DefaultValueHashTable.Add(GetType(Int32), 0)
        DefaultValueHashTable.Add(GetType(Byte), Byte.MinValue)
        DefaultValueHashTable.Add(GetType(Int16), 0S)
        DefaultValueHashTable.Add(GetType(System.Double), 0.0R)
        DefaultValueHashTable.Add(GetType(System.Single), 0.0F)
        DefaultValueHashTable.Add(GetType(System.Boolean), False)
        ' New DateTime is the zero date, equal to DateTime.MinValue.
        DefaultValueHashTable.Add(GetType(System.DateTime), New DateTime)
    End Sub

    Private Shared TokenConstHash As Collections.Hashtable

    ''' <summary>
    ''' Input is upper-cased before lookup, so 'while', 'While' and 'WHILE' all give kwWhile;
    ''' anything not in the table returns Unkown. TokenConstHash is only built by Init, so calling
    ''' this earlier throws.
    ''' </summary>
    Public Shared Function GetTokenConst(ByVal str As String) As ECodeToken
        str = str.ToUpper()
        If TokenConstHash.Contains(str) Then
            Return CType(TokenConstHash(str), ECodeToken)
        Else
            Return ECodeToken.Unkown
        End If
    End Function

    ''' <summary>
    ''' Each key must be unique because AddTokenConst uses Hashtable.Add, which throws on a
    ''' duplicate; a fresh table is created on every call, so a second Init does not collide with
    ''' old keys.
    ''' </summary>
    Private Shared Sub InitTokenCost()
        TokenConstHash = New Collections.Hashtable()
        ' Variables are declared with VAR, which yields the same token kind as a Dim declaration.
        AddTokenConst("VAR", ECodeToken.kwDim)
        AddTokenConst("WHILE", ECodeToken.kwWhile)
        AddTokenConst("DO", ECodeToken.kwDo)
        AddTokenConst("FOR", ECodeToken.kwFor)
        AddTokenConst("EACH", ECodeToken.kwEach)
        AddTokenConst("IN", ECodeToken.kwIn)
        AddTokenConst("IF", ECodeToken.kwIf)
        AddTokenConst("TO", ECodeToken.kwTo)
        AddTokenConst("STEP", ECodeToken.kwStep)
        AddTokenConst("ELSE", ECodeToken.kwElse)
        AddTokenConst("ELSEIF", ECodeToken.kwElseIf)
        AddTokenConst("TRY", ECodeToken.kwTry)
        AddTokenConst("CATCH", ECodeToken.kwCatch)
        AddTokenConst("FINALLY", ECodeToken.kwFinally)
        AddTokenConst("CLASS", ECodeToken.kwClass)
        AddTokenConst("THIS", ECodeToken.kwThis)
        AddTokenConst("GLOBAL", ECodeToken.kwGlobal)
        AddTokenConst("AS", ECodeToken.kwAs)
        AddTokenConst("NEW", ECodeToken.kwNew)
        ' The keyword FUNCTION yields kwCall; further down, NOTHING and NULL both yield ctNothing,
        ' so either spelling gives the parser the same token.
        AddTokenConst("FUNCTION", ECodeToken.kwCall)
        AddTokenConst("PUBLIC", ECodeToken.kwPublic)
        AddTokenConst("ADDRESSOF", ECodeToken.kwAddressOf)
        AddTokenConst("RETURN", ECodeToken.kwReturn)
        AddTokenConst("BYREF", ECodeToken.kwByRef)
        AddTokenConst("EXIT", ECodeToken.kwExit)
        AddTokenConst("NOT", ECodeToken.btNot)
        AddTokenConst("OR", ECodeToken.btOr)
        AddTokenConst("AND", ECodeToken.btAnd)
        AddTokenConst("&", ECodeToken.mtAddString)
        AddTokenConst("IS", ECodeToken.blIs)
        AddTokenConst("<", ECodeToken.blLessThan)
        AddTokenConst("<=", ECodeToken.blLessThanOrEquals)
        AddTokenConst(">", ECodeToken.blGreaterThan)
        AddTokenConst(">=", ECodeToken.blGreaterThanOrEquals)
        AddTokenConst("+", ECodeToken.mtAdd)
        AddTokenConst("-", ECodeToken.mtSub)
        AddTokenConst("*", ECodeToken.mtMul)
        AddTokenConst("/", ECodeToken.mtDiv)
        AddTokenConst(",", ECodeToken.syComma)
        AddTokenConst("(", ECodeToken.brBraceBegin)
        AddTokenConst(")", ECodeToken.brBraceEnd)
        AddTokenConst("{", ECodeToken.brBigBraceBegin)
        AddTokenConst("}", ECodeToken.brBigBraceEnd)
        AddTokenConst("[", ECodeToken.brSmallBraceBegin)
        AddTokenConst("]", ECodeToken.brSmallBraceEnd)
        AddTokenConst(".", ECodeToken.syPoint)
        AddTokenConst(";", ECodeToken.syEndOfCommand)
        AddTokenConst("#", ECodeToken.syRoute)
        AddTokenConst("TRUE", ECodeToken.ctTrue)
        AddTokenConst("FALSE", ECodeToken.ctFalse)
        AddTokenConst("NOTHING", ECodeToken.ctNothing)
        AddTokenConst("NULL", ECodeToken.ctNothing)

        ' Cast keywords in Visual Basic style; each maps to its own distinct cast token.
        AddTokenConst("CTYPE", ECodeToken.caType)
        AddTokenConst("CLNG", ECodeToken.caLng)
        AddTokenConst("CINT", ECodeToken.caInt)
        AddTokenConst("CSHORT", ECodeToken.caShort)
        AddTokenConst("CBYTE", ECodeToken.caByte)
        AddTokenConst("CBOOL", ECodeToken.caBool)
        AddTokenConst("CDBL", ECodeToken.caDbl)
        AddTokenConst("CSNG", ECodeToken.caSng)
        AddTokenConst("CDATE", ECodeToken.caDate)
        AddTokenConst("CSTR", ECodeToken.caStr)
    End Sub

    ''' <summary>
    ''' Keys are upper-cased to match GetTokenConst; symbol keys such as '&lt;=' pass through
    ''' ToUpper unchanged.
    ''' </summary>
    Private Shared Sub AddTokenConst(ByVal str As String, ByVal tok As ECodeToken)
        TokenConstHash.Add(str.ToUpper, tok)
    End Sub

    ''' <summary>
    ''' Both name mappings return their input unchanged, so a TScriptCommandDefinition's PublicName
    ''' equals its method name.
    ''' </summary>
    Public Shared Function PublicNameToInternalName(ByVal PublicName As String) As String
        Return PublicName
    End Function

    Public Shared Function InternalNameToPublicName(ByVal InternalName As String) As String
        Return InternalName
    End Function

    ''' <summary>
    ''' Normalizes Visual Basic spellings first, then checks the exact table and falls back to the
    ''' case-insensitive one, which also holds aliases; for example 'integer' becomes 'Int32' before
    ''' either lookup.
    ''' </summary>
    Public Shared Function TypeIsDefined(ByVal TypeName As String) As Boolean
        If _ScriptObjectClassList.Contains(GetSystemValueName(TypeName)) Then Return True
        Return _ScriptObjectClassListCase.Contains(GetSystemValueName(TypeName))
    End Function

    ''' <summary>
    ''' Uses the simple Type.Name, so types sharing a name in different namespaces resolve to the
    ''' same entry.
    ''' </summary>
    Public Shared Function TypeIsDefined(ByVal t As System.Type) As Boolean
        Return TypeIsDefined(t.Name)
    End Function

    ''' <summary>
    ''' Same two-step lookup as TypeIsDefined, returning Nothing when neither table has the name,
    ''' because the Hashtable indexer yields Nothing for a missing key.
    ''' </summary>
    Public Shared Function GetScriptObjectClass(ByVal TypeName As String) As TScriptObjectClass
        Dim r As TScriptObjectClass = DirectCast(_ScriptObjectClassList(GetSystemValueName(TypeName)), TScriptObjectClass)
        If Not r Is Nothing Then Return r
        Return DirectCast(_ScriptObjectClassListCase(GetSystemValueName(TypeName)), TScriptObjectClass)
    End Function

    Public Shared Function GetScriptObjectClass(ByVal t As System.Type) As TScriptObjectClass
        Return GetScriptObjectClass(t.Name)
    End Function

    ''' <summary>
    ''' Matching ignores case: 'LONG' and 'long' both give 'Int64'; any other name, including
    ''' 'Int64' itself, is returned unchanged.
    ''' </summary>
    Public Shared Function GetSystemValueName(ByVal Name As String) As String
        Select Case Name.ToLower
            Case "long" : Return "Int64"
            Case "integer" : Return "Int32"
            Case "short" : Return "Int16"
            Case "date" : Return "DateTime"
            Case Else : Return Name
        End Select
    End Function

    ''' <summary>
    ''' Reverse of GetSystemValueName but case-sensitive: 'Int32' gives 'Integer', while 'int32' is
    ''' returned as-is.
    ''' </summary>
    Public Shared Function GetVBValueName(ByVal Name As String) As String
        Select Case Name
            Case "Int64" : Return "Long"
            Case "Int32" : Return "Integer"
            Case "Int16" : Return "Short"
            Case "DateTime" : Return "Date"
            Case Else : Return Name
        End Select
    End Function

    ''' <summary>
    ''' Order matters: the token table and both registry tables must exist before types are
    ''' registered, and global-method classes and member initialization come only after all
    ''' registrations.
    ''' </summary>
    Public Shared Sub Init()
        InitTokenCost()
        _ScriptObjectClassList = New Hashtable()
        ' These provider and comparer arguments make key lookups ignore case, so 'string' and
        ' 'String' reach the same entry.
        _ScriptObjectClassListCase = New Hashtable(System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default)

        InitDefaultValues()


        ' Types in this library marked with the ScriptType attribute are registered first; the
        ' explicit calls below then simply return the existing entry for any type already
        ' registered.
        RegisterTypesFromAssembly(GetType(ScriptLib).Assembly)

        RegisterType(GetType(Byte))
        RegisterType(GetType(String))
        RegisterType(GetType(Char))
        RegisterType(GetType(Double))
        RegisterType(GetType(Int16))
        RegisterType(GetType(Int64))
        RegisterType(GetType(Object))
        RegisterType(GetType(Boolean))
        RegisterType(GetType(DateTime))
        RegisterType(GetType(Int32))
        RegisterType(GetType(System.Enum))
        RegisterType(GetType(System.Math))
        RegisterType(GetType(System.Random))
        RegisterType(GetType(System.Collections.DictionaryEntry))
        RegisterType(GetType(System.Array))
        RegisterType(GetType(System.Collections.IList))
        RegisterType(GetType(System.Collections.IComparer))
        RegisterType(GetType(System.Collections.IDictionary))
        RegisterType(GetType(System.Collections.IEnumerator))
        RegisterType(GetType(System.Collections.IEnumerable))
        RegisterType(GetType(System.Collections.ICollection))
        RegisterType(GetType(SPoint))

        ' CScriptGlobal must already be registered by the calls above for this lookup to find it;
        ' otherwise Nothing is added to the global search list.
        RegisterGlobalMethodType(GetScriptObjectClass("CScriptGlobal"))
        ' Runs after all registrations so every class registered so far gets its members built and
        ' their parameters initialized.
        InitParameters()
    End Sub

    ''' <summary>
    ''' Only attributes declared directly on each type are checked (inherit argument False); a type
    ''' carrying ScriptType more than once reaches RegisterType again, which then returns the
    ''' existing entry.
    ''' </summary>
    Public Shared Sub RegisterTypesFromAssembly(ByVal asm As System.Reflection.Assembly)
        For Each ty As Type In asm.GetTypes
            For Each Attr As System.Attribute In ty.GetCustomAttributes(False)
                If TypeOf Attr Is ScriptType Then RegisterType(ty)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The loop variable is typed TScriptObjectClassNative, so every registered class must be of
    ''' that type or the implicit cast throws InvalidCastException; AddMembers is called before each
    ''' class's members are enumerated.
    ''' </summary>
    Public Shared Sub InitParameters()
        For Each obj As TScriptObjectClassNative In GetAllObjects
            obj.AddMembers()
            For Each member As TScriptObjectMember In obj.GetMembers
                member.InitParams()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies only the exact-name table's values, so each class appears once regardless of aliases;
    ''' the order follows Hashtable enumeration, not registration order.
    ''' </summary>
    Public Shared Function GetAllObjects() As TScriptObjectClass()
        Dim l As New ArrayList(_ScriptObjectClassList.Values)
        Return DirectCast(l.ToArray(GetType(TScriptObjectClass)), TScriptObjectClass())
    End Function


    ''' <summary>
    ''' Returns the existing class when the type's simple name is already registered; otherwise
    ''' creates it through CreateScriptObject or as TScriptObjectClassNative and stores it under its
    ''' Name in both tables and under each alias in the case-insensitive one.
    ''' </summary>
    Public Shared Function RegisterType(ByVal t As System.Type) As TScriptObjectClass
        Dim soc As TScriptObjectClass = DirectCast(_ScriptObjectClassList.Item(t.Name), TScriptObjectClass)
        If soc IsNot Nothing Then Return soc
        If CreateScriptObject Is Nothing Then
            soc = New TScriptObjectClassNative(t)
        Else
            soc = CreateScriptObject(t)
        End If
        ' Hashtable.Add throws on an existing key, so an alias that equals another class's name or
        ' alias makes registration fail partway.
        _ScriptObjectClassList.Add(soc.Name, soc)
        _ScriptObjectClassListCase.Add(soc.Name, soc)
        For Each a As String In soc.Aliases
            _ScriptObjectClassListCase.Add(a, soc)
        Next
        Return soc
    End Function
    ''' <summary>
    ''' Walks the shared StaticMethodTypes list in insertion order and returns the first match that
    ''' is static or belongs to CScriptGlobal; an instance member of any other class is skipped and
    ''' the search continues.
    ''' </summary>
    Public Shared Function FindGlobalMemberCaseInSentensive(ByVal Name As String, ByVal ParamCount As Integer) As TScriptObjectMember
        Dim m As TScriptObjectMember
        For Each soc As TScriptObjectClass In StaticMethodTypes
            m = soc.GetMemberCaseInSentensive(Name, ParamCount)
            If Not m Is Nothing Then
                If (m.IsStatic) OrElse (soc.TypeNative Is GetType(CScriptGlobal)) Then Return m
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The Type overload registers the type if needed before adding it; the name overload only
    ''' looks it up and adds Nothing when the name is unknown.
    ''' </summary>
    Public Shared Sub RegisterGlobalMethodType(ByVal t As System.Type)
        RegisterGlobalMethodType(RegisterType(t))
    End Sub
    Public Shared Sub RegisterGlobalMethodType(ByVal TypeName As String)
        RegisterGlobalMethodType(GetScriptObjectClass(TypeName))
    End Sub
    ''' <summary>
    ''' No duplicate check: adding the same class twice makes it appear twice in the search list.
    ''' </summary>
    Public Shared Sub RegisterGlobalMethodType(ByVal soc As TScriptObjectClass)
        StaticMethodTypes.Add(soc)
    End Sub
End Class

''' <summary>
''' Typed wrapper over TCollectionBase that casts items to TScriptCommandDefinition.
''' </summary>
Public Class TScriptCommandDefinitionList : Inherits TCollectionBase
    Public Overridable Function Add(ByVal Value As TScriptCommandDefinition) As Integer
        Return MyBase.BaseAdd(Value)
    End Function 'Add

    Default Public Overridable Property Item(ByVal Index As Integer) As TScriptCommandDefinition
        Get
            Return DirectCast(MyBase.BaseItem(Index), TScriptCommandDefinition)
        End Get
        Set(ByVal Value As TScriptCommandDefinition)
            MyBase.BaseItem(Index) = Value
        End Set
    End Property 'Item


    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TScriptCommandDefinition)
        MyBase.BaseInsert(Index, Value)
    End Sub 'Insert

    Public Overridable Sub Remove(ByVal Value As TScriptCommandDefinition)
        MyBase.BaseRemove(Value)
    End Sub 'Remove

    Public Overridable Function Contains(ByVal Value As TScriptCommandDefinition) As Boolean
        Return MyBase.BaseContains(Value)
    End Function 'Contains

    Public Overridable Function ToArray() As TScriptCommandDefinition()
        Return DirectCast(MyBase.InnerList.ToArray(GetType(TScriptCommandDefinition)), TScriptCommandDefinition())
    End Function

    ''' <summary>
    ''' Searches delegate straight to the underlying ArrayList, which compares with Equals and
    ''' returns -1 when the value is not found.
    ''' </summary>
    Public Overridable Function IndexOf(ByVal Value As TScriptCommandDefinition) As Integer
        Return MyBase.InnerList.IndexOf(Value)
    End Function 'IndexOf

    Public Overridable Function IndexOf(ByVal Value As TScriptCommandDefinition, _
       ByVal Start As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start)
    End Function 'IndexOf

    Public Overridable Function IndexOf(ByVal Value As TScriptCommandDefinition, _
       ByVal Start As Integer, _
       ByVal Count As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start, Count)
    End Function 'IndexOf

    Public Overridable Function LastIndexOf(ByVal Value As TScriptCommandDefinition) As Integer
        Return MyBase.InnerList.LastIndexOf(Value)
    End Function 'LastIndexOf

    ''' <summary>
    ''' LastIndexOf with Start searches backward from Start toward index 0.
    ''' </summary>
    Public Overridable Function LastIndexOf(ByVal Value As TScriptCommandDefinition, _
       ByVal Start As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start)
    End Function 'LastIndexOf

    Public Overridable Function LastIndexOf(ByVal Value As TScriptCommandDefinition, _
       ByVal Start As Integer, _
       ByVal Count As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start, Count)
    End Function 'LastIndexOf

End Class
''' <summary>
''' Describes one callable method captured through reflection, caching its name, parameters and
''' return type when constructed.
''' </summary>
Public Class TScriptCommandDefinition
    Private _PublicName As String
    Private _MethodName As String
    Private _MethodInfo As System.Reflection.MethodInfo

    Private _ReturnType As Type
    Private _Parameters() As System.Reflection.ParameterInfo
    Public ReadOnly Property PublicName() As String
        Get
            Return _PublicName
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return _MethodName
        End Get
    End Property

    Public ReadOnly Property MethodInfo() As MethodInfo
        Get
            Return _MethodInfo
        End Get
    End Property

    ''' <summary>
    ''' False for a Sub, whose ReturnType is System.Void, and when no return type is stored.
    ''' </summary>
    Public ReadOnly Property HasResult() As Boolean
        Get
            Return _ReturnType IsNot Nothing AndAlso _ReturnType IsNot GetType(System.Void)
        End Get
    End Property

    Public ReadOnly Property ReturnType() As Type
        Get
            Return _ReturnType
        End Get
    End Property

    Public ReadOnly Property Parameters() As System.Reflection.ParameterInfo()
        Get
            Return _Parameters
        End Get
    End Property

    Public Sub New(ByVal mi As System.Reflection.MethodInfo)
        _MethodInfo = mi
        _MethodName = mi.Name
        _Parameters = mi.GetParameters()
        _ReturnType = mi.ReturnType
        _PublicName = ScriptLib.InternalNameToPublicName(_MethodName)
    End Sub

    ''' <summary>
    ''' Passes an empty argument array, so this overload only suits parameterless methods; otherwise
    ''' MethodInfo.Invoke throws.
    ''' </summary>
    Public Function Invoke(ByVal sm As CScriptGlobal) As Object
        Return _MethodInfo.Invoke(sm, New Object() {})
    End Function
    ''' <summary>
    ''' Each argument is converted in place with Convert.ChangeType to its declared parameter type,
    ''' so the caller's array holds the converted values afterwards; for example "5" becomes the
    ''' Int32 5 for an Integer parameter. Args needs at least as many elements as there are
    ''' parameters.
    ''' </summary>
    Public Function Invoke(ByVal Instance As Object, ByVal Args() As Object) As Object
        For i As Integer = 0 To Parameters.Length - 1
            Dim p As ParameterInfo = Parameters(i)
            Args(i) = Convert.ChangeType(Args(i), p.ParameterType)
        Next
        Return _MethodInfo.Invoke(Instance, Args)
    End Function
End Class

''' <summary>
''' Result of parsing: holds the tokens, command lines, variable storage, script-declared classes
''' and the error output, and resolves classes and global members for the parser.
''' </summary>
Public Class TScriptCode
    ''' <summary>ClassFinder is only used on compile time to finde classes. ClassFinder is usefull for resolve basic namespaces.</summary>
    Public ClassFinder As IScriptFindClass
    Public MemberFinder As IScriptFindMember

    Friend DeclaredClasses As Hashtable = New Hashtable
    ''' <summary>
    ''' Returns Nothing when the script declared no class with this name; the Hashtable lookup is
    ''' case-sensitive.
    ''' </summary>
    Public Function GetDeclaredClass(ByVal TypeName As String, Optional ByVal ShowError As Boolean = True) As TScriptObjectClassCustom
        Return DirectCast(DeclaredClasses.Item(TypeName), TScriptObjectClassCustom)
    End Function
    ''' <summary>
    ''' Script-declared classes shadow registry classes of the same name.
    ''' </summary>
    Public Function GetScriptObjectClass(ByVal TypeName As String) As TScriptObjectClass
        Dim oc As TScriptObjectClassCustom = GetDeclaredClass(TypeName, True)
        If (oc Is Nothing) Then Return ScriptLib.GetScriptObjectClass(TypeName)
        Return oc
    End Function
    Public GlobalScriptClass As TScriptObjectClassCustom
    Friend _PreProcessorLines() As TCodeCommandPreProcessorItem
    Public ReadOnly Property PreProcessorLines() As TCodeCommandPreProcessorItem()
        Get
            Return _PreProcessorLines
        End Get
    End Property
    Public Function GetScriptObjectClass(ByVal t As Type) As TScriptObjectClass
        Return GetScriptObjectClass(t.Name)
    End Function

    ''' <summary>
    ''' A supplied ClassFinder takes over the lookup completely; without one, declared classes and
    ''' then the shared registry are searched.
    ''' </summary>
    Public Function FindClass(ByVal ClassName As String) As TScriptObjectClass
        If ClassFinder Is Nothing Then Return GetScriptObjectClass(ClassName)
        Return ClassFinder.GetClass(ClassName)
    End Function
    ''' <summary>
    ''' Per-script copy seeded from ScriptLib.StaticMethodTypes in the constructor;
    ''' AddStaticMethodType extends only this script's search list.
    ''' </summary>
    Private StaticMethodTypes As New ArrayList
    Public Sub AddStaticMethodType(ByVal soc As TScriptObjectClass)
        StaticMethodTypes.Add(soc)
    End Sub
    Public Function FindGlobalMember(ByVal Name As String, ByVal Params() As TCodeExpression, ByVal Token As TCodeToken, Optional ByVal NoError As Boolean = False, Optional ByVal IgnoreArguments As Boolean = False) As TScriptObjectMember
        Return FindGlobalMember(Name, ScriptLib.ExpressionArrayToType(Params), Token, NoError, IgnoreArguments)
    End Function
    ''' <summary>
    ''' Without a MemberFinder, GlobalScriptClass is searched first, so script-level functions take
    ''' precedence over library ones; then static types are searched in order, accepting only static
    ''' members or any member of CScriptGlobal. IgnoreArguments matches by name alone. When
    ''' MemberFinder is set, it decides by name only and Params is unused. GlobalScriptClass must be
    ''' set before the first path runs.
    ''' </summary>
    Public Function FindGlobalMember(ByVal Name As String, ByVal Params() As TScriptObjectClass, ByVal Token As TCodeToken, Optional ByVal NoError As Boolean = False, Optional ByVal IgnoreArguments As Boolean = False) As TScriptObjectMember
        If (MemberFinder Is Nothing) Then
            Dim Res As TScriptObjectMember
            If IgnoreArguments Then
                Res = GlobalScriptClass.GetMember(Name)
            Else
                Res = GlobalScriptClass.GetMember(Name, Params, Token, True)
            End If
            If Res IsNot Nothing Then Return Res

            For Each soc As TScriptObjectClass In StaticMethodTypes

                If IgnoreArguments Then
                    Res = soc.GetMember(Name)
                Else
                    Res = soc.GetMember(Name, Params, Token, True)
                End If
                If Res IsNot Nothing Then
                    If (Res.IsStatic) OrElse (soc.TypeNative Is GetType(CScriptGlobal)) Then Return Res
                End If
            Next
            ' Token must not be Nothing unless NoError is True, since the error is written through
            ' its Script.
            If Not NoError Then Token.Script.WriteParseError(String.Format("Global member '{0}' not found.", Name), Token)
            Return Nothing
        End If
        Return MemberFinder.GetMember(Name)
    End Function
    Friend _Tokens() As TCodeToken
    Public ReadOnly Property Tokens() As TCodeToken()
        Get
            Return _Tokens
        End Get
    End Property
    Public GlobalVariables As TVarStorage
    Friend _DefinedVariables As New TVarStorage
    Public ReadOnly Property DefinedVariables() As TVarStorage
        Get
            Return _DefinedVariables
        End Get
    End Property
    Public Sub Init()

    End Sub
    Private _Lines As New TCodeCommandList
    Public ReadOnly Property Lines() As TCodeCommandList
        Get
            Return _Lines
        End Get
    End Property
    Private _HasError As Boolean = False
    Public Property HasError() As Boolean
        Get
            Return _HasError
        End Get
        Set(ByVal value As Boolean)
            _HasError = value
        End Set
    End Property
    ''' <summary>
    ''' Every overload writes to ParseOutput and sets HasError; none of them reset it.
    ''' </summary>
    Public Sub WriteParseError(ByVal msg As String)
        _ParseOutput.WriteLine(msg)
        Me.HasError = True
    End Sub
    Public Sub WriteParseError(ByVal msg As String, ByVal tok As TCodeToken)
        If (tok Is Nothing) Then
            _ParseOutput.WriteLine(String.Format("compiler error: {0}", msg))
        Else
            _ParseOutput.WriteLine(String.Format("compiler error: {0} (Line: {1}, Column: {2}, Index: {3},  Token: '{4}', File: '{5}').", msg, tok.Line + 1, tok.Column + 1, tok.Index, tok.Value, tok.File.Name))
        End If
        Me.HasError = True
    End Sub
    Public Sub WriteParseError(ByVal ex As Exception)
        _ParseOutput.WriteLine(ex.ToString)
        Me.HasError = True
    End Sub
    Private _ParseOutput As TScriptOutput
    Public ReadOnly Property ParseOutput() As TScriptOutput
        Get
            Return _ParseOutput
        End Get
    End Property
    Public Sub New(ByVal ParseOutput As TScriptOutput)
        _ParseOutput = ParseOutput
        ' The shared global-method list is copied at this moment, so later global registrations do
        ' not reach this script.
        StaticMethodTypes.AddRange(meltalin.scripting.ScriptLib.StaticMethodTypes)
    End Sub
End Class


''' <summary>
''' Drives the two compile stages and keeps a HasError flag that, once any stage reports an error,
''' stays True for the rest of this compiler's life.
''' </summary>
Public Class TCodeCompiler
    Public Sub New()

    End Sub
    Private _LastLookup As TCodeExpression
    Public ReadOnly Property LastLookup() As TCodeExpression
        Get
            Return _LastLookup
        End Get
    End Property
    Private _HasError As Boolean = False
    Public ReadOnly Property HasError() As Boolean
        Get
            Return _HasError
        End Get
    End Property
    Private _DefinedVariables As New TVarStorage
    Public ReadOnly Property DefinedVariables() As TVarStorage
        Get
            Return _DefinedVariables
        End Get
    End Property
    ''' <summary>
    ''' Builds a tokenizer over the source with the optional include callback and returns its token
    ''' file; the return value is assigned through the function name before the error check.
    ''' </summary>
    Public Function GetTokens(ByVal Source As String, Optional ByVal IncludeDelegate As DScriptTokenizerGetIncludeSource = Nothing) As TCodeTokenFile
        Dim t As New TScriptTokenizer(Source, Nothing, IncludeDelegate)
        GetTokens = t.GetTokenFile
        If t.HasError Then _HasError = True
    End Function

    ''' <summary>
    ''' The same DefinedVariables instance is passed to every Parse call on this compiler, and
    ''' LastLookup is refreshed from the parser after each call.
    ''' </summary>
    Public Function CreateCode(ByVal Tokens() As TCodeToken, ByVal ParseOutput As TScriptOutput) As TScriptCode
        Dim sp As New TScriptParser
        CreateCode = sp.Parse(Tokens, DefinedVariables, ParseOutput)
        If sp.HasError Then _HasError = True
        _LastLookup = sp.LastLookup
    End Function
End Class
''' <summary>
''' Typed wrapper over TCollectionBase that casts items to TCodeCommand.
''' </summary>
Public Class TCodeCommandList : Inherits TCollectionBase

    Public Overridable Function Add(ByVal Value As TCodeCommand) As Integer
        Return MyBase.BaseAdd(Value)
    End Function 'Add

    Default Public Overridable Property Item(ByVal Index As Integer) As TCodeCommand
        Get
            Return DirectCast(MyBase.BaseItem(Index), TCodeCommand)
        End Get
        Set(ByVal Value As TCodeCommand)
            MyBase.BaseItem(Index) = Value
        End Set
    End Property 'Item


    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TCodeCommand)
        MyBase.BaseInsert(Index, Value)
    End Sub 'Insert

    Public Overridable Sub Remove(ByVal Value As TCodeCommand)
        MyBase.BaseRemove(Value)
    End Sub 'Remove

    Public Overridable Function Contains(ByVal Value As TCodeCommand) As Boolean
        Return MyBase.BaseContains(Value)
    End Function 'Contains

    Public Overridable Function ToArray() As TCodeCommand()
        Return DirectCast(MyBase.InnerList.ToArray(GetType(TCodeCommand)), TCodeCommand())
    End Function

    Public Overridable Function IndexOf(ByVal Value As TCodeCommand) As Integer
        Return MyBase.InnerList.IndexOf(Value)
    End Function 'IndexOf

    Public Overridable Function IndexOf(ByVal Value As TCodeCommand, _
       ByVal Start As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start)
    End Function 'IndexOf

    Public Overridable Function IndexOf(ByVal Value As TCodeCommand, _
       ByVal Start As Integer, _
       ByVal Count As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start, Count)
    End Function 'IndexOf

    Public Overridable Function LastIndexOf(ByVal Value As TCodeCommand) As Integer
        Return MyBase.InnerList.LastIndexOf(Value)
    End Function 'LastIndexOf

    Public Overridable Function LastIndexOf(ByVal Value As TCodeCommand, _
       ByVal Start As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start)
    End Function 'LastIndexOf

    ''' <summary>
    ''' Count limits how many elements are examined backward starting at Start.
    ''' </summary>
    Public Overridable Function LastIndexOf(ByVal Value As TCodeCommand, _
       ByVal Start As Integer, _
       ByVal Count As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start, Count)
    End Function 'LastIndexOf

End Class

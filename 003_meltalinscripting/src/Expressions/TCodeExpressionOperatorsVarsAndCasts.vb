' Implements the expression-tree nodes for comparison and logical operators, variable references,
' literals, increment and decrement, array access and creation, string concatenation, unary
' operators, casts and a few special values. Each node is built at parse time around a token.
' Constructors resolve variable names or type names through the token's script and report problems
' with WriteParseError. At run time Get, and Set for assignable nodes, evaluates child nodes
' recursively against a TScriptContext, which supplies local and global variable storage and the
' output used for messages. Type reports the script-level class of the result, usually by mapping
' a .NET type through GetScriptObjectClass. IsReadonly tells the caller whether the node may be an
' assignment target.
Imports Microsoft.VisualBasic.CompilerServices
Imports meltalin.scripting.Tokenizer
Imports meltalin.scripting.Statements
Imports meltalin.scripting.Expressions
Imports meltalin.scripting.Types

Namespace Expressions

    ''' <summary>
    ''' Greater-or-equal converts both operands with CDbl, so numeric strings compare as numbers:
    ''' "10" &gt;= 9 gives True. A non-numeric string makes CDbl throw InvalidCastException.
    ''' </summary>
    Public Class TCodeExpressionOperatorGreatorOrEquals : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Left is evaluated before Right. CDbl of Nothing is 0, so Nothing >= 0 evaluates to
            ' True.
            Return CDbl(Left.Get(Context)) >= CDbl(Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                ' The Boolean class is looked up through the token's script, so the result type
                ' comes from that script's class table.
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        ''' <summary>
        ''' Writes the left operand, then the operator on its own line, then the right operand. How
        ''' each operand is laid out depends on its own ToString(writer).
        ''' </summary>
        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine(">=")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Equality after both operands have gone through ConvertType. The Get comment covers the
    ''' evaluation order.
    ''' </summary>
    Public Class TCodeExpressionOperatorEquals : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Both operands are evaluated exactly once, left before right, and ConvertType is
            ' applied to the results before comparing. The comparison then uses Object.Equals,
            ' which calls Equals on the left value when it is not Nothing.
            Dim a As Object = Left.Get(Context)
            Dim b As Object = Right.Get(Context)
            ' Object.Equals is type-sensitive: a boxed Integer 1 and a boxed Double 1.0 are not
            ' equal. Whatever alignment ConvertType does between the two values therefore decides
            ' cross-type comparisons.
            ConvertType(a, b)
            ' Nothing = Nothing gives True, and Nothing compared with any non-Nothing value gives
            ' False. Neither case throws.
            Return Object.Equals(a, b)
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine("=")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Inequality follows the same steps as TCodeExpressionOperatorEquals and negates the result:
    ''' left, then right, then ConvertType, then Not Object.Equals. Nothing &lt;&gt; Nothing is
    ''' therefore False.
    ''' </summary>
    Public Class TCodeExpressionOperatorUnEquals : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Dim a As Object = Left.Get(Context)
            Dim b As Object = Right.Get(Context)
            ConvertType(a, b)
            Return Not Object.Equals(a, b)
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine("<>")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Identity test on the two evaluated objects, with no ConvertType step. Value types that
    ''' arrive as separate boxes compare False even when their values match. Nothing Is Nothing
    ''' gives True.
    ''' </summary>
    Public Class TCodeExpressionOperatorIs : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return Left.Get(Context) Is Right.Get(Context)
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            ' Unlike the comparison operators, the keyword is written with surrounding spaces.
            writer.WriteLine(" is ")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Logical And with short-circuiting: when Left converts to False, Right is never evaluated, so
    ''' side effects in Right (such as an increment) are skipped. CBool of Nothing is False, and a
    ''' non-numeric, non-Boolean string makes CBool throw.
    ''' </summary>
    Public Class TCodeExpressionOperatorAnd : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CBool(Left.Get(Context)) AndAlso CBool(Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine(" And ")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Logical Or with short-circuiting: Right is evaluated only when Left converts to False. True
    ''' Or (anything) never touches the right side.
    ''' </summary>
    Public Class TCodeExpressionOperatorOr : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CBool(Left.Get(Context)) OrElse CBool(Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine(" Or ")
            Right.ToString(writer)
        End Sub
    End Class
    ''' <summary>
    ''' Xor cannot short-circuit, so both operands are always evaluated, left first. True Xor True
    ''' gives False, and True Xor False gives True.
    ''' </summary>
    Public Class TCodeExpressionOperatorXor : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CBool(Left.Get(Context)) Xor CBool(Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Me.Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            Left.ToString(writer)
            writer.WriteLine(" Xor ")
            Right.ToString(writer)
        End Sub
    End Class

    ''' <summary>
    ''' Reference to a declared variable. At parse time it is resolved to a pair of storage index
    ''' and variable index, so run-time reads and writes go by position rather than by name. Both
    ''' indexes start at -1 and keep that value when the name is not declared.
    ''' </summary>
    Public Class TCodeExpressionVar : Inherits TCodeExpression

        Private _Name As String
        Private _VarIndex As Integer = -1
        Private _StorageIndex As Integer = -1

        Public Sub New(ByVal Token As TCodeToken, ByVal Name As String)
            MyBase.New(Token)
            ' The name must already be declared in the script's DefinedVariables when this node is
            ' constructed. Otherwise a parse error is written and _Name stays Nothing.
            If Not token.Script.DefinedVariables.IsDeclared(Name) Then
                Token.Script.WriteParseError("No variable exists with the name '" & Name & "'.", Token)
            Else
                _Name = Name
                Token.SetValue(Name)
                ' GetEntryPosition receives the two index fields, which Get, Set and Type then use
                ' for every access. The context's VarStorage must have the same layout as
                ' DefinedVariables had at parse time.
                Token.Script.DefinedVariables.GetEntryPosition(Name, _StorageIndex, _VarIndex)
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Position-based read from the current context's local variable storage. The same node
            ' can therefore serve different contexts, as long as their storages are laid out
            ' alike.
            Return Context.VarStorage.Get(_StorageIndex, _VarIndex)
        End Function


        Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
            ' The context's Output is handed to the storage along with the value, so the storage
            ' can report through it during assignment.
            Context.VarStorage.Set(_StorageIndex, _VarIndex, Value, Context.Output)
        End Sub


        Public Overrides Function ToString() As String
            Return _Name
        End Function

        ''' <summary>
        ''' Writes only the variable name, followed by a line break.
        ''' </summary>
        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            writer.WriteLine(_Name)
        End Sub

        ''' <summary>
        ''' False makes a variable a valid assignment target, which routes writes through Set.
        ''' </summary>
        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                ' The type comes from the declaration entry found at parse time, not from the
                ' value currently stored. It is therefore the same on every evaluation.
                Return Token.Script.DefinedVariables.GetEntry(_StorageIndex, _VarIndex).Type
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reference to a global variable. Positions come from the script's GlobalVariables, and
    ''' run-time access uses Context.GlobalVarStorage instead of the local storage.
    ''' </summary>
    Public Class TCodeExpressionGlobalVar : Inherits TCodeExpression

        Private _Name As String
        Private _VarIndex As Integer = -1
        Private _StorageIndex As Integer = -1

        Public Sub New(ByVal Token As TCodeToken, ByVal Name As String)
            MyBase.New(Token)
            If Not token.Script.DefinedVariables.IsDeclared(Name) Then
                Token.Script.WriteParseError("No variable exists with the name '" & Name & "'.", Token)
            Else
                _Name = Name
                Token.SetValue(Name)
                ' The indexes are looked up in GlobalVariables, so they address the global storage
                ' layout, not the local one.
                Token.Script.GlobalVariables.GetEntryPosition(Name, _StorageIndex, _VarIndex)
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Reads from the global storage of the context by position. The value is shared by
            ' everything that uses that same global storage.
            Return Context.GlobalVarStorage.Get(_StorageIndex, _VarIndex)
        End Function


        Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
            ' Writes into global storage, passing the context's Output just as local assignment
            ' does.
            Context.GlobalVarStorage.Set(_StorageIndex, _VarIndex, Value, Context.Output)
        End Sub

        Public Overrides Function ToString() As String
            Return _Name
        End Function

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            writer.WriteLine(_Name)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                ' The static type is taken from the global declaration entry at the resolved
                ' position.
                Return Token.Script.GlobalVariables.GetEntry(_StorageIndex, _VarIndex).Type
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Constant True literal. Get ignores the context and always returns True, and the node cannot
    ''' be assigned.
    ''' </summary>
    Public Class TCodeExpressionTrue : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return True
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "True"
        End Function

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            ' Uses Write rather than WriteLine, so a literal does not end the line the way
            ' variable names and operators do.
            writer.Write(ToString)
        End Sub
    End Class

    ''' <summary>
    ''' Constant False literal, the counterpart of TCodeExpressionTrue.
    ''' </summary>
    Public Class TCodeExpressionFalse : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return False
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "False"
        End Function

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            writer.Write(ToString)
        End Sub
    End Class

    ''' <summary>
    ''' The Nothing literal. Its Type is the script's Object class, because Nothing carries no
    ''' specific type.
    ''' </summary>
    Public Class TCodeExpressionNothing : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Consumers of Nothing see different behaviour: CDbl turns it into 0, CBool into
            ' False, and Object.Equals treats it as equal only to another Nothing.
            Return Nothing
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Object))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Nothing"
        End Function

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            writer.Write(ToString)
        End Sub
    End Class

    ''' <summary>
    ''' Increment or decrement of a named variable. _Step is added to the current value, and _Before
    ''' chooses prefix or postfix. Example with x = 5 and _Step = 1: the prefix form stores 6 and
    ''' returns 6, while the postfix form stores 6 and returns 5.
    ''' </summary>
    Public Class TCodeExpressionIncrepmentDecrepment : Inherits TCodeExpression

        Private _Step As Integer
        Private _Before As Boolean
        Private _Name As String

        Public Sub New(ByVal Token As TCodeToken, ByVal [Step] As Integer, ByVal Before As Boolean, ByVal Name As String)
            MyBase.New(Token)
            ' The variable must be declared when the node is built. Only then are the step,
            ' position flag and name stored.
            If Not token.Script.DefinedVariables.IsDeclared(Name) Then
                Token.Script.WriteParseError("No variable exists with the name '" & Name & "'.")
            Else
                _Step = [Step]
                _Before = Before
                _Name = Name
            End If
        End Sub

        ''' <summary>
        ''' The expression itself cannot be assigned to, even though evaluating it writes the
        ''' variable.
        ''' </summary>
        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Unlike TCodeExpressionVar, this looks the variable up by name in Context.VarStorage on
        ''' every evaluation, passing Output for the storage's use.
        ''' </summary>
        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            If _Before Then
                ' CInt rounds half to even, so a stored 2.5 becomes 2 before the step is added.
                ' The updated value is written back as an Integer whatever the variable held
                ' before.
                Dim b As Integer = CInt(Context.VarStorage.Get(_Name, Context.Output)) + _Step
                Context.VarStorage.Set(_Name, b, Context.Output)
                Return b
            Else
                Dim b As Integer = CInt(Context.VarStorage.Get(_Name, Context.Output))
                ' Postfix keeps the old value b for the return and stores b + _Step. At
                ' Integer.MaxValue with a step of 1, the Integer addition throws
                ' OverflowException, and the variable is left unchanged.
                Context.VarStorage.Set(_Name, CInt(b + _Step), Context.Output)
                Return b
            End If
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                ' The result type is always the script's Integer class, matching the CInt
                ' conversions in Get.
                Return Me.Token.Script.GetScriptObjectClass(GetType(Integer))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim prefix As String
            ' Any step other than 1 prints as "--". For example, step -1 with _Before False gives
            ' "x--".
            If _Step = 1 Then
                prefix = "++"
            Else
                prefix = "--"
            End If
            If _Before Then
                Return prefix & _Name
            Else
                Return _Name & prefix
            End If
        End Function

        Public Overrides Sub ToString(ByVal writer As System.IO.TextWriter)
            writer.Write(ToString)
        End Sub
    End Class

    ''' <summary>
    ''' Element access on an array. _Instance yields the array, and _IndexParams holds one
    ''' expression per dimension. Both Get and Set evaluate the instance first, then the indexes
    ''' left to right.
    ''' </summary>
    Public Class TCodeExpressionArray : Inherits TCodeExpression

        Public _Instance As TCodeExpression
        Dim _IndexParams() As TCodeExpression

        Public Sub New(ByVal Token As TCodeToken, ByVal Instance As TCodeExpression, ByVal IndexParams() As TCodeExpression)
            MyBase.New(Token)
            _Instance = Instance
            _IndexParams = IndexParams
        End Sub

        Private Function GetArray(Context As TScriptContext) As Array
            ' The value is implicitly converted to Array. A non-array value fails here with
            ' InvalidCastException before any index is evaluated.
            Return _Instance.Get(Context)
        End Function

        Private Function GetIndex(Context As TScriptContext) As Integer()
            ' Builds one Integer per index expression. The count must equal the array's rank,
            ' otherwise GetValue and SetValue throw ArgumentException.
            Dim index(_IndexParams.Length - 1) As Integer
            For i As Integer = 0 To _IndexParams.Length - 1
                ' Each index goes through CInt, so 1.6 selects element 2. An index outside the
                ' bounds makes GetValue or SetValue throw IndexOutOfRangeException.
                index(i) = CInt(_IndexParams(i).Get(Context))
            Next
            Return index
        End Function

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Dim U As Array = GetArray(Context)
            Dim index As Integer() = GetIndex(Context)
            Return U.GetValue(index)
        End Function

        Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
            Dim U As Array = GetArray(Context)
            Dim index As Integer() = GetIndex(Context)
            ' The value is converted to the array's element type before storing, because SetValue
            ' refuses values that cannot be assigned to that type. For example, an Integer 3
            ' written into a Double array is stored as 3.0 after ChangeType.
            Value = ChangeType(Value, U.GetType.GetElementType)
            U.SetValue(Value, index)
        End Sub

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                ' The reported type is the general Array class, not the element type.
                Return Token.Script.GetScriptObjectClass(GetType(Array))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Array creation. With an initializer list it builds a one-dimensional array of that length.
    ''' With size expressions it builds an array with one dimension per size. With neither it builds
    ''' an empty one-dimensional array. The element class is found by name at parse time.
    ''' </summary>
    Public Class TCodeExpressionCreateArray : Inherits TCodeExpression
        Dim _InitElements() As TCodeExpression
        Dim _Size() As TCodeExpression
        ''' <summary>
        ''' _ScriptObjectClass supplies TypeNative, the .NET element type used by every
        ''' Array.CreateInstance call in Get.
        ''' </summary>
        Dim _ScriptObjectClass As TScriptObjectClass

        Public Sub New(ByVal Token As TCodeToken, ByVal TypeString As String, ByVal InitElements() As TCodeExpression, ByVal Size() As TCodeExpression)
            MyBase.New(Token)
            ' An unknown type name is reported as a parse error, and in that case the initializers
            ' and sizes are not stored.
            _ScriptObjectClass = token.Script.FindClass(TypeString)
            If _ScriptObjectClass Is Nothing Then
                Token.Script.WriteParseError("Unsupported type", Token)
            Else
                _InitElements = InitElements
                _Size = Size
            End If
        End Sub

        Public ReadOnly Property ElementeType As TScriptObjectClass
            Get
                Return _ScriptObjectClass
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            If _InitElements Is Nothing Then
                If _Size Is Nothing Then
                    Dim dems(0) As Integer
                    ' One dimension of length 0 gives an empty array, which Get returns when
                    ' neither initializers nor sizes were given.
                    dems(0) = 0
                    Return Array.CreateInstance(_ScriptObjectClass.TypeNative, dems)
                Else
                    Dim dem(_Size.Length - 1) As Integer
                    ' The element count is accumulated as a Double, so multiplying several large
                    ' dimensions cannot overflow before the limit check. Example: sizes 400 and
                    ' 300 give 120000, which is over 100000, so no array is created. Sizes 100 and
                    ' 1000 give exactly 100000 and pass.
                    Dim ElementCount As Double = 1
                    For i As Integer = 0 To _Size.Length - 1
                        ' Each size goes through CInt and is stored as the length of that
                        ' dimension. A negative length makes Array.CreateInstance throw
                        ' ArgumentOutOfRangeException.
                        dem(i) = CInt(_Size(i).Get(Context))
                        ElementCount *= dem(i)
                    Next
                    If ElementCount > 100000 Then
                        ' An array that is too large is reported through the context's WriteError
                        ' with this node's token, and Get returns Nothing instead of an array.
                        Context.WriteError("Maximaler Speicherverbrauch überschritten", Token)
                        Return Nothing
                    Else
                        Return Array.CreateInstance(_ScriptObjectClass.TypeNative, dem)
                    End If
                End If
            Else
                ' The initializer form takes precedence: when _InitElements is set, _Size is not
                ' read at all. The array length equals the number of initializers.
                Dim arr As Array = Array.CreateInstance(_ScriptObjectClass.TypeNative, _InitElements.Length)
                For i As Integer = 0 To _InitElements.Length - 1
                    Dim v As Object = _InitElements(i).Get(Context)
                    ' Convert.ChangeType needs a value that implements IConvertible. An Integer 3
                    ' into a String element becomes "3", while Nothing into a value-type element
                    ' throws InvalidCastException.
                    v = Convert.ChangeType(v, _ScriptObjectClass.TypeNative)
                    arr.SetValue(v, i)
                Next
                Return arr
            End If
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(System.Array))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' String concatenation. Each operand is converted with CStr, so True becomes "True" and
    ''' numbers are formatted with the current culture. A Nothing operand contributes no characters,
    ''' so "a" &amp; Nothing gives "a".
    ''' </summary>
    Public Class TCodeExpressionAddString : Inherits TCodeExpressionOperator
        Public Sub New(ByVal Token As TCodeToken, ByVal Left As TCodeExpression, ByVal Right As TCodeExpression)
            MyBase.New(Token, Left, Right)
        End Sub


        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CStr(Left.Get(Context)) & CStr(Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(String))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Unary minus. The operand is kept in the inherited _Right field, and Type reports the
    ''' operand's own type.
    ''' </summary>
    Public Class TCodeExpressionNegative : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token)
            _Right = InnerExpression
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' Negation is done late-bound by the VB runtime helper ObjectType.NegObj, so the
            ' numeric kind of the result follows the runtime value of the operand.
            Return ObjectType.NegObj(_Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return _Right.Type
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Logical Not: the operand is first converted with CBool, so Not 5 gives False, not the
    ''' bitwise complement -6.
    ''' </summary>
    Public Class TCodeExpressionNot : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token)
            _Right = InnerExpression
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return Not CBool(_Right.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base for conversion nodes. The target class is resolved by name at parse time into _Soc, and
    ''' an unknown name is reported as a parse error. Subclasses supply Get, and all but
    ''' TCodeExpressionCType fix the type name in their constructors.
    ''' </summary>
    Public MustInherit Class TCodeExpressionCast : Inherits TCodeExpression
        Protected _InnerExpression As TCodeExpression
        Protected _Soc As TScriptObjectClass

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression, ByVal TypeString As String)
            MyBase.New(Token)
            _InnerExpression = InnerExpression
            _Soc = Token.Script.FindClass(TypeString)
            If _Soc Is Nothing Then
                Token.Script.WriteParseError(String.Format("Type '{0}' doesn't exists", TypeString), Token)
            End If
        End Sub

        Public ReadOnly Property ScriptObjectClass As TScriptObjectClass
            Get
                Return _Soc
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Factory mapping a cast keyword token to its node. CType needs an explicit target type
        ''' name, so it must be constructed directly; asking the factory for it throws.
        ''' </summary>
        Public Shared Function CreateExpression(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression) As TCodeExpressionCast
            Select Case Token.Token
                Case ECodeToken.CType_
                    Throw New Exception("CType muss explizit erzeugt werden")
                Case ECodeToken.CLng_
                    Return New TCodeExpressionCLng(Token, InnerExpression)
                Case ECodeToken.CInt_
                    Return New TCodeExpressionCInt(Token, InnerExpression)
                Case ECodeToken.CShort_
                    Return New TCodeExpressionCShort(Token, InnerExpression)
                Case ECodeToken.CByte_
                    Return New TCodeExpressionCByte(Token, InnerExpression)
                Case ECodeToken.CBool_
                    Return New TCodeExpressionCBool(Token, InnerExpression)
                Case ECodeToken.CDbl_
                    Return New TCodeExpressionCDbl(Token, InnerExpression)
                Case ECodeToken.CSng_
                    Return New TCodeExpressionCSng(Token, InnerExpression)
                Case ECodeToken.CDate_
                    Return New TCodeExpressionCDate(Token, InnerExpression)
                Case ECodeToken.CStr_
                    Return New TCodeExpressionCStr(Token, InnerExpression)
                Case Else
                    ' Any other token kind goes to CheckEnumException, and no cast node is built
                    ' in this branch.
                    CheckEnumException(Token.Token)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' General cast to a named type. Get converts through ChangeType with the resolved class, and
    ''' Type reports that same class.
    ''' </summary>
    Public Class TCodeExpressionCType : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression, ByVal TypeString As String)
            MyBase.New(Token, InnerExpression, TypeString)
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return ChangeType(_InnerExpression.Get(Context), _Soc)
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return ScriptObjectClass
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conversion to Long. CLng rounds half to even, so 2.5 gives 2 and 3.5 gives 4. Numeric
    ''' strings are parsed.
    ''' </summary>
    Public Class TCodeExpressionCLng : Inherits TCodeExpressionCast
        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Long")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CLng(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Long))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conversion to Integer. A value beyond the Integer range throws OverflowException, and halves
    ''' round to even.
    ''' </summary>
    Public Class TCodeExpressionCInt : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Integer")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CInt(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Integer))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conversion to Short. 40000 is outside the Short range and throws OverflowException.
    ''' </summary>
    Public Class TCodeExpressionCShort : Inherits TCodeExpressionCast
        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Short")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CShort(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Short))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conversion to Byte. Only 0 to 255 fit, so -1 or 256 throws OverflowException.
    ''' </summary>
    Public Class TCodeExpressionCByte : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Byte")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CByte(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Byte))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conversion to Boolean. Non-zero numbers give True and zero gives False. The strings "True"
    ''' and "False" are accepted, but other text such as "yes" throws InvalidCastException.
    ''' </summary>
    Public Class TCodeExpressionCBool : Inherits TCodeExpressionCast
        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Boolean")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CBool(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Boolean))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Conversion to Double. Numeric strings are parsed with the current culture.
    ''' </summary>
    Public Class TCodeExpressionCDbl : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Double")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CDbl(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Double))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Conversion to Single. Values lose precision beyond about seven significant digits.
    ''' </summary>
    Public Class TCodeExpressionCSng : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Single")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CSng(_InnerExpression.Get(Context))
        End Function

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Single))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Conversion to Date. The script type name is "Date", while Type maps GetType(DateTime). Date
    ''' strings are parsed with the current culture.
    ''' </summary>
    Public Class TCodeExpressionCDate : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "Date")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CDate(_InnerExpression.Get(Context))
        End Function


        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(DateTime))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Conversion to String. Numbers are formatted with the current culture, and Nothing stays
    ''' Nothing.
    ''' </summary>
    Public Class TCodeExpressionCStr : Inherits TCodeExpressionCast

        Public Sub New(ByVal Token As TCodeToken, ByVal InnerExpression As TCodeExpression)
            MyBase.New(Token, InnerExpression, "String")
        End Sub

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return CStr(_InnerExpression.Get(Context))
        End Function


        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(String))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A read-only node typed as the script's Object class. It overrides neither Get nor Set, so
    ''' evaluation falls to the base class.
    ''' </summary>
    Public Class TCodeExpressionDelegate : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Object))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Field of a script-defined object. The instance must evaluate to a CObject, whose VarStorage
    ''' is read and written by MemberName on every access. A value of another type makes CType throw
    ''' InvalidCastException, and Nothing fails when VarStorage is accessed.
    ''' </summary>
    Public Class TCodeExpressionCustomField : Inherits TCodeExpressionObjectMember

        Public Sub New(ByVal Token As TCodeToken, ByVal Instance As TCodeExpression, ByVal MemberName As String, ByVal Parameters() As TCodeExpression)
            MyBase.New(Token, Instance, MemberName, Parameters)
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsCustom As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The field's declared type is not looked up, so the static type is always the script's
        ''' Object class.
        ''' </summary>
        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(Object))
            End Get
        End Property


        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            ' The instance expression is evaluated on each Get, and the member is then found by
            ' name in that object's own storage, with the context's Output passed along.
            Return CType(Instance.Get(Context), CObject).VarStorage.Get(MemberName, Context.Output)
        End Function

        Public Overrides Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)
            CType(Instance.Get(Context), CObject).VarStorage.Set(MemberName, Value, Context.Output)
        End Sub

    End Class

    ''' <summary>
    ''' Builds a CDelegate for a member, binding the evaluated instance when the member has an
    ''' instance expression. The type comes from ScriptLib rather than from the token's script.
    ''' </summary>
    Public Class TCodeExpressionAddressOf : Inherits TCodeExpression

        Public Member As TCodeExpressionTypedMember

        Public Sub New(ByVal Token As TCodeToken, ByVal Member As TCodeExpressionTypedMember)
            MyBase.New(Token)
            Me.Member = Member
        End Sub

        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return ScriptLib.GetScriptObjectClass(GetType(CDelegate))
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Dim instance As Object
            ' For a member without an instance expression the local stays Nothing, and
            ' CDelegate.Create receives Nothing as the instance.
            If Me.Member.Instance IsNot Nothing Then
                instance = Member.Instance.Get(Context)
            End If
            Return CDelegate.Create(Member.Member, Context, instance)
        End Function
    End Class
    ''' <summary>
    ''' Yields the context's native global object, typed as the script class for CScriptGlobal.
    ''' </summary>
    Public Class TCodeExpressionGlobalClassInstanceNative : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub
        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GetScriptObjectClass(GetType(CScriptGlobal))
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return Context.Global
        End Function
    End Class

    ''' <summary>
    ''' Yields the context's default instance of the script's global class. Its type is the script's
    ''' GlobalScriptClass rather than a mapped .NET type.
    ''' </summary>
    Public Class TCodeExpressionGlobal : Inherits TCodeExpression

        Public Sub New(ByVal Token As TCodeToken)
            MyBase.New(Token)
        End Sub


        Public Overrides ReadOnly Property IsReadonly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Type As TScriptObjectClass
            Get
                Return Token.Script.GlobalScriptClass
            End Get
        End Property

        Public Overrides Function [Get](ByVal Context As TScriptContext) As Object
            Return Context.GlobalDefaultClassInstance
        End Function
    End Class

End Namespace

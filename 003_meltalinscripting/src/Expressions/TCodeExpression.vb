' Defines the abstract node of the script expression tree. Each node keeps its source token and
' optional left and right child nodes, which operator subclasses fill. A node is read against a
' TScriptContext through Get and written through Set.
Imports System.IO
Namespace Expressions
Public MustInherit Class TCodeExpression
	Protected _Right As TCodeExpression
	Protected _Left As TCodeExpression
	Private _Token As meltalin.scripting.Tokenizer.TCodeToken

	Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken)
		MyBase.New()
		_Token = Token
	End Sub
	Public MustOverride ReadOnly Property IsReadonly() As Boolean
	''' <summary>
	''' The base Get returns Nothing and the base Set ignores the value, so a subclass overrides
	''' only the direction it supports.
	''' </summary>
	Public Overridable Function [Get](ByVal Context As TScriptContext) As Object

	End Function
	Public Overridable Sub [Set](ByVal Context As TScriptContext, ByVal Value As Object)

	End Sub
	''' <summary>
	''' This is the default property, so node(ctx) reads and node(ctx) = v writes through the
	''' overridable Get and Set.
	''' </summary>
	Default Public Property Value(ByVal Context As TScriptContext) As Object
		Get
			Return [Get](Context)
		End Get
		Set(ByVal value As Object)
			[Set](Context, value)
		End Set
	End Property

	''' <summary>
	''' The base ToString has no body and returns Nothing, and the writer overload writes nothing,
	''' so subclasses supply their own text.
	''' </summary>
	Public Overrides Function ToString() As String
	End Function
	Public Overridable Overloads Sub ToString(ByVal writer As System.IO.TextWriter)
	End Sub

	Public ReadOnly Property Right() As TCodeExpression
		Get
			Return _Right
		End Get
	End Property
	Public ReadOnly Property Left() As TCodeExpression
		Get
			Return _Left
		End Get
	End Property
	Public ReadOnly Property Token() As meltalin.scripting.Tokenizer.TCodeToken
		Get
			Return _Token
		End Get
	End Property
	Public MustOverride ReadOnly Property Type() As TScriptObjectClass

End Class
End Namespace

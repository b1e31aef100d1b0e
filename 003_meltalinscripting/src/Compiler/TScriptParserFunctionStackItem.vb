' Pairs an untyped block stack list with one custom script class reference.
Namespace Compiler
Public Class TScriptParserFunctionStackItem
	Public BlockStack As New ArrayList
	Public CurrentType As TScriptObjectClassCustom
End Class
End Namespace

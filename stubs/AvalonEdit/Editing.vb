' Compile-only stand-in for AvalonEdit's TextArea and Caret (ICSharpCode.AvalonEdit.Editing in
' ICSharpCode.AvalonEdit.dll), which the package registry here does not serve. Only the members
' lanmedor.ScriptEditor uses; nothing here takes input.
Imports ICSharpCode.AvalonEdit.Document

Namespace Editing

    Public Class TextArea
        Inherits System.Windows.Controls.Control

        Public Property Caret As Caret
        Public Property Document As TextDocument
        Public Event TextEntered As System.Windows.Input.TextCompositionEventHandler
        Public Event TextCopied As EventHandler(Of TextEventArgs)
    End Class

    Public Class Caret
        Public Property Location As TextLocation
        Public Property Line As Integer
        Public Property Offset As Integer
        Public Event PositionChanged As EventHandler
    End Class

End Namespace

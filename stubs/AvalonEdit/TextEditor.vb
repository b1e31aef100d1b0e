' Compile-only stand-in for AvalonEdit's TextEditor and TextEventArgs (ICSharpCode.AvalonEdit.dll),
' which the package registry here does not serve. Only the members lanmedor.ScriptEditor uses;
' nothing here edits or shows text.
Imports ICSharpCode.AvalonEdit.Document
Imports ICSharpCode.AvalonEdit.Editing
Imports ICSharpCode.AvalonEdit.Highlighting

Public Class TextEditor
    Inherits System.Windows.Controls.Control

    Public Property Text As String
    Public Property Document As TextDocument
    Public Property TextArea As TextArea
    Public Property SyntaxHighlighting As IHighlightingDefinition

    Public Sub ScrollToLine(line As Integer)
        Throw New NotImplementedException("compile-only stand-in")
    End Sub
End Class

Public Class TextEventArgs
    Inherits EventArgs
    Public Property Text As String
End Class

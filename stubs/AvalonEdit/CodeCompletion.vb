' Compile-only stand-in for AvalonEdit's code completion window (ICSharpCode.AvalonEdit.CodeCompletion
' in ICSharpCode.AvalonEdit.dll), which the package registry here does not serve. Only the members
' lanmedor.ScriptEditor uses; nothing here lists or inserts entries.
Imports ICSharpCode.AvalonEdit.Document
Imports ICSharpCode.AvalonEdit.Editing

Namespace CodeCompletion

    Public Interface ICompletionData
        ReadOnly Property Image As System.Windows.Media.ImageSource
        ReadOnly Property Text As String
        ReadOnly Property Content As Object
        ReadOnly Property Description As Object
        ReadOnly Property Priority As Double
        Sub Complete(textArea As TextArea, completionSegment As ISegment, insertionRequestEventArgs As EventArgs)
    End Interface

    Public Class CompletionList
        Public ReadOnly Property CompletionData As IList(Of ICompletionData)
    End Class

    Public Class CompletionWindow
        Inherits System.Windows.Window

        Public Sub New(textArea As TextArea)
            Throw New NotImplementedException("compile-only stand-in")
        End Sub

        Public ReadOnly Property CompletionList As CompletionList
    End Class

End Namespace

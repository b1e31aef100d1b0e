' Compile-only stand-in for AvalonEdit's syntax highlighting and its XSHD loader
' (ICSharpCode.AvalonEdit.Highlighting and .Highlighting.Xshd in ICSharpCode.AvalonEdit.dll), which the
' package registry here does not serve. Only the members lanmedor.ScriptEditor uses; nothing here
' reads a definition or colours text.
Namespace Highlighting

    Public Interface IHighlightingDefinition
    End Interface

    Public Interface IHighlightingDefinitionReferenceResolver
    End Interface

    Public Class HighlightingManager
        Implements IHighlightingDefinitionReferenceResolver
        Public Shared ReadOnly Property Instance As New HighlightingManager
    End Class

    Namespace Xshd
        Public NotInheritable Class HighlightingLoader
            Public Shared Function Load(reader As System.Xml.XmlReader, resolver As IHighlightingDefinitionReferenceResolver) As IHighlightingDefinition
                Throw New NotImplementedException("compile-only stand-in")
            End Function
        End Class
    End Namespace

End Namespace

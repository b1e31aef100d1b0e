' Compile-only stand-in for AvalonEdit's document model (ICSharpCode.AvalonEdit.Document in
' ICSharpCode.AvalonEdit.dll), which the package registry here does not serve. Only the members
' lanmedor.ScriptEditor uses; nothing here holds or changes text.
Namespace Document

    Public Interface ISegment
        ReadOnly Property Offset As Integer
        ReadOnly Property Length As Integer
    End Interface

    Public Structure TextLocation
        Public Property Line As Integer
        Public Property Column As Integer
    End Structure

    Public Class DocumentLine
        Implements ISegment
        Public ReadOnly Property Offset As Integer Implements ISegment.Offset
        Public ReadOnly Property Length As Integer Implements ISegment.Length
    End Class

    Public Class DocumentChangeEventArgs
        Inherits EventArgs
    End Class

    Public Class TextDocument
        Public Property Text As String
        Public ReadOnly Property Lines As IList(Of DocumentLine)
        Public Event Changed As EventHandler(Of DocumentChangeEventArgs)

        ''' <summary>
        ''' Replace, BeginUpdate and EndUpdate throw in this stub, whereas AvalonEdit replaces the
        ''' text and groups changes into one update.
        ''' </summary>
        Public Sub Replace(offset As Integer, length As Integer, text As String)
            Throw New NotImplementedException("compile-only stand-in")
        End Sub

        Public Sub Replace(segment As ISegment, text As String)
            Throw New NotImplementedException("compile-only stand-in")
        End Sub

        Public Sub BeginUpdate()
            Throw New NotImplementedException("compile-only stand-in")
        End Sub

        Public Sub EndUpdate()
            Throw New NotImplementedException("compile-only stand-in")
        End Sub
    End Class

End Namespace

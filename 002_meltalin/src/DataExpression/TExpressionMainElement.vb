' This is the root of a filter expression. The constructor validates the text and then parses it
' into child elements, and Test passes a row only if every child passes.
Namespace DataExpression
    Public Class TExpressionMainElement
        Inherits TExpressionElement

        Sub New(s As String)
            s = ValidateExpression(s)
            Me.ParseExpression(s)
        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean
            ' Stops at the first child that fails. With no children the row passes.
            For Each element As TExpressionElement In Elements
                If Not element.Test(Row) Then Return False
            Next
            Return True
        End Function
    End Class
End Namespace

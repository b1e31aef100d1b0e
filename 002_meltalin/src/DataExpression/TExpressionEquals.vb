' These are three binary comparison elements for row filtering: equal, less than, and less than or
' equal. Each constructor keeps both operand strings and parses them in order, so Test reads the
' left operand from Elements(0) and the right from Elements(1). Test casts those two elements and
' passes them with the row to the inherited Compare. It then turns the sign of the result into a
' Boolean. The three classes differ only in that final sign check.
Namespace DataExpression
    Public Class TExpressionEquals
        Inherits TExpressionElement

        Sub New(exp1 As String, exp2 As String)
            Me.exp1 = exp1
            Me.exp2 = exp2
            Me.ParseExpression(exp1)
            ' Parsing exp1 before exp2 fixes the operand order that Test relies on. Swapping these
            ' calls would reverse the order of every ordered comparison.
            Me.ParseExpression(exp2)
        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean
            Dim c1 As TExpressionElement = DirectCast(Me.Elements(0), TExpressionElement)
            Dim c2 As TExpressionElement = DirectCast(Me.Elements(1), TExpressionElement)
            Return Compare(c1, c2, Row) = 0
        End Function
    End Class

    Public Class TExpressionLessThan
        Inherits TExpressionElement

        Sub New(exp1 As String, exp2 As String)
            Me.exp1 = exp1
            Me.exp2 = exp2
            Me.ParseExpression(exp1)
            Me.ParseExpression(exp2)
        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean
            Dim c1 As TExpressionElement = DirectCast(Me.Elements(0), TExpressionElement)
            Dim c2 As TExpressionElement = DirectCast(Me.Elements(1), TExpressionElement)
            ' A negative result means the left operand comes first. For example, a Compare result
            ' of -1 gives True, while 0 or 1 gives False.
            Return Compare(c1, c2, Row) < 0
        End Function
    End Class

    Public Class TExpressionLessThanOrEqual
        Inherits TExpressionElement
        Sub New(exp1 As String, exp2 As String)
            Me.exp1 = exp1
            Me.exp2 = exp2
            Me.ParseExpression(exp1)
            Me.ParseExpression(exp2)
        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean
            Dim c1 As TExpressionElement = DirectCast(Me.Elements(0), TExpressionElement)
            Dim c2 As TExpressionElement = DirectCast(Me.Elements(1), TExpressionElement)
            ' Unlike TExpressionLessThan, a Compare result of 0 also passes here.
            Return Compare(c1, c2, Row) <= 0
        End Function
    End Class

End Namespace

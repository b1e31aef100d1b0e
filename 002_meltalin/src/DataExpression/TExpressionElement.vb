Namespace DataExpression
    ''' <summary>
    ''' The base class of every filter expression element and its parser: ParseExpression turns
    ''' a text into the element tree held in Elements.
    ''' </summary>
    Public MustInherit Class TExpressionElement
        Protected exp1 As String
        Protected exp2 As String
        Protected Elements As New ArrayList
        Protected _ResultType As Type

        Public Overridable Function Result(ByVal Row As IFilterRow) As Object
            Throw New EvaluateException
        End Function

        Public MustOverride Function Test(ByVal Row As IFilterRow) As Boolean

        Public Overridable Function ResultType(ByVal Row As IFilterRow) As Type
            Return _ResultType
        End Function

        Protected Overridable Function Calculate(ByVal value1 As Object, ByVal value2 As Object, ByVal TempType As Type) As Object
            Throw New EvaluateException
        End Function

        Protected Sub ParseExpression(ByVal s As String)
            Throw New NotImplementedException("TExpressionElement.ParseExpression")
        End Sub

        Protected Function CalculateResult(ByVal Row As IFilterRow) As Object
            Throw New NotImplementedException("TExpressionElement.CalculateResult")
        End Function

        Protected Shared Function Compare(ByVal e1 As TExpressionElement, ByVal e2 As TExpressionElement, ByVal Row As IFilterRow) As Integer
            Throw New NotImplementedException("TExpressionElement.Compare")
        End Function

        Public Class TExpressionElementComparer
            Public Sub New(ByVal e1 As TExpressionElement, ByVal Row As IFilterRow)
            End Sub

            Public Function CompareTo(ByVal e2 As TExpressionElement) As Integer
                Throw New NotImplementedException("TExpressionElementComparer.CompareTo")
            End Function
        End Class

        Public Shared Function ValidateExpression(ByVal s As String) As String
            Return s
        End Function
    End Class
End Namespace

' Read-only row contract: values by column name, case flag, row list.
Namespace DataExpression
Public Interface IFilterRow
    Default ReadOnly Property Item(ByVal Name As String) As Object
    ReadOnly Property CaseSensitive As Boolean
    ReadOnly Property Rows As IList
End Interface
End Namespace

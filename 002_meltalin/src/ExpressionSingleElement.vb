' Turns one expression token into a string literal, an integer literal or a column reference, and
' evaluates it against a row. Test always throws, so this element supplies values but never serves
' as a condition.
Imports meltalin.db

Friend Class ExpressionSingleElement
    Inherits ExpressionElement

    Private Element As Object = Nothing

    Public Sub New(ByVal s As String)
        ' The first character decides the kind: "'abc'" becomes the string abc, "Price" becomes a
        ' column name, and "-12" or "+7" go to Integer.Parse.
        If s.StartsWith("'") AndAlso s.EndsWith("'") Then
            Element = s.Substring(1, s.Length - 2)
            MyBase._ResultType = GetType(String)
        ElseIf Not (Char.IsDigit(s.Chars(0)) OrElse ((s.Chars(0) = "-"c) OrElse (s.Chars(0) = "+"c))) Then
            Element = s
            MyBase._ResultType = GetType(DataColumn)
        Else
            MyBase._ResultType = GetType(Integer)
            Element = Integer.Parse(s)
        End If
    End Sub

    Public Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim o As Object = Nothing
        If (MyBase.ResultType(Row) Is GetType(DataColumn)) Then
            ' An unknown column name is only found at evaluation, once per row, not when the token
            ' is parsed.
            If Not Row.Table.Columns.Contains(Me.Element.ToString) Then
                Throw New EvaluateException(("Column name '" & Me.Element.ToString) & "' not found.")
            Else
                o = Row.Item(Me.Element.ToString)
            End If
        Else
            o = Me.Element
        End If
        Return o
    End Function

    Public Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function

    Public Overrides Function ToString() As String
        If (Me._ResultType Is GetType(DataColumn)) Then
            Return Me.Element.ToString
        End If
        ' Literals are formatted through CVert, while a column reference comes back as its bare
        ' name.
        Return CVert.ToDBValue(Me.Element, DBGlobal.DataTypeToSQLVarType(Me.Element.GetType), False)
    End Function

End Class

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

        ''' <summary>
        ''' The operators by binding, loosest first. Each level splits the text at its last
        ''' operator outside quotes and parentheses, so operators of one level group from the left.
        ''' </summary>
        Private Shared ReadOnly Levels()() As String = {
            New String() {"OR"}, New String() {"AND"},
            New String() {"<=", ">=", "<>", "=", "<", ">", "LIKE", "IN"},
            New String() {"+", "-"}, New String() {"*", "/", "%"}}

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

        ''' <summary>
        ''' Parses s into one element and appends it to Elements.
        ''' </summary>
        Protected Sub ParseExpression(ByVal s As String)
            Elements.Add(CreateElement(s))
        End Sub

        Private Shared Function CreateElement(ByVal s As String) As TExpressionElement
            s = s.Trim
            If s.Length = 0 Then Throw New SyntaxErrorException("Syntax error: missing operand.")
            ' Parentheses around the whole text only group it.
            If s.StartsWith("(") AndAlso FindClosing(s) = s.Length - 1 Then Return CreateElement(s.Substring(1, s.Length - 2))

            For Each ops As String() In Levels
                Dim op As String = Nothing
                Dim i As Integer = FindOperator(s, ops, op)
                If i = -1 Then Continue For
                Dim l As String = s.Substring(0, i), r As String = s.Substring(i + op.Length)
                Select Case op.ToUpper
                    Case "OR" : Return New TExpressionOr(l, r)
                    Case "AND" : Return New TExpressionAnd(l, r)
                    Case "<=" : Return New TExpressionLessThanOrEqual(l, r)
                    Case ">=" : Return New TExpressionGreaterThanOrEqual(l, r)
                    Case "<>" : Return New TExpressionUnequals(l, r)
                    Case "=" : Return New TExpressionEquals(l, r)
                    Case "<" : Return New TExpressionLessThan(l, r)
                    Case ">" : Return New TExpressionGreaterThan(l, r)
                    Case "LIKE" : Return New TExpressionLike(l, r)
                    Case "IN" : Return New TExpressionIn(l, r.Trim)
                    Case "+" : Return New TExpressionAddition(l, r)
                    Case "-" : Return New TExpressionSubtraction(l, r)
                    Case "*" : Return New TExpressionMultiply(l, r)
                    Case "/" : Return New TExpressionDivide(l, r)
                    Case "%" : Return New TExpressionModulus(l, r)
                End Select
            Next

            ' A name followed by its parenthesised arguments is a function call.
            Dim p As Integer = s.IndexOf("("c)
            If p > 0 AndAlso Char.IsLetter(s(0)) AndAlso s.EndsWith(")") Then
                Select Case s.Substring(0, p).Trim.ToLower
                    Case "sum" : Return New TExpressionSum(s)
                    Case "avg" : Return New TExpressionAvg(s)
                    Case "min" : Return New TExpressionMin(s)
                    Case "max" : Return New TExpressionMax(s)
                    Case "count" : Return New TExpressionCount(s)
                    Case "stdev" : Return New TExpressionStdev(s)
                    Case "var" : Return New TExpressionVar(s)
                    Case "len" : Return New TExpressionLen(s)
                    Case "iif" : Return New TExpressionIif(s)
                    Case "isnull" : Return New TExpressionIsNull(s)
                    Case "substring" : Return New TExpressionSubstring(s)
                    Case Else : Throw New SyntaxErrorException("Syntax error: unknown function in " & s)
                End Select
            End If
            Return New TExpressionSingleElement(s)
        End Function

        ''' <summary>
        ''' The index of the ")" that closes the "(" at s(0), or -1.
        ''' </summary>
        Private Shared Function FindClosing(ByVal s As String) As Integer
            Dim depth As Integer = 0, quote As Char = ChrW(0)
            For i As Integer = 0 To s.Length - 1
                ScanChar(s(i), quote, depth)
                If s(i) = ")"c AndAlso quote = ChrW(0) AndAlso depth = 0 Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Moves the scan state over c: quote is the open quote (' or # for dates) or ChrW(0),
        ''' depth the open parentheses. True when c is plain text outside quotes.
        ''' </summary>
        Private Shared Function ScanChar(ByVal c As Char, ByRef quote As Char, ByRef depth As Integer) As Boolean
            If quote <> ChrW(0) Then
                If c = quote Then quote = ChrW(0)
            ElseIf c = "'"c OrElse c = "#"c Then
                quote = c
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            Else
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' The index of the last operator of ops in s outside quotes, dates and parentheses, or -1;
        ''' op gets the operator found. A word operator must stand apart from its operands, and a
        ''' sign at the start or after another operator belongs to the number that follows.
        ''' </summary>
        Private Shared Function FindOperator(ByVal s As String, ByVal ops() As String, ByRef op As String) As Integer
            Dim found As Integer = -1, depth As Integer = 0, quote As Char = ChrW(0)
            Dim i As Integer = 0
            While i < s.Length
                If ScanChar(s(i), quote, depth) AndAlso depth = 0 Then
                    For Each o As String In ops
                        If String.Compare(s, i, o, 0, o.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                        If Char.IsLetter(o(0)) Then
                            If i = 0 OrElse i + o.Length >= s.Length Then Continue For
                            If Not (Char.IsWhiteSpace(s(i - 1)) OrElse ")'".IndexOf(s(i - 1)) >= 0) Then Continue For
                            If Not (Char.IsWhiteSpace(s(i + o.Length)) OrElse "('".IndexOf(s(i + o.Length)) >= 0) Then Continue For
                        ElseIf o = "+" OrElse o = "-" Then
                            Dim before As String = s.Substring(0, i).TrimEnd
                            If before.Length = 0 OrElse "+-*/%<>=".IndexOf(before(before.Length - 1)) >= 0 Then Continue For
                        End If
                        found = i
                        op = o
                        i += o.Length - 1
                        Exit For
                    Next
                End If
                i += 1
            End While
            Return found
        End Function

        ''' <summary>
        ''' Combines the values of Elements(0) and Elements(1) for Row through Calculate, in the
        ''' widest type of the two (text before floating point before integers). A null operand
        ''' gives DBNull.
        ''' </summary>
        Protected Function CalculateResult(ByVal Row As IFilterRow) As Object
            Dim v1 As Object = CType(Elements(0), TExpressionElement).Result(Row)
            Dim v2 As Object = CType(Elements(1), TExpressionElement).Result(Row)
            If v1 Is Nothing OrElse v1 Is DBNull.Value OrElse v2 Is Nothing OrElse v2 Is DBNull.Value Then Return DBNull.Value
            For Each t As Type In New Type() {GetType(String), GetType(Double), GetType(Single), GetType(Decimal), GetType(Long), GetType(Integer), GetType(Short)}
                If v1.GetType Is t OrElse v2.GetType Is t Then Return Calculate(v1, v2, t)
            Next
            Return Calculate(v1, v2, v1.GetType)
        End Function

        ''' <summary>
        ''' Compares the values of e1 and e2 for Row. Numbers compare by value whatever their
        ''' types, text by Row.CaseSensitive, and text against another type is converted to that
        ''' type first. A null sorts before every value.
        ''' </summary>
        Protected Shared Function Compare(ByVal e1 As TExpressionElement, ByVal e2 As TExpressionElement, ByVal Row As IFilterRow) As Integer
            Dim v1 As Object = e1.Result(Row), v2 As Object = e2.Result(Row)
            Dim null1 As Boolean = v1 Is Nothing OrElse v1 Is DBNull.Value
            Dim null2 As Boolean = v2 Is Nothing OrElse v2 Is DBNull.Value
            If null1 OrElse null2 Then Return If(null2, 1, 0) - If(null1, 1, 0)
            If TypeOf v1 Is String AndAlso TypeOf v2 Is String Then Return String.Compare(CStr(v1), CStr(v2), Not Row.CaseSensitive)
            If TypeOf v1 Is String Then v1 = Convert.ChangeType(v1, v2.GetType, Globalization.CultureInfo.InvariantCulture)
            If TypeOf v2 Is String Then v2 = Convert.ChangeType(v2, v1.GetType, Globalization.CultureInfo.InvariantCulture)
            If IsNumber(v1) AndAlso IsNumber(v2) Then
                If TypeOf v1 Is Double OrElse TypeOf v1 Is Single OrElse TypeOf v2 Is Double OrElse TypeOf v2 Is Single Then
                    Return CDbl(v1).CompareTo(CDbl(v2))
                End If
                Return CDec(v1).CompareTo(CDec(v2))
            End If
            Return DirectCast(v1, IComparable).CompareTo(v2)
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Dim code As TypeCode = Type.GetTypeCode(v.GetType)
            Return code >= TypeCode.SByte AndAlso code <= TypeCode.Decimal
        End Function

        ''' <summary>
        ''' Compares one element, fixed with its row, with others (TExpressionIn).
        ''' </summary>
        Public Class TExpressionElementComparer
            Private e1 As TExpressionElement
            Private Row As IFilterRow

            Public Sub New(ByVal e1 As TExpressionElement, ByVal Row As IFilterRow)
                Me.e1 = e1
                Me.Row = Row
            End Sub

            Public Function CompareTo(ByVal e2 As TExpressionElement) As Integer
                Return Compare(e1, e2, Row)
            End Function
        End Class

        ''' <summary>
        ''' Returns s trimmed when its quotes and parentheses are all closed; otherwise throws
        ''' SyntaxErrorException.
        ''' </summary>
        Public Shared Function ValidateExpression(ByVal s As String) As String
            Dim depth As Integer = 0, quote As Char = ChrW(0)
            For Each c As Char In s
                ScanChar(c, quote, depth)
                If depth < 0 Then Throw New SyntaxErrorException("Syntax error: ')' without '(' in " & s)
            Next
            If quote <> ChrW(0) Then Throw New SyntaxErrorException("Syntax error: " & quote & " not closed in " & s)
            If depth > 0 Then Throw New SyntaxErrorException("Syntax error: missing ')' in " & s)
            Return s.Trim
        End Function
    End Class
End Namespace

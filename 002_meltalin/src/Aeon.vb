' Implements the modulus, aggregate (sum, average, minimum, maximum, count, standard deviation,
' variance), string length, conditional and null-substitution elements of a row expression
' evaluator. Modulus receives its two operand texts already split. The other elements receive the
' raw call text: their parser skips to the opening parenthesis, cuts out the arguments at
' top-level commas and passes each one to ParseExpression. Result later reads the parsed arguments
' from Elements by position. Aggregates use the given TMemRow only to reach its table and walk
' every row of it, while the other elements evaluate the given row alone. None of these classes
' works as a boolean condition: each Test raises EvaluateException.
#Region " Expression "

Friend Class ExpressionModulus
    Inherits ExpressionElement

    ''' <summary>
    ''' Both operand texts are kept and parsed in order, so the left operand sits before the right
    ''' one when the inherited evaluation combines them.
    ''' </summary>
    Sub New(ByVal exp1 As String, ByVal exp2 As String)
        Me.exp1 = exp1
        Me.exp2 = exp2
        ParseExpression(exp1)
        ParseExpression(exp2)
    End Sub
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Return CalculateResult(Row)
    End Function
    ''' <summary>
    ''' A modulus is a value, not a condition, so using it where a boolean is expected (for example
    ''' as the first argument of IIF) raises EvaluateException.
    ''' </summary>
    Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function
    ''' <summary>
    ''' TempType picks the arithmetic. Int64, Int32, Int16, Byte, Single, Double and Decimal give a
    ''' remainder of that kind. For example, Int32 7 Mod 3 gives 1 and Double 7.5 Mod 2 gives 1.5.
    ''' VB Mod keeps the sign of the left operand, so -7 Mod 3 gives -1. Unsigned types and SByte
    ''' raise NotSupportedException, and any other type falls through and returns Nothing.
    ''' </summary>
    Protected Overrides Function Calculate(ByVal value1 As Object, ByVal value2 As Object, ByVal TempType As Type) As Object
        Dim l_result As Object = Nothing

        If TempType Is GetType(Int64) Then
            l_result = Fix(CLng(value1)) Mod Fix(CLng(value2))
        ElseIf TempType Is GetType(Int32) Then
            l_result = CInt(value1) Mod CInt(value2)
        ElseIf TempType Is GetType(Int16) Then
            l_result = Fix(CShort(value1)) Mod Fix(CShort(value2))
        ElseIf TempType Is GetType(UInt64) Then
            Throw New NotSupportedException
        ElseIf TempType Is GetType(System.UInt32) Then
            Throw New NotSupportedException
        ElseIf TempType Is GetType(UInt16) Then
            Throw New NotSupportedException
        ElseIf TempType Is GetType(Byte) Then
            l_result = CByte(value1) Mod CByte(value2)
        ElseIf TempType Is GetType(SByte) Then
            Throw New NotSupportedException
        ElseIf TempType Is GetType(Single) Then
            l_result = Convert.ToSingle(value1) Mod Convert.ToSingle(value2)
        ElseIf TempType Is GetType(Double) Then
            l_result = Convert.ToDouble(value1) Mod Convert.ToDouble(value2)
        ElseIf TempType Is GetType(Decimal) Then
            l_result = Convert.ToDecimal(value1) Mod Convert.ToDecimal(value2)
        End If

        Return l_result
    End Function
    ''' <summary>
    ''' The operator symbol is returned rather than the operand texts.
    ''' </summary>
    Overrides Function ToString() As String
        Return "%"
    End Function
End Class
''' <summary>
''' Base for the functions that take one argument and fold it over every row of the current row's
''' table.
''' </summary>
Friend Class ExpressionAggregate
    Inherits ExpressionElement


    Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function
    ''' <summary>
    ''' Removes everything up to and including the first "(" and then scans for the end of the first
    ''' argument. Any character before the "(" is ignored, so the function name never reaches
    ''' ParseExpression. The scan stops at the first comma at depth 0 or at the ")" that brings the
    ''' depth to -1, provided it is outside a quote. For "sum(a*(b+1))", s becomes "a*(b+1))", the
    ''' inner pair returns the depth to 0, and the last ")" cuts "a*(b+1)". Text after the first
    ''' argument is never parsed.
    ''' </summary>
    Protected Overridable Sub ParseParameters(ByVal s As String)
        Dim i As Integer
        Dim instr As Boolean = False

        Dim orig As String
        Dim exp1 As String = Nothing
        Dim l_level As Integer
        orig = s.ToLower
        While Not s.StartsWith("(")
            s = s.Remove(0, 1)
        End While
        s = s.Remove(0, 1)
        l_level = 0
        For i = 0 To s.Length - 1


            ' Parentheses change the depth even inside quotes. Only the cut test below checks the
            ' quote flag.
            Select Case s(i)
                Case "'"c
                    instr = Not instr
                Case "("c
                    l_level = l_level + 1
                Case ")"c
                    l_level = l_level - 1
            End Select

            If ((s(i) = ","c AndAlso l_level = 0) OrElse (s(i) = ")"c AndAlso l_level = -1)) AndAlso Not instr AndAlso exp1 Is Nothing Then

                exp1 = s.Substring(0, i)
                Exit For
            End If
        Next
        ' No closing parenthesis or comma was found, so the argument list is unterminated.
        If exp1 Is Nothing Then
            Throw New System.Exception
        End If
        ParseExpression(exp1)
    End Sub
End Class
Friend Class ExpressionSum
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' Every non-null, non-DBNull value in the table is added into res. The addition follows each
    ''' value's own runtime type, so Int32 values 3 and 4 give an Integer 7. Single values are added
    ''' as Double, so their total comes back as a Double. Types other than the five listed raise
    ''' NotImplementedException. When the argument is not a single element, or every value is null,
    ''' the result stays Nothing.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim value As Object = elem.Result(Row)
        Dim TempType As Type = value.GetType
        Dim res As Object = Nothing
        If TypeOf elem Is ExpressionSingleElement Then

            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)

                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                TempType = value.GetType

                If TempType Is GetType(Int64) Then
                    ' res starts as Nothing so that a table with only null values yields Nothing
                    ' rather than 0.
                    If res Is Nothing Then res = 0
                    res = Fix(CLng(res)) + Fix(CLng(value))
                ElseIf TempType Is GetType(Int32) Then
                    If res Is Nothing Then res = 0
                    res = Fix(CInt(res)) + Fix(CInt(value))
                ElseIf TempType Is GetType(Int16) Then
                    If res Is Nothing Then res = 0
                    res = Fix(CShort(res)) + Fix(CShort(value))
                ElseIf TempType Is GetType(Double) Then
                    If res Is Nothing Then res = 0
                    res = CDbl(res) + CDbl(value)
                ElseIf TempType Is GetType(Single) Then
                    If res Is Nothing Then res = 0
                    res = CDbl(res) + CSng(value)
                Else
                    Throw New NotImplementedException
                End If

            Next
        End If



        Return res
    End Function
End Class
Friend Class ExpressionAvg
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' Wraps an already-parsed element without text parsing. ExpressionStdev and ExpressionVar use
    ''' this form to get their mean.
    ''' </summary>
    Sub New(ByVal E As ExpressionElement)
        Elements.Add(E)
    End Sub
    ''' <summary>
    ''' Only non-null values are counted in l_count, so nulls lower neither the total nor the
    ''' divisor. In the Int32 branch, adding a Long makes the running total a Long, and the next
    ''' iteration converts it back with CInt. resType records the type of the last non-null value,
    ''' and that type decides the final division below.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim value As Object = elem.Result(Row)
        Dim TempType As Type = value.GetType
        Dim res As Object = Nothing
        If TypeOf elem Is ExpressionSingleElement Then
            Dim resType As Type = Nothing
            Dim l_count As Integer = 0
            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                l_count = l_count + 1
                resType = value.GetType
                If res Is Nothing Then res = 0
                If resType Is GetType(Int64) Then
                    res = Fix(CLng(res)) + Fix(CLng(value))
                ElseIf resType Is GetType(Int32) Then
                    res = Fix(CInt(res)) + Fix(CLng(value))
                ElseIf resType Is GetType(Int16) Then
                    res = Fix(CShort(res)) + Fix(CShort(value))
                ElseIf resType Is GetType(Double) Then
                    res = CDbl(res) + CDbl(value)
                ElseIf resType Is GetType(Single) Then
                    res = CSng(res) + CSng(value)
                Else
                    Throw New NotImplementedException
                End If

            Next
            ' VB "/" returns Double for integer totals, so an Int32 total of 10 over 4 values gives 2.5. If
            ' every value is null, resType stays Nothing and the result is Nothing.
            If resType Is GetType(Int64) Then
                res = Fix(CLng(res)) / l_count
            ElseIf resType Is GetType(Int32) Then
                res = Fix(CInt(res)) / l_count
            ElseIf resType Is GetType(Int16) Then
                res = Fix(CShort(res)) / l_count
            ElseIf resType Is GetType(Double) Then
                res = CDbl(res) / l_count
            ElseIf resType Is GetType(Single) Then
                res = CSng(res) / l_count
            End If
        End If

        Return res
    End Function

End Class
Friend Class ExpressionMin
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' The first non-null value seeds res. Each later value calls its own CompareTo with the
    ''' current minimum through reflection, and a negative answer replaces the minimum. The seed is
    ''' compared with itself, which yields 0 and leaves it unchanged. The Object overload of
    ''' CompareTo expects an argument of the same type, so the column's values share one runtime
    ''' type here.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim value As Object = elem.Result(Row)
        Dim TempType As Type = value.GetType
        Dim res As Object = Nothing
        If TypeOf elem Is ExpressionSingleElement Then
            Dim resType As Type = Nothing
            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                resType = value.GetType
                If res Is Nothing Then res = value
                Dim cmpResult As Object = resType.InvokeMember("CompareTo", Reflection.BindingFlags.InvokeMethod, Nothing, value, New Object() {res})
                If Fix(CInt(cmpResult)) < 0 Then res = value
            Next
        End If
        Return res
    End Function

End Class
Friend Class ExpressionMax
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' This works the same way as ExpressionMin, but a positive CompareTo result replaces the
    ''' running value, so the largest value remains. For Int32 values 5, 9 and 2, res goes 5, 9, 9.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim value As Object = elem.Result(Row)
        Dim TempType As Type = value.GetType
        Dim res As Object = Nothing
        If TypeOf elem Is ExpressionSingleElement Then
            Dim resType As Type = Nothing
            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                resType = value.GetType
                If res Is Nothing Then res = value
                Dim cmpResult As Object = resType.InvokeMember("CompareTo", Reflection.BindingFlags.InvokeMethod, Nothing, value, New Object() {res})
                If Fix(CInt(cmpResult)) > 0 Then res = value
            Next
        End If
        Return res
    End Function

End Class
Friend Class ExpressionCount
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' Counts every row of the table, including rows whose argument is null, and never evaluates
    ''' the argument. When the argument is not a single element, the result is 0.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)

        Dim res As Integer = 0
        If TypeOf elem Is ExpressionSingleElement Then

            For Each row2 As TMemRow In Row.Table.Rows
                res = res + 1
            Next
        End If
        Return res
    End Function
End Class
Friend Class ExpressionStdev
    Inherits ExpressionAggregate
    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' The mean comes from ExpressionAvg over the same element, and it is used only when that
    ''' average is a Double. Integer averages are Doubles because of VB "/", and any other result
    ''' leaves the mean at 0. Only Int64, Int32 and Short values are accepted in the loop. For Int32
    ''' values 2, 4 and 6, the mean is 4.0, the squared deviations are 4, 0 and 4, the sum 8 is
    ''' divided by 3 - 1 to give 4, and the square root returns 2.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim eprom As New ExpressionAvg(elem)
        Dim value As Object = eprom.Result(Row)

        Dim mean As Double = 0
        Dim temp As Double = 0
        Dim res As Double = 0
        If value.GetType Is GetType(Double) Then
            mean = Convert.ToDouble(value)
        End If
        If TypeOf elem Is ExpressionSingleElement Then

            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                If value.GetType Is GetType(Int64) Then
                    temp = mean - Fix(CLng(value))
                ElseIf value.GetType Is GetType(Int32) Then
                    temp = mean - Fix(CLng(value))
                ElseIf value.GetType Is GetType(Short) Then
                    temp = mean - Fix(CLng(value))
                Else
                    Throw New NotImplementedException
                End If
                res = res + temp ^ 2
            Next
            ' The divisor is the table's full row count minus one, which includes null rows. In a
            ' one-row table this divides 0 by 0 in Double and gives NaN.
            res = res / (Row.Table.Rows.Count - 1)
            res = Math.Sqrt(res)
        End If
        Return res
    End Function
End Class
Friend Class ExpressionVar
    Inherits ExpressionAggregate

    Sub New(ByVal exp1 As String)
        ParseParameters(exp1)
    End Sub

    ''' <summary>
    ''' This performs the same steps as ExpressionStdev but returns the mean squared deviation
    ''' without the square root. For the values 2, 4 and 6 the result is 4. It also returns a Double
    ''' 0 when the argument is not a single element.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim eprom As New ExpressionAvg(elem)
        Dim value As Object = eprom.Result(Row)

        Dim mean As Double = 0
        Dim temp As Double = 0
        Dim res As Double = 0
        If value.GetType Is GetType(Double) Then
            mean = Convert.ToDouble(value)
        End If
        If TypeOf elem Is ExpressionSingleElement Then

            For Each row2 As TMemRow In Row.Table.Rows
                value = elem.Result(row2)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Continue For
                End If
                If value.GetType Is GetType(Int64) Then
                    temp = mean - Fix(CLng(value))
                ElseIf value.GetType Is GetType(Int32) Then
                    temp = mean - Fix(CInt(value))
                ElseIf value.GetType Is GetType(Short) Then
                    temp = mean - Fix(CShort(value))
                Else
                    Throw New NotImplementedException
                End If
                res = res + temp ^ 2
            Next
            ' Like ExpressionStdev, the divisor counts every table row, nulls included, minus one.
            res = res / (Row.Table.Rows.Count - 1)
        End If
        Return res
    End Function
End Class
Friend Class ExpressionLen
    Inherits ExpressionElement


    ''' <summary>
    ''' The result type is fixed to Integer before parsing, since Result always returns a string
    ''' length.
    ''' </summary>
    Sub New(ByVal exp1 As String)
        _ResultType = GetType(Integer)
        ParseParameters(exp1)
    End Sub
    ''' <summary>
    ''' Evaluates the single argument on the current row and measures its text form. For example,
    ''' the Int32 12345 gives 5 and the string "abc" gives 3.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim value As Object = elem.Result(Row)
        Return value.ToString.Length
    End Function

    Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function

    ''' <summary>
    ''' Uses the same splitting rule as ExpressionAggregate.ParseParameters: the text before the
    ''' first "(" is dropped, and only the first argument up to a top-level comma or the matching
    ''' ")" is parsed.
    ''' </summary>
    Sub ParseParameters(ByVal s As String)
        Dim i As Integer
        Dim instr As Boolean = False

        Dim orig As String
        Dim exp1 As String = Nothing
        Dim l_level As Integer
        orig = s.ToLower
        While Not s.StartsWith("(")
            s = s.Remove(0, 1)
        End While
        s = s.Remove(0, 1)
        l_level = 0
        For i = 0 To s.Length - 1
            Select Case s(i)
                Case "'"c
                    instr = Not instr
                Case "("c
                    l_level = l_level + 1
                Case ")"c
                    l_level = l_level - 1
            End Select

            If ((s(i) = ","c AndAlso l_level = 0) OrElse (s(i) = ")"c AndAlso l_level = -1)) AndAlso Not instr AndAlso exp1 Is Nothing Then

                exp1 = s.Substring(0, i)
                Exit For
            End If
        Next
        If exp1 Is Nothing Then
            Throw New System.Exception
        End If
        ParseExpression(exp1)
    End Sub
End Class
Friend Class ExpressionIif
    Inherits ExpressionElement
    Sub New(ByVal exp As String)
        ParseParameters(exp)
    End Sub

    ''' <summary>
    ''' Only the chosen branch is evaluated. The first argument must support Test, so an aggregate
    ''' or modulus there raises EvaluateException.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem1 As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim elem2 As ExpressionElement = CType(Elements(1), ExpressionElement)
        Dim elem3 As ExpressionElement = CType(Elements(2), ExpressionElement)
        If elem1.Test(Row) Then
            Return elem2.Result(Row)
        Else
            Return elem3.Result(Row)
        End If
    End Function

    Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function

    ''' <summary>
    ''' The type is found by running the condition and the chosen branch on the given row. This
    ''' means the reported type can differ from row to row when the branches return different types.
    ''' </summary>
    Public Overrides Function ResultType(ByVal Row As TMemRow) As System.Type
        Dim elem1 As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim elem2 As ExpressionElement = CType(Elements(1), ExpressionElement)
        Dim elem3 As ExpressionElement = CType(Elements(2), ExpressionElement)
        If elem1.Test(Row) Then
            Return elem2.Result(Row).GetType
        Else
            Return elem3.Result(Row).GetType
        End If
    End Function
    ''' <summary>
    ''' A lowercased copy locates "iif" regardless of case, and the original text after it is kept.
    ''' Each piece ends at a comma outside quotes at depth 0, or at a ")" that is the last character
    ''' left. For "IIF(x &gt; 1, 'a', 'b')" the pieces are "x &gt; 1", " 'a'" and " 'b'", with
    ''' surrounding spaces left for ParseExpression.
    ''' </summary>
    Private Sub ParseParameters(ByVal s As String)
        Dim instr As Boolean = False

        Dim orig As String
        Dim exp1 As String = Nothing
        Dim exp2 As String = Nothing
        Dim exp3 As String = Nothing
        Dim l_level As Integer
        orig = s.ToLower
        s = s.Substring(orig.IndexOf("iif") + 3)
        While Not s.StartsWith("(")
            s = s.Remove(0, 1)
        End While
        s = s.Remove(0, 1)
        l_level = 0
        Dim i As Integer
        i = 0
        While i <= s.Length - 1
            Select Case s(i)
                Case "'"c
                    instr = Not instr
                Case "("c
                    l_level = l_level + 1
                Case ")"c
                    l_level = l_level - 1
            End Select

            ' A ")" ends the third piece only when it is the final character. This lets inner
            ' calls such as "len(a)" stay inside a piece.
            If ((s(i) = ","c AndAlso Not instr AndAlso l_level = 0) OrElse
                (s(i) = ")"c AndAlso i = s.Length - 1)) Then
                If exp1 Is Nothing Then
                    exp1 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    ' After a piece is cut, s keeps only what follows it, and i is set to -1 so
                    ' that the increment below restarts the scan at index 0. The depth is not
                    ' reset, but cuts by comma happen only at depth 0.
                    i = -1
                ElseIf exp2 Is Nothing Then
                    exp2 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                ElseIf exp3 Is Nothing Then
                    exp3 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                Else
                    Throw New Exception
                End If
            End If
            i = i + 1
        End While
        ' Fewer than three arguments is rejected before any of them is parsed.
        If exp1 Is Nothing OrElse exp2 Is Nothing OrElse exp3 Is Nothing Then
            Throw New System.Exception
        End If
        ParseExpression(exp1)
        ParseExpression(exp2)
        ParseExpression(exp3)
    End Sub
End Class
Friend Class ExpressionIsNull
    Inherits ExpressionElement

    Sub New(ByVal exp As String)
        ParseParameters(exp)
    End Sub

    ''' <summary>
    ''' The first argument's value is returned unless it is Nothing or DBNull, and only then is the
    ''' second argument evaluated. For example, ISNULL(price, 0) on a row with a DBNull price
    ''' returns the parsed 0.
    ''' </summary>
    Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim elem1 As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim elem2 As ExpressionElement = CType(Elements(1), ExpressionElement)
        Dim value As Object = elem1.Result(Row)
        Dim res As Object = Nothing
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return elem2.Result(Row)
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' The first argument is evaluated to decide which type to report. The second argument is
    ''' evaluated only when the first one is null.
    ''' </summary>
    Public Overrides Function ResultType(ByVal Row As TMemRow) As System.Type
        Dim elem1 As ExpressionElement = CType(Elements(0), ExpressionElement)
        Dim elem2 As ExpressionElement = CType(Elements(1), ExpressionElement)
        Dim value As Object = elem1.Result(Row)
        Dim res As Object = Nothing
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return elem2.Result(Row).GetType
        Else
            Return value.GetType
        End If
    End Function

    Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function
    ''' <summary>
    ''' Splits the text after "isnull", found case-insensitively, with the same cut rules as
    ''' ExpressionIif.ParseParameters. Exactly two arguments are allowed: a third piece raises an
    ''' exception, and fewer than two is rejected below.
    ''' </summary>
    Private Sub ParseParameters(ByVal s As String)
        Dim instr As Boolean = False

        Dim orig As String
        Dim exp1 As String = Nothing
        Dim exp2 As String = Nothing
        Dim l_level As Integer
        orig = s.ToLower
        s = s.Substring(orig.IndexOf("isnull") + 6)
        While Not s.StartsWith("(")
            s = s.Remove(0, 1)
        End While
        s = s.Remove(0, 1)
        l_level = 0
        Dim i As Integer
        i = 0
        While i <= s.Length - 1
            Select Case s(i)
                Case "'"c
                    instr = Not instr
                Case "("c
                    l_level = l_level + 1
                Case ")"c
                    l_level = l_level - 1
            End Select

            If ((s(i) = ","c AndAlso Not instr AndAlso l_level = 0) OrElse
                (s(i) = ")"c AndAlso i = s.Length - 1)) Then
                If exp1 Is Nothing Then
                    exp1 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                ElseIf exp2 Is Nothing Then
                    exp2 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                Else
                    Throw New Exception
                End If
            End If
            i = i + 1
        End While
        If exp1 Is Nothing OrElse exp2 Is Nothing Then
            Throw New System.Exception
        End If
        ParseExpression(exp1)
        ParseExpression(exp2)
    End Sub
End Class


#End Region

' Evaluates parsed filter expressions: the aggregates Count, Stdev and Var over an array of rows,
' the scalar functions Len, Iif, IsNull and Substring, the In membership test, and the leaf node
' for literals and column names. Each function constructor takes its own source text and drops
' everything up to the opening parenthesis. It then splits the arguments at top-level commas
' outside single quotes and passes each argument, in order, to ParseExpression. Result and Test
' later read the parsed arguments back from Elements by position, so the parse order fixes what
' index 0, 1 and 2 mean. Literals are converted once when the leaf is built, while column names
' are looked up in the row on every evaluation.
Option Strict On

Imports System.Data

Namespace DataExpression

    ''' <summary>
    ''' Counts rows only when its argument is a plain leaf, such as a column name or literal; any
    ''' other argument kind gives 0.
    ''' </summary>
    Public Class TExpressionCount
        Inherits TExpressionAggregate

        Public Sub New(ByVal exp1 As String)
            ParseParameters(exp1)
        End Sub

        ''' <summary>
        ''' The count is the array length, so null column values are still counted: 5 rows with 2
        ''' null values give 5.
        ''' </summary>
        Public Overrides Function Result(ByVal rows() As IFilterRow) As Object
            Dim exp As TExpressionElement = CType(Elements(0), TExpressionElement)

            Result = 0

            If TypeOf exp Is TExpressionSingleElement Then
                Result = rows.Length
            End If
        End Function

        ''' <summary>
        ''' In the single-row form the count comes from the rows collection that the row itself
        ''' exposes, not from the row.
        ''' </summary>
        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim exp As TExpressionElement = CType(Elements(0), TExpressionElement)

            Result = 0

            If TypeOf exp Is TExpressionSingleElement Then
                Result = Row.Rows.Count
            End If
        End Function

    End Class

    Public Class TExpressionStdev
        Inherits TExpressionAggregate

        Public Sub New(ByVal exp1 As String)
            ParseParameters(exp1)
        End Sub

        ''' <summary>
        ''' Works in two passes: TExpressionAvg first computes the mean over the same rows, then the
        ''' loop sums the squared distances from that mean.
        ''' </summary>
        Public Overrides Function Result(ByVal rows() As IFilterRow) As Object
            Dim exp As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim avg As New TExpressionAvg(exp)
            Dim data As Object = avg.Result(rows)
            Dim average As Double = 0
            Dim r As Double = 0
            Dim d As Double = 0
            Dim n As Integer = 0
            Dim value As Object

            ' The average is used only when it comes back as a Double, as Avg gives it for the
            ' integer types. Otherwise it stays 0.
            If TypeOf data Is Double Then
                average = CDbl(data)
            End If

            ' For any argument other than a plain leaf the loop is skipped and the result stays 0.
            If TypeOf exp Is TExpressionSingleElement Then
                For i As Integer = 0 To rows.Length - 1
                    value = exp.Result(rows(i))

                    ' Null and DBNull values add nothing to the sum and are not counted.
                    If value Is Nothing OrElse value Is DBNull.Value Then
                        Continue For
                    End If

                    ' The match is on the exact runtime type, so only Long, Integer and Short are
                    ' accepted; Double, Decimal or String values throw NotImplementedException.
                    If value.GetType Is GetType(Long) Then
                        r = average - CLng(value)
                    ElseIf value.GetType Is GetType(Integer) Then
                        r = average - CInt(value)
                    ElseIf value.GetType Is GetType(Short) Then
                        r = average - CShort(value)
                    Else
                        Throw New NotImplementedException()
                    End If

                    d += r ^ 2
                    n += 1
                Next

                ' Sample deviation with an n - 1 divisor, n the values that are not null. For values
                ' 2, 4 and 6 with average 4, the squares sum to 4 + 0 + 4 = 8. Then 8 / 2 = 4, and the
                ' square root is 2. With one value the divisor is 0, so the Double result is NaN or
                ' Infinity rather than an exception.
                d /= (n - 1)
                d = Math.Sqrt(d)
            End If

            Return d
        End Function

    End Class

    ''' <summary>
    ''' Computes the same sum of squared deviations as TExpressionStdev but returns it without the
    ''' square root, so the values 2, 4 and 6 give 4.
    ''' </summary>
    Public Class TExpressionVar
        Inherits TExpressionAggregate

        Public Sub New(ByVal exp1 As String)
            ParseParameters(exp1)
        End Sub

        Public Overrides Function Result(ByVal rows() As IFilterRow) As Object
            Dim exp As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim avg As New TExpressionAvg(exp)
            Dim data As Object = avg.Result(rows)
            Dim average As Double = 0
            Dim r As Double = 0
            Dim d As Double = 0
            Dim n As Integer = 0
            Dim value As Object

            If TypeOf data Is Double Then
                average = CDbl(data)
            End If

            If TypeOf exp Is TExpressionSingleElement Then
                For i As Integer = 0 To rows.Length - 1
                    value = exp.Result(rows(i))

                    If value Is Nothing OrElse value Is DBNull.Value Then
                        Continue For
                    End If

                    If value.GetType Is GetType(Long) Then
                        r = average - CLng(value)
                    ElseIf value.GetType Is GetType(Integer) Then
                        r = average - CInt(value)
                    ElseIf value.GetType Is GetType(Short) Then
                        r = average - CShort(value)
                    Else
                        Throw New NotImplementedException()
                    End If

                    d += r ^ 2
                    n += 1
                Next

                ' With a single non-null value the sum is 0 and the divisor is 0, so the result is
                ' NaN rather than an exception.
                d /= (n - 1)
            End If

            Return d
        End Function

    End Class

    ''' <summary>
    ''' Gives the character length of its argument's string form, with Integer declared as the
    ''' result type.
    ''' </summary>
    Public Class TExpressionLen
        Inherits TExpressionElement

        Public Sub New(ByVal exp1 As String)
            MyBase._ResultType = GetType(Integer)
            ParseParameters(exp1)
        End Sub

        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim exp As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim data As Object = exp.Result(Row)

            ' The value is converted with ToString, so the number 123 gives 3. A Nothing value
            ' throws NullReferenceException here.
            Return data.ToString.Length
        End Function

        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Throw New EvaluateException()
        End Function

        Public Sub ParseParameters(ByVal s As String)
            Dim lower As String = s.ToLower
            Dim word As Boolean = False
            Dim result As String = Nothing
            Dim c As Integer

            ' Strips the function name and any spaces up to the first "(". Text with no "("
            ' shrinks to empty, and Remove then throws ArgumentOutOfRangeException.
            While Not s.StartsWith("(")
                s = s.Remove(0, 1)
            End While
            s = s.Remove(0, 1)

            c = 0

            ' Keeps only the first argument. For "len(name)", s is "name)" after the opening
            ' parenthesis is removed. At i = 4 the ")" drops the depth to -1, so result is "name".
            ' Only a comma at depth 0 outside quotes also ends it. No such end throws.
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'"c Then
                    word = Not word
                ElseIf s(i) = "("c Then
                    c += 1
                ElseIf s(i) = ")"c Then
                    c -= 1
                End If

                ' Parentheses inside quotes still change the depth in this loop, because the depth
                ' counter ignores the quote flag.
                If (s(i) = ","c AndAlso c = 0 OrElse s(i) = ")"c AndAlso c = -1) AndAlso Not word Then
                    If result Is Nothing Then
                        result = s.Substring(0, i)
                        Exit For
                    End If
                End If
            Next

            If result Is Nothing Then
                Throw New System.Exception
            End If

            Me.ParseExpression(result)
        End Sub

    End Class

    Public Class TExpressionIif
        Inherits TExpressionElement

        Public Sub New(ByVal exp As String)
            ParseParameters(exp)
        End Sub

        ''' <summary>
        ''' Only the chosen branch is evaluated. The condition goes through Test, so the first
        ''' argument must be a node that implements a boolean test.
        ''' </summary>
        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim ex1 As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim ex2 As TExpressionElement = CType(Elements(1), TExpressionElement)
            Dim ex3 As TExpressionElement = CType(Elements(2), TExpressionElement)

            If ex1.Test(Row) Then
                Return ex2.Result(Row)
            Else
                Return ex3.Result(Row)
            End If
        End Function

        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Throw New EvaluateException
        End Function

        ''' <summary>
        ''' The type is taken from the value the chosen branch actually produces for this row, so it
        ''' can differ from row to row. A branch that yields Nothing throws NullReferenceException.
        ''' </summary>
        Public Overrides Function ResultType(ByVal Row As IFilterRow) As System.Type
            Dim ex1 As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim ex2 As TExpressionElement = CType(Elements(1), TExpressionElement)
            Dim ex3 As TExpressionElement = CType(Elements(2), TExpressionElement)

            If ex1.Test(Row) Then
                Return ex2.Result(Row).GetType
            Else
                Return ex3.Result(Row).GetType
            End If
        End Function

        Private Sub ParseParameters(ByVal s As String)
            Dim lower As String = s.ToLower
            Dim word As Boolean = False
            Dim c As Integer

            Dim exp1 As String = Nothing
            Dim exp2 As String = Nothing
            Dim exp3 As String = Nothing

            ' The lowered copy is used only to find "iif" without regard to case; the cut is made
            ' on the original text so literals keep their case.
            s = s.Substring(lower.IndexOf("iif") + 3)

            While Not s.StartsWith("(")
                s = s.Remove(0, 1)
            End While
            s = s.Remove(0, 1)

            c = 0

            ' Each argument found is cut off the front of s and i is set to -1, so the next pass
            ' starts at index 0 of the remainder. For "iif(a > 1, 'x', 'y')" the pieces are "a >
            ' 1", " 'x'" and " 'y'", with leading spaces kept.
            For i As Integer = 0 To s.Length - 1
                ' The For bound was fixed when the loop began, but s shrinks inside it, so this
                ' guard stops indexing past the shortened string.
                If i >= s.Length Then Exit For
                If s(i) = "'"c Then
                    word = Not word
                ElseIf s(i) = "("c Then
                    c += 1
                ElseIf s(i) = ")"c Then
                    c -= 1
                End If

                ' A ")" closes the last argument only when it is the final character of the
                ' remaining text. Anything after the closing parenthesis leaves the last argument
                ' open, and the check below then throws.
                If (s(i) = ","c AndAlso Not word AndAlso c = 0) OrElse _
                   (s(i) = ")"c AndAlso i = s.Length - 1) Then

                    If exp1 Is Nothing Then
                        exp1 = s.Substring(0, i)
                        s = s.Substring(i + 1)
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
                        ' A fourth argument throws.
                        Throw New Exception
                    End If
                End If
            Next

            ' Fewer than three arguments also throw, so the three Elements read by Result always
            ' exist after construction.
            If exp1 Is Nothing OrElse exp2 Is Nothing OrElse exp3 Is Nothing Then
                Throw New Exception
            End If

            Me.ParseExpression(exp1)
            Me.ParseExpression(exp2)
            Me.ParseExpression(exp3)
        End Sub

    End Class

    Public Class TExpressionIsNull
        Inherits TExpressionElement

        Public Sub New(ByVal exp As String)
            ParseParameters(exp)
        End Sub

        ''' <summary>
        ''' Returns the first argument unless it is Nothing or DBNull. Only in that case is the
        ''' second argument evaluated and returned as is.
        ''' </summary>
        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim ex1 As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim ex2 As TExpressionElement = CType(Elements(1), TExpressionElement)
            Dim d1 As Object = ex1.Result(Row)
            Dim d2 As Object = Nothing

            If d1 Is Nothing OrElse d1 Is DBNull.Value Then
                Return ex2.Result(Row)
            Else
                Return d1
            End If
        End Function

        ''' <summary>
        ''' Follows the same choice as Result and reports the runtime type of the value that Result
        ''' would return for this row.
        ''' </summary>
        Public Overrides Function ResultType(ByVal Row As IFilterRow) As System.Type
            Dim ex1 As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim ex2 As TExpressionElement = CType(Elements(1), TExpressionElement)
            Dim d1 As Object = ex1.Result(Row)
            Dim d2 As Object = Nothing

            If d1 Is Nothing OrElse d1 Is DBNull.Value Then
                Return ex2.Result(Row).GetType
            Else
                Return d1.GetType
            End If
        End Function

        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Throw New EvaluateException()
        End Function

        Private Sub ParseParameters(ByVal s As String)
            Dim lower As String = s.ToLower
            Dim word As Boolean = False
            Dim c As Integer

            Dim exp1 As String = Nothing
            Dim exp2 As String = Nothing

            ' The offset 6 is the length of "isnull", so the cut begins just after the name.
            s = s.Substring(lower.IndexOf("isnull") + 6)

            While Not s.StartsWith("(")
                s = s.Remove(0, 1)
            End While
            s = s.Remove(0, 1)

            c = 0

            For i As Integer = 0 To s.Length - 1
                If i >= s.Length Then Exit For
                If s(i) = "'"c Then
                    word = Not word
                ElseIf s(i) = "("c Then
                    c += 1
                ElseIf s(i) = ")"c Then
                    c -= 1
                End If

                If (s(i) = ","c AndAlso Not word AndAlso c = 0) OrElse _
                   (s(i) = ")"c AndAlso i = s.Length - 1) Then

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
            Next

            If exp1 Is Nothing OrElse exp2 Is Nothing Then
                Throw New Exception
            End If

            Me.ParseExpression(exp1)
            Me.ParseExpression(exp2)
        End Sub

    End Class

    Public Class TExpressionSubstring
        Inherits TExpressionElement

        Public Sub New(ByVal exp As String)
            ParseParameters(exp)
            MyBase._ResultType = GetType(String)
        End Sub

        ''' <summary>
        ''' The start is 1-based. For "abcdef" with start 2 and length 3 the result is Substring(1,
        ''' 3), "bcd". With start 5 and length 10, 5 + 10 - 1 = 14 exceeds 6, so the rest, "ef", is
        ''' returned. A start below 1 makes the Substring call throw.
        ''' </summary>
        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim ex1, ex2, ex3 As TExpressionElement
            Dim data1, data2, data3 As Object
            Dim in_s As String
            Dim start, length As Integer
            Dim t1, t2, t3 As Type

            ex1 = CType(Elements(0), TExpressionElement)
            ex2 = CType(Elements(1), TExpressionElement)
            ex3 = CType(Elements(2), TExpressionElement)

            data1 = ex1.Result(Row)
            data2 = ex2.Result(Row)
            data3 = ex3.Result(Row)

            ' Any null argument yields an empty string, not DBNull.
            If data1 Is Nothing OrElse _
               data2 Is Nothing OrElse _
               data3 Is Nothing OrElse _
               data1 Is DBNull.Value OrElse _
               data2 Is DBNull.Value OrElse _
               data3 Is DBNull.Value Then

                Return String.Empty
            End If

            t1 = data1.GetType
            t2 = data2.GetType
            t3 = data3.GetType

            ' The types must match exactly: a String first argument and Integer second and third
            ' arguments. A Long or Double position is rejected even when its value is whole.
            If t1 IsNot GetType(String) Then
                Throw New Exception
            End If

            If t2 IsNot GetType(Integer) Then
                Throw New EvaluateException("Type mismatch is function argument: Substring " & _
                "(), argument 2, excepted System.Int32")
            End If

            If t3 IsNot GetType(Integer) Then
                Throw New EvaluateException("Type mismatch is function argument: Substring " & _
                "(), argument 3, excepted System.Int32")
            End If

            in_s = data1.ToString
            start = CInt(data2)
            length = CInt(data3)

            ' A start past the end, such as 7 for a 6-character string, returns an empty string
            ' instead of throwing.
            If in_s.Length < start Then
                Return String.Empty
            End If

            If (start + length - 1) > in_s.Length Then
                Result = in_s.Substring(start - 1)
            Else
                Result = in_s.Substring(start - 1, length)
            End If
        End Function

        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Throw New EvaluateException()
        End Function

        Private Sub ParseParameters(ByVal s As String)
            Dim lower As String = s.ToLower
            Dim word As Boolean = False
            Dim c As Integer

            Dim exp1 As String = Nothing
            Dim exp2 As String = Nothing
            Dim exp3 As String = Nothing

            ' The offset 9 is the length of "substring".
            s = s.Substring(lower.IndexOf("substring") + 9)

            While Not s.StartsWith("(")
                s = s.Remove(0, 1)
            End While
            s = s.Remove(0, 1)

            c = 0

            ' Unlike the other parsers in this file, parentheses inside quotes do not change the
            ' depth here. A literal such as 'a)b' therefore does not end the argument early.
            For i As Integer = 0 To s.Length - 1
                If i >= s.Length Then Exit For
                If s(i) = "'"c Then
                    word = Not word
                ElseIf s(i) = "("c AndAlso Not word Then
                    c += 1
                ElseIf s(i) = ")"c AndAlso Not word Then
                    c -= 1
                End If

                If (s(i) = ","c AndAlso Not word AndAlso c = 0) OrElse _
                   (s(i) = ")"c AndAlso i = s.Length - 1) Then

                    If exp1 Is Nothing Then
                        exp1 = s.Substring(0, i)
                        s = s.Substring(i + 1)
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
            Next

            If exp1 Is Nothing OrElse exp2 Is Nothing Then
                Throw New Exception
            End If

            Me.ParseExpression(exp1)
            Me.ParseExpression(exp2)
            Me.ParseExpression(exp3)
        End Sub

    End Class

    ''' <summary>
    ''' Tests whether a left operand equals any value in a parenthesised list.
    ''' </summary>
    Public Class TExpressionIn
        Inherits TExpressionElement

        ''' <summary>
        ''' The left operand must be parsed first so that it lands at Elements(0). The list items
        ''' follow from index 1, which is where Test starts its loop.
        ''' </summary>
        Public Sub New(ByVal exp1 As String, ByVal exp2 As String)
            ParseExpression(exp1)
            ParseParameters(exp2)
        End Sub

        ''' <summary>
        ''' The comparer binds the left operand to this row, and a CompareTo result of 0 counts as
        ''' equal. The loop returns on the first match, and an empty list gives False.
        ''' </summary>
        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Dim first As TExpressionElement = CType(Elements(0), TExpressionElement)
            Dim e As TExpressionElement
            Dim comparer As TExpressionElement.TExpressionElementComparer

            comparer = New TExpressionElementComparer(first, Row)

            For i As Integer = 1 To Elements.Count - 1
                e = CType(Elements(i), TExpressionElement)

                If comparer.CompareTo(e) = 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Sub ParseParameters(ByVal s As String)
            Dim word As Boolean = False
            Dim c As Integer
            Dim params As New ArrayList

            While Not s.StartsWith("(")
                s = s.Remove(0, 1)
            End While
            s = s.Remove(0, 1)

            c = 0

            For i As Integer = 0 To s.Length - 1
                If i >= s.Length Then Exit For
                If s(i) = "'"c Then
                    word = Not word
                ElseIf s(i) = "("c Then
                    c += 1
                ElseIf s(i) = ")"c Then
                    c -= 1
                End If

                ' There is no limit on the count. Every top-level comma, and the final ")", closes
                ' one item, so "(1, 2, 3)" yields "1", " 2" and " 3".
                If (s(i) = ","c AndAlso Not word AndAlso c = 0) OrElse _
                   (s(i) = ")"c AndAlso i = s.Length - 1) Then
                    params.Add(s.Substring(0, i))
                    s = s.Substring(i + 1)
                    i = -1
                End If
            Next

            For i As Integer = 0 To params.Count - 1
                ParseExpression(CStr(params(i)))
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A leaf node holding either a literal value or a column name.
    ''' </summary>
    Public Class TExpressionSingleElement
        Inherits TExpressionElement

        ''' <summary>
        ''' Holds the converted literal value, or the column name as a String when the leaf refers
        ''' to a column.
        ''' </summary>
        Private Element As Object = Nothing

        Public Sub New(ByVal s As String)
            ' The kind is chosen by shape. Quoted text becomes a string with doubled quotes
            ' collapsed, so 'it''s' gives it's. Text that does not start with a digit or sign and
            ' is not wrapped in # is treated as a column name. Text wrapped in # is parsed as a
            ' date. Everything else is treated as a number.
            If s.StartsWith("'") AndAlso s.EndsWith("'") Then
                Element = s.Substring(1, s.Length - 2).Replace("''", "'")
                MyBase._ResultType = GetType(String)
            ElseIf Not Char.IsDigit(s(0)) AndAlso _
                   Not s(0) = "-"c AndAlso _
                   Not s(0) = "+"c AndAlso _
                   Not (s.StartsWith("#") AndAlso s.EndsWith("#")) Then
                Element = s
                MyBase._ResultType = GetType(DataColumn)
            ElseIf s.StartsWith("#") AndAlso s.EndsWith("#") Then
                ' DateTime.Parse is called without a culture argument, so the date text is read
                ' with the current culture.
                Element = DateTime.Parse(s.Substring(1, s.Length - 2))
                MyBase._ResultType = GetType(DateTime)
            Else
                ' Int32 is tried first. "42" becomes an Integer. "1.5" fails as Int32 and, because
                ' it contains a dot, becomes a Double read with the invariant culture.
                ' "3000000000" overflows Int32 and has no dot, so it becomes a Decimal.
                Try
                    Element = Int32.Parse(s)
                    MyBase._ResultType = GetType(Integer)
                Catch
                    If IsDouble(s) Then
                        Element = Double.Parse(s, Globalization.CultureInfo.InvariantCulture)
                        MyBase._ResultType = GetType(Double)
                    Else
                        Element = Decimal.Parse(s)
                        MyBase._ResultType = GetType(Decimal)
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Any dot anywhere in the text counts, so the check only decides between the Double and
        ''' Decimal parses.
        ''' </summary>
        Private Function IsDouble(ByVal s As String) As Boolean
            For i As Integer = 0 To s.Length - 1
                If s(i) = "." Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Column names are resolved through the row's indexer on each call, so the same leaf
        ''' yields different values for different rows. Literals return the stored value unchanged.
        ''' </summary>
        Public Overrides Function Result(ByVal Row As IFilterRow) As Object
            Dim ret As Object = Nothing

            If Me.ResultType(Row) Is GetType(DataColumn) Then
                ret = Row(Element.ToString)
            Else
                ret = Element
            End If

            Result = ret
        End Function

        ''' <summary>
        ''' A bare value or column cannot act as a condition; callers must go through Result.
        ''' </summary>
        Public Overrides Function Test(ByVal Row As IFilterRow) As Boolean
            Throw New EvaluateException()
        End Function

    End Class

End Namespace

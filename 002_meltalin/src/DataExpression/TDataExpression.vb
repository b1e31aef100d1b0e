Option Infer On

Namespace DataExpression

    ''' <summary>
    ''' Test reads Elements(0) as the left operand and Elements(1) as the right, matching the order
    ''' in which exp1 and exp2 are parsed.
    ''' </summary>
    Public Class TExpressionGreaterThan
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)
            ' Only the sign of Compare is used: a positive value means the left operand is
            ' greater.
            Return Compare(e1, e2, Row) > 0

        End Function

    End Class

    Public Class TExpressionGreaterThanOrEqual
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)
            ' Zero counts as a match here, so equal operands pass.
            Return Compare(e1, e2, Row) >= 0

        End Function

    End Class

    Public Class TExpressionUnequals
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)
            ' Any non-zero result from Compare, in either direction, counts as unequal.
            Return Compare(e1, e2, Row) <> 0

        End Function

    End Class


    Public Class TExpressionLike
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)

            Dim val1 = e1.Result(Row)
            Dim val2 = e2.Result(Row)
            Dim len, MaxStart, StartIndex As Integer
            Dim strCompare, strPattern As String
            Dim i As Integer

            ' Both operands must evaluate to String at run time; numbers or other types throw a
            ' plain Exception instead of being converted.
            If val1.GetType Is GetType(String) AndAlso val2.GetType Is GetType(String) Then
                strCompare = val1.ToString()  ' Compare this to strPattern
                strPattern = val2.ToString()
            Else
                Throw New Exception()
            End If

            ' Leading and trailing '*' or '%' are stripped rather than interpreted, because the
            ' search below already tries every position of strCompare. So "%abc%", "abc*" and
            ' "abc" all mean "contains abc".
            While strPattern.EndsWith("*") OrElse strPattern.EndsWith("%")
                ' Trim trailing asterisks
                strPattern = strPattern.Remove(strPattern.Length - 1, 1)
            End While

            While strPattern.StartsWith("*") OrElse strPattern.StartsWith("%")
                ' Trim leading asterisks
                strPattern = strPattern.Remove(0, 1)
            End While

            StartIndex = 0
            i = -1

            ' Any '*' left inside the pattern must be written as "[*]" and is turned into a
            ' literal '*'. Any other inner '*' throws EvaluateException, so "a[*]b" matches the
            ' text "a*b".
            i = strPattern.IndexOf("*")
            ' Hack off each "*" individually, and test separately
            While i <> -1
                StartIndex = i + 1
                ' Calculate where to start next time around
                If strPattern(i + 1) <> "]"c OrElse strPattern(i - 1) <> "["c Then
                    Throw New EvaluateException("Error in Like operator: ther string pattern " & strCompare & " is invalid")
                Else
                    ' Swallow up * between a pair of [ ] brackets
                    strPattern = strPattern.Remove(i + 1, 1)
                    ' Removing the '[' shifts the now literal '*' from i to i - 1, which is why
                    ' StartIndex is stepped back to i. The next search then starts just past that
                    ' literal and cannot find it again.
                    strPattern = strPattern.Remove(i - 1, 1)
                    ' Adjust for removal of square brackets
                    StartIndex = StartIndex - 1
                End If
                ' And start looking for next wildcard
                i = strPattern.IndexOf("*", StartIndex)
            End While

            ' The '%' pass runs after the '*' pass and follows the same "[%]" rule, so "x[%]y"
            ' becomes the literal "x%y".
            StartIndex = 0
            ' Then test all the percent characters (ANSI wildcard).
            ' Brackets [ ] are handled by normal comparison logic.
            i = strPattern.IndexOf("%")
            ' Hack off each "%" individually, and test separately
            While i <> -1
                StartIndex = i + 1
                ' Calculate where to start next time around
                If strPattern(i + 1) <> "]"c OrElse strPattern(i - 1) <> "["c Then
                    Throw New EvaluateException("Error in Like operator: ther string pattern " & strPattern & " is invalid")
                Else
                    ' Swallow up % between a pair of [ ] brackets
                    strPattern = strPattern.Remove(i + 1, 1)
                    strPattern = strPattern.Remove(i - 1, 1)
                    ' Adjust for removal of square brackets
                    StartIndex = StartIndex - 1
                End If
                ' And start looking for next wildcard
                i = strPattern.IndexOf("%", StartIndex)
            End While

            len = strPattern.Length
            '  Set up for comparisons
            MaxStart = 0

            ' A window the length of the pattern slides across strCompare. Pattern "a*b" (length
            ' 3) against "xa*by" is tried at offsets 0, 1 and 2 and matches at 1. A pattern longer
            ' than strCompare never enters the loop and gives False.
            While MaxStart + len <= strCompare.Length
                ' The third argument is ignoreCase, so case is ignored exactly when the row
                ' reports CaseSensitive as False.
                If (String.Compare(strCompare.Substring(MaxStart, len), strPattern, Not Row.CaseSensitive) = 0) Then
                    ' Found match
                    Return True
                End If
                ' Update next possible match
                MaxStart = MaxStart + 1
            End While
            Return False

        End Function

    End Class


    Public Class TExpressionOr
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            ' Elements are tested in order, and evaluation stops at the first True, so later
            ' operands are not evaluated for that row.
            For Each e In Elements
                ' If anyone element is true, then short-circuit out of the loop
                Dim element = CType(e, TExpressionElement)
                If element.Test(Row) Then
                    Return True
                End If
            Next

            Return False

        End Function

    End Class

    Public Class TExpressionAnd
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        ''' <summary>
        ''' Result returns the Boolean from Test, so an And node can also be used where a value is
        ''' expected.
        ''' </summary>
        Public Overrides Function Result(Row As IFilterRow) As Object

            Return Test(Row)

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            ' Elements are tested in order, and evaluation stops at the first False, so later
            ' operands are not evaluated for that row.
            For Each e In Elements
                ' If any element is false, then short-circuit out of the loop
                Dim element = CType(e, TExpressionElement)
                If Not element.Test(Row) Then
                    Return False
                End If
            Next

            Return True

        End Function

    End Class

    Public Class TExpressionAddition
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function ResultType(Row As IFilterRow) As Type

            Dim retType As Type = GetType(String)
            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)
            ' If either argument is a string, then we return a string
            If e1.ResultType(Row) Is GetType(String) OrElse e2.ResultType(Row) Is GetType(String) Then
                retType = GetType(String)
                ' Otherwise, we will return one of the numeric types.
                ' If either one is long, return long
            ElseIf e1.ResultType(Row) Is GetType(Long) OrElse e2.ResultType(Row) Is GetType(Long) Then
                retType = GetType(Long)
                ' If either one is integer, return integer
            ElseIf e1.ResultType(Row) Is GetType(Integer) OrElse e2.ResultType(Row) Is GetType(Integer) Then
                retType = GetType(Integer)
            End If
            Return retType

        End Function

        Public Overrides Function Result(Row As IFilterRow) As Object

            Return CalculateResult(Row)

        End Function

        Protected Overrides Function Calculate(value1 As Object, value2 As Object, TempType As Type) As Object

            Dim R As Object = Nothing
            If TempType Is GetType(String) Then
                R = CStr(value1) & CStr(value2)
            ElseIf TempType Is GetType(Long) Then
                R = CLng(value1) + CLng(value2)
            ElseIf TempType Is GetType(Integer) Then
                R = CInt(value1) + CInt(value2)
            ElseIf TempType Is GetType(Int16) Then
                R = CShort(value1) + CShort(value2)
            ElseIf TempType Is GetType(Byte) Then
                R = CByte(value1) + CByte(value2)
            ElseIf TempType Is GetType(Single) Then
                R = CSng(value1) + CSng(value2)
            ElseIf TempType Is GetType(Double) Then
                R = CDbl(value1) + CDbl(value2)
            ElseIf TempType Is GetType(Decimal) Then
                R = CDec(value1) + CDec(value2)
            End If

            Return R

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            ' Arithmetic nodes produce values, not conditions; using one where a Boolean test is
            ' expected throws EvaluateException.
            Throw New EvaluateException()

        End Function

    End Class


    Public Class TExpressionSubtraction
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Result(Row As IFilterRow) As Object

            Return CalculateResult(Row)

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Throw New EvaluateException()

        End Function

        Protected Overrides Function Calculate(value1 As Object, value2 As Object, TempType As Type) As Object

            Dim R As Object = Nothing
            ' Subtraction has no String branch; a type outside this list leaves R as Nothing.
            If TempType Is GetType(Long) Then
                R = CLng(value1) - CLng(value2)
            ElseIf TempType Is GetType(Integer) Then
                R = CInt(value1) - CInt(value2)
            ElseIf TempType Is GetType(Int16) Then
                R = CShort(value1) - CShort(value2)
            ElseIf TempType Is GetType(Byte) Then
                R = CByte(value1) - CByte(value2)
            ElseIf TempType Is GetType(Single) Then
                R = CSng(value1) - CSng(value2)
            ElseIf TempType Is GetType(Double) Then
                R = CDbl(value1) - CDbl(value2)
            ElseIf TempType Is GetType(Decimal) Then
                R = CDec(value1) - CDec(value2)
            End If

            Return R

        End Function

    End Class


    Public Class TExpressionMultiply
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function ResultType(Row As IFilterRow) As Type

            Dim RetType As Type = Nothing
            Dim e1 = CType(Elements(0), TExpressionElement)
            Dim e2 = CType(Elements(1), TExpressionElement)
            Dim tp1 = e1.ResultType(Row)
            Dim tp2 = e2.ResultType(Row)
            ' '*' has no meaning for text, so a String on either side throws EvaluateException.
            If tp1 Is GetType(String) OrElse tp2 Is GetType(String) Then
                Throw New EvaluateException("Cannon perform '*' operation on " & tp1.ToString & " and " & tp2.ToString)
            ElseIf tp1 Is GetType(Long) OrElse tp2 Is GetType(Long) Then
                RetType = GetType(Long)
            ElseIf tp1 Is GetType(Integer) OrElse tp2 Is GetType(Integer) Then
                RetType = GetType(Integer)
            End If

            Return RetType

        End Function

        Public Overrides Function Result(Row As IFilterRow) As Object

            Return CalculateResult(Row)

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Throw New EvaluateException()

        End Function

        Protected Overrides Function Calculate(value1 As Object, value2 As Object, TempType As Type) As Object

            Dim R As Object = Nothing
            If TempType Is GetType(Long) Then
                R = CLng(value1) * CLng(value2)
            ElseIf TempType Is GetType(Integer) Then
                R = CInt(value1) * CInt(value2)
            ElseIf TempType Is GetType(Int16) Then
                R = CShort(value1) * CShort(value2)
            ElseIf TempType Is GetType(Byte) Then
                R = CByte(value1) * CByte(value2)
            ElseIf TempType Is GetType(Single) Then
                R = CSng(value1) * CSng(value2)
            ElseIf TempType Is GetType(Double) Then
                R = CDbl(value1) * CDbl(value2)
            ElseIf TempType Is GetType(Decimal) Then
                R = CDec(value1) * CDec(value2)
            End If

            Return R

        End Function

    End Class

    Public Class TExpressionDivide
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)

            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub

        Public Overrides Function Result(Row As IFilterRow) As Object

            Return CalculateResult(Row)

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Throw New EvaluateException()

        End Function

        Protected Overrides Function Calculate(value1 As Object, value2 As Object, TempType As Type) As Object

            Dim R As Object = Nothing
            ' Integer types are widened to Double before dividing, so 7 / 2 gives 3.5, not 3.
            ' Single, Double and Decimal keep their own type.
            If TempType Is GetType(Long) Then
                ' Change From VBA:  VBA is different from most programming languages
                ' in that / of two integers gives you a floating point number (a single or
                ' double).  This breaks with the C way of doing things, in which int / int
                ' results in an int.  We need to cast ints as single in a division
                R = CDbl(CLng(value1)) / CDbl(CLng(value2))
            ElseIf TempType Is GetType(Integer) Then
                ' Change From VBA:  VBA is different from most programming languages
                ' in that / of two integers gives you a floating point number (a single or
                ' double).  This breaks with the C way of doing things, in which int / int
                ' results in an int.  We need to cast ints as single in a division
                R = CDbl(CInt(value1)) / CDbl(CInt(value2))
            ElseIf TempType Is GetType(Int16) Then
                ' Change From VBA:  VBA is different from most programming languages
                ' in that / of two integers gives you a floating point number (a single or
                ' double).  This breaks with the C way of doing things, in which int / int
                ' results in an int.  We need to cast ints as single in a division
                R = CDbl(CShort(value1)) / CDbl(CShort(value2))
            ElseIf TempType Is GetType(Byte) Then
                ' Change From VBA:  VBA is different from most programming languages
                ' in that / of two integers gives you a floating point number (a single or
                ' double).  This breaks with the C way of doing things, in which int / int
                ' results in an int.  We need to cast ints as single in a division
                R = CDbl(CByte(value1)) / CDbl(CByte(value2))
            ElseIf TempType Is GetType(Single) Then
                R = CSng(value1) / CSng(value2)
            ElseIf TempType Is GetType(Double) Then
                R = CDbl(value1) / CDbl(value2)
            ElseIf TempType Is GetType(Decimal) Then
                ' Decimal division by zero throws DivideByZeroException, while the Double and
                ' Single branches return infinity or NaN instead.
                R = CDec(value1) / CDec(value2)
            End If

            Return R

        End Function

    End Class

    Public Class TExpressionModulus
        Inherits TExpressionElement

        Public Sub New(exp1 As String, exp2 As String)
            Me.exp1 = exp1
            Me.exp2 = exp2
            ParseExpression(exp1)
            ParseExpression(exp2)

        End Sub


        Public Overrides Function Result(Row As IFilterRow) As Object

            Return CalculateResult(Row)

        End Function

        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Throw New EvaluateException()

        End Function


        Protected Overrides Function Calculate(value1 As Object, value2 As Object, TempType As Type) As Object

            Dim R As Object = Nothing
            ' For the integer types, Mod by zero throws DivideByZeroException; for Single and
            ' Double it returns NaN.
            If TempType Is GetType(Long) Then
                R = CLng(value1) Mod CLng(value2)
            ElseIf TempType Is GetType(Integer) Then
                R = CInt(value1) Mod CInt(value2)
            ElseIf TempType Is GetType(Int16) Then
                R = CShort(value1) Mod CShort(value2)
            ElseIf TempType Is GetType(Byte) Then
                R = CByte(value1) Mod CByte(value2)
            ElseIf TempType Is GetType(Single) Then
                R = CSng(value1) Mod CSng(value2)
            ElseIf TempType Is GetType(Double) Then
                R = CDbl(value1) Mod CDbl(value2)
            ElseIf TempType Is GetType(Decimal) Then
                R = CDec(value1) Mod CDec(value2)
            End If

            Return R
        End Function

    End Class

    ' aggregate baseclass
    Public Class TExpressionAggregate
        Inherits TExpressionElement

        Public Sub New()

        End Sub

        Public Sub New(ByVal s As String)

            s = TExpressionElement.ValidateExpression(s)
            ParseExpression(s)

        End Sub


        Public Overrides Function Test(Row As IFilterRow) As Boolean

            Throw New EvaluateException()

        End Function

        ''' <summary>
        ''' On a single row, the aggregate runs over that row's Rows collection. The collection is
        ''' copied into an array and handed to Result(rows).
        ''' </summary>
        Public Overrides Function Result(Row As IFilterRow) As Object
            Dim val(Row.Rows.Count - 1) As IFilterRow
            Row.Rows.CopyTo(val, 0)
            Return Me.Result(val)
        End Function


        ''' <summary>
        ''' Delegates to the aggregate in Elements(0); the derived aggregates override this to do
        ''' the actual work over the array.
        ''' </summary>
        Public Overridable Overloads Function Result(rows As IFilterRow()) As Object
            Return CType(Elements(0), TExpressionAggregate).Result(rows)
        End Function

        Protected Overridable Sub ParseParameters(s As String)

            Dim ls As String = s.ToLower()
            Dim inString As Boolean = False
            Dim TempCurrentParameter As String = Nothing

            ' Everything up to and including the first '(' is the function name and is dropped.
            ' Only the first argument is parsed.
            While Not s.StartsWith("(")
                ' Strip off leading stuff
                s = s.Remove(0, 1)
            End While

            s = s.Remove(0, 1)
            Dim nested As Integer = 0
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'"c Then
                    inString = Not inString
                ElseIf s(i) = "("c Then
                    nested += 1
                ElseIf s(i) = ")"c Then
                    nested -= 1
                End If
                ' The parameter ends at a comma at depth 0, or at the ')' that brings nested to -1,
                ' which is the one closing the call itself. "Sum(Abs(x))" yields "Abs(x)" because
                ' the inner ')' only brings nested back to 0. A comma or ')' inside single quotes
                ' does not end it.
                If (s(i) = ","c AndAlso nested = 0 OrElse s(i) = ")"c AndAlso nested = -1) AndAlso Not inString Then
                    If TempCurrentParameter Is Nothing Then
                        ' Just grab the first parameter
                        TempCurrentParameter = s.Substring(0, i)
                        Exit For
                    End If
                End If
            Next

            ' With no comma and no closing ')', the call is incomplete and a plain Exception is
            ' thrown.
            If TempCurrentParameter Is Nothing Then

                Throw New Exception()

            Else

                ParseExpression(TempCurrentParameter)

            End If

        End Sub

    End Class


    Public Class TExpressionSum
        Inherits TExpressionAggregate

        Public Sub New(exp1 As String)

            ParseParameters(exp1)

        End Sub

        Public Overrides Function Result(rows() As IFilterRow) As Object

            Dim TempElement = CType(Elements(0), TExpressionElement)
            Dim ret As Object
            Dim currentResult As Object
            Dim currentType As Type
            Dim tt = If(rows.Length > 0, TempElement.Result(rows(0)), Nothing)
            currentType = If(tt Is Nothing, Nothing, tt.GetType())
            ret = 0
            ' Only a single-element expression is summed; for anything else the loop is skipped
            ' and 0 is returned.
            If TypeOf TempElement Is TExpressionSingleElement Then
                ' Aggregates on joins are not allowed.
                For i As Integer = 0 To rows.Length - 1

                    currentResult = TempElement.Result(rows(i))
                    ' DBNull values are skipped and add nothing to the total.
                    If currentResult Is Nothing OrElse currentResult Is DBNull.Value Then

                        Continue For

                    Else
                        currentType = currentResult.GetType()
                        ' The total takes the type of each value in turn, starting from the
                        ' Integer 0, so Integer values 1, 2 and 3 sum to the Integer 6. Types not
                        ' listed here, Decimal among them, throw NotImplementedException.
                        If currentType Is GetType(Long) Then
                            ret = CLng(ret) + CLng(currentResult)
                        ElseIf currentType Is GetType(Integer) Then
                            ret = CInt(ret) + CInt(currentResult)
                        ElseIf currentType Is GetType(Int16) Then
                            ret = CShort(ret) + CShort(currentResult)
                        ElseIf currentType Is GetType(Double) Then
                            ret = CDbl(ret) + CDbl(currentResult)
                        ElseIf currentType Is GetType(Single) Then
                            ret = CSng(ret) + CSng(currentResult)
                        Else
                            Throw New NotImplementedException()
                        End If

                    End If

                Next
            End If
            Return ret
        End Function

    End Class


    Public Class TExpressionAvg
        Inherits TExpressionAggregate

        Public Sub New(exp1 As String)

            ParseParameters(exp1)

        End Sub

        Public Overrides Function Result(rows() As IFilterRow) As Object

            Dim TempElement = CType(Elements(0), TExpressionElement)
            Dim currentType As Type
            Dim ret As Object
            ret = Nothing
            Dim tt = If(rows.Length > 0, TempElement.Result(rows(0)), Nothing)
            currentType = If(tt Is Nothing, Nothing, tt.GetType())
            If TypeOf TempElement Is TExpressionSingleElement Then
                Dim resType As Type
                Dim temp As Object
                Dim count As Integer = 0
                ' Aggregates on joins are not allowed.
                resType = Nothing
                For i As Integer = 0 To rows.Length - 1

                    temp = TempElement.Result(rows(i))
                    If temp Is Nothing OrElse temp Is DBNull.Value Then
                        ' Null values are excluded from the sum
                        ' "Adding" nulls to any value does nothing
                        ' Skip it
                        Continue For
                    End If
                    count += 1
                    resType = temp.GetType
                    ' ret stays Nothing until the first non-null value, so rows that are all null
                    ' average to Nothing rather than 0.
                    If ret Is Nothing Then
                        ret = 0
                    End If

                    ' The running total takes the type of each value in turn; types not listed
                    ' here, such as Decimal and Byte, throw NotImplementedException.
                    If resType Is GetType(Long) Then
                        ret = CLng(ret) + CLng(temp)
                    ElseIf resType Is GetType(Integer) Then
                        ret = CInt(ret) + CInt(temp)
                    ElseIf resType Is GetType(Int16) Then
                        ret = CShort(ret) + CShort(temp)
                    ElseIf resType Is GetType(Double) Then
                        ret = CDbl(ret) + CDbl(temp)
                    ElseIf resType Is GetType(Single) Then
                        ret = CSng(ret) + CSng(temp)
                    Else
                        Throw New NotImplementedException()
                    End If

                Next
                ' The divisor counts only the values that are not null. Integer values 2, null and
                ' 4 sum to 6, giving 6 / 2 = 3.0 as a Double.
                If resType Is GetType(Long) Then
                    ' Change From VBA:  VBA is different from most programming languages
                    ' in that / of two integers gives you a floating point number (a single or
                    ' double).  This breaks with the C way of doing things, in which int / int
                    ' results in an int.  We need to cast ints as single in a division
                    ret = CDbl(CLng(ret)) / CDbl(count)
                ElseIf resType Is GetType(Integer) Then
                    ' Change From VBA:  VBA is different from most programming languages
                    ' in that / of two integers gives you a floating point number (a single or
                    ' double).  This breaks with the C way of doing things, in which int / int
                    ' results in an int.  We need to cast ints as single in a division
                    ret = CDbl(CInt(ret)) / CDbl(count)
                ElseIf resType Is GetType(Int16) Then
                    ' Change From VBA:  VBA is different from most programming languages
                    ' in that / of two integers gives you a floating point number (a single or
                    ' double).  This breaks with the C way of doing things, in which int / int
                    ' results in an int.  We need to cast ints as single in a division
                    ret = CDbl(CShort(ret)) / CDbl(count)
                ElseIf resType Is GetType(Double) Then
                    ret = CDbl(ret) / CDbl(count)
                ElseIf resType Is GetType(Single) Then
                    ret = CSng(ret) / CSng(count)
                End If

            End If

            Return ret

        End Function

        ''' <summary>
        ''' Wraps an already built element, bypassing ParseParameters; Result then uses it as
        ''' Elements(0).
        ''' </summary>
        Public Sub New(E As TExpressionElement)

            Elements.Add(E)

        End Sub

    End Class

    Public Class TExpressionMin
        Inherits TExpressionAggregate

        Public Sub New(exp1 As String)

            ParseParameters(exp1)

        End Sub


        Public Overrides Function Result(rows() As IFilterRow) As Object

            Dim TempElement = CType(Elements(0), TExpressionElement)
            Dim currentType As Type
            Dim ret As Object
            Dim tt = If(rows.Length > 0, TempElement.Result(rows(0)), Nothing)
            currentType = If(tt Is Nothing, Nothing, tt.GetType())
            ret = Nothing
            If TypeOf TempElement Is TExpressionSingleElement Then
                Dim resType As Type
                Dim currentResult As Object
                Dim compare As Object
                ' Aggregates on joins are not allowed.
                resType = Nothing
                For i As Integer = 0 To rows.Length - 1

                    currentResult = TempElement.Result(rows(i))
                    If currentResult Is Nothing OrElse currentResult Is DBNull.Value Then

                        Continue For

                    Else
                        resType = currentResult.GetType()
                        ' The first non-null value seeds ret; comparing it with itself gives 0 and
                        ' leaves it in place.
                        If ret Is Nothing Then
                            ret = currentResult
                        End If
                        ' CompareTo is looked up by reflection on the value's run-time type, so
                        ' any type that has it (String, DateTime and the numeric types) can be
                        ' ranked, not only numbers.
                        compare = resType.InvokeMember("CompareTo", Reflection.BindingFlags.InvokeMethod, Nothing, currentResult, New Object() {ret})
                        ' Strict less-than keeps the earlier of two equal values. Rows that are
                        ' all null leave ret as Nothing.
                        If CType(compare, Integer) < 0 Then
                            ret = currentResult
                        End If

                    End If

                Next
            End If
            Return ret

        End Function

    End Class


    Public Class TExpressionMax
        Inherits TExpressionAggregate


        Public Sub New(exp1 As String)

            ParseParameters(exp1)

        End Sub


        Public Overrides Function Result(rows() As IFilterRow) As Object

            Dim TempElement = CType(Elements(0), TExpressionElement)
            Dim currentType As Type
            Dim ret As Object
            Dim tt = If(rows.Length > 0, TempElement.Result(rows(0)), Nothing)
            currentType = If(tt Is Nothing, Nothing, tt.GetType())
            ret = Nothing
            If TypeOf TempElement Is TExpressionSingleElement Then
                Dim resType As Type
                Dim currentResult As Object
                Dim compare As Object
                ' Aggregates on joins are not allowed.
                resType = Nothing
                For i As Integer = 0 To rows.Length - 1

                    currentResult = TempElement.Result(rows(i))
                    If currentResult Is Nothing OrElse currentResult Is DBNull.Value Then

                        Continue For

                    Else
                        resType = currentResult.GetType()
                        If ret Is Nothing Then
                            ret = currentResult
                        End If
                        compare = resType.InvokeMember("CompareTo", Reflection.BindingFlags.InvokeMethod, Nothing, currentResult, New Object() {ret})
                        ' Strict greater-than keeps the earlier of two equal values. Rows that are
                        ' all null leave ret as Nothing.
                        If CType(compare, Integer) > 0 Then
                            ret = currentResult
                        End If

                    End If

                Next
            End If
            Return ret

        End Function


    End Class

End Namespace

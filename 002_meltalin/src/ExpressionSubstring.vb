''' <summary>
''' Implements a three-argument Substring function for expressions with a 1-based start. The
''' constructor splits the argument text, and ParseParameters hands the pieces to ParseExpression in
''' order. Result reads them back as Elements(0), (1) and (2), evaluates each against the row, then
''' cuts the string. Test always throws, so the function can only supply a value.
''' </summary>
Friend Class ExpressionSubstring
    Inherits ExpressionElement

    Public Sub New(ByVal exp As String)
        ParseParameters(exp)
        MyBase._ResultType = GetType(String)
    End Sub

    Public Overrides Function Result(ByVal Row As TMemRow) As Object
        Dim s As ExpressionElement = DirectCast(MyBase.Elements(0), ExpressionElement)
        Dim start As ExpressionElement = DirectCast(MyBase.Elements(1), ExpressionElement)
        Dim length As ExpressionElement = DirectCast(MyBase.Elements(2), ExpressionElement)

        Dim o_s As Object = s.Result(Row)
        Dim o_start As Object = start.Result(Row)
        Dim o_length As Object = length.Result(Row)

        ' Any argument that is Nothing or DBNull gives an empty string rather than an error.
        If ((o_s Is Nothing) OrElse (o_start Is Nothing) OrElse (o_length Is Nothing)) OrElse ((o_s Is DBNull.Value) OrElse (o_start Is DBNull.Value) OrElse (o_length Is DBNull.Value)) Then
            Return String.Empty
        End If

        Dim t_s As Type = o_s.GetType
        Dim t_start As Type = o_start.GetType
        Dim t_length As Type = o_length.GetType

        If t_s IsNot GetType(String) Then
            Throw New Exception
        End If

        If t_start IsNot GetType(Integer) Then
            Throw New EvaluateException("Type mismatch is function argument: Substring (), argument 2, excepted System.Int32")
        End If
        If t_length IsNot GetType(Integer) Then
            Throw New EvaluateException("Type mismatch is function argument: Substring (), argument 3, excepted System.Int32")
        End If

        Dim str As String = o_s.ToString
        Dim istart As Integer = Fix(CInt(o_start))
        Dim ilength As Integer = Fix(CInt(o_length))

        ' For "abcdef", start 2 and length 3 give 2+3-1=4, within 6, so Substring(1, 3) returns
        ' "bcd". Start 5 with length 10 runs past the end and returns the tail "ef". Start 7
        ' returns empty here.
        If (str.Length < istart) Then Return String.Empty

        If ((istart + ilength) - 1) > str.Length Then
            str = str.Substring(istart - 1)
        Else
            str = str.Substring(istart - 1, ilength)
        End If

        Return str
    End Function

    Public Overrides Function Test(ByVal Row As TMemRow) As Boolean
        Throw New EvaluateException
    End Function

    Private Sub ParseParameters(ByVal s As String)
        Dim i As Integer
        Dim InString As Boolean = False
        Dim pt1 As String = Nothing, pt2 As String = Nothing, pt3 As String = Nothing
        Dim lp As Integer
        Dim lows As String = s.ToLower

        pt1 = Nothing
        pt2 = Nothing
        pt3 = Nothing

        ' Skips past the keyword, matched without regard to case through the lowered copy, then
        ' drops everything up to and including the opening parenthesis.
        s = s.Substring(lows.IndexOf("substring") + 9)
        While Not (s.StartsWith("("))
            s = s.Remove(0, 1)
        End While

        s = s.Remove(0, 1)

        lp = 0
        For i = 0 To s.Length - 1
            ' The For bound is fixed on entry, but s shrinks after each split, so this guard ends
            ' the scan once i passes the new end.
            If i > s.Length - 1 Then Exit For
            If (s(i) = "'"c) Then
                InString = Not InString
            ElseIf (s(i) = "("c) AndAlso Not InString Then
                lp += 1
            ElseIf (s(i) = ")"c) AndAlso Not InString Then
                lp -= 1
            End If

            ' An argument ends at a comma outside quotes at depth zero, or at a closing
            ' parenthesis in the last position. The rest then becomes s, and i = -1 restarts the
            ' scan at index 0, so "Name, 2, 3)" yields "Name", " 2" and " 3".
            If ((((s(i) = ","c) AndAlso Not InString) AndAlso (lp = 0)) OrElse ((s(i) = ")"c) AndAlso (i = (s.Length - 1)))) Then
                If pt1 Is Nothing Then
                    pt1 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                ElseIf (pt2 Is Nothing) Then
                    pt2 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                ElseIf (pt3 Is Nothing) Then
                    pt3 = s.Substring(0, i)
                    s = s.Substring(i + 1)
                    i = -1
                Else
                    Throw New Exception
                End If
            End If
        Next
        ' Fewer than two arguments throws here, and a fourth throws inside the loop.
        If ((pt1 Is Nothing) OrElse (pt2 Is Nothing)) Then
            Throw New Exception
        End If

        MyBase.ParseExpression(pt1)
        MyBase.ParseExpression(pt2)
        MyBase.ParseExpression(pt3)
    End Sub

End Class

''' <summary>
''' Outcome of a code check: the formatted code, a success flag, and a line and column that stay -1
''' unless set.
''' </summary>
Public Class TCodeCheckResult
    Public FormatedCode As String
    Public OK As Boolean
    Public Line As Integer = -1
    Public Column As Integer = -1
End Class

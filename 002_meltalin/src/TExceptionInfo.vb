' Collects an exception and its whole chain of inner exceptions into one list, with the outermost
' at index 0 and the deepest cause last. The two properties read the two ends of that list.
Imports meltalin.VarPointer
Imports System.Text

Public Class TExceptionInfo
    Public Exceptions As New ArrayList

    Sub New(ByVal ex As Exception)
        FillExceptions(ex)
    End Sub

    Private Sub FillExceptions(ByVal ex As Exception)
        Exceptions.Add(ex)
        If Not ex.InnerException Is Nothing Then
            FillExceptions(ex.InnerException)
        End If
    End Sub

    ReadOnly Property InnerException() As Exception
        Get
            Return Exceptions.Item(Exceptions.Count - 1)
        End Get
    End Property

    ReadOnly Property [Exception]() As Exception
        Get
            Return Exceptions.Item(0)
        End Get
    End Property

    Public Function GetStack() As String
        Dim sb As New StringBuilder

        ' Walks from the deepest cause outwards, so the root error's message and stack trace come
        ' first, with a blank line between blocks.
        For i = Exceptions.Count - 1 To 0 Step -1
            Dim ex As Exception = Exceptions.Item(i)
            sb.Append("[" & ex.GetType.Name & ": " & ex.Message & "]" & vbNewLine)
            sb.Append(ex.StackTrace)

            If i <> 0 Then
                sb.Append(vbNewLine & vbNewLine)
            End If
        Next

        Return sb.ToString
    End Function

End Class

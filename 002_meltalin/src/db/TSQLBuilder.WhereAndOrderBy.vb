' Two string lists used by TSQLBuilder for its WHERE and ORDER BY parts, each entry one finished
' text fragment. Where entries have the form left=right with no spaces, for example Add("ID", "5")
' stores "ID=5". Order-by entries are the column followed by ASC or DESC.
Imports System.Data.SqlClient

Namespace db
Partial Public Class TSQLBuilder
    Partial Public Class _TWhereList : Inherits TStringList
        Public Overloads Function Add(ByVal ExpressionLeft As String, _
                           ByVal ExpressionRight As String) As Integer
            Return MyBase.Add(ExpressionLeft & "=" & ExpressionRight)
        End Function

        Public Overloads Function Add(ByVal Expression As String, ByVal Value As Object, ByVal VarType As ESQLVarType) As Integer
            ' The value goes through CVert.ToDBValue for VarType before being joined to the
            ' expression.
            Return MyBase.Add(Expression & "=" & CVert.ToDBValue(Value, VarType))
        End Function
    End Class

    Partial Public Class _TOrderByList : Inherits TStringList
        Overloads Function Add(ByVal Column As String, ByVal Ascending As EDBAscending) As Integer
            Dim e As String

            ' Values that meltalinFunctions.CheckEnum rejects throw here. Any accepted value other
            ' than ASC becomes DESC, and Add("Name", EDBAscending.ASC) stores "Name ASC".
            If Not meltalinFunctions.CheckEnum(Ascending) Then Throw New Exception("TSQLBuilder._TOrderByList.Add(): Ungültiges EDBAscending")

            If Ascending = EDBAscending.ASC Then e = "ASC" Else e = "DESC"
            Return MyBase.Add(Column & " " & e)
        End Function
    End Class
End Class
End Namespace

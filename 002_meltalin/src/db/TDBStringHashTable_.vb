' Stores string values after converting each one through CVert.ToDBValue for the given SQL
' variable type.
Namespace db
Public Class TDBStringHashTable_ : Inherits TStringHashTable
    Public Shadows Function Add(ByVal key As String, ByVal value As String, ByVal VarType As ESQLVarType) As Object
        MyBase.Add(key, CVert.ToDBValue(value, VarType))
    End Function
End Class
End Namespace

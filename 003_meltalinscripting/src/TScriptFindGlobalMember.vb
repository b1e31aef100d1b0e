' Looks up wrapped members by their exact name; an unknown name yields Nothing, and adding a
' second member with an existing name throws.
Imports System.Reflection

Public Class TScriptFindGlobalMember
    Implements IScriptFindMember

    Private hash As New Hashtable

    Public Function GetMember(ByVal MethodName As String) As TScriptObjectMember Implements IScriptFindMember.GetMember
        Return CType(hash(MethodName), TScriptObjectMember)
    End Function

    Public Sub AddMember(ByVal Member As MemberInfo)
        Dim m = New TScriptObjectMemberNative(Member, Nothing)
        hash.Add(Member.Name, m)
    End Sub

End Class

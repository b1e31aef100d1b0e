' Estimates how many bytes objects, types and loaded modules take up by walking their fields
' through reflection. Module and type totals come down to the static fields of each type, which
' are sized by GetSize. GetSize gives fixed byte counts per TypeCode and passes other objects to
' GetSizeObject. GetSizeObject adds an 8-byte header plus the object's fields or array elements,
' calling GetSize again for each. MaxLevel caps that recursion. The instance remembers objects and
' static fields it has counted, so later calls on the same instance count those as 4-byte
' references only.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection


Public Class TObjectSize

    ''' <summary>
    ''' Depth limit for opening objects; with the default 0, every value of TypeCode Object counts
    ''' as a 4-byte reference and is never opened.
    ''' </summary>
    Public MaxLevel As Integer = 0

    Dim ObjectType As Type = GetType(Object)
    ''' <summary>
    ''' Reference objects already counted, compared by Equals and GetHashCode, so distinct but equal
    ''' objects count once; the table is never cleared between calls.
    ''' </summary>
    Dim ObjList As New Hashtable
    ''' <summary>
    ''' Static fields already counted, so a static shared by many instances adds its size once.
    ''' </summary>
    Dim StaticList As New Hashtable
    Dim FilterTyp As New Hashtable
    Dim FilterObject As New Hashtable


    Public Function GetSizeOfModules()
        Dim Size As Integer = 0
        For Each a In AppDomain.CurrentDomain.GetAssemblies
            For Each m In a.GetModules
                Size += GetSizeOfModule(m)
            Next
        Next
        Return Size
    End Function

    Public Function GetSizeOfModule(ByVal m As [Module])
        Dim Size As Integer = 0
        For Each t In m.GetTypes
            Size += GetSizeOfType(t)
        Next
        Return Size
    End Function


    Public Function GetSizeOfType(ByVal t As Type, Optional ByVal NestedTypes As Boolean = False)
        Dim Size As Integer

        ' Static field values of open generic types cannot be read, so such types contribute only
        ' their nested types.
        Dim fis = If(t.ContainsGenericParameters, New FieldInfo() {}, t.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic))
        For Each fi In fis
            Dim o = fi.GetValue(Nothing)
            If o Is Nothing Then
                Size += 4
            Else
                Size += GetSize(o)
            End If
        Next

        For Each i In t.GetNestedTypes(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            Size += GetSizeOfType(i, NestedTypes)
        Next
        Return Size
    End Function


    Public Function GetSize(ByVal obj As Object)
        ' obj must not be Nothing, since its runtime type supplies the TypeCode; enums take the
        ' code of their underlying integer type.
        Return GetSize(obj, Type.GetTypeCode(obj.GetType))
    End Function

    Public Function GetSize(ByVal obj As Object, ByVal tc As TypeCode)
        Return GetSize(obj, tc, 0)
    End Function

    ''' <summary>
    ''' Level is how deep the walk is; primitive codes return fixed sizes, e.g. the String "abc"
    ''' gives 3*2 + 4 + 4 = 14.
    ''' </summary>
    Public Function GetSize(ByVal obj As Object, ByVal tc As TypeCode, ByVal Level As Integer)
        Select Case tc
            Case TypeCode.Boolean
                Return 1
            Case TypeCode.Byte
                Return 1
            Case TypeCode.Char
                Return 2
            Case TypeCode.DateTime
                Return 8
            Case TypeCode.DBNull
                Return 1
            Case TypeCode.Decimal
                Return 16
            Case TypeCode.Double
                Return 8
            Case TypeCode.Empty
                Return 1
            Case TypeCode.Int16
                Return 2
            Case TypeCode.Int32
                Return 4
            Case TypeCode.Int64
                Return 8
            Case TypeCode.Object
                If obj Is Nothing Then Return 4
                ' Example: with MaxLevel 1 the top object is opened at Level 1, but objects in its
                ' fields arrive with Level 1, fail 1 < 1 and count 4 each.
                If Level < Me.MaxLevel Then
                    If TypeOf obj Is Pointer Then Return 4
                    If TypeOf obj Is Type Then Return 4
                    Return GetSizeObject(obj, tc, Level + 1)
                Else
                    Return 4
                End If
            Case TypeCode.SByte
                Return 1
            Case TypeCode.Single
                Return 4
            Case TypeCode.String
                Return CStr(obj).Length * 2 + 4 + 4
            Case TypeCode.UInt16
                Return 2
            Case TypeCode.UInt32
                Return 4
            Case TypeCode.UInt64
                Return 8
        End Select
    End Function

    Private Function GetSizeObject(ByVal obj As Object, ByVal tc As TypeCode, ByVal Level As Integer)
        Dim objType As Type = obj.GetType
        If obj Is Nothing Then Return 4
        ' Only reference objects are recorded, so each boxed value type is counted every time it
        ' appears; an exception from hashing the object is caught and sizing goes on without
        ' recording it.
        Try
            If Not objType.IsValueType Then
                ' A repeat of a counted object, including a cycle back to an ancestor, costs only
                ' a 4-byte reference, which also ends the recursion.
                If ObjList.Contains(obj) Then Return 4
                ObjList.Add(obj, Nothing)
            End If
        Catch ex As Exception
            Dim s As String = ""
        End Try
        If FilterTyp.Contains(objType) Then Return 4
        If FilterObject.Contains(obj) Then Return 4

        Dim size As Integer = 8
        ' Array elements are sized at the array's own Level, so an array uses no depth step; e.g.
        ' an Integer array of 3 gives 8 + 3*4 = 20.
        If objType.IsArray Then
            Dim a As Array = obj
            Dim dim_ As Integer = objType.GetArrayRank
            ' Ranks 1 to 3 are walked; a higher rank matches no case and returns only the 8-byte
            ' header.
            Select Case dim_
                Case 1
                    Dim aLength = a.GetLength(0)
                    For i As Integer = 0 To aLength - 1
                        Dim v = a.GetValue(i)
                        If v Is Nothing Then
                            size += 4
                        Else
                            size += GetSize(v, Type.GetTypeCode(v.GetType), Level)
                        End If
                    Next
                Case 2
                    Dim aLength1 = a.GetLength(0)
                    Dim aLength2 = a.GetLength(1)
                    For i As Integer = 0 To aLength1 - 1
                        For j As Integer = 0 To aLength2 - 1
                            Dim v = a.GetValue(i, j)
                            If v Is Nothing Then
                                size += 4
                            Else
                                size += GetSize(v, Type.GetTypeCode(v.GetType), Level)
                            End If
                        Next
                    Next
                Case 3
                    Dim aLength1 = a.GetLength(0)
                    Dim aLength2 = a.GetLength(1)
                    Dim aLength3 = a.GetLength(2)
                    For i As Integer = 0 To aLength1 - 1
                        For j As Integer = 0 To aLength2 - 1
                            For k As Integer = 0 To aLength3 - 1
                                Dim v = a.GetValue(i, j, k)
                                If v Is Nothing Then
                                    size += 4
                                Else
                                    size += GetSize(v, Type.GetTypeCode(v.GetType), Level)
                                End If
                            Next
                        Next
                    Next
            End Select

            Return size
        Else
            ' Public fields come from the first call, non-public ones from each class up the base
            ' chain; the flag sets don't overlap, so no field is listed twice.
            Dim fields As New ArrayList
            fields.AddRange(objType.GetFields(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public))
            Dim ot As Type = objType
            While Not ot Is ObjectType
                fields.AddRange(ot.GetFields(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                ot = ot.BaseType
            End While

            ' Example: an object holding an Integer and the String "ab" gives 8 + 4 + (2*2 + 8) =
            ' 24.
            For Each fi As FieldInfo In fields
                If Not fi.IsStatic Then
                    Dim o = fi.GetValue(obj)
                    If o Is Nothing Then
                        size += 4
                    Else
                        size += GetSize(o, Type.GetTypeCode(o.GetType), Level)
                    End If
                Else
                    ' A static field is read once per instance of this class; later occurrences
                    ' add nothing.
                    If Not StaticList.Contains(fi) Then
                        StaticList.Add(fi, Nothing)
                        Dim o = fi.GetValue(obj)
                        If o Is Nothing Then
                            size += 4
                        Else
                            size += GetSize(o, Type.GetTypeCode(o.GetType), Level)
                        End If
                    End If

                End If
            Next
            Return size
        End If
    End Function

    Public Sub AddFilterType(ByVal t As Type)
        ' Hashtable.Add throws ArgumentException if the same type, or the same object in
        ' AddFilterObject, is registered twice.
        FilterTyp.Add(t, Nothing)
    End Sub

    Public Sub AddFilterObject(ByVal obj As Object)
        FilterObject.Add(obj, Nothing)
    End Sub
End Class

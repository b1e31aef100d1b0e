' Typed list of TMemberField objects on TCollectionBase. Every member works on InnerList directly
' instead of using the Base* helpers. Reads cast each element back to TMemberField.
Option Explicit On
Option Infer Off

Namespace Reflect
Public Class TMemberFieldList : Inherits TCollectionBase

    Public Overridable Function Add(ByVal Value As TMemberField) As Integer
        ' Returns the index InnerList.Add reports for the new element.
        Return (InnerList.Add(Value))
    End Function

    Default Public Overridable Property Item(ByVal Index As Integer) As TMemberField
        Get
            ' The CType throws if an element that is not a TMemberField was placed in InnerList by
            ' other means.
            Return CType(InnerList.Item(Index), TMemberField)
        End Get
        Set(ByVal Value As TMemberField)
            InnerList.Item(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TMemberField)
        InnerList.Insert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As TMemberField)
        InnerList.Remove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As TMemberField) As Boolean
        Return InnerList.Contains(Value)
    End Function

    Public Overridable Function ToArray() As TMemberField()
        ' Passing the element type makes InnerList build a TMemberField() array, which the CType
        ' then casts.
        Return CType(InnerList.ToArray(GetType(TMemberField)), TMemberField())
    End Function

    Public Overridable Function IndexOf(ByVal Value As TMemberField) As Integer
        ' The IndexOf and LastIndexOf overloads pass Start and Count straight through, so range
        ' checks on them come from InnerList.
        Return InnerList.IndexOf(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TMemberField, ByVal Start As Integer) As Integer
        Return InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TMemberField, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TMemberField) As Integer
        Return InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TMemberField, ByVal Start As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TMemberField, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function
End Class
End Namespace

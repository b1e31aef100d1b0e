' Gives the protected members of CCollectionBase a public list interface. Add, Insert, Remove and
' Contains go through the overridable Base methods, so a subclass that overrides those also
' changes these calls. IndexOf, LastIndexOf and ToArray read InnerList directly.
Namespace Types
''' <summary>
''' Dynamisches Array für beliebige Objekte
''' </summary>
<ScriptType()> _
Public Class CObjectList
    Inherits CCollectionBase

    Public Overridable Function Add(ByVal Value As Object) As Integer
        Return MyBase.BaseAdd(Value)
    End Function

    ''' <summary>
    ''' Shadows swaps the protected default indexer for a public one; an index outside 0 to Count -
    ''' 1 throws from the ArrayList.
    ''' </summary>
    Public Overridable Default Shadows Property Item(ByVal Index As Integer) As Object
        Get
            Return MyBase.IListItem(Index)
        End Get
        Set(ByVal Value As Object)
            MyBase.IListItem(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As Object)
        MyBase.BaseInsert(Index, (Value))
    End Sub

    Public Overridable Sub Remove(ByVal Value As Object)
        MyBase.BaseRemove(Value)
    End Sub
    Public Overridable Function Contains(ByVal Value As Object) As Boolean
        Return MyBase.BaseContains(Value)
    End Function

    Public Overridable Function ToArray() As Object()
        ' The array is created with element type Object, so it can be returned as Object().
        Return MyBase.InnerList.ToArray(GetType(Object))
    End Function

    Public Overridable Function IndexOf(ByVal Value As Object) As Integer
        Return MyBase.InnerList.IndexOf(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As Object, ByVal Start As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As Object, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return MyBase.InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As Object) As Integer
        Return MyBase.InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As Object, ByVal Start As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start)
    End Function

    ''' <summary>
    ''' The search runs backward and Start is the first index checked: Start 5 and Count 3 check
    ''' indexes 5, 4, 3.
    ''' </summary>
    Public Overridable Function LastIndexOf(ByVal Value As Object, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return MyBase.InnerList.LastIndexOf(Value, Start, Count)
    End Function
End Class
End Namespace

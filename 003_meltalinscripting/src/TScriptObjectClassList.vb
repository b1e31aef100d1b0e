''' <summary>
''' Typed list of TScriptObjectClass items over TCollectionBase. Each member casts or passes its
''' arguments straight to the base methods or to InnerList, so index rules, bounds checks and search
''' direction are those of the base storage. The typed signatures keep callers from putting other
''' object types into the list.
''' </summary>
Public Class TScriptObjectClassList
    Inherits TCollectionBase
    Public Overridable Function Add(ByVal Value As TScriptObjectClass) As Integer
        Return MyBase.BaseAdd(Value)
    End Function
    Public Default Overridable Property Item(ByVal Index As Integer) As TScriptObjectClass
        Get
            Return CType(MyBase.BaseItem(Index), TScriptObjectClass)
        End Get
        Set(ByVal Value As TScriptObjectClass)
            MyBase.BaseItem(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Int32, ByVal Value As TScriptObjectClass)
        MyBase.BaseInsert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As TScriptObjectClass)
        MyBase.BaseRemove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As TScriptObjectClass) As Boolean
        Return MyBase.BaseContains(Value)
    End Function

    Public Overridable Function ToArray() As TScriptObjectClass()
        ' Asks InnerList for an array of TScriptObjectClass elements, so the result needs no
        ' per-item cast.
        Return CType(Me.InnerList.ToArray(GetType(TScriptObjectClass)), TScriptObjectClass())
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptObjectClass) As Int32
        Return InnerList.IndexOf(Value)
    End Function

    ''' <summary>
    ''' Start and Count are passed unchanged to InnerList, which decides their range and search
    ''' direction.
    ''' </summary>
    Public Overridable Function IndexOf(ByVal Value As TScriptObjectClass, ByVal Start As Int32) As Int32
        Return InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptObjectClass, ByVal Start As Int32, ByVal Count As Int32) As Int32
        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectClass) As Int32
        Return InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectClass, ByVal Start As Int32) As Int32
        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectClass, ByVal Start As Int32, ByVal Count As Int32) As Int32
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function

End Class

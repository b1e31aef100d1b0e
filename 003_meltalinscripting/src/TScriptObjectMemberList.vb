''' <summary>
''' Typed list of TScriptObjectMember items over TCollectionBase, with each member passing its
''' arguments straight to the base methods or to InnerList. It adds one operation, SortByName, which
''' hands a name comparer to the base Sort so members can be ordered by name.
''' </summary>
Public Class TScriptObjectMemberList
    Inherits TCollectionBase
    Public Overridable Function Add(ByVal Value As TScriptObjectMember) As Integer
        Return MyBase.BaseAdd(Value)
    End Function
    Public Default Overridable Property Item(ByVal Index As Integer) As TScriptObjectMember
        Get
            Return CType(MyBase.BaseItem(Index), TScriptObjectMember)
        End Get
        Set(ByVal Value As TScriptObjectMember)
            MyBase.BaseItem(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Int32, ByVal Value As TScriptObjectMember)
        MyBase.BaseInsert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As TScriptObjectMember)
        MyBase.BaseRemove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As TScriptObjectMember) As Boolean
        Return MyBase.BaseContains(Value)
    End Function

    Public Overridable Function ToArray() As TScriptObjectMember()
        Return CType(Me.InnerList.ToArray(GetType(TScriptObjectMember)), TScriptObjectMember())
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptObjectMember) As Int32
        Return InnerList.IndexOf(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptObjectMember, ByVal Start As Int32) As Int32
        Return InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptObjectMember, ByVal Start As Int32, ByVal Count As Int32) As Int32
        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectMember) As Int32
        Return InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectMember, ByVal Start As Int32) As Int32
        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptObjectMember, ByVal Start As Int32, ByVal Count As Int32) As Int32
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function

    ''' <summary>
    ''' Compares two members by Name with String.CompareTo, which is culture-sensitive; a member
    ''' whose Name is Nothing as the first argument throws, and every item must be a
    ''' TScriptObjectMember or the cast fails.
    ''' </summary>
    Private Class TSortByName
        Implements System.Collections.IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return CType(x, TScriptObjectMember).Name.CompareTo(CType(y, TScriptObjectMember).Name)
        End Function
    End Class

    ''' <summary>
    ''' Sorts the list itself rather than returning a copy; members with equal names compare as 0.
    ''' </summary>
    Public Sub SortByName()
        Me.Sort(New TSortByName)
    End Sub

End Class

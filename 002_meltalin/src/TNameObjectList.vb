''' <summary>
''' Maps String names to Object values on a TDictionaryBase store, refusing a Nothing key on Add and
''' on the indexer's setter. ReferenceEquals tests only for Nothing, so an empty-string key is
''' accepted even though VB's = would treat it as equal to Nothing.
''' </summary>
Public Class TNameObjectList
    Inherits TDictionaryBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Overloads Sub Add(Key As String, Value As Object)
        If ReferenceEquals(Key, Nothing) Then Throw New Exception("TNameObjectList.Add(): Key darf nicht Nothing sein")
        BaseAdd(Key, Value)
    End Sub

    Default Overridable Shadows Property Item(Key As String) As Object
        Get
            Return MyBase.Item(Key)
        End Get
        Set(value As Object)
            If ReferenceEquals(Key, Nothing) Then Throw New Exception("TNameObjectList.Item(): Key darf nicht Nothing sein")
            MyBase.Item(Key) = value
        End Set
    End Property

    Overridable Shadows Sub Remove(Key As String)
        BaseRemove(Key)
    End Sub

    Overridable Shadows Function ContainsKey(Key As String) As Boolean
        ContainsKey = BaseContainsKey(Key)
    End Function

End Class

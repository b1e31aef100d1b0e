''' <summary>
''' The concrete sorted list over TSortedListBase, with Object keys and values.
''' </summary>
<Serializable()> _
Public Class TSortedList
    Inherits TSortedListBase

    ''' <summary>
    ''' True: Item throws for a missing key; False: it returns Nothing.
    ''' </summary>
    Public ShowExceptionIfKeyNotExists As Boolean = True

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal initialCapacity As Integer)
        MyBase.New(initialCapacity)
    End Sub

    Public Sub New(ByVal Comparer As IComparer)
        MyBase.New(Comparer)
    End Sub

    Public Sub New(ByVal Comparer As IComparer, ByVal Capacity As Integer)
        MyBase.New(Comparer, Capacity)
    End Sub

    Public Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Public Sub New(ByVal Dictionary As IDictionary, ByVal Comparer As IComparer)
        MyBase.New(Dictionary, Comparer)
    End Sub

    Public Overridable Sub Add(ByVal Key As Object, ByVal Value As Object)
        BaseAdd(Key, Value)
    End Sub

    Default Public Overridable Property Item(ByVal Key As Object) As Object
        Get
            ' The existence check runs only when ShowExceptionIfKeyNotExists is True. When it is
            ' False, a missing key is left to whatever MyBase.Item returns. The key enters the
            ' message through CStr, so it must convert to String.
            If ShowExceptionIfKeyNotExists AndAlso Not BaseContainsKey(Key) Then
                Throw New Exception("TSortedList.Item(" & CStr(Key) & "): Eintrag nicht gefunden")
            End If
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As Object)
            ' Setting never checks the flag, and the assignment goes straight to the base indexer.
            MyBase.Item(Key) = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains and ContainsKey both test keys only, through BaseContainsKey, and neither looks at
    ''' values.
    ''' </summary>
    Public Overridable Function Contains(ByVal Key As Object) As Boolean
        Return BaseContainsKey(Key)
    End Function

    Public Overridable Function ContainsKey(ByVal Key As Object) As Boolean
        Return BaseContainsKey(Key)
    End Function

    Public Overridable Sub Remove(ByVal Key As Object)
        BaseRemove(Key)
    End Sub

    ''' <summary>
    ''' IndexOfKey and IndexOfValue bypass the Base methods and ask InnerList directly. Their
    ''' positions are the ones ItemByIndex and KeyByIndex take.
    ''' </summary>
    Public Function IndexOfKey(ByVal Key As Object) As Integer
        Return InnerList.IndexOfKey(Key)
    End Function

    Public Function IndexOfValue(ByVal Value As Object) As Integer
        Return InnerList.IndexOfValue(Value)
    End Function

    ''' <summary>
    ''' The setter replaces the value at Index and leaves its key in place.
    ''' </summary>
    Public Overridable Property ItemByIndex(ByVal Index As Integer) As Object
        Get
            Return InnerList.GetByIndex(Index)
        End Get
        Set(ByVal Value As Object)
            InnerList.SetByIndex(Index, Value)
        End Set
    End Property

    ''' <summary>
    ''' There is no setter, so a key cannot be replaced by position.
    ''' </summary>
    Public Overridable ReadOnly Property KeyByIndex(ByVal Index As Integer) As Object
        Get
            Return InnerList.GetKey(Index)
        End Get
    End Property
End Class

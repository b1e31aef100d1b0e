''' <summary>
''' Keeps an index-ordered list of DictionaryEntry key/value pairs on top of TCollectionBase's
''' InnerList. The typed Add, Item, Insert, search and ToArray members wrap the untyped InnerList.
''' FromString and CreateFromString hand the list to CVert for parsing. The ToString overloads hand
''' it to CVert for formatting, by default with ';' between entries and '=' between key and value.
''' </summary>
Public Class TEntryList
    Inherits TCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Function Add(Value As DictionaryEntry) As Integer
        Return InnerList.Add(Value)
    End Function

    Overridable Function Add(Key As Object, Value As Object) As Integer
        ' Key and Value go into one DictionaryEntry, so a later Remove, Contains or IndexOf must
        ' match both the key and the value. A DictionaryEntry compares equal only when both fields
        ' are equal.
        Dim oeEntry As New DictionaryEntry(Key, Value)
        Return InnerList.Add(oeEntry)
    End Function

    Overridable Default Property Item(Index As Integer) As DictionaryEntry
        Get
            ' Unboxes the stored element, so an element that is not a DictionaryEntry makes the
            ' cast fail with an InvalidCastException.
            Return CType(InnerList.Item(Index), DictionaryEntry)
        End Get
        Set(value As DictionaryEntry)
            InnerList.Item(Index) = value
        End Set
    End Property

    Overridable Sub Insert(Index As Integer, Value As DictionaryEntry)
        InnerList.Insert(Index, Value)
    End Sub

    Overridable Sub Remove(Value As DictionaryEntry)
        InnerList.Remove(Value)
    End Sub

    Overridable Function Contains(Value As DictionaryEntry) As Boolean
        Contains = BaseContains(Value)
    End Function

    Overridable Function ToArray() As DictionaryEntry()
        ' Passing the element type makes the copy a DictionaryEntry() rather than an Object()
        ' array, which lets the CType succeed.
        ToArray = CType(InnerList.ToArray(GetType(DictionaryEntry)), DictionaryEntry())
    End Function

    Overridable Function IndexOf(Value As DictionaryEntry) As Integer
        IndexOf = InnerList.IndexOf(Value)
    End Function

    Overridable Function IndexOf(Value As DictionaryEntry, Start As Integer) As Integer
        IndexOf = InnerList.IndexOf(Value, Start)
    End Function

    Overridable Function IndexOf(Value As DictionaryEntry, Start As Integer, Count As Integer) As Integer
        IndexOf = InnerList.IndexOf(Value, Start, Count)
    End Function

    Overridable Function LastIndexOf(Value As DictionaryEntry) As Integer
        LastIndexOf = InnerList.LastIndexOf(Value)
    End Function

    Overridable Function LastIndexOf(Value As DictionaryEntry, Start As Integer) As Integer
        LastIndexOf = InnerList.LastIndexOf(Value, Start)
    End Function

    Overridable Function LastIndexOf(Value As DictionaryEntry, Start As Integer, Count As Integer) As Integer
        LastIndexOf = InnerList.LastIndexOf(Value, Start, Count)
    End Function

    Overridable Sub FromString(Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=")
        CVert.EntryListFromString(Me, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Sub

    Public Shared Function CreateFromString(Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=") As TEntryList
        ' Fills a new, empty list, so the result holds only the entries parsed from Expression.
        CreateFromString = New TEntryList
        CreateFromString.FromString(Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    Public Overrides Function ToString() As String
        ' ToString() chains to ToString(";") and then to ToString(";", "="), so every overload
        ' ends in CVert.EntryListToString with those defaults unless others are given.
        ToString = ToString(";")
    End Function

    Public Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String) As String
        ToString = ToString(SeperatorBetweenKeyItems, "=")
    End Function

    Public Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String, SeperatorBetweenKeyAndItem As String) As String
        ToString = CVert.EntryListToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

End Class

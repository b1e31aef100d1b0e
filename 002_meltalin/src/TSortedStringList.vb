''' <summary>
''' A TSortedList whose indexer and Add take String keys and values, plus conversion to and from a
''' delimited text form. The text conversions hand the work to CVert.DictionaryToString and
''' CVert.DictionaryFromString. By default, ';' separates entries and '=' separates a key from its
''' value.
''' </summary>
Public Class TSortedStringList
    Inherits TSortedList
    Default Overridable Overloads Property Item(Key As String) As String
        Get
            ' The stored value passes through CStr on read, so a non-string value added through
            ' the base class comes back converted to String.
            Return CStr(MyBase.Item(Key))
        End Get
        Set(value As String)
            MyBase.Item(Key) = value
        End Set
    End Property

    Overridable Overloads Sub Add(Key As String, Value As String)
        MyBase.Add(Key, Value)
    End Sub

    ''' <summary>
    ''' Converts the Collection into a string
    ''' </summary>
    Overloads Function ToString(Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=") As String
        ' Both separators are passed unchanged to CVert, which builds the text.
        Return meltalin.CVert.DictionaryToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    ''' <summary>
    ''' Builds a new list from text, using the same default separators as ToString.
    ''' </summary>
    Public Shared Function CreateFromString(Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=") As TSortedStringList
        Dim ht As New TSortedStringList
        meltalin.CVert.DictionaryFromString(ht, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
        Return ht
    End Function

    ''' <summary>
    ''' Fills this instance and returns the instance itself.
    ''' </summary>
    Public Function FromString(ByRef Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=") As TSortedStringList
        ' Fills this instance in place and returns Me, so the call can be chained, for example New
        ' TSortedStringList().FromString(s).
        meltalin.CVert.DictionaryFromString(Me, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
        Return Me
    End Function

    Sub New()
        MyBase.New()
    End Sub

    Sub New(initialCapacity As Integer)
        MyBase.New(initialCapacity)
    End Sub

    Sub New(Comparer As IComparer)
        MyBase.New(Comparer)
    End Sub

    Sub New(Comparer As System.Collections.IComparer, Capacity As Integer)
        MyBase.New(Comparer, Capacity)
    End Sub

    Sub New(Dictionary As System.Collections.IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Sub New(Dictionary As System.Collections.IDictionary, Comparer As System.Collections.IComparer)
        MyBase.New(Dictionary, Comparer)
    End Sub
End Class

' Maps Integer keys to Integer values on a TDictionaryBase store. The typed Add, Item, Remove and
' ContainsKey go through the protected Base hooks. This class overrides those hooks so every key,
' and each added or assigned value, passes through CInt before the base store sees it. FromString
' parses text into a TEntryList via CVert and converts each entry, ToString formats through CVert,
' and Sum totals the values.
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' Key, Value auch noch später kastbar
''' </summary>
Public Class TIntegerHashTable
    Inherits TDictionaryBase


    Public Sub New()
        MyBase.New(New Hashtable)
    End Sub

    Public Sub New(KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists Then
            SetInnerList(New TKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Public Sub New(Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Sub Add(Key As Integer, Value As Integer)
        BaseAdd(Key, Value)
    End Sub

    Default Overridable Shadows Property Item(Key As Integer) As Integer
        Get
            ' BaseItem is the overridden hook below, so the key is converted to Integer before
            ' lookup and the result is converted again here.
            Return CInt(BaseItem(Key))
        End Get
        Set(value As Integer)
            BaseItem(Key) = value
        End Set
    End Property

    Overridable Shadows Sub Remove(Key As Integer)
        BaseRemove(Key)
    End Sub

    Overridable Shadows Function ContainsKey(Key As Integer) As Boolean
        ContainsKey = BaseContainsKey(Key)
    End Function

#Region "Serialisieren"
    Overrides Function ToString() As String
        ToString = Me.ToString(";", "=")
    End Function

    Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String) As String
        ToString = Me.ToString(SeperatorBetweenKeyItems, "=")
    End Function

    Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String, SeperatorBetweenKeyAndItem As String) As String
        ToString = CVert.DictionaryToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

#End Region

    Function Sum() As Integer
        Sum = 0
        Dim omElement As Object
        For Each omElement In Values
            ' Each value is converted with CInt and added to the running total. An empty table
            ' gives 0, and for values 2 and 5 the loop yields 7.
            Sum = Sum + CInt(omElement)
        Next
    End Function

    ''' <summary>
    ''' Erzeugt die Hashtable aus einem string aus String
    ''' </summary>
    Shared Function FromString(ByRef Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=", Optional IgnoreDuplicatedKeys As Boolean = False) As TIntegerHashTable
        Dim lstEntries As New TEntryList
        Dim oeEntry As DictionaryEntry
        CVert.EntryListFromString(lstEntries, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)

        FromString = New TIntegerHashTable
        For Each oeEntry In lstEntries
            ' With the flag set, the entry is assigned through the indexer, so a key that appears
            ' twice is written again instead of being passed to Add. Without the flag, Add is used
            ' for every entry.
            If IgnoreDuplicatedKeys Then
                FromString.Item(CInt(oeEntry.Key)) = CInt(oeEntry.Value)
            Else
                FromString.Add(CInt(oeEntry.Key), CInt(oeEntry.Value))
            End If
        Next
    End Function


    Protected Overrides Sub BaseAdd(key As Object, value As Object)
        ' Converting here makes the string "3" and the integer 3 land on the same Integer key.
        ' Text that CInt cannot read throws before anything is stored.
        MyBase.BaseAdd(CInt(key), CInt(value))
    End Sub

    Protected Overrides Function BaseContainsKey(Key As Object) As Boolean
        Return MyBase.BaseContainsKey(CInt(Key))
    End Function

    Protected Overrides Property BaseItem(key As Object) As Object
        Get
            Return MyBase.Item(CInt(key))
        End Get
        Set(Value As Object)
            MyBase.Item(CInt(key)) = CInt(Value)
        End Set
    End Property

    Protected Overrides Sub BaseRemove(key As Object)
        MyBase.BaseRemove(CInt(key))
    End Sub

End Class

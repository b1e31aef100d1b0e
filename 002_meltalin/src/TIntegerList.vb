' Keeps an index-ordered list of Integer values on TCollectionBase's InnerList. Typed members box
' values in and unbox them with CInt on the way out. AddRange and ConvertToStrings pass every
' stored element through CInt so later reads find Integers. FromString, CreateFromString and the
' Text property parse separator-delimited text, and the ToString overloads format through CVert
' with ';' as the default separator.
Imports System.Collections.Generic

Public Class TIntegerList
    Inherits TCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(col As Collections.ICollection)
        ' The source's Count goes to the base constructor before AddRange copies and converts the
        ' elements. col cannot be Nothing, because its Count is read first.
        MyBase.New(col.Count)
        AddRange(col)
    End Sub

    Overridable Function Add(Value As Integer) As Integer
        Return BaseAdd(Value)
    End Function

    Overridable Default Property Item(Index As Integer) As Integer
        Get
            Return CInt(MyBase.Item(Index))
        End Get
        Set(value As Integer)
            MyBase.Item(Index) = value
        End Set
    End Property

    Overridable Sub Insert(Index As Integer, Value As Integer)
        BaseInsert(Index, Value)
    End Sub

    Overridable Sub Remove(Value As Integer)
        BaseRemove(Value)
    End Sub

    Overridable Function Contains(Value As Integer) As Boolean
        Return BaseContains(Value)
    End Function

    Overridable Function ToArray() As Integer()
        Return CType(Me.InnerList.ToArray(GetType(Integer)), Integer())
    End Function

    Overridable Function IndexOf(Value As Integer) As Integer
        Return InnerList.IndexOf(Value)
    End Function

    Overridable Function IndexOf(Value As Integer, Start As Integer) As Integer
        Return InnerList.IndexOf(Value, Start)
    End Function

    Overridable Function IndexOf(Value As Integer, Start As Integer, Count As Integer) As Integer
        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Overridable Function LastIndexOf(Value As Integer) As Integer
        Return InnerList.LastIndexOf(Value)
    End Function

    Overridable Function LastIndexOf(Value As Integer, Start As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Overridable Function LastIndexOf(Value As Integer, Start As Integer, Count As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function

    Overridable Function ValueCount(Value As Integer) As Integer
        Return BaseValueCount(Value)
    End Function

    Overridable Sub AddValues(ParamArray Values() As Integer)
        InnerList.AddRange(Values)
    End Sub

    Public Overrides Sub AddRange(Collection As Collections.ICollection)
        InnerList.AddRange(Collection)
        ' Runs over the whole list, not only the new range, replacing each element with its CInt
        ' value. An element CInt cannot convert throws after the range has already been appended.
        ConvertToStrings()
    End Sub

    Overridable Sub ConvertToStrings()
        Dim i As Integer
        For i = 0 To Count - 1
            InnerList.Item(i) = CInt(InnerList.Item(i))
        Next
    End Sub

    Overridable Sub DeleteItemsWhere(Value As Integer)
        BaseDeleteItemsWhere(Value)
    End Sub
#Region "Serialisieren"
    Public Shared Function CreateFromString(Expression As String, Optional Seperator As String = ";") As TIntegerList
        CreateFromString = New TIntegerList
        CreateFromString.FromString(Expression, Seperator)
    End Function

    Overridable Sub FromString(Expression As String, Optional Seperator As String = ";")
        Dim asSplit() As String
        asSplit = Split(Expression, Seperator)
        ' The list is cleared only after splitting and is then refilled, so FromString replaces
        ' the contents rather than appending to them.
        Clear()
        For Each s As String In asSplit
            ' Empty pieces are skipped, so "1;;2;" with ";" yields 1 and 2, and an empty
            ' Expression leaves the list empty. A piece such as "a" makes CInt throw.
            If s <> "" Then Add(CInt(s))
        Next
    End Sub

    Overridable Overloads Function ToString(Seperator As String) As String
        ToString = CVert.ArrayListToString(Me, Seperator)
    End Function

    Overridable Overloads Function ToString(Seperator As String, LastSeperator As String) As String
        ToString = CVert.ArrayListToString(Me, Seperator, LastSeperator)
    End Function

    Public Overrides Function ToString() As String
        ToString = ToString(";")
    End Function

    Public Property Text(Optional Seperator As String = ";") As String
        Get
            ' Get formats through ToString and Set parses through FromString with the same
            ' separator, so assigning Text replaces all current items.
            Return ToString(Seperator)
        End Get
        Set(value As String)
            FromString(value, Seperator)
        End Set
    End Property
#End Region
End Class

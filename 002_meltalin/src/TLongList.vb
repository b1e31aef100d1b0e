' List of Long values on TCollectionBase that also converts to and from separator-joined text.
' Elements are kept as boxed Long: the typed members add Long directly, and AddRange converts
' every element afterwards, so the Long-based searches compare like with like. FromString clears
' and refills the list from text, and CreateFromString does the same for a new list. Text pairs
' ToString(Seperator) with FromString under the same separator.
Option Explicit On

Public Class TLongList : Inherits TCollectionBase
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal col As ICollection)
        ' col.Count is read first, so a Nothing col raises NullReferenceException. AddRange then
        ' copies and converts the elements.
        MyBase.New(col.Count)
        AddRange(col)
    End Sub

    Overridable Function Add(ByVal Value As Long) As Integer
        Return (BaseAdd(Value))
    End Function
    Default Overridable Property Item(ByVal Index As Integer) As Long
        Get
            Return CType(MyBase.Item(Index), Long)
        End Get
        Set(ByVal Value As Long)
            MyBase.Item(Index) = Value
        End Set
    End Property
    Overridable Sub Insert(ByVal Index As Integer, ByVal Value As Long)
        BaseInsert(Index, Value)
    End Sub
    Overridable Sub Remove(ByVal Value As Long)
        BaseRemove(Value)
    End Sub
    Overridable Function Contains(ByVal Value As Long) As Boolean
        Return BaseContains(Value)
    End Function
    Overridable Function ToArray() As Long()
        Return CType(InnerList.ToArray(GetType(Long)), Long())
    End Function
    Overridable Function IndexOf(ByVal Value As Long) As Integer
        Return InnerList.IndexOf(Value)
    End Function
    Overridable Function IndexOf(ByVal Value As Long, ByVal Start As Integer) As Integer
        Return InnerList.IndexOf(Value, Start)
    End Function
    Overridable Function IndexOf(ByVal Value As Long, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.IndexOf(Value, Start, Count)
    End Function
    Overridable Function LastIndexOf(ByVal Value As Long) As Integer
        Return InnerList.LastIndexOf(Value)
    End Function
    Overridable Function LastIndexOf(ByVal Value As Long, ByVal Start As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start)
    End Function
    Overridable Function LastIndexOf(ByVal Value As Long, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function

    Overridable Function ValueCount(ByVal Value As Long) As Integer
        Return BaseValueCount(Value)
    End Function
    Overridable Sub AddValues(ByVal ParamArray Values As Long())
        ' The ParamArray is already Long(), so no conversion pass is needed.
        InnerList.AddRange(Values)
    End Sub

    Public Overrides Sub AddRange(ByVal Collection As System.Collections.ICollection)
        InnerList.AddRange(Collection)
        ' Items from an ICollection may arrive as other numeric types or as strings. Without this
        ' pass a boxed Integer 5 would not equal a boxed Long 5, and IndexOf(5L) would miss it. A
        ' conversion error, such as a non-numeric string, is raised here after the items have
        ' already been added.
        ConvertValues()
    End Sub

    Overridable Sub ConvertValues()
        ' Converts every element, including those present before the AddRange call.
        For i As Integer = 0 To Count - 1
            ' CType on the Object element applies Visual Basic's runtime conversion, so the slot
            ' is replaced by a boxed Long.
            InnerList(i) = CType(InnerList(i), Long)
        Next
    End Sub

    Public Overridable Sub DeleteItemsWhere(ByVal Value As Long)
        BaseDeleteItemsWhere(Value)
    End Sub

    Shared Function CreateFromString(ByVal Expression As String, Optional ByVal Seperator As String = ";") As TLongList
        Dim ret As New TLongList
        ret.FromString(Expression, Seperator)

        Return ret
    End Function

    Overridable Sub FromString(ByVal Expression As String, Optional ByVal Seperator As String = ";")
        Dim l As String() = Split(Expression, Seperator)

        ' Clear runs before parsing, so FromString replaces the contents. If a piece fails to
        ' convert, the list keeps only the pieces added before it.
        Clear()
        For Each s As String In l
            ' Empty pieces are skipped, so "1;;3;" yields 1 and 3, and an empty Expression yields
            ' an empty list.
            If s <> "" Then Add(CType(s, Long))
        Next
    End Sub
    Overridable Overloads Function ToString(ByVal Seperator As String) As String
        ' Joining is left to CVert.ArrayListToString.
        Return CVert.ArrayListToString(Me, Seperator)
    End Function
    Overridable Overloads Function ToString(ByVal Seperator As String, ByVal LastSeperator As String) As String
        Return CVert.ArrayListToString(Me, Seperator, LastSeperator)
    End Function
    Public Overrides Overloads Function ToString() As String
        ' Uses ";" to match the default separator of FromString and Text.
        Return ToString(";")
    End Function
    ''' <summary>
    ''' Getter and setter use the same separator, which defaults to ";".
    ''' </summary>
    Property Text(Optional ByVal Seperator As String = ";") As String
        Get
            Return ToString(Seperator)
        End Get
        Set(ByVal Value As String)
            FromString(Value, Seperator)
        End Set
    End Property
End Class

' Three typed collections for a template structure. THtmlTemplateBlockList holds blocks keyed by
' their Name, TTemplateLineList holds lines by position, and TTemplateLineListHash maps a block
' name to the line list kept for that name under one parent line. The hash creates a line list on
' the first read of a name, but only if the parent line's Block lists that name in its Blocks;
' otherwise the read throws. The parent line's block and its Blocks must therefore be filled in
' before lines ask for their sub-block lists.
Option Explicit On
Option Infer Off
Imports meltalin.meltalinFunctions

Public Class THtmlTemplateBlockList : Inherits TSortedListBase
    Public Overridable Sub Add(ByVal Value As THtmlTemplateBlock)
        If Value Is Nothing Then Throw New Exception("THtmlTemplateBlockList.Add(): Value darf nicht Nothing sein")
        ' The key is taken from the block itself, so a block needs its Name set before Add.
        ' Renaming the block later does not move its entry.
        BaseAdd(Value.Name, Value)
    End Sub

    Default Public Overridable Property Item(ByVal Key As String) As THtmlTemplateBlock
        Get
            ' A missing name raises an exception that quotes the requested block name.
            If InnerList.IndexOfKey(Key) = -1 Then Throw New Exception("THtmlTemplateBlockList.Item(): Block '" & Key & "' wurde nicht gefunden")
            Return CType(MyBase.Item(Key), THtmlTemplateBlock)
        End Get
        Set(ByVal Value As THtmlTemplateBlock)
            If Key Is Nothing Then Throw New Exception("THtmlTemplateBlockList.Item(): Key darf nicht Nothing sein")
            If Value Is Nothing Then Throw New Exception("THtmlTemplateBlockList.Item(): Value darf nicht Nothing sein")
            ' Here the key is given separately and is not compared with Value.Name, so a block can
            ' end up stored under a key different from its own name.
            MyBase.Item(Key) = Value
        End Set
    End Property
    Public Overridable Sub Remove(ByVal Key As String)
        BaseRemove(Key)
    End Sub

    Public Overridable ReadOnly Property KeyByIndex(ByVal Index As Integer) As String
        Get
            ' Index is a position in InnerList. KeyByIndex and ItemByIndex with the same index
            ' belong to the same entry.
            Return CType(InnerList.GetKey(Index), String)
        End Get
    End Property

    Public Overridable ReadOnly Property ItemByIndex(ByVal Index As Integer) As THtmlTemplateBlock
        Get
            Return CType(InnerList.GetByIndex(Index), THtmlTemplateBlock)
        End Get
    End Property
    Public Overridable Function ContainsKey(ByVal Key As String) As Boolean
        Return BaseContainsKey(Key)
    End Function
    Public Overridable Function ContainsValue(ByVal Value As THtmlTemplateBlock) As Boolean
        Return InnerList.IndexOfValue(Value) >= 0
    End Function
    Public Function IndexOfKey(ByVal Key As String) As Integer
        ' Not Overridable, unlike the other members.
        Return InnerList.GetKeyList.IndexOf(Key)
    End Function
    Public Function IndexOfValue(ByVal Value As THtmlTemplateBlock) As Integer
        Return InnerList.GetValueList.IndexOf(Value)
    End Function
End Class

Public Class TTemplateLineList : Inherits TCollectionBase

    Public Overridable Function Add(ByVal Value As TTemplateLine) As Integer
        ' Returns the index reported by BaseAdd. No Nothing check is made here, unlike the keyed
        ' lists.
        Return (BaseAdd(Value))
    End Function

    Default Public Overridable Property Item(ByVal Index As Integer) As TTemplateLine
        Get
            Return CType(MyBase.Item(Index), TTemplateLine)
        End Get
        Set(ByVal Value As TTemplateLine)
            MyBase.Item(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TTemplateLine)
        BaseInsert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As TTemplateLine)
        BaseRemove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As TTemplateLine) As Boolean
        Return BaseContains(Value)
    End Function

    Public Overridable Function ToArray() As TTemplateLine()
        ' Passing the element type yields a TTemplateLine() array in list order.
        Return CType(InnerList.ToArray(GetType(TTemplateLine)), TTemplateLine())
    End Function

    Public Overridable Function IndexOf(ByVal Value As TTemplateLine) As Integer
        ' The search members call InnerList directly rather than the base helpers used by Add,
        ' Insert and Remove.
        Return InnerList.IndexOf(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TTemplateLine, ByVal Start As Integer) As Integer
        Return InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TTemplateLine, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TTemplateLine) As Integer
        Return InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TTemplateLine, ByVal Start As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TTemplateLine, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function
End Class

Partial Public Class TTemplateLineListHash : Inherits TDictionaryBase
    ''' <summary>
    ''' Set once in the constructor. Its block decides which names Item may create lists for.
    ''' </summary>
    Private _ParentLine As TTemplateLine

    Public ReadOnly Property ParentLine() As TTemplateLine
        Get
            Return _ParentLine
        End Get
    End Property
    Public Overridable Sub Add(ByVal Key As String, ByVal Value As TTemplateLineList)
        If Key Is Nothing Then Throw New Exception("TTemplateLineListHash.Add(): Key darf nicht Nothing sein")
        If Value Is Nothing Then Throw New Exception("TTemplateLineListHash.Add(): Value darf nicht Nothing sein")
        BaseAdd(Key, Value)
    End Sub

    Default Public Overridable ReadOnly Property Item(ByVal BlockName As String) As TTemplateLineList
        Get
            ' Existing entries are returned as stored, so repeated reads of one name give back the
            ' same list object.
            If ContainsKey(BlockName) Then Return CType(MyBase.Item(BlockName), TTemplateLineList)

            ' A name not yet stored is accepted only if it is a sub-block of the parent line's
            ' block; otherwise this read throws.
            If Not _ParentLine.Block.Blocks.ContainsKey(BlockName) Then
                Throw New Exception("'" & _ParentLine.Block.Name & "' hat keinen Unterblock '" & BlockName & "'")
            End If

            ' Reading creates and stores an empty list, so this ReadOnly property still changes
            ' the hash. The next read of the same name is answered by the first branch.
            Dim l As New TTemplateLineList
            BaseAdd(BlockName, l)
            Return l
        End Get
    End Property
    Public Overridable Sub Remove(ByVal Key As String)
        BaseRemove(Key)
    End Sub

    Public Overridable Function ContainsKey(ByVal Key As String) As Boolean
        Return BaseContainsKey(Key)
    End Function

    Public Sub New(ByVal ParentLine As TTemplateLine)
        ' The base is given a HybridDictionary created with caseInsensitive True, so keys that
        ' differ only in case compare equal there.
        MyBase.New(New System.Collections.Specialized.HybridDictionary(True))
        _ParentLine = ParentLine
    End Sub
End Class

Imports System.Collections.Specialized

Partial Public Class TDataNode
    Friend _ParentList As TDataNodeList
    Private _Items As TDataNodeList
End Class

''' <summary>
''' The child nodes of a TDataNode (or the root list of a node text), keyed by Key and kept in the
''' order they were added. TDataNodeParser reads and writes the text form.
''' </summary>
<Serializable()> _
Public Class TDataNodeList
    Inherits TDictionaryBase

    ''' <summary>
    ''' The node that owns this list; Nothing for a root list.
    ''' </summary>
    Friend _Parent As TDataNode

    Public Sub New()
        MyBase.New(New OrderedDictionary)
    End Sub

    Private ReadOnly Property Ordered As OrderedDictionary
        Get
            Return CType(InnerList, OrderedDictionary)
        End Get
    End Property

    ''' <summary>
    ''' Adds a node; a key that exists already throws, unless OverrideDuplicates replaces that node.
    ''' </summary>
    Public Overridable Function Add(ByVal Key As String, Optional ByVal Value As Object = Nothing, Optional ByVal VarType As db.ESQLVarType = db.ESQLVarType.vtVariant, Optional ByVal OverrideDuplicates As Boolean = False) As TDataNode
        Dim Node As New TDataNode(Key, Value, VarType)
        If BaseContainsKey(Key) Then
            If Not OverrideDuplicates Then Throw New Exception("TDataNodeList.Add(" & Key & "): Der Key ist schon vorhanden")
            Item(Key)._ParentList = Nothing
            Ordered.Item(Key) = Node
        Else
            BaseAdd(Key, Node)
        End If
        Node._ParentList = Me
        Return Node
    End Function

    Default Public Overridable Shadows ReadOnly Property Item(ByVal Key As String) As TDataNode
        Get
            If Not BaseContainsKey(Key) Then Throw New Exception("TDataNodeList.Item(" & Key & "): Eintrag nicht gefunden")
            Return CType(MyBase.Item(Key), TDataNode)
        End Get
    End Property

    Public ReadOnly Property ItemByIndex(ByVal Index As Integer) As TDataNode
        Get
            Return CType(Ordered.Item(Index), TDataNode)
        End Get
    End Property

    Public Function IndexOfValue(ByVal Node As TDataNode) As Integer
        Dim i As Integer = 0
        For Each n As TDataNode In Values
            If n Is Node Then Return i
            i += 1
        Next
        Return -1
    End Function

    Public Overridable Function ContainsKey(ByVal Key As String) As Boolean
        Return BaseContainsKey(Key)
    End Function

    Public Overridable Sub Remove(ByVal Key As String)
        If BaseContainsKey(Key) Then Item(Key)._ParentList = Nothing
        BaseRemove(Key)
    End Sub

    ''' <summary>
    ''' Gives the node OldKey the key NewKey and keeps its position.
    ''' </summary>
    Public Overridable Sub Rename(ByVal OldKey As String, ByVal NewKey As String)
        TDataNode.CheckKey(NewKey)
        If BaseContainsKey(NewKey) Then Throw New Exception("TDataNodeList.Rename(" & NewKey & "): Der Key ist schon vorhanden")
        Dim Node As TDataNode = Item(OldKey)
        Dim Index As Integer = IndexOfValue(Node)
        Ordered.RemoveAt(Index)
        Ordered.Insert(Index, NewKey, Node)
        Node._Key = NewKey
    End Sub

    ''' <summary>
    ''' Finds a node by a path of keys such as "a.b.c"; Nothing when a key is missing, unless
    ''' ShowException.
    ''' </summary>
    Public Function FindNode(ByVal Path As String, Optional ByVal Delimiter As String = ".", Optional ByVal ShowException As Boolean = False) As TDataNode
        Dim List As TDataNodeList = Me
        Dim Node As TDataNode = Nothing
        For Each Key As String In Split(Path, Delimiter)
            If List Is Nothing OrElse Not List.ContainsKey(Key) Then
                If ShowException Then Throw New Exception("TDataNodeList.FindNode(" & Path & "): Eintrag nicht gefunden")
                Return Nothing
            End If
            Node = List.Item(Key)
            List = Node.Items
        Next
        Return Node
    End Function

    ''' <summary>
    ''' Returns the node at a path such as "a.b.c" and creates the nodes that are missing on the way.
    ''' </summary>
    Public Function CreateNode(ByVal Path As String, Optional ByVal Delimiter As String = ".") As TDataNode
        Dim List As TDataNodeList = Me
        Dim Node As TDataNode = Nothing
        For Each Key As String In Split(Path, Delimiter)
            If List.ContainsKey(Key) Then
                Node = List.Item(Key)
            Else
                Node = List.Add(Key)
            End If
            List = Node.Items
        Next
        Return Node
    End Function

    ''' <summary>
    ''' The value of the node at Path, or Default when there is none.
    ''' </summary>
    Public Function GetValue(ByVal Path As String, Optional ByVal [Default] As String = "") As String
        Dim Node As TDataNode = FindNode(Path)
        If Node Is Nothing Then Return [Default]
        Return Node.Value
    End Function

    ''' <summary>
    ''' Sets the value of the node at Path, creating it when Create is set; a missing node throws
    ''' otherwise. A Comment that is not empty becomes the node's right comment.
    ''' </summary>
    Public Function SetValue(ByVal Path As String, ByVal Value As String, Optional ByVal Comment As String = "", Optional ByVal Create As Boolean = True) As TDataNode
        Dim Node As TDataNode
        If Create Then
            Node = CreateNode(Path)
        Else
            Node = FindNode(Path, ".", True)
        End If
        Node.Value = Value
        If Comment <> "" Then Node.CommentRight = Comment
        Return Node
    End Function

    Public Overrides Function ToString() As String
        Return ToString(False)
    End Function

    ''' <summary>
    ''' Format: one node a line with tabs and comments; otherwise the compact form.
    ''' </summary>
    Public Overloads Function ToString(ByVal Format As Boolean) As String
        Return New TDataNodeParser().ToStringObject(Me, Format).ToString
    End Function

    Public Shared Function FromString(ByVal Expression As String) As TDataNodeList
        Return New TDataNodeParser().FromString(Expression)
    End Function

    Public Shared Function FromFile(ByVal FileName As String) As TDataNodeList
        Return New TDataNodeParser().LoadFromFile(FileName)
    End Function
End Class

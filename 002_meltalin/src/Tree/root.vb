' Core of the tree model: every node is itself a list of its children, and a tree is a separate
' flat list holding every node reachable from its root. TAbstractNodeList re-raises the list
' events of TEventArray with node-typed arguments. TAbstractNode listens to its own add, insert
' and remove events to set child parents and to copy or drop the subtree in the tree's flat list.
' TAbstractTree listens to its flat list to reject duplicates and hand out IDs, and only the root
' stores the tree, so other nodes find it by walking up.
Imports meltalin.csharp

Namespace Tree

#Region "Kern"
''' <summary>
''' The overloads only forward to TEventArray, so every change made through them still raises the
''' base events that the handlers in the Events region pass on.
''' </summary>
Public Class TAbstractNodeList
    Inherits TEventArray


    Public Event BeforeAdd(ByVal Node As TAbstractNode, ByVal Cancel As meltalin.VarPointer.TBoolVar)
    Public Event AfterAdd(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer)

    Public Event BeforeInsert(ByVal Node As TAbstractNode, ByVal Cancel As meltalin.VarPointer.TBoolVar)
    Public Event AfterInsert(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer)

    Public Event BeforeItemSet(ByVal CurrentNode As TAbstractNode, ByVal NewValue As Object, ByVal Index As Integer, ByVal Cancel As meltalin.VarPointer.TBoolVar)
    Public Event AfterItemSet(ByVal NewNode As TAbstractNode, ByVal Index As Integer)

    Public Event BeforeRemove(ByVal Node As TAbstractNode, ByVal Index As Integer, ByVal Cancel As meltalin.VarPointer.TBoolVar)
    Public Event AfterRemove(ByVal OldNode As TAbstractNode, ByVal OldIdnex As Integer)

    Public Overridable Overloads Function Add(ByVal Node As TAbstractNode) As Integer
        Return MyBase.Add(Node)
    End Function

    Public Overridable Overloads Function Contains(ByVal Node As TAbstractNode) As Boolean
        Return MyBase.Contains(Node)
    End Function

    Public Overridable Overloads Function IndexOf(ByVal Node As TAbstractNode) As Integer
        Return MyBase.IndexOf(Node)
    End Function

    Public Overridable Overloads Function IndexOf(ByVal Node As TAbstractNode, ByVal StartIndex As Integer) As Integer
        Return MyBase.IndexOf(Node, StartIndex)
    End Function

    Public Overridable Overloads Function IndexOf(ByVal Node As TAbstractNode, ByVal StartIndex As Integer, ByVal Count As Integer) As Integer
        Return MyBase.IndexOf(Node, StartIndex, Count)
    End Function


    Public Overridable Overloads Sub Insert(ByVal Index As Integer, ByVal Node As TAbstractNode)
        MyBase.Insert(Index, Node)
    End Sub

    Default Public Overridable Shadows Property Item(ByVal Index As Integer) As TAbstractNode
        Get
            Return MyBase.Item(Index)
        End Get
        Set(ByVal value As TAbstractNode)
            MyBase.Item(Index) = value
        End Set
    End Property

    Public Overridable Overloads Function LastIndexOf(ByVal Node As TAbstractNode) As Integer
        Return MyBase.LastIndexOf(Node)
    End Function

    Public Overridable Overloads Function LastIndexOf(ByVal Node As TAbstractNode, ByVal StartIndex As Integer) As Integer
        Return MyBase.LastIndexOf(Node, StartIndex)
    End Function

    Public Overridable Overloads Function LastIndexOf(ByVal Node As TAbstractNode, ByVal StartIndex As Integer, ByVal Count As Integer) As Integer
        Return MyBase.LastIndexOf(Node, StartIndex, Count)
    End Function

    Public Overridable Overloads Sub Remove(ByVal Node As TAbstractNode)
        MyBase.Remove(Node)
    End Sub

#Region " Events "
    ''' <summary>
    ''' Value arrives as Object and is converted to TAbstractNode by implicit narrowing, so a value
    ''' that is not a node would throw here.
    ''' </summary>
    Private Sub Page_BeforeAdd(ByVal Value As Object, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles MyBase.BeforeAdd
        RaiseEvent BeforeAdd(Value, Cancel)
    End Sub

    Private Sub Page_AfterAdd(ByVal Value As Object, ByVal AddedPosition As Integer) Handles MyBase.AfterAdd
        RaiseEvent AfterAdd(Value, AddedPosition)
    End Sub

    Private Sub Page_BeforeInsert(ByVal Value As Object, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles MyBase.BeforeInsert
        RaiseEvent BeforeInsert(Value, Cancel)
    End Sub

    Private Sub Page_AfterInsert(ByVal Value As Object, ByVal AddedPosition As Integer) Handles MyBase.AfterInsert
        RaiseEvent AfterInsert(Value, AddedPosition)
    End Sub

    Private Sub Page_BeforeItemSet(ByVal CurrentValue As Object, ByVal NewValue As Object, ByVal Index As Integer, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles MyBase.BeforeItemSet
        RaiseEvent BeforeItemSet(CurrentValue, NewValue, Index, Cancel)
    End Sub

    Private Sub Page_AfterItemSet(ByVal NewValue As Object, ByVal Index As Integer) Handles MyBase.AfterItemSet
        RaiseEvent AfterItemSet(NewValue, Index)
    End Sub

    Private Sub Page_BeforeRemove(ByVal Value As Object, ByVal Index As Integer, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles MyBase.BeforeRemove
        RaiseEvent BeforeRemove(Value, Index, Cancel)
    End Sub

    Private Sub Page_AfterRemove(ByVal OldValue As Object, ByVal OldIndex As Integer) Handles MyBase.AfterRemove
        RaiseEvent AfterRemove(OldValue, OldIndex)
    End Sub
#End Region


End Class

''' <summary>
''' A tree is a list of all its nodes in the order they were attached, root first, kept apart from
''' the parent-child links the nodes hold themselves.
''' </summary>
Public MustInherit Class TAbstractTree
    Inherits TAbstractNodeList

    ''' <summary>
    ''' initNode draws a new value from this counter each time a node enters the flat list, so a
    ''' node removed and added again is given another ID.
    ''' </summary>
    Public Counter As New TCounter(1, 1, False)
    Private _RootNode As TAbstractNode

    Protected MustOverride Function CreateNewTree(ByVal RootNode As TAbstractNode) As TAbstractTree

    Public Overridable ReadOnly Property RootNode() As TAbstractNode
        Get
            Return _RootNode
        End Get
    End Property

    ''' <summary>
    ''' setTree must come first: AddNodeStructure checks HasTree, which reads the root's stored
    ''' tree, and would otherwise skip everything. The root and any children it already has then
    ''' enter the flat list and get IDs.
    ''' </summary>
    Sub New(ByVal RootNode As TAbstractNode)
        Me._RootNode = RootNode

        DirectCast(RootNode, IAbstractNode_Private).setTree(Me)
        DirectCast(RootNode, IAbstractNode_Private).AddNodeStructure(RootNode)
    End Sub

#Region "Locale Events"
    ''' <summary>
    ''' Throwing from the before-add and before-insert handlers keeps each node at most once in the
    ''' flat list, so attaching a subtree that is still in the tree fails.
    ''' </summary>
    Private Sub CheckContains(ByVal Node As TAbstractNode)
        If Me.Contains(Node) Then
            Throw New Exception("TAbstractTree.Add(): Der Node ist schon in der Liste vorhanden")
        End If
    End Sub

    Private Sub initNode(ByVal Node As TAbstractNode)
        DirectCast(Node, IAbstractNode_Private).setID(Counter.GetNewID)
    End Sub

    Private Sub TAbstractTree_BeforeAdd(ByVal Node As TAbstractNode, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles Me.BeforeAdd
        CheckContains(Node)
    End Sub

    Private Sub TAbstractTree_BeforeInsert(ByVal Node As TAbstractNode, ByVal Cancel As meltalin.VarPointer.TBoolVar) Handles Me.BeforeInsert
        CheckContains(Node)
    End Sub

    Private Sub TAbstractTree_AfterAdd(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer) Handles MyBase.AfterAdd
        initNode(Node)
    End Sub

    Private Sub TAbstractTree_AfterInsert(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer) Handles MyBase.AfterInsert
        initNode(Node)
    End Sub

#End Region

End Class

#End Region

#Region "Kern (TAbstractNode)"
''' <summary>
''' A node is the list of its own children. _Parent, _ID and _Tree are set only by the handlers and
''' IAbstractNode_Private members below.
''' </summary>
Public MustInherit Class TAbstractNode
    Inherits TAbstractNodeList
    Implements IAbstractNode_Private

    Public Event OnCloneNode(ByVal OriginalNode As TAbstractNode, ByVal NewNode As TAbstractNode)

#Region "Properties and Fields"
    Private _Tree As TAbstractTree
    Private _Parent As TAbstractNode
    Private _ID As Integer

    Private _CustomData As Object

    ''' <summary>
    ''' Only the root's _Tree is read. A removed subtree therefore reports Nothing for every node,
    ''' unless its top node was itself once a tree's root.
    ''' </summary>
    Public Overridable ReadOnly Property Tree() As TAbstractTree
        Get
            Return Me.RootNode._Tree
        End Get
    End Property

    Public Overridable ReadOnly Property Parent() As TAbstractNode
        Get
            Return _Parent
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    Public Overridable Property CustomData() As Object
        Get
            Return _CustomData
        End Get
        Set(ByVal value As Object)
            _CustomData = value
        End Set
    End Property

    Public ReadOnly Property HasParent() As Boolean
        Get
            If _Parent Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property HasTree() As Boolean
        Get
            If Me.Tree Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

#Region "RootNode"

    Public ReadOnly Property isRootNode() As Boolean
        Get
            If Parent Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property RootNode() As TAbstractNode
        Get
            If isRootNode() Then
                Return Me
            Else
                Return Parent.RootNode
            End If
        End Get
    End Property


#End Region

#Region "Navigation"
    ''' <summary>
    ''' The root has no list to search and reports 0. Every other node looks itself up in its
    ''' parent, so isFirst, isLast, getPrev and getNext each search again.
    ''' </summary>
    Public ReadOnly Property Index() As Integer
        Get
            If isRootNode() Then
                Return 0
            Else
                Return Parent.IndexOf(Me)
            End If
        End Get
    End Property


    Public Overridable Function getFirstChild() As TAbstractNode
        Return Item(0)
    End Function


    Public Overridable Function getLastChild() As TAbstractNode
        Return Item(Count - 1)
    End Function


    ''' <summary>
    ''' Returns the first sibling, which may be Me; the root has no siblings and returns itself.
    ''' </summary>
    Public Overridable Function getFirst() As TAbstractNode
        If isRootNode() Then
            Return Me.RootNode
        Else
            Return Parent.Item(0)
        End If
    End Function

    Public Overridable Function getLast() As TAbstractNode
        If isRootNode() Then
            Return Me.RootNode
        Else
            Return Parent.Item(SelfCount - 1)
        End If
    End Function


    Public Overridable Function getPrev() As TAbstractNode
        ' Throws instead of returning Nothing. The root counts as both first and last, so it
        ' throws here and in getNext.
        If Me.isFirst Then Throw New Exception("TTree.getPrev: Da der Node der erste im Array ist, kann kein vorheriger zurückgegeben werden. Bitte vorher mit isFirstNode() überprüfen.")
        Return Parent.Item(Me.Index - 1)
    End Function

    Public Overridable Function getNext() As TAbstractNode
        If Me.isLast Then Throw New Exception("TTree.getNext: Da der Node der letzte im Array ist, kann kein nächter zurückgegeben werden. Bitte vorher mit isLastNode() überprüfen.")
        Return Parent.Item(Me.Index + 1)
    End Function

    Public ReadOnly Property isFirst() As Boolean
        Get
            If Me.Index = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' For the root, Index 0 equals SelfCount 1 minus 1, so the root is last as well as first.
    ''' </summary>
    Public ReadOnly Property isLast() As Boolean
        Get
            If Me.Index = Me.SelfCount - 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Children"
    ''' <summary>
    ''' The running total lives in a field so the recursive helper can add to it; CountAllChildren
    ''' resets it first.
    ''' </summary>
    Private _CountAllChildrenResult As Integer
    ''' <summary>
    ''' Sums Count over Me and each later sibling, recursing into each first child, whose walk
    ''' covers that child's siblings too. For example, Me first among siblings with 2, 0 and 1
    ''' childless children gives 3.
    ''' </summary>
    Private Function CountAllChildren() As Integer
        _CountAllChildrenResult = 0
        _CountAllChildren(Me)
        Return _CountAllChildrenResult
    End Function
    Private Sub _CountAllChildren(ByRef node As TAbstractNode)
        ' The counter only fixes how many siblings remain. The node is advanced with getNext and
        ' stays on the last one, where getNext would throw.
        For i As Integer = node.Index To node.SelfCount - 1
            _CountAllChildrenResult += node.Count
            If node.hasChildren Then
                _CountAllChildren(node.getFirstChild)
            End If
            If Not node.isLast Then
                node = node.getNext
            End If
        Next
    End Sub
#End Region

#Region "Children Info"
    Public Function hasChildren() As Boolean
        If Me.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Number of siblings including Me; the root counts as its own single sibling.
    ''' </summary>
    Public ReadOnly Property SelfCount() As Integer
        Get
            If isRootNode() Then
                Return 1
            Else
                Return Me.Parent.Count
            End If
        End Get
    End Property
#End Region

#Region "Level"
    ''' <summary>
    ''' Counts the ancestors between Me and the root, so the root is -1, its children 0 and theirs
    ''' 1. Any node at level 1000 or deeper makes the loop throw.
    ''' </summary>
    Public ReadOnly Property Level() As Integer
        Get
            Dim i As Integer
            Dim a As TAbstractNode
            a = Me
            i = 0
            If a.isRootNode Then Return -1
            Do While a.Parent.isRootNode = False
                i += 1
                a = a.Parent
                If i = 1000 Then
                    Throw New Exception("Schutz vor Endlosschleife")
                End If
            Loop
            Return i
        End Get
    End Property

    ''' <summary>
    ''' True when the shallower node is the deeper one or one of its ancestors. For example, a at
    ''' level 2 and b at level 0 give three checks: a, its parent and its grandparent. Nodes are
    ''' matched by ID, so both need IDs from the same tree.
    ''' </summary>
    Public Overridable Function isOnSameLine(ByRef node_b As TAbstractNode) As Boolean
        Dim upLevel, a, b As TAbstractNode
        If Level > node_b.Level Then
            a = Me
            b = node_b
        Else
            a = node_b
            b = Me
        End If
        Dim aLevel As Integer = a.Level
        Dim bLevel As Integer = b.Level
        upLevel = a
        For i As Integer = aLevel To bLevel Step -1
            If upLevel.ID = b.ID Then Return True
            upLevel = upLevel.Parent
        Next
        Return False
    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Attaching runs inside the constructor through the parent's Insert. The parent's handlers set
    ''' _Parent and, when the parent is in a tree, give this node an ID before any subclass
    ''' constructor body runs.
    ''' </summary>
    Public Sub New(ByVal Parent As TAbstractNode, ByVal InsertIndex As Integer)
        Parent.Insert(InsertIndex, Me)
    End Sub

    Public Sub New(ByVal Parent As TAbstractNode)
        Parent.Add(Me)
    End Sub

    Public Sub New()
    End Sub

#End Region

#Region " Create Child"
    ''' <summary>
    ''' Reassigns every child, not just the new one, which covers whichever index the node landed
    ''' on.
    ''' </summary>
    Private Sub SetChildParents()
        For i As Integer = 0 To Count - 1
            Item(i)._Parent = Me
        Next
    End Sub

    ''' <summary>
    ''' SetChildParents must run first. AddNodeStructure asks the new node for HasTree, which walks
    ''' up through _Parent, and without the link the node would look like a root with no tree.
    ''' </summary>
    Private Sub Event_AfterAdd(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer) Handles MyBase.AfterAdd
        SetChildParents()
        AddNodeStructure(Node)
    End Sub

    Private Sub Event_AfterInsert(ByVal Node As TAbstractNode, ByVal AddedPosition As Integer) Handles MyBase.AfterInsert
        SetChildParents()
        AddNodeStructure(Node)
    End Sub

    ''' <summary>
    ''' The node and its descendants leave the flat list, then the parent link is cleared. The node
    ''' keeps its children and its ID and becomes the top of a detached subtree.
    ''' </summary>
    Private Sub Event_AfterRemove(ByVal Node As TAbstractNode, ByVal OldIndex As Integer) Handles MyBase.AfterRemove
        RemoveNodeStructure(Node)
        Node._Parent = Nothing
    End Sub

#End Region

#Region " Clone "

    ''' <summary>
    ''' The copy is detached. Adds under a node without a tree skip AddNodeStructure, so none of its
    ''' nodes get IDs until it is attached to a tree.
    ''' </summary>
    Public Overridable Function Clone(ByVal CloneChilds As Boolean) As TAbstractNode
        If CloneChilds Then
            Dim n As TAbstractNode = CloneNode()
            CloneChildsNodes(n)
            Return n
        Else
            Return CloneNode()
        End If
    End Function

    Protected MustOverride Function CreateNewNode() As Object

    ''' <summary>
    ''' CreateNewNode only makes an empty node of the right type. Copying data is left to
    ''' OnCloneNode handlers, which receive the original and the copy.
    ''' </summary>
    Protected Overridable Function CloneNode() As TAbstractNode
        Dim abstractNode As TAbstractNode

        abstractNode = CreateNewNode()
        RaiseEvent OnCloneNode(Me, abstractNode)
        Return abstractNode
    End Function

    ''' <summary>
    ''' All direct copies are added first, then each child recurses into the copy at the same index,
    ''' which relies on AddToNode starting with no children. Each child raises its own OnCloneNode,
    ''' so a handler on the top node alone sees only the top copy.
    ''' </summary>
    Protected Overridable Sub CloneChildsNodes(ByVal AddToNode As TAbstractNode)
        For i As Integer = 0 To Count - 1
            AddToNode.Add(Item(i).CloneNode)
        Next
        For i As Integer = 0 To Count - 1
            Item(i).CloneChildsNodes(AddToNode.Item(i))
        Next
    End Sub

#End Region

#Region " IAbstractNode_Private "
    ''' <summary>
    ''' Reachable only through the interface, so only code that casts to IAbstractNode_Private, such
    ''' as TAbstractTree, can set the ID or the tree.
    ''' </summary>
    Private Sub _setID(ByVal ID As Integer) Implements IAbstractNode_Private.setID
        Me._ID = ID
    End Sub

    Private Sub _setTree(ByVal Tree As TAbstractTree) Implements IAbstractNode_Private.setTree
        Me._Tree = Tree
    End Sub

    ''' <summary>
    ''' Puts Node and its descendants into the flat list of Node's tree, depth-first with parent
    ''' before child. Each add passes the tree's duplicate check and takes a new ID.
    ''' </summary>
    Private Sub AddNodeStructure(ByVal Node As TAbstractNode) Implements IAbstractNode_Private.AddNodeStructure
        If Not Node.HasTree Then Exit Sub

        Me.Tree.Add(Node)
        For i As Integer = 0 To Node.Count - 1
            AddNodeStructure(Node.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' Mirrors AddNodeStructure for removal. It checks Me's tree rather than Node's because it runs
    ''' from the parent.
    ''' </summary>
    Private Sub RemoveNodeStructure(ByVal Node As TAbstractNode)
        If Not Me.HasTree Then Exit Sub

        Me.Tree.Remove(Node)
        For i As Integer = 0 To Node.Count - 1
            RemoveNodeStructure(Node.Item(i))
        Next
    End Sub
#End Region
End Class
#End Region

#Region "Debug"
''' <summary>
''' Dumps a subtree as one HTML line per node, parent before children, each line with Level+1 plus
''' signs. A root with one child and one grandchild gives "Node &lt;br&gt;+Node &lt;br&gt;++Node
''' &lt;br&gt;".
''' </summary>
Public Class TDebugNodeParser

    Public Function Parse(ByVal Node As TAbstractNode) As String
        Return ParseNode(Node)
    End Function

    ''' <summary>
    ''' Covers only Node's descendants, not Node itself.
    ''' </summary>
    Public Function ParseChilds(ByVal Node As TAbstractNode) As String
        Dim str As String = ""
        For i As Integer = 0 To Node.Count - 1
            str += Parse(Node.Item(i))
        Next
        Return str
    End Function

    Private Function ParseNode(ByVal Node As TAbstractNode) As String
        Dim str As String = ToString(Node) + "<br>"
        str += ParseChilds(Node)
        Return str
    End Function

    Public Overloads Function ToString(ByVal Node As TAbstractNode) As String
        Dim str As String = ""
        For i As Integer = 0 To Node.Level
            str += "+"
        Next
        str += "Node "
        Return str
    End Function

End Class
#End Region

End Namespace

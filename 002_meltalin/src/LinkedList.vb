''' <summary>
''' A circular doubly linked list of Object values, together with its node type. The nodes form a
''' ring: the last node's _Next is the first node, and the first node's _Previos is the last, so the
''' list keeps _First and derives Last from it. Insertions go through AddInternalBefore and removals
''' through RemoveInternal, which keep the ring and _Count in step. Removed nodes are detached with
''' Invalidate, which clears their Next, Previos and List. Traversals start at _First and stop on
''' arriving back at it.
''' </summary>
Public Class LinkedListNode
    ''' <summary>
    ''' These links are Friend so only LinkedList can rewire them. On a node in the ring they are
    ''' never Nothing, because a lone node points to itself.
    ''' </summary>
    Friend _Next As LinkedListNode
    Friend _Previos As LinkedListNode
    Friend _Value As Object
    Friend _List As LinkedList


    Public ReadOnly Property [Next]() As LinkedListNode
        Get
            Return _Next
        End Get
    End Property

    Public ReadOnly Property Previos() As LinkedListNode
        Get
            Return _Previos
        End Get
    End Property

    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal Value As Object)
            _Value = Value
        End Set
    End Property

    Public ReadOnly Property List() As LinkedList
        Get
            Return _List
        End Get
    End Property

    ''' <summary>
    ''' Called after unlinking, so a removed node no longer reports a neighbour or an owning list.
    ''' </summary>
    Friend Sub Invalidate()
        _Next = Nothing
        _Previos = Nothing
        _List = Nothing
    End Sub

    ''' <summary>
    ''' Nodes are created only by LinkedList. Their links stay Nothing until AddInternalBefore
    ''' places them in the ring.
    ''' </summary>
    Friend Sub New(ByVal List As LinkedList, ByVal Value As Object)
        _List = List
        _Value = Value
    End Sub

End Class

Public Class LinkedList
    Implements ICollection

    Private _First As LinkedListNode
    Private _Last As LinkedListNode
    Private _Count As Integer

    Public ReadOnly Property First() As LinkedListNode
        Get
            Return _First
        End Get
    End Property

    ''' <summary>
    ''' The node before _First in the ring is the last one. For example, with A,B,C, A._Previos is
    ''' C.
    ''' </summary>
    Public ReadOnly Property Last() As LinkedListNode
        Get
            If _First Is Nothing Then Return Nothing
            Return _First._Previos
        End Get
    End Property

    ''' <summary>
    ''' Inserts NewNode just before Node, or starts the ring when Node is Nothing because the list
    ''' is empty. It never moves _First, so inserting before the head places the new node at the
    ''' tail.
    ''' </summary>
    Private Sub AddInternalBefore(ByVal Node As LinkedListNode, ByVal NewNode As LinkedListNode)
        If Node Is Nothing Then

            ' A single node is its own neighbour in both directions.
            NewNode._Next = NewNode
            NewNode._Previos = NewNode
            _First = NewNode

            _Count += 1
        Else
            NewNode._Next = Node
            NewNode._Previos = Node._Previos

            ' The old predecessor is rewired before Node._Previos is overwritten. In the other
            ' order, the link to that predecessor would be lost.
            Node._Previos._Next = NewNode
            Node._Previos = NewNode


            _Count += 1
        End If
    End Sub


    Private Sub RemoveInternal(ByVal Node As LinkedListNode)
        ' A node linked to itself is the only node, so removing it empties the list.
        If Node._Next Is Node Then
            _First = Nothing
        Else
            Node._Next._Previos = Node._Previos
            Node._Previos._Next = Node._Next

            ' Removing the head moves _First to the next node. Last stays correct because it is
            ' read through _First._Previos.
            If _First Is Node Then _First = Node._Next
        End If

        Node.Invalidate()

        _Count -= 1
    End Sub


    Public Function Contains(ByVal Value As Object) As Boolean
        Return Not (Find(Value) Is Nothing)
    End Function

    ''' <summary>
    ''' Inserting before the head of a ring lands at the tail. For example, with A,B, AddLast(C)
    ''' links C between B and A, giving A,B,C.
    ''' </summary>
    Public Function AddLast(ByVal Value As Object) As LinkedListNode
        Dim Node As New LinkedListNode(Me, Value)

        AddInternalBefore(_First, Node)

        Return Node
    End Function

    Public Function AddFirst(ByVal Value As Object) As LinkedListNode
        Dim Node As New LinkedListNode(Me, Value)

        AddInternalBefore(_First, Node)
        ' The node is placed the same way as in AddLast and then becomes the head. For example,
        ' with A,B, AddFirst(C) gives C,A,B.
        _First = Node

        Return Node
    End Function

    ''' <summary>
    ''' Removes only the first node whose value matches, as located by Find, and reports whether one
    ''' was found.
    ''' </summary>
    Public Function Remove(ByVal Value As Object) As Boolean
        Dim Node As LinkedListNode = Find(Value)

        If Not (Node Is Nothing) Then
            RemoveInternal(Node)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The node is expected to belong to this list. Passing Nothing does nothing.
    ''' </summary>
    Public Sub Remove(ByVal Node As LinkedListNode)
        If Not (Node Is Nothing) Then RemoveInternal(Node)
    End Sub

    ''' <summary>
    ''' Walks the ring once from _First and returns the first match, or Nothing if the list is empty
    ''' or has no match. A non-null value is matched with Object.Equals, and Nothing matches only a
    ''' node holding Nothing.
    ''' </summary>
    Public Function Find(ByVal Value As Object) As LinkedListNode
        Dim Node As LinkedListNode = _First

        If Not (Node Is Nothing) Then
            If Not (Value Is Nothing) Then
                Do
                    If Object.Equals(Node._Value, Value) Then Return Node

                    Node = Node._Next
                Loop While Not (Node Is _First)
            Else
                Do
                    If Node._Value Is Nothing Then Return Node

                    Node = Node._Next
                Loop While Not (Node Is _First)
            End If
        End If

        Return Nothing
    End Function


    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _Count
        End Get
    End Property

    ''' <summary>
    ''' Writes Count values in list order, starting at index. The array needs that many slots from
    ''' index onward, or SetValue throws.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Dim Node As LinkedListNode = _First

        If Not (Node Is Nothing) Then
            Do
                array.SetValue(Node._Value, index)
                index += 1
                Node = Node._Next
            Loop While Not (Node Is _First)
        End If
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New TEnumerator(Me)
    End Function

    ''' <summary>
    ''' Yields values from _First onward, going once around the ring.
    ''' </summary>
    Private Class TEnumerator
        Implements IEnumerator

        Private List As LinkedList
        Private _Node As LinkedListNode
        Private _Current As Object
        Private index As Integer

        Public Sub New(ByVal List As LinkedList)
            Me.List = List
            _Node = List._First
            _Current = Nothing
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If _Node Is Nothing Then

                index = List.Count + 1
                Return False
            Else
                index += 1

                _Current = _Node._Value
                _Node = _Node._Next

                ' Arriving back at the head means every node has been visited. Clearing _Node
                ' makes the next call return False.
                If _Node Is List._First Then _Node = Nothing

                Return True
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset

        End Sub

    End Class
End Class

Namespace Tree

''' <summary>
''' Node type for XML-load trees. Each node carries a TXMLLoadNodeData.
''' </summary>
Public Class TXMLLoadNode
    Inherits TAbstractNode


    Public Data As New TXMLLoadNodeData

    ''' <summary>
    ''' The overridden factory returns a TXMLLoadNode instead of the base node type.
    ''' </summary>
    Protected Overrides Function CreateNewNode() As Object
        Return New TXMLLoadNode()
    End Function

    ''' <summary>
    ''' These overloads return base navigation results as TXMLLoadNode through implicit conversion.
    ''' A node of another type in the tree would make the conversion fail at run time.
    ''' </summary>
    Overloads Function getFirstChild() As TXMLLoadNode
        Return MyBase.getFirstChild()
    End Function
    Overloads Function getLastChild() As TXMLLoadNode
        Return MyBase.getLastChild()
    End Function
    Overloads Function getFirst() As TXMLLoadNode
        Return MyBase.getFirst()
    End Function
    Overloads Function getLast() As TXMLLoadNode
        Return MyBase.getLast()
    End Function
    Overloads Function getNext() As TXMLLoadNode
        Return MyBase.getNext()
    End Function
    Overloads Function getPrev() As TXMLLoadNode
        Return MyBase.getPrev()
    End Function

    ''' <summary>
    ''' Forwards to the base constructor with a parent and an insert position.
    ''' </summary>
    Sub New(ByVal Parent As TAbstractNode, ByVal InsertIndex As Integer)
        MyBase.New(Parent, InsertIndex)
    End Sub
    Sub New(ByVal Parent As TAbstractNode)
        MyBase.New(Parent)
    End Sub
    ''' <summary>
    ''' Creates a node with no parent. TXMLLoadTree's parameterless constructor uses it as the root.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Typed views of the base RootNode, Parent and Tree. They rely on the same implicit conversion
    ''' as the navigation overloads.
    ''' </summary>
    Overloads ReadOnly Property RootNode As TXMLLoadNode
        Get
            Return MyBase.RootNode
        End Get
    End Property
    Overloads ReadOnly Property Parent As TXMLLoadNode
        Get
            Return MyBase.Parent
        End Get
    End Property
    Overloads ReadOnly Property Tree As TXMLLoadTree
        Get
            Return MyBase.Tree
        End Get
    End Property

End Class

End Namespace

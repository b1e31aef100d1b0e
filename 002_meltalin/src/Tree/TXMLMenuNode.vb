Namespace Tree

''' <summary>
''' Menu tree node. Each node carries a TXMLMenuNodeData, and the factory returns this type.
''' </summary>
Public Class TXMLMenuNode
    Inherits TAbstractNode

    Public Data As New TXMLMenuNodeData

    Protected Overrides Function CreateNewNode() As Object
        Return New TXMLMenuNode()
    End Function

    Sub New(ByVal Parent As TAbstractNode, ByVal InsertIndex As Integer)
        MyBase.New(Parent, InsertIndex)
    End Sub
    Sub New(ByVal Parent As TAbstractNode)
        MyBase.New(Parent)
    End Sub
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Typed views of the base RootNode, Parent and Tree, by implicit conversion.
    ''' </summary>
    Overloads ReadOnly Property RootNode As TXMLMenuNode
        Get
            Return MyBase.RootNode
        End Get
    End Property
    Overloads ReadOnly Property Parent As TXMLMenuNode
        Get
            Return MyBase.Parent
        End Get
    End Property
    Overloads ReadOnly Property Tree As TXMLMenuTree
        Get
            Return MyBase.Tree
        End Get
    End Property


End Class

End Namespace

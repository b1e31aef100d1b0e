' Defines the HTML flavour of the generic tree. THTMLTree holds a THTMLNode root plus display
' settings, and THTMLNode carries a THTMLNodeData record per node. Both shadow the base navigation
' members so that callers get THTMLNode and THTMLTree back without casting.
Namespace Tree
''' <summary>
''' The HTML that THTMLNodeParser writes: Version1RC3 leaves out the open/close links of the nodes.
''' </summary>
Public Enum TAllowedCompatibility
    Version1RC3
End Enum


#Region "THTML"
Public Class THTMLTree
    Inherits TAbstractTree

    Protected Overrides Function CreateNewTree(ByVal RootNode As TAbstractNode) As TAbstractTree
        Return New THTMLTree(RootNode)
    End Function

    Public Shadows ReadOnly Property RootNode() As THTMLNode
        Get
            Return MyBase.RootNode
        End Get
    End Property

    ''' <summary>
    ''' Starts a tree with a new, childless THTMLNode as its root.
    ''' </summary>
    Sub New()
        MyBase.New(New THTMLNode)
    End Sub
    Sub New(ByVal RootNode As THTMLNode)
        MyBase.New(RootNode)
    End Sub

    Public ImagePath As String
    Public TreeLines As Boolean = True
    Public PlusMinus As Boolean = True
    Public p_Compatibility As Integer = 1

    Public OpenText As String
    Public CloseText As String

    Public Name As String = "TRNA"

    Public Icons As Boolean = True

End Class

Public Class THTMLNode
    Inherits TAbstractNode

    ''' <summary>
    ''' Each node gets its own fresh record. CreateNewNode does not copy it, so a clone has empty
    ''' data unless an OnCloneNode handler copies it.
    ''' </summary>
    Public Data As New THTMLNodeData

    Protected Overrides Function CreateNewNode() As Object
        Return New THTMLNode
    End Function

#Region "Shadow"
    ''' <summary>
    ''' Converts the base result implicitly, so a node of another TAbstractNode type at that place
    ''' would make the conversion throw.
    ''' </summary>
    Public Shadows ReadOnly Property RootNode() As THTMLNode
        Get
            Return MyBase.RootNode
        End Get
    End Property

    Public Shadows ReadOnly Property Parent() As THTMLNode
        Get
            Return MyBase.Parent
        End Get
    End Property

    Public Shadows ReadOnly Property Tree() As THTMLTree
        Get
            Return MyBase.Tree
        End Get
    End Property

    Public Shadows Function getFirstChild() As THTMLNode
        Return MyBase.getFirstChild()
    End Function

    Public Shadows Function getLastChild() As THTMLNode
        Return MyBase.getLastChild()
    End Function

    Public Shadows Function getFirst() As THTMLNode
        Return MyBase.getFirst()
    End Function

    Public Shadows Function getLast() As THTMLNode
        Return MyBase.getLast()
    End Function

    Public Shadows Function getNext() As THTMLNode
        Return MyBase.getNext()
    End Function

    Public Shadows Function getPrev() As THTMLNode
        Return MyBase.getPrev()
    End Function

#End Region

    ''' <summary>
    ''' Creates a detached node with no parent and no tree, which keeps ID 0 until it is added under
    ''' a node that belongs to a tree.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' The base constructor attaches the node to Parent before this class's field initializers run,
    ''' so handlers of that add still see Data as Nothing.
    ''' </summary>
    Sub New(ByVal Parent As TAbstractNode, ByVal InsertIndex As Integer)
        MyBase.New(Parent, InsertIndex)
    End Sub

    Sub New(ByVal Parent As TAbstractNode)
        MyBase.New(Parent)
    End Sub


End Class

Public Class THTMLNodeData
    Public NodeType As String
    Public canDrag As Boolean
    Public canDrop As Boolean
    Public Caption As String
    Public Open As Boolean
    Public IconOpend As String
    Public Icon As String
    Public URL As String
    Public Target As String
    Public Icon_Height As String
    Public Icon_Width As String
    Public Visible As Boolean
    Public XMLSource As String
    Public SeverNodeID As String

    Public PopupMenuID As Integer
    Public EnabledPopupItems As String
End Class
#End Region

End Namespace

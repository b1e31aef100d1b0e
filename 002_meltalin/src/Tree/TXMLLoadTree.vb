Namespace Tree

''' <summary>
''' Tree of TXMLLoadNode holding display settings and a lookup by server node ID.
''' </summary>
Public Class TXMLLoadTree
    Inherits TAbstractTree

    ''' <summary>
    ''' Depth limit shared with TXMLLoadNodeParser and overwritten on each parse. -1 means
    ''' unlimited.
    ''' </summary>
    Public _p_MaxLevel As Integer
    Public ImagePath As String
    Public TreeLines As Boolean = True
    Public PlusMinus As Boolean = True
    Public OpenText As String
    Public CloseText As String
    ''' <summary>
    ''' Default name. It prefixes generated element ids, so trees on one page need distinct names.
    ''' </summary>
    Public Name As String = "TRNA"
    Public Icons As Boolean = True

    ''' <summary>
    ''' Overridden factory returning a TXMLLoadTree for a given root.
    ''' </summary>
    Protected Overrides Function CreateNewTree(ByVal RootNode As TAbstractNode) As TAbstractTree
        Return New TXMLLoadTree(RootNode)
    End Function

    ''' <summary>
    ''' Typed access to the base items. It relies on every item being a TXMLLoadNode.
    ''' </summary>
    Overloads Property Item(ByVal Index As Integer) As TXMLLoadNode
        Get
            Return MyBase.Item(Index)
        End Get
        Set(ByVal value As TXMLLoadNode)
            MyBase.Item(Index) = value
        End Set
    End Property
    Overloads ReadOnly Property RootNode As TXMLLoadNode
        Get
            Return MyBase.RootNode
        End Get
    End Property

    Sub New()
        MyBase.New(New TXMLLoadNode())
    End Sub
    Sub New(ByVal RootNode As TXMLLoadNode)
        MyBase.New(RootNode)
    End Sub

    ''' <summary>
    ''' "0" returns the root without searching. Any other value is matched by a linear scan over
    ''' Item, and the first match wins. No match throws an exception naming the ID.
    ''' </summary>
    Function getNodeByServerNodeID(ByVal ServerNodeID As String) As TXMLLoadNode
        If ServerNodeID = "0" Then
            Return Me.RootNode
        End If
        Dim x As Integer
        For x = 0 To Me.Count - 1
            If Me.Item(x).Data.SeverNodeID = ServerNodeID Then
                Return Me.Item(x)
            End If
        Next
        Throw New Exception("TXMLLoadTree.getNodeByServerNodeID(" & ServerNodeID & "): Node nicht gefunden")
    End Function

End Class

End Namespace

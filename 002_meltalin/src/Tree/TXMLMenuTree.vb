Namespace Tree

''' <summary>
''' Tree of TXMLMenuNode with the same display settings and server-ID lookup as TXMLLoadTree.
''' </summary>
Public Class TXMLMenuTree
    Inherits TAbstractTree
    ''' <summary>
    ''' Depth limit field, mirroring TXMLLoadTree's _p_MaxLevel.
    ''' </summary>
    Public _p_MaxLevel As Integer

    Public ImagePath As String
    Public TreeLines As Boolean = True
    Public PlusMinus As Boolean = True
    Public OpenText As String
    Public CloseText As String
    ''' <summary>
    ''' Default name "TRNA".
    ''' </summary>
    Public Name As String = "TRNA"
    Public Icons As Boolean = True

    ''' <summary>
    ''' Typed access to the base items. It relies on every item being a TXMLMenuNode.
    ''' </summary>
    Overloads Property Item(ByVal Index As Integer) As TXMLMenuNode
        Get
            Return MyBase.Item(Index)
        End Get
        Set(ByVal value As TXMLMenuNode)
            MyBase.Item(Index) = value
        End Set
    End Property
    Overloads ReadOnly Property RootNode As TXMLMenuNode
        Get
            Return MyBase.RootNode
        End Get
    End Property

    ''' <summary>
    ''' The parameterless constructor supplies a fresh, parentless root node.
    ''' </summary>
    Sub New()
        MyBase.New(New TXMLMenuNode())
    End Sub
    Sub New(ByVal RootNode As TXMLMenuNode)
        MyBase.New(RootNode)
    End Sub
    Protected Overrides Function CreateNewTree(ByVal RootNode As Global.meltalin.Tree.TAbstractNode) As Global.meltalin.Tree.TAbstractTree
        Return New TXMLMenuTree(RootNode)
    End Function
    ''' <summary>
    ''' "0" always means the root. Other IDs are found by a linear scan where the first match wins.
    ''' An unknown ID throws instead of returning Nothing, so callers must handle the exception.
    ''' </summary>
    Function getNodeByServerNodeID(ByVal ServerNodeID As String) As TXMLMenuNode
        If ServerNodeID = "0" Then
            Return Me.RootNode
        End If
        Dim x As Integer
        For x = 0 To Me.Count - 1
            If Me.Item(x).Data.SeverNodeID = ServerNodeID Then
                Return Me.Item(x)
            End If
        Next
        Throw New Exception("TXMLMenuTree.getNodeByServerNodeID(" & ServerNodeID & "): Node nicht gefunden")
    End Function
End Class

End Namespace

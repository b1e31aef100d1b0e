' Turns a TXMLMenuNode subtree into an XML string of nested "tree" elements, optionally limited to
' a number of levels below the start node. The two public entry points differ only in whether the
' start node itself or just its children are emitted. Both store a depth limit on the tree reached
' through RootNode, add a root element to that tree's shared XMLDoc, and then recurse through
' _ParseXMLLoadNode and _ParseXMLLoadChilds. Each visited node becomes one element built by
' ToXMLLoadString.
Imports meltalinFunctions
Imports System.Xml
Imports meltalin.Tree.TXMLMenuNodeData

Namespace Tree
Public Class TXMLMenuNodeParser
    Public RootNode As TXMLMenuNode
    Private ReadOnly Property Tree As TXMLMenuTree
        Get
            Return RootNode.Tree
        End Get
    End Property

    Public Function ParseXMLLoad(Node As TXMLMenuNode, Ebenen As Integer) As String
        Return ParseXMLLoadReadyDocument(Node, Ebenen, False)
    End Function

    Public Function ParseXMLLoadChilds(Node As TXMLMenuNode, Ebenen As Integer) As String
        Return ParseXMLLoadReadyDocument(Node, Ebenen, True)
    End Function

    Private Function ParseXMLLoadReadyDocument(Node As TXMLMenuNode, Ebenen As Integer, OnlyChilds As Boolean) As String
        ' An Ebenen value of -1 removes the limit. Otherwise the limit is the start level plus
        ' Ebenen: for a level-2 node with Ebenen 1, levels 2 and 3 are emitted and level 4 is cut
        ' off.
        If Ebenen = -1 Then
            Tree._p_MaxLevel = -1
        Else
            Tree._p_MaxLevel = Node.Level + Ebenen
        End If

        ' Wurzelelement anlegen
        Dim RootTag As XmlElement
        RootTag = Tree.XMLDoc.CreateElement("tree")
        ' The root element goes directly into the shared XMLDoc, so its InnerXml below is the
        ' whole result.
        Tree.XMLDoc.AppendChild(RootTag)


        If OnlyChilds Then
            _ParseXMLLoadChilds(Node, RootTag)
        Else
            _ParseXMLLoadNode(Node, RootTag)
        End If


        ' Dokument zusammenstellen
        Dim RetStr As String = "<?xml version=""1.0""?>"
        ' The XML declaration is prepended by hand in front of the document's markup.
        RetStr = RetStr & Tree.XMLDoc.InnerXml
        Return RetStr
    End Function

    Private Sub _ParseXMLLoadNode(Node As TXMLMenuNode, ByRef oXMLNode As XmlElement)
        ' A node deeper than the limit is skipped together with its whole subtree, because the
        ' recursion stops here.
        If Not Tree._p_MaxLevel = -1 Then
            If Tree._p_MaxLevel < Node.Level Then
                Return
            End If
        End If

        Dim oXMLChildNode As XmlElement = ToXMLLoadString(Node)
        oXMLNode.AppendChild(oXMLChildNode)

        _ParseXMLLoadChilds(Node, oXMLChildNode)
    End Sub

    Private Sub _ParseXMLLoadChilds(Node As TXMLMenuNode, ByRef oXMLNode As XmlElement)
        Dim i As Integer
        ' Children are visited in index order, so sibling elements appear in the same order as the
        ' child nodes.
        For i = 0 To Node.Count - 1
            _ParseXMLLoadNode(Node(i), oXMLNode)
        Next
    End Sub

    Private Function ToXMLLoadString(Node As TXMLMenuNode) As XmlElement
        Dim Data As TXMLMenuNodeData = Node.Data
        Dim RetNode As XmlElement = Node.Tree.XMLDoc.CreateElement("tree")
        ' Empty text fields are left out rather than written as empty attributes.
        If Not Data.caption = "" Then addXMLNodeAttribute("text", Data.caption, RetNode)
        If Not Data.SeverNodeID = "" Then addXMLNodeAttribute("ServerNodeID", Data.SeverNodeID, RetNode)
        If Not Data.URL = "" Then addXMLNodeAttribute("url", Data.URL, RetNode)
        If Not Data.Target = "" Then addXMLNodeAttribute("target", Data.Target, RetNode)
        If Not Data.Icon = "" Then addXMLNodeAttribute("icon", Data.Icon, RetNode)
        ' The src attribute is written for every node that has children, even when XMLSource is
        ' empty.
        If Node.hasChildren = True Then
            addXMLNodeAttribute("src", Data.XMLSource, RetNode)
        End If
        Return RetNode
    End Function

    Public Sub New(RootNode As TXMLMenuNode)
        Me.RootNode = RootNode
    End Sub
End Class
End Namespace

Imports System.Xml

Namespace Tree
''' <summary>
''' Serializes a TXMLLoadNode subtree, up to a depth limit, into nested "tree" elements in the
''' owning tree's XMLDoc, and returns it as text.
''' </summary>
Public Class TXMLLoadNodeParser
    Public RootNode As TXMLLoadNode

    Private ReadOnly Property Tree As TXMLLoadTree
        Get
            Return Me.RootNode.Tree
        End Get
    End Property

    ''' <summary>
    ''' Ebenen -1 means no depth limit. Otherwise it is the number of levels below Node to include.
    ''' ParseXMLLoad includes Node itself, while ParseXMLLoadChilds emits only its descendants.
    ''' </summary>
    Function ParseXMLLoad(ByVal Node As TXMLLoadNode, ByVal Ebenen As Integer) As String
        Return Me.ParseXMLLoadReadyDocument(Node, Ebenen, False)
    End Function
    Function ParseXMLLoadChilds(ByVal Node As TXMLLoadNode, ByVal Ebenen As Integer) As String
        Return Me.ParseXMLLoadReadyDocument(Node, Ebenen, True)
    End Function
    Private Function ParseXMLLoadReadyDocument(ByVal Node As TXMLLoadNode, ByVal Ebenen As Integer, ByVal OnlyChilds As Boolean) As String
        ' The limit is stored on the tree and read by _ParseXMLLoadNode and ToXMLLoadString, so it
        ' must be set before the walk. For example, Node at level 2 with Ebenen 1 gives 3: levels
        ' 2 and 3 are written, and level 4 is skipped.
        If Ebenen = -1 Then
            Me.Tree._p_MaxLevel = -1
        Else
            Me.Tree._p_MaxLevel = Node.Level + Ebenen
        End If
        ' The outer "tree" element becomes XMLDoc's document element. XmlDocument rejects a second
        ' document element, so XMLDoc must be empty when this runs.
        Dim root As System.Xml.XmlElement = Me.Tree.XMLDoc.CreateElement("tree")
        Me.Tree.XMLDoc.AppendChild(root)
        If OnlyChilds Then
            Me._ParseXMLLoadChilds(Node, root)
        Else
            Me._ParseXMLLoadNode(Node, root)
        End If

        Dim s As String
        ' The XML declaration is prepended by hand to the document's InnerXml.
        s = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>"
        s += Me.Tree.XMLDoc.InnerXml
        Return s
    End Function
    ''' <summary>
    ''' The depth check comes before any element is created. A node past the limit is dropped
    ''' together with its whole subtree.
    ''' </summary>
    Private Sub _ParseXMLLoadNode(ByVal Node As TXMLLoadNode, ByRef oXMLNode As System.Xml.XmlElement)
        If Not Me.Tree._p_MaxLevel = -1 Then
            If Me.Tree._p_MaxLevel < Node.Level Then
                Exit Sub
            End If
        End If
        Dim XMLNodeChild As System.Xml.XmlElement
        XMLNodeChild = Me.ToXMLLoadString(Node)
        oXMLNode.AppendChild(XMLNodeChild)
        Me._ParseXMLLoadChilds(Node, XMLNodeChild)
    End Sub
    Private Sub _ParseXMLLoadChilds(ByVal Node As TXMLLoadNode, ByRef oXMLNode As System.Xml.XmlElement)
        Dim x As Integer
        For x = 0 To Node.Count - 1
            Me._ParseXMLLoadNode(Node.Item(x), oXMLNode)
        Next
    End Sub
    ''' <summary>
    ''' Builds the element for one node. text, ServerNodeID and PopupMenuID are always written,
    ''' canDrag and canDrop only when true, and the string fields only when non-empty.
    ''' </summary>
    Private Function ToXMLLoadString(ByVal Node As TXMLLoadNode) As System.Xml.XmlElement
        Dim nodeElement As System.Xml.XmlElement
        Dim d As TXMLLoadNodeData
        d = Node.Data
        nodeElement = Me.Tree.XMLDoc.CreateElement("tree")
        meltalinFunctions.addXMLNodeAttribute("text", d.Caption, nodeElement)
        meltalinFunctions.addXMLNodeAttribute("ServerNodeID", d.SeverNodeID, nodeElement)
        meltalinFunctions.addXMLNodeAttribute("PopupMenuID", d.PopupMenuID, nodeElement)

        If d.canDrag = True Then
            meltalinFunctions.addXMLNodeAttribute("canDrag", "1", nodeElement)
        End If
        If d.canDrop = True Then
            meltalinFunctions.addXMLNodeAttribute("canDrop", "1", nodeElement)
        End If
        If d.NodeType <> "" Then
            meltalinFunctions.addXMLNodeAttribute("NodeType", d.NodeType, nodeElement)
        End If
        If d.Icon <> "" Then
            meltalinFunctions.addXMLNodeAttribute("icon", d.Icon, nodeElement)
        End If
        If d.IconOpend <> "" Then
            meltalinFunctions.addXMLNodeAttribute("openIcon", d.IconOpend, nodeElement)
        End If

        If d.EnabledPopupItems <> "" Then
            meltalinFunctions.addXMLNodeAttribute("EnabledPopupItems", d.EnabledPopupItems, nodeElement)
        End If

        If d.URL <> "" Then
            meltalinFunctions.addXMLNodeAttribute("action", d.URL, nodeElement)
        End If
        If d.Target <> "" Then
            meltalinFunctions.addXMLNodeAttribute("target", d.Target, nodeElement)
        End If
        ' With a limit in force, nodes exactly at the limit that have children get their XMLSource
        ' as src. This marks where the output was cut off. With -1, no src is written.
        If Not Me.Tree._p_MaxLevel = -1 Then
            If Node.hasChildren AndAlso Node.Level = Me.Tree._p_MaxLevel Then
                meltalinFunctions.addXMLNodeAttribute("src", d.XMLSource, nodeElement)
            End If
        End If

        Return nodeElement
    End Function

    Sub New(ByVal RootNode As TXMLLoadNode)
        Me.RootNode = RootNode
    End Sub
End Class

End Namespace

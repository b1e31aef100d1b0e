Imports meltalin.Tree

Namespace Tree

''' <summary>
''' Renders a THTMLNode subtree as an HTML tree. Each node becomes one row of connector images, an
''' optional link, an icon and its caption. Children are wrapped in a DIV that the generated
''' script's oc function can show or hide.
''' </summary>
Public Class THTMLNodeParser
    ''' <summary>
    ''' Start of rendering. Its Level is the base for indentation in ToHTMLString, and its Data
    ''' icons are the default open and closed icons in script.
    ''' </summary>
    Public RootNode As THTMLNode

    ''' <summary>
    ''' The nobr wrapper keeps each row of indentation images and caption from wrapping inside a
    ''' narrow container.
    ''' </summary>
    Function ParseHTML() As String
        Return ("<nobr>" & ParseHTMLNode(Me.RootNode) & "</nobr>")
    End Function
    ''' <summary>
    ''' Concatenates the rendering of each child in index order, recursing through ParseHTMLNode. A
    ''' node with no children yields an empty string.
    ''' </summary>
    Function ParseHTMLChilds(ByVal Node As THTMLNode) As String
        Dim x As Integer
        Dim s As String = ""
        For x = 0 To Node.Count - 1
            s &= Me.ParseHTMLNode(Node.Item(x))
        Next
        Return (s)
    End Function
    ''' <summary>
    ''' Returns the node's own row and, outside Version1RC3 compatibility, a DIV holding all its
    ''' descendants. In Version1RC3 mode both branches are empty, so only the row is returned and
    ''' children are not rendered.
    ''' </summary>
    Private Function ParseHTMLNode(ByVal Node As THTMLNode) As String
        Dim s As String
        Dim d As THTMLNodeData
        Dim state As String
        d = Node.Data
        s = Me.ToHTMLString(Node)
        If Node.Tree.p_Compatibility = Global.meltalin.tree.TAllowedCompatibility.Version1RC3 Then
            If d.Open Then
            End If
        Else
            ' A closed node starts with display none, so its children are present in the page but
            ' hidden until oc toggles them.
            If d.Open Then
                state = ""
            Else
                state = "none"
            End If
            ' The id is tree name, "_div" and node ID, for example TRNA_div7 for node 7 in tree
            ' TRNA. The script's oc builds exactly name + "_div" + node, so both formats must
            ' change together.
            s = s & "<DIV id=" & Node.Tree.Name & "_div" & CStr(Node.ID) & " style=""DISPLAY: " & state & """>"
            s = s & Me.ParseHTMLChilds(Node)
            s = s & "</DIV>"
        End If
        Return (s)
    End Function

    ''' <summary>
    ''' Builds one row in a fixed order: indentation images, join or plus/minus image, optional
    ''' opening anchor, icon, spacer, HTML-encoded caption, closing anchor and a br.
    ''' </summary>
    Private Function ToHTMLString(ByVal Node As THTMLNode) As String
        Dim Tree As THTMLTree
        Dim ReturnString As String
        Dim empty As String
        Dim tmpNode As THTMLNode
        Dim d As THTMLNodeData
        Dim Level As Object
        Dim icon_height As String
        Dim icon_width As String
        Dim Bild As String
        Tree = Node.Tree
        d = Node.RootNode.Data
        tmpNode = Node
        ' Level is an Object, so the comparison and the increment are late-bound. The loop runs
        ' Node.Level minus RootNode.Level times. For example, a root at level 0 and a node at
        ' level 2 give two images.
        Level = Me.RootNode.Level
        Do While Level < Node.Level
            ' Each pass checks the next ancestor up and prepends its image. The image for the
            ' highest ancestor therefore ends up leftmost. A last-sibling ancestor gets a blank
            ' image because no vertical line continues below it.
            If tmpNode.Parent.isLast Then
                empty = "<IMG ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "empty.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & empty
            Else
                If Tree.TreeLines Then
                    empty = "<IMG ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "line.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & empty
                Else
                    empty = "<IMG ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "empty.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & empty
                End If
            End If
            tmpNode = tmpNode.Parent
            Level = Level + 1
        Loop
        ' ReturnString and empty start as Nothing. VB's & treats Nothing as an empty string, so a
        ' node at the root's level gets no indentation.
        ReturnString = ReturnString & empty
        ' The plus/minus image appears only for nodes with children while PlusMinus is on. It
        ' shows minus when the node is open and plus when it is closed.
        If Node.hasChildren AndAlso Tree.PlusMinus Then
            If Tree.PlusMinus Then
                If Node.Data.Open Then
                    Bild = "minus"
                Else
                    Bild = "plus"
                End If
                ' A last sibling uses the "bottom" image variant and passes 0 as oc's bottom
                ' argument. Other nodes pass 1. The script maps 1 to plus.gif/minus.gif and
                ' anything else to the bottom variants, so these must stay paired.
                If Node.isLast Then
                    If Tree.p_Compatibility = Global.meltalin.tree.TAllowedCompatibility.Version1RC3 Then
                    Else
                        ' The link passes oc the node ID, the bottom flag, the tree name and full
                        ' paths of this node's open and closed icons. In Version1RC3 mode no link
                        ' is written, and the closing tag after the image is skipped to match.
                        ReturnString = ReturnString & "<A href=""javascript: oc(" & CStr(Node.ID) & ", 0, '" & Tree.Name & "', '" & Tree.ImagePath & Node.Data.IconOpend & "', '" & Tree.ImagePath & Node.Data.Icon & "');"">"
                    End If
                    ' The id name_joinID is how oc finds this image to swap its src. The alt shows
                    ' CloseText when the node is open and OpenText when it is closed.
                    ReturnString = ReturnString & "<IMG alt=""" & If(Node.Data.Open, Tree.CloseText, Tree.OpenText) & """ id=" & Tree.Name & "_join" & CStr(Node.ID) & " ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & Bild & "bottom.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                    If Tree.p_Compatibility <> Global.meltalin.tree.TAllowedCompatibility.Version1RC3 Then ReturnString = ReturnString & "</A>"
                Else
                    If Tree.p_Compatibility = Global.meltalin.tree.TAllowedCompatibility.Version1RC3 Then
                    Else
                        ReturnString = ReturnString & "<A href=""javascript: oc(" & CStr(Node.ID) & ", 1, '" & Tree.Name & "', '" & Tree.ImagePath & Node.Data.IconOpend & "', '" & Tree.ImagePath & Node.Data.Icon & "');"">"
                    End If
                    ReturnString = ReturnString & "<IMG alt=""" & If(Node.Data.Open, Tree.CloseText, Tree.OpenText) & """ id=" & Tree.Name & "_join" & CStr(Node.ID) & " ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & Bild & ".gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                    If Tree.p_Compatibility <> Global.meltalin.tree.TAllowedCompatibility.Version1RC3 Then ReturnString = ReturnString & "</A>"
                End If
            End If
        Else
            ' Leaf nodes, and all nodes when PlusMinus is off, get a plain join connector only
            ' when TreeLines is on.
            If Tree.TreeLines Then
                If Node.isLast Then
                    ReturnString = ReturnString & "<IMG ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "joinbottom.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                Else
                    ReturnString = ReturnString & "<IMG ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "join.gif"" ABSMIDDLE>"
                End If
            Else
            End If
        End If
        ' A non-empty URL wraps the icon and caption in one anchor. URL and Target are
        ' HTML-encoded before being placed in attributes.
        If Not (Node.Data.URL = "") Then
            ReturnString = ReturnString & "<a href=""" & System.Net.WebUtility.HtmlEncode(Node.Data.URL) & """ onmouseover=""window.status='';return true;"" onmouseout=""window.status=' ';return true;"" target=""" & System.Net.WebUtility.HtmlEncode(Node.Data.Target) & """>"
        End If
        If Tree.Icons Then
            ' The open icon is used only when the node has children and is open. Leaves always
            ' show Icon.
            If Node.hasChildren AndAlso Node.Data.Open Then
                Bild = Node.Data.IconOpend
            Else
                Bild = Node.Data.Icon
            End If
            icon_height = ""
            ' The height and width attributes are emitted only when set, so the browser's natural
            ' size applies otherwise.
            If Not (Node.Data.Icon_Height = "") Then
                icon_height = "height =" & Node.Data.Icon_Height
            End If
            icon_width = ""
            If Not (Node.Data.Icon_Width = "") Then
                icon_width = "width =" & Node.Data.Icon_Width
            End If
            ' The id name_iconID matches the theIcon lookup in script.
            ReturnString = ReturnString & "<IMG id=" & Tree.Name & "_icon" & CStr(Node.ID) & " alt=Folder src=""" & Tree.ImagePath & Bild & """ align=ABSMIDDLE " & icon_width & " " & icon_height & " BORDER=0>"
        End If
        ReturnString = ReturnString & "<img ALIGN=ABSMIDDLE SRC=""" & Tree.ImagePath & "tv_space.gif"" WIDTH=5 HEIGHT=1 BORDER=0>"
        ' The caption is HTML-encoded, so markup in Data.Caption appears as literal text.
        ReturnString = ReturnString & System.Net.WebUtility.HtmlEncode(Node.Data.Caption)
        If Not (Node.Data.URL = "") Then
            ReturnString = ReturnString & "</a>"
        End If
        ReturnString = ReturnString & "<br>"
        Return (ReturnString)
    End Function
    ''' <summary>
    ''' Emits the client function oc(node, bottom, name, no, nc). It flips the named DIV between
    ''' hidden and shown, and swaps the join image, its alt text and, when Icons is on, the node
    ''' icon. The default icons come from RootNode's data and are replaced by no/nc when those
    ''' arguments are non-empty.
    ''' </summary>
    Function script()
        Dim oTree As THTMLTree
        Dim sQuote
        Dim sSkript As Object

        oTree = Me.RootNode.Tree
        sQuote = Chr(34)

        sSkript = ""
        sSkript = sSkript & vbCrLf & "<scr" & "" & "ipt language=""javascript"">"
        sSkript = sSkript & vbCrLf & "function oc(node, bottom, name, no, nc) {"
        sSkript = sSkript & vbCrLf & "var cicon = " & sQuote & oTree.ImagePath & Me.RootNode.Data.Icon & sQuote
        sSkript = sSkript & vbCrLf & "var oicon = " & sQuote & oTree.ImagePath & Me.RootNode.Data.IconOpend & sQuote
        sSkript = sSkript & vbCrLf & "if (no!=" & sQuote & sQuote & ") {oicon=no}"
        sSkript = sSkript & vbCrLf & "if (nc!=" & sQuote & sQuote & ") {cicon=nc}"
        sSkript = sSkript & vbCrLf & "var theDiv = document.getElementById(name + ""_div"" + node);"
        sSkript = sSkript & vbCrLf & "var theJoin	= document.getElementById(name + ""_join"" + node);"
        ' theIcon is declared only when Icons is on, and the uses of theIcon later in the script
        ' are guarded the same way. These three checks must agree.
        If oTree.Icons = True Then
            sSkript = sSkript & "var theIcon = document.getElementById(name + ""_icon"" + node);"
        End If
        ' Hidden means closed, matching the "none" state written by ParseHTMLNode, so this branch
        ' opens the node.
        sSkript = sSkript & vbCrLf & "if (theDiv.style.display == 'none') {"
        sSkript = sSkript & vbCrLf & "if (bottom==1) theJoin.src = """ & oTree.ImagePath & "minus.gif"";"
        sSkript = sSkript & vbCrLf & "else theJoin.src = """ & oTree.ImagePath & "minusbottom.gif"";"
        sSkript = sSkript & vbCrLf & "theJoin.alt = """ & oTree.CloseText & """;"
        If oTree.Icons Then
            sSkript = sSkript & "theIcon.src = oicon;"
        End If
        sSkript = sSkript & vbCrLf & "theDiv.style.display = '';"
        sSkript = sSkript & vbCrLf & "} else {"
        sSkript = sSkript & vbCrLf & "if (bottom==1) theJoin.src = """ & oTree.ImagePath & "plus.gif"";"
        sSkript = sSkript & vbCrLf & "else theJoin.src = """ & oTree.ImagePath & "plusbottom.gif"";"
        sSkript = sSkript & vbCrLf & "theJoin.alt = """ & oTree.OpenText & """;"
        If oTree.Icons Then
            sSkript = sSkript & "theIcon.src = cicon;"
        End If
        sSkript = sSkript & vbCrLf & "theDiv.style.display = 'none';"
        sSkript = sSkript & vbCrLf & "}}</scri" & "" & "pt>"

        Return sSkript

    End Function
    Sub New(ByVal RootNode As Global.meltalin.Tree.THTMLNode)
        Me.RootNode = RootNode
    End Sub
End Class

End Namespace

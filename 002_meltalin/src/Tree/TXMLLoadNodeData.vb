Namespace Tree

''' <summary>
''' Plain per-node values. TXMLLoadNodeParser writes most of them out as XML attributes.
''' </summary>
Public Class TXMLLoadNodeData

    Public NodeType As String
    Public canDrag As Boolean
    Public canDrop As Boolean
    Public Caption As String
    Public Open As Boolean
    ''' <summary>
    ''' IconOpend is written as openIcon, and Icon as icon.
    ''' </summary>
    Public IconOpend As String
    Public Icon As String
    Public URL As String
    Public Target As String
    Public Icon_Height As String
    Public Icon_Width As String
    Public Visible As Boolean
    Public XMLSource As String
    ''' <summary>
    ''' Written as the ServerNodeID attribute and matched by getNodeByServerNodeID.
    ''' </summary>
    Public SeverNodeID As String
    Public PopupMenuID As Integer
    Public EnabledPopupItems As String

End Class

End Namespace

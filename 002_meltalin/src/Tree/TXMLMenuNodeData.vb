Namespace Tree

''' <summary>
''' Plain per-node menu values. SeverNodeID is what TXMLMenuTree's lookup compares.
''' </summary>
Public Class TXMLMenuNodeData

    Public caption As String
    Public Icon As String
    Public URL As String
    Public Target As String
    ''' <summary>
    ''' Visible is not read by the shown menu code.
    ''' </summary>
    Public Visible As Boolean
    Public XMLSource As String
    Public SeverNodeID As String
End Class

End Namespace

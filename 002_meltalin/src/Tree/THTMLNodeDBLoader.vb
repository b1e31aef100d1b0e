' Loads THTMLNode trees from the database, copying each row's COL_CAPTION column into the new
' node's Data.Caption as the node is read.
Namespace Tree

#Region "THTML"
Public Class THTMLNodeDBLoader
    Inherits TAbstractNodeDBLoader

    Public COL_CAPTION As String = "help_name"

    Protected Overrides Function CreateNewNode() As TAbstractNode
        Return New THTMLNode()
    End Function

    Private Sub Page_onReadDBNode(ByVal CurrentNode As TAbstractNode, ByVal ParentNode As TAbstractNode, ByVal DataSet As db.Backward.TOldQuery) Handles Me.onReadDBNode
        Dim nod As THTMLNode
        nod = CurrentNode
        nod.Data.Caption = DataSet(COL_CAPTION)
    End Sub

End Class
#End Region

End Namespace

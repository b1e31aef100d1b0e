Imports meltalin.Tree

Namespace Tree

''' <summary>
''' Loader that builds TXMLLoadNode trees from query rows and fills each node's caption from one
''' column.
''' </summary>
Public Class TXMLLoadNodeDBLoader
    Inherits Global.meltalin.Tree.TAbstractNodeDBLoader
    ''' <summary>
    ''' The column read into Data.Caption. It is public, so it can be changed before loading.
    ''' </summary>
    Public COL_CAPTION As String = "help_name"
    Public Event onReadDBNode(ByVal CurrentNode As TXMLLoadNode, ByVal ParentNode As TXMLLoadNode, ByVal DataSet As meltalin.db.Backward.TOldQuery)

    Protected Overrides Function CreateNewNode() As TAbstractNode
        Return New TXMLLoadNode()
    End Function
    ''' <summary>
    ''' Runs for each row read by the base loader. It copies the COL_CAPTION column into the node's
    ''' caption, then re-raises the typed event so handlers can fill other fields from the same row.
    ''' The conversion to TXMLLoadNode depends on CreateNewNode.
    ''' </summary>
    Private Sub Page_onReadDBNode(ByVal CurrentNode As TAbstractNode, ByVal ParentNode As TAbstractNode, ByVal DataSet As meltalin.db.Backward.TOldQuery) Handles MyBase.onReadDBNode
        Dim node As TXMLLoadNode
        node = CurrentNode
        node.Data.Caption = DataSet(COL_CAPTION)
        RaiseEvent onReadDBNode(CurrentNode, ParentNode, DataSet)
    End Sub

End Class

End Namespace

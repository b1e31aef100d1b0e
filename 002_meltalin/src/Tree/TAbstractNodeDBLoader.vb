' Builds a node tree from a flat query whose rows carry an ID and a parent ID. read stores the
' query and a depth limit, then readrecursiv filters the rows to one parent and makes a child per
' row through CreateNewNode. It raises onReadDBNode while the cursor still sits on that row, and
' only afterwards descends into each new child.
Namespace Tree

#Region "simplexml"
Public MustInherit Class TAbstractNodeDBLoader

    Public COL_ID As String
    Public COL_PARENT_ID As String

    Public DataSet As db.Backward.TOldQuery
    Public InsertFirst As Boolean = False

    Private AbbruchLevel As Integer
    Public AlleEinlesen As Boolean = False

    Protected MustOverride Function CreateNewNode() As TAbstractNode

    Public Event onReadDBNode(ByVal CurrentNode As TAbstractNode, ByVal ParentNode As TAbstractNode, ByVal DataSet As db.Backward.TOldQuery)

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Sub read(ByRef node As TAbstractNode, ByVal parent_id As Integer, ByRef DataSet As db.Backward.TOldQuery, Optional ByVal AnzahlEbenen As Integer = -1)
        If AnzahlEbenen = -1 Then
            AlleEinlesen = True
        End If
        ' Level is -1 for a root and 0 for its children. Reading from a root with AnzahlEbenen 2
        ' gives AbbruchLevel 1, so nodes of level -1, 0 and 1 load children and three levels
        ' appear below the root.
        AbbruchLevel = node.Level + AnzahlEbenen
        Me.DataSet = DataSet
        readrecursiv(node, parent_id)
    End Sub

    Public Sub readrecursiv(ByRef node As TAbstractNode, ByVal parent_id As Integer)
        If AlleEinlesen = False Then
            If node.Level > AbbruchLevel Then
                Exit Sub
            End If
        End If
        Dim nodeList As New TAbstractNodeList
        Dim IDList As New TIntegerList

        DataSet.Filter = ""
        DataSet.Filter = COL_PARENT_ID & " = " & parent_id

        DataSet.MoveTo(0)
        Dim NewNode As TAbstractNode

        Do Until DataSet.EOF
            NewNode = CreateNewNode()
            If InsertFirst = True Then
                node.Insert(0, NewNode)
            Else
                node.Add(NewNode)
            End If

            ' The row's ID is kept now, while the cursor is on the row, because the recursion
            ' below moves the cursor.
            IDList.Add(DataSet(COL_ID))
            nodeList.Add(NewNode)

            RaiseEvent onReadDBNode(NewNode, node, DataSet)

            DataSet.MoveNext()
        Loop

        ' Children are gathered first because each recursive call refilters and moves the shared
        ' DataSet, which would lose this loop's position.
        For i = 0 To nodeList.Count - 1
            Me.readrecursiv(nodeList(i), IDList(i))
        Next

    End Sub
End Class
#End Region

End Namespace

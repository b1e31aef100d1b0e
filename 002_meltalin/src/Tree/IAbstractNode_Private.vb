' Friend-only setters for node ID and owning tree, plus AddNodeStructure.
Namespace Tree
Friend Interface IAbstractNode_Private
    Sub setID(ByVal ID As Integer)
    Sub setTree(ByVal Tree As TAbstractTree)
    Sub AddNodeStructure(ByVal Node As TAbstractNode)
End Interface
End Namespace

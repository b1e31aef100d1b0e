' States a data set can be in, from Inactiv (0) to Deleting (8).
Namespace db.Backward
Public Enum EDataSetState As Integer
    Inactiv = 0
    Browse = 1
    InsertMode = 2
    Inserting = 3
    Opening = 4
    UpdateMode = 5
    Updating = 6
    Refreshing = 7
    Deleting = 8
End Enum
End Namespace

''' <summary>
''' Eine Klasse, die das Interface IProperty verwirklicht, muss ein Property als Object besitzten
''' </summary>
Public Interface IProperty
    Property [Property]() As Object
End Interface

''' <summary>
''' Lets code outside a subclass read or replace the list that a TCollectionBase keeps its items in.
''' </summary>
Public Interface ICollectionBaseManagement
    Property InnerList As ArrayList
End Interface

Public Interface INamedObject
    ReadOnly Property ObjectID As Integer
    Property Name As String
    ReadOnly Property NameAndID As String
End Interface

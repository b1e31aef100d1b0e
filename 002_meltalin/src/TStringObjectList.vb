''' <summary>
''' A Dictionary mapping String keys to Object values that adds no members of its own.
''' </summary>
Public Class TStringObjectList
    Inherits Generic.Dictionary(Of String, Object)
End Class

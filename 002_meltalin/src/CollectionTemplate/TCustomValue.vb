' Declares an empty class with no members in the CollectionTemplate namespace.
Namespace CollectionTemplate
Public Class TCustomValue
    End Class
End Namespace

' Declares two empty classes, CCustomValue and CCustomKey, without members.
Namespace Types.CollectionTemplate
Public Class CCustomValue

End Class

Public Class CCustomKey

End Class

End Namespace

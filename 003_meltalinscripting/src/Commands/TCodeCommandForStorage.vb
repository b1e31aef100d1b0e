' Holds per-loop state: To and Step for numeric loops, and Enumerator for for-each loops.
Namespace Commands
Public Class TCodeCommandForStorage
    Public [To] As Double
    Public [Step] As Double


    Public Enumerator As System.Collections.IEnumerator
End Class
End Namespace

''' <summary>
''' Holds an execution outcome in three Hashtables: Headers, Values and CustomValues. Result and
''' CustomResult read the "Result" key of Values and CustomValues, giving Nothing when it is absent,
''' and OK stays False until set.
''' </summary>
Public Class TExecuteResult
    Public Headers As IDictionary = New Hashtable
    Public ReadOnly Property Result As Object
        Get
            Return Values("Result")
        End Get
    End Property
    Public ReadOnly Property CustomResult As Object
        Get
            Return CustomValues("Result")
        End Get
    End Property
    Public Values As IDictionary = New Hashtable
    Public CustomValues As IDictionary = New Hashtable
    Public CodeCheckResult As TCodeCheckResult
    Public OK As Boolean = False
End Class

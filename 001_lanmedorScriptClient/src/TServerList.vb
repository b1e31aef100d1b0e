''' <summary>
''' A list of servers, each with an ID, acronym, host and path. FindByAcronym lower-cases both sides
''' so the match ignores case, and returns the first match or Nothing.
''' </summary>
Public Class TServerList
    Inherits List(Of TServer)
    Public Function FindByAcronym(ByVal Acronym As String) As TServer
        Acronym = Acronym.ToLower
        For Each Server As TServer In Me
            If Server.Acronym.ToLower = Acronym Then Return Server
        Next
        Return Nothing
    End Function
End Class
Public Class TServer
    Public Property ServerID As Integer
    Public Property Acronym As String
    Public Property Host As String
    Public Property Path As String
End Class

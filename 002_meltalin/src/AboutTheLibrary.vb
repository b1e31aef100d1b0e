' Exposes fixed author and contact details as shared read-only strings and joins them into one
' labelled text block through a shared ToString.
Imports Microsoft.VisualBasic

Public Class AboutTheLibrary
    Public Shared ReadOnly Property Programmer() As String
        Get
            Return "Max Mustermann"
        End Get
    End Property

    Public Shared ReadOnly Property Company() As String
        Get
            Return "Sample Software Ltd"
        End Get
    End Property

    Public Shared ReadOnly Property WebSite() As String
        Get
            Return "http://www.sample-software.example"
        End Get
    End Property

    Public Shared ReadOnly Property EMail() As String
        Get
            Return "developer@sample-software.example"
        End Get
    End Property

    ''' <summary>
    ''' Shared and Shadows, so calling ToString on the class gives this text, while ToString on an
    ''' instance still uses Object.ToString. It builds four "Label: value" entries in a TStringList
    ''' and returns what its Text gives.
    ''' </summary>
    Public Shared Shadows Function ToString() As String
        Dim Info As New TStringList
        Info.Add("Programmer: " & Programmer)
        Info.Add("EMail: " & EMail)
        Info.Add("Company: " & Company)
        Info.Add("WebSite: " & WebSite)
        Return Info.Text()
    End Function

End Class

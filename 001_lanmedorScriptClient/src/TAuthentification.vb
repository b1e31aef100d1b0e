Imports meltalin
Public Class TAuthentification
    ''' <summary>
    ''' One TripleDES crypter is shared by every instance, and both EnCrypt and DeCrypt go through
    ''' it.
    ''' </summary>
    Public Shared Crypter As New TCrypter(ECryptoAlgorithm.TripleDES, "<TRIPLEDES_KEY>", "<TRIPLEDES_IV>")
    ''' <summary>
    ''' Reverses EnCrypt by turning the alphanumeric text back into bytes, decrypting them and
    ''' reading the result as a string; empty input returns empty without decrypting.
    ''' </summary>
    Public Shared Function DeCrypt(ByVal str As String) As String
        If str = "" Then Return ""
        Dim uncrypted() As Byte = Crypter.DeCrypt(CVert.FromAlphaNumeric(str))
        Return CVert.BufferToString(uncrypted)
    End Function
    Public Shared Function EnCrypt(ByVal str As String) As String
        If str = "" Then Return ""
        Return CVert.ToAlphaNumeric(Crypter.EnCrypt(CVert.StringToBuffer(str)))
    End Function
    Public Property ServerUrl As String = "http://game.en.example/ws/wsScriptClient.aspx"
    Public Property Username As String = ""
    Public Property Password As String
        Set(ByVal value As String)
            _Password = value
            ' Keeps CryptedPassword in step with every assignment, so the encrypted form is ready
            ' without encrypting again.
            Me.CryptedPassword = EnCrypt(value)
        End Set
        Get
            Return _Password
        End Get
    End Property
    Friend CryptedPassword As String
    Private _Password As String
End Class

Imports System.Security.Cryptography

''' <summary>
''' Symmetric encryption with key and IV derived from strings by MD5, as Crypt_Rijndael does. The
''' key takes as many of the 16 MD5 bytes as the algorithm's default key size allows (TripleDES 16,
''' DES 8), the IV the first bytes of the block size (8 for TripleDES, DES and RC2).
''' </summary>
Public Class TCrypter
    Private Crypt As SymmetricAlgorithm

    Public Sub New(Algorithm As ECryptoAlgorithm, Key As String, IV As String)
        Select Case Algorithm
            Case ECryptoAlgorithm.Rijndael : Crypt = New RijndaelManaged
            Case ECryptoAlgorithm.DES : Crypt = New DESCryptoServiceProvider
            Case ECryptoAlgorithm.RC2 : Crypt = New RC2CryptoServiceProvider
            Case ECryptoAlgorithm.TripleDES : Crypt = New TripleDESCryptoServiceProvider
        End Select
        Dim MD5 As New MD5CryptoServiceProvider
        Crypt.Key = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key)).Take(Math.Min(16, Crypt.KeySize \ 8)).ToArray
        Crypt.IV = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(IV)).Take(Crypt.BlockSize \ 8).ToArray
    End Sub

    Public Function EnCrypt(Buffer As Byte()) As Byte()
        Return Crypt.CreateEncryptor().TransformFinalBlock(Buffer, 0, Buffer.Length)
    End Function

    Public Function DeCrypt(Buffer As Byte()) As Byte()
        Return Crypt.CreateDecryptor().TransformFinalBlock(Buffer, 0, Buffer.Length)
    End Function
End Class

' Gives shared helpers for checking strings. CheckValue matches regular-expression patterns and
' length limits, and can build German length-error messages. VarInitializer turns Nothing and
' DBNull.Value into empty strings.
Imports Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.Text.RegularExpressions

Imports meltalin.General.String

Public Class CheckValue


    ''' <summary>
    ''' Builds a new Regex on each call. IsMatch searches anywhere in the value, so every wrapper
    ''' below anchors its pattern with ^ and $ to test the whole string. A Nothing value makes
    ''' IsMatch throw ArgumentNullException.
    ''' </summary>
    Public Shared Function IsValidExpression(ByVal Value As String, ByVal Pattern As String) As Boolean
        Dim expression As New Regex(Pattern)
        Return expression.IsMatch(Value)
    End Function

    Public Shared Function IsEMail(ByVal EmailAdress As String) As Boolean
        Return IsValidExpression(EmailAdress, "^[_a-zA-Z0-9-]+(\.[_a-zA-Z0-9-]+)*@(([_a-zA-Z0-9-]+)\.)*([_a-zA-Z]){2,4}$")
    End Function

    Public Shared Function IsURL(ByVal URL As String) As Boolean
        Return IsValidExpression(URL, "^http://[a-zA-Z]+[.a-zA-Z0-9-]+\.([_a-zA-Z]){2,4}(/[\?\(\)/._=a-zA-Z0-9-]*)*$")
    End Function

    Public Shared Function IsDigitsOnly(ByVal Number As String) As Boolean
        ' The pattern uses *, so an empty string returns True here and in the other
        ' character-class checks.
        Return IsValidExpression(Number, "^[0-9]*$")
    End Function

    Public Shared Function IsAlphaNumeric(ByVal Value As String) As Boolean
        Return IsValidExpression(Value, "^[a-zA-Z0-9]*$")
    End Function

    Public Shared Function IsValidLoginname(ByVal Value As String) As Boolean
        Return IsValidExpression(Value, "^[a-zA-Z0-9._-]*$")
    End Function

    Public Shared Function IsNameCharsAndDigits(ByVal Value As String) As Boolean
        ' Accepts letters including umlauts and ß, plus space, dot, hyphen and slash, but no
        ' digits, so "A1" returns False.
        Return IsValidExpression(Value, "^[.\-\/a-zA-ZüöäßÜÖÄ ]*$")
    End Function

    Public Shared Function IsAlpha(ByVal Value As String) As Boolean
        Return IsValidExpression(Value, "^[a-zA-Z]*$")
    End Function

    ''' <summary>
    ''' Both bounds are inclusive. With Max 2, "abc" returns False, or throws when ShowException is
    ''' True. The message comes from LengthErrorToString, which is given the same limits.
    ''' </summary>
    Public Shared Function HasLength(ByVal Value As String, ByVal MaxLength As Integer, Optional ByVal MinLength As Integer = 0, Optional ByVal ShowException As Boolean = False) As Boolean
        If Value.Length >= MinLength And Value.Length <= MaxLength Then
        Else
            If ShowException Then
                Throw New Exception(LengthErrorToString(Value, MaxLength, MinLength))
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a German message. When MinLength is greater than 0 it states the range, otherwise
    ''' only the maximum, and it always ends with the actual length.
    ''' </summary>
    Public Shared Function LengthErrorToString(ByVal Value As String, ByVal MaxLength As Integer, Optional ByVal MinLength As Integer = 0, Optional ByVal Bezeichnung As String = "Die Zeichenfolge") As String
        If MinLength > 0 Then
            Return Bezeichnung & " muss zwischen " & MinLength & " und " & MaxLength & " Zeichen lang sein. Aktuelle Länge: " & Value.Length
        Else
            Return Bezeichnung & " darf nicht länger als " & MaxLength & " Zeichen lang sein. Aktuelle Länge: " & Value.Length
        End If
    End Function
End Class


Public Class VarInitializer

    Public Shared Function ToString(ByVal [String] As String) As String
        If [String] Is Nothing Then
            Return ""
        Else
            Return [String]
        End If
    End Function

    ''' <summary>
    ''' DBNull.Value and Nothing both give "". Any other object is returned through VarBasic's
    ''' implicit conversion to String.
    ''' </summary>
    Public Shared Function ToString(ByVal [String] As Object) As String
        If [String] Is DBNull.Value Then
            Return ""
        ElseIf [String] Is Nothing Then
            Return ""
        Else
            Return [String]
        End If
    End Function

    Public Shared Function ToInteger(ByVal [Integer] As Object) As String
        If [Integer] Is DBNull.Value Then
            Return ""
        Else
            Return 0
        End If
    End Function

End Class

''' <summary>
''' Escapes text for HTML and for generated script by plain string replacement. UrlEncode only swaps
''' the chosen quote character for its numeric entity. HtmlEncode and HtmlDecode map the same set of
''' characters to and from entities. JsString and JsNumber shape values for embedding in script. No
''' method keeps state, so they can be called in any order.
''' </summary>
Public Class HttpUtil

#Region "StringUtilities"
    Public Shared Function UrlEncode(ByVal urlStr As String, Optional ByVal QuoteChar As Char = """"c) As String
        If QuoteChar = """" Then
            urlStr = Replace(urlStr, """", "&#34;")
        Else
            urlStr = Replace(urlStr, "'", "&#39;")
        End If
        ' Replace may yield Nothing for missing or empty input, and this check turns that result
        ' into an empty string.
        If urlStr Is Nothing Then
            Return ""
        Else
            Return urlStr
        End If
    End Function

    Public Shared Function HtmlEncode(ByVal text As String)
        ' Ampersands are escaped first: done later, they would re-escape the & of every entity the
        ' following lines insert, so "<" would end up as "&amp;lt;".
        text = Replace(text, "&", "&amp;")
        text = Replace(text, "<", "&lt;")
        text = Replace(text, ">", "&gt;")
        text = Replace(text, "(", "&#40;")
        text = Replace(text, ")", "&#41;")
        text = Replace(text, "=", "&#61;")
        text = Replace(text, """", "&#34;")
        text = Replace(text, "'", "&#39;")
        If text Is Nothing Then
            Return ""
        Else
            Return text
        End If
    End Function

    Public Shared Function HtmlDecode(ByVal text As String)
        text = Replace(text, "&lt;", "<")
        text = Replace(text, "&gt;", ">")
        text = Replace(text, "&#40;", "(")
        text = Replace(text, "&#41;", ")")
        text = Replace(text, "&#61;", "=")
        text = Replace(text, "&#34;", """")
        text = Replace(text, "&#39;", "'")
        ' Ampersands are restored last, so an encoded "&amp;lt;" decodes to the text "&lt;"
        ' instead of being turned into "<" a second time.
        text = Replace(text, "&amp;", "&")
        If text Is Nothing Then
            Return ""
        Else
            Return text
        End If
    End Function


#End Region

    Public Shared Function JsString(ByVal jsStr As String, Optional ByVal QuoteChar As Char = "'"c) As Object
        ' Backslashes, line breaks and "</" are escaped, so the text cannot end the literal or the script.
        jsStr = Replace(Replace(Replace(Replace(jsStr, "\", "\\"), vbCr, "\r"), vbLf, "\n"), "</", "<\/")
        If QuoteChar = """" Then
            jsStr = Replace(jsStr, """", "&#34;")
        Else
            jsStr = Replace(jsStr, "'", "&#39;")
        End If
        Return jsStr
    End Function

    Public Shared Function JsNumber(ByVal jsStr As String) As Object
        ' Non-numeric text, including Nothing, becomes "0"; text that is already a script number
        ' passes through unchanged, other numeric text (a decimal comma, thousands separators, hex)
        ' is written with the invariant culture.
        If IsNumeric(jsStr) Then
            If Double.TryParse(jsStr, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing) Then Return jsStr
            ' In a culture with a comma thousands separator, "1,000" passes IsNumeric but fails
            ' the invariant parse, so it becomes "1000"; the "R" format keeps enough digits to
            ' parse back to the same Double.
            Return CDbl(jsStr).ToString("R", Globalization.CultureInfo.InvariantCulture)
        Else
            Return "0"
        End If
    End Function

End Class

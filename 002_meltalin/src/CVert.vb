' Gathers shared conversion helpers: late-bound type conversion built on the Visual Basic runtime,
' encoding strings as JavaScript literals, byte/string/Base64/hex transforms, rendering values as
' SQL literals, mapping between ESQLVarType and OleDbType, and turning key/value lists and plain
' lists to and from delimited strings. Everything is Shared and keeps no state except
' DefaultEncoding, which every byte/string overload without an explicit encoding reads, so
' changing it affects all later calls. The Type-based CTypeHelper resolves ByRef and enum targets
' and hands primitive targets to the TypeCode overload; both report failures through
' ThrowInvalidCastException, which formats the value with ValuesToString. ToDBValue and
' FromDBValue are the write and read sides of one ESQLVarType scheme, e.g. booleans go out as 1/0
' and come back through IntToBool.
Imports meltalin.db
Imports System.IO

Public Class CVert

    ''' <summary>
    ''' Cached Type objects let CTypeHelper choose its fast paths with reference comparisons (Is).
    ''' </summary>
    Private Shared _StringType As System.Type = GetType(String)
    Private Shared _DoubleType As System.Type = GetType(Double)
    Private Shared _IntegerType As System.Type = GetType(Integer)
    Private Shared _BooleanType As System.Type = GetType(Boolean)
    Private Shared _ObjectType As System.Type = GetType(Object)

    ''' <summary>
    ''' Converts obj to toType with late-bound Visual Basic semantics. Integer, Double, Boolean and
    ''' String targets are handled by CInt/CDbl/CBool/CStr before the Nothing check, so Nothing
    ''' yields those types' default values; for any other target Nothing returns Nothing.
    ''' </summary>
    Public Shared Function CTypeHelper(ByVal obj As Object, ByVal toType As System.Type) As Object
        Dim targetType As System.Type
        Dim sourceType As System.Type
        Dim [byRef] As Boolean
        Dim targetTypeCode As TypeCode
        Dim result As Object

        If toType Is _IntegerType Then
            Return CInt(obj)
        ElseIf toType Is _DoubleType Then
            Return CDbl(obj)
        ElseIf toType Is _BooleanType Then
            Return CBool(obj)
        ElseIf toType Is _StringType Then
            Return CStr(obj)
        ElseIf obj Is Nothing Then
            Return Nothing
        ElseIf toType Is GetType(Object) Then
            Return obj
        End If

        ' Get actual target type if toType is a ByRef type
        If toType.IsByRef Then
            targetType = toType.GetElementType
            ' The flag makes the same-type branch below copy the value through
            ' GetObjectValuePrimitive instead of returning obj itself.
            [byRef] = True
        Else
            targetType = toType
        End If

        ' Get actual source type if obj is a reference variable
        sourceType = obj.GetType
        If sourceType.IsByRef Then
            sourceType = sourceType.GetElementType
        End If

        ' Check for widening conversions
        If sourceType Is targetType OrElse targetType Is GetType(Object) Then
            If [byRef] Then
                result = Microsoft.VisualBasic.CompilerServices.ObjectType.GetObjectValuePrimitive(obj)
            Else
                Return obj
            End If
        Else
            ' For enum targets GetTypeCode reports the underlying integral code, so the value is
            ' converted as that integer and wrapped back into the enum at the end. TypeCode.Object
            ' means a non-primitive target: obj passes only if it is already an instance, String
            ' to Char() is the one conversion performed, and anything else throws.
            targetTypeCode = System.Type.GetTypeCode(targetType)
            If targetTypeCode = TypeCode.Object Then
                If Not (targetType Is GetType(Object) OrElse targetType.IsInstanceOfType(obj)) Then
                    If Not (TypeOf obj Is String AndAlso targetType Is GetType(Char())) Then ThrowInvalidCastException(obj, targetType)
                    Return Microsoft.VisualBasic.CompilerServices.CharArrayType.FromString(CStr(obj))
                End If
                Return obj
            End If
            ' Primitive targets such as Int16, Decimal or DateTime go through the TypeCode
            ' overload, which throws for codes it has no case for.
            result = CTypeHelper(obj, targetTypeCode)
        End If

        ' Example: obj = 2 (Integer) with an enum target whose underlying type is Int32 converts
        ' through TypeCode.Int32 and returns the enum member with value 2.
        If targetType.IsEnum Then
            Return System.Enum.ToObject(targetType, result)
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Dispatches on the type code to the runtime's FromObject converters, which apply the
    ''' language's own rules, e.g. a numeric string such as "12" converts to a number. Nothing
    ''' returns Nothing for every code; a non-null value with a code not listed (SByte, the unsigned
    ''' types, DBNull, Object) throws InvalidCastException.
    ''' </summary>
    Public Shared Function CTypeHelper(ByVal obj As Object, ByVal toType As TypeCode) As Object
        If Not obj Is Nothing Then
            Select Case toType
                Case TypeCode.Boolean : Return Microsoft.VisualBasic.CompilerServices.BooleanType.FromObject(obj)
                Case TypeCode.Char : Return Microsoft.VisualBasic.CompilerServices.CharType.FromObject(obj)
                Case TypeCode.Byte : Return Microsoft.VisualBasic.CompilerServices.ByteType.FromObject(obj)
                Case TypeCode.Int16 : Return Microsoft.VisualBasic.CompilerServices.ShortType.FromObject(obj)
                Case TypeCode.Int32 : Return Microsoft.VisualBasic.CompilerServices.IntegerType.FromObject(obj)
                Case TypeCode.Int64 : Return Microsoft.VisualBasic.CompilerServices.LongType.FromObject(obj)
                Case TypeCode.Single : Return Microsoft.VisualBasic.CompilerServices.SingleType.FromObject(obj)
                Case TypeCode.Double : Return Microsoft.VisualBasic.CompilerServices.DoubleType.FromObject(obj)
                Case TypeCode.Decimal : Return Microsoft.VisualBasic.CompilerServices.DecimalType.FromObject(obj)
                Case TypeCode.DateTime : Return Microsoft.VisualBasic.CompilerServices.DateType.FromObject(obj)
                Case TypeCode.String : Return Microsoft.VisualBasic.CompilerServices.StringType.FromObject(obj)
            End Select
            ThrowInvalidCastException(obj, toType)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Both overloads build the same message, naming the value through ValuesToString and the
    ''' target type or type code.
    ''' </summary>
    Private Shared Sub ThrowInvalidCastException(ByVal obj As Object, ByVal TypeCode As TypeCode)
        Throw New System.InvalidCastException(String.Format("Ungültige Konvertierung von {0} nach Typ {1}", ValuesToString(obj), TypeCode.ToString))
    End Sub

    Private Shared Sub ThrowInvalidCastException(ByVal obj As System.Object, ByVal Type As System.Type)
        Throw New System.InvalidCastException(String.Format("Ungültige Konvertierung von {0} nach Typ {1}", ValuesToString(obj), Type.ToString))
    End Sub

    ''' <summary>
    ''' Wird in vielen Controls von mir für OnClick-Events benötigt
    ''' um in andere Sites zu verlinken.
    ''' ACHTUNG: Bitte Semicolon am Ende anfügen!
    ''' </summary>
    ''' <param name="Value">Zu codierender String</param>
    Public Shared Function StringEncodeWithJavaScript(ByRef Value As String) As String
        Dim Text As New meltalin.TStringList
        For i As Integer = 0 To Value.Length - 1
            Text.Add("'" & JavaScriptCharLiteral(Value(i)) & "'")
        Next
        Return Text.Text("+")
    End Function

    Private Shared Function JavaScriptCharLiteral(ByVal c As Char) As String
        If (c < ChrW(128) AndAlso Char.IsLetterOrDigit(c)) OrElse " .,:/?=-_#%!*()@$~".IndexOf(c) >= 0 Then
            Return c.ToString()
        End If
        Return "\u" & Right("0000" & Hex(AscW(c)), 4)
    End Function

    ''' <summary>
    ''' Wird in vielen Controls von mir für OnClick-Events benötigt
    ''' um in andere Sites zu verlinken.
    ''' <example>Benutzung in ASPX-Files:
    ''' <br>
    ''' <newline/>
    ''' onClick="<%= meltalinFunctions.StringEncodeWithJavaScript(Cp.Replace_Url) %>"
    ''' </example>
    ''' </summary>
    ''' <param name="Value">Zu codierender String</param>
    Public Shared Function StringEncodeWithJavaScriptAsURL(ByRef Value As String) As String
        ' The trailing void(0) makes the javascript: URL evaluate to undefined, so the browser
        ' navigates via location.href instead of replacing the page with the expression's result.
        Return "javascript:location.href=" & StringEncodeWithJavaScript(Value) & ";void(0);"
    End Function

    ''' <summary>
    ''' Wird in vielen Controls von mir für OnClick-Events benötigt
    ''' um in andere Sites zu verlinken.
    ''' </summary>
    Public Shared Function StringEncodeWithJavaScriptAsDocumentWrite(ByRef Value As String) As String
        Return "<script>document.write(" & StringEncodeWithJavaScript(Value) & ")</script>"
    End Function

    ''' <summary>
    ''' Rounds stochastically: Floor gives the integer part and Rnd(), uniform in [0,1), adds one
    ''' with probability equal to the fraction, so the expected result equals Number. Example: 2.3
    ''' gives 3 about 30% of the time and 2 otherwise; -1.25 floors to -2 and becomes -1 with
    ''' probability 0.75.
    ''' </summary>
    Public Shared Function DoubleToIntegerWithRandom(ByVal Number As Double) As Integer
        Dim ret As Integer = Math.Floor(Number)
        If Rnd() < (Number - ret) Then ret = ret + 1
        Return ret
    End Function

    ''' <summary>
    ''' Reverses Base64ToAlphaNumeric. Example: "_2_18_3" becomes "_2/8_3", then "+/8_3", then
    ''' "+/8=".
    ''' </summary>
    Public Shared Function AlphaNumericToBase64(ByVal str As String) As String
        str = Replace(str, "_1", "/")
        str = Replace(str, "_2", "+")
        Return Replace(str, "_3", "=")
    End Function

    ''' <summary>
    ''' Swaps the three Base64 characters that are not letters or digits for underscore pairs;
    ''' Base64 output never contains "_", so the pairs can be undone. Example: bytes FB FF encode to
    ''' "+/8=", which becomes "_2_18_3".
    ''' </summary>
    Public Shared Function Base64ToAlphaNumeric(ByVal str As String) As String
        str = Replace(str, "/", "_1")
        str = Replace(str, "+", "_2")
        Return Replace(str, "=", "_3")
    End Function

    ''' <summary>
    ''' The string is turned into bytes with DefaultEncoding; FromAlphaNumericStr decodes with the
    ''' same setting, so both sides must agree on it.
    ''' </summary>
    Public Shared Function ToAlphaNumeric(ByVal InStr As String) As String
        Return ToAlphaNumeric(StringToBuffer(InStr))
    End Function

    Public Shared Function ToAlphaNumeric(ByVal buf() As Byte) As String
        Return Base64ToAlphaNumeric(Convert.ToBase64String(buf))
    End Function

    Public Shared Function FromAlphaNumeric(ByVal str As String) As Byte()
        ' An empty string short-circuits to an empty array; any other input must form valid Base64
        ' after the substitutions or Convert.FromBase64String throws FormatException.
        If str = "" Then Return New Byte() {}
        Return Convert.FromBase64String(AlphaNumericToBase64(str))
    End Function

    Public Shared Function FromAlphaNumericStr(ByVal str As String) As String
        Return BufferToString(FromAlphaNumeric(str))
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, e.g. {10, 255} gives "0AFF". For an empty array
    ''' UBound is -1, the loop never runs and the unassigned String is returned as Nothing rather
    ''' than "".
    ''' </summary>
    Public Shared Function BinaryToHexText(ByVal bin() As Byte) As String
        Dim n As Integer
        Dim a As String
        For n = 0 To UBound(bin)
            a = a & Right("00" & Hex(bin(n)), 2)
        Next
        Return a
    End Function

    Public Shared Function BinaryToHexText(ByVal MemoryStream As MemoryStream) As String
        Return BinaryToHexText(MemoryStream.ToArray)
    End Function

    ''' <summary>
    ''' Bytes come from DefaultEncoding, so under UTF-8 "ä" yields "C3A4".
    ''' </summary>
    Public Shared Function BinaryToHexText(ByRef PlainText As String) As String
        Return BinaryToHexText(StringToBuffer(PlainText))
    End Function

    ''' <summary>
    ''' Konvertiert ein String in ein Byte-Array
    ''' </summary>
    Public Shared Function StringToBuffer(ByRef Str As String) As Byte()
        If (Str Is Nothing) OrElse (Str = "") Then
            Return New Byte() {}
        End If
        Return DefaultEncoding.GetBytes(Str)
    End Function

    Public Shared Function StringToBuffer(ByRef Str As String, ByVal Encoding As System.Text.Encoding) As Byte()
        If (Str Is Nothing) OrElse (Str = "") Then
            Return New Byte() {}
        End If
        Return Encoding.GetBytes(Str)
    End Function

    ''' <summary>
    ''' Shared for the whole process: overloads without an explicit Encoding read it at call time,
    ''' so changing it between encoding and decoding breaks round trips.
    ''' </summary>
    Private Shared _DefaultEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

    Public Shared Property DefaultEncoding() As System.Text.Encoding
        Get
            Return _DefaultEncoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            _DefaultEncoding = value
        End Set
    End Property

    Public Shared Function BufferToString(ByRef Buffer() As Byte) As String
        Return BufferToString(Buffer, DefaultEncoding)
    End Function

    Public Shared Function BufferToString(ByRef Buffer() As Byte, ByVal Encoding As System.Text.Encoding) As String
        Return Encoding.GetString(Buffer)
    End Function

    ''' <summary>
    ''' Scans from the last character to the first, adding digit * 16^exp; characters outside 0-9
    ''' and A-F (either case) are skipped without raising exp. Example: "1F" gives 15*1 + 1*16 = 31,
    ''' and "1-F" also gives 31. The function name is the accumulator and starts at 0, so an empty
    ''' string returns 0.
    ''' </summary>
    Public Shared Function HexToDec(ByVal HexVal As String) As Integer
        Dim exp, i, d As Integer

        exp = 0 : i = Len(HexVal)
        Do While i >= 1
            d = InStr("0123456789ABCDEF", UCase(Mid$(HexVal, i, 1))) - 1
            If d >= 0 Then
                HexToDec = HexToDec + d * 16 ^ exp
                exp = exp + 1
            End If
            i = i - 1
        Loop
    End Function

    Public Shared Function HexTextToString(ByVal HexVal As String) As Byte()
        ' Copies the result of HexTextToBinary through a MemoryStream, so it returns the same
        ' bytes.
        Dim MemoryStream As New MemoryStream(HexTextToBinary(HexVal))
        HexTextToString = MemoryStream.ToArray
    End Function

    Public Shared Function HexTextToBinary(ByVal HexVal As String) As Byte()
        Dim i As Integer
        Dim MemoryStream As New MemoryStream
        ' Reads two characters at a time from position 1; an odd-length input ends with one lone
        ' digit, so "ABC" gives bytes 171 and 12.
        For i = +1 To Len(HexVal) Step 2
            MemoryStream.WriteByte(CByte(HexToDec(Mid(HexVal, i, 2))))
        Next i
        Return MemoryStream.ToArray
    End Function

    Public Shared Function StrToInt(ByVal Str As String) As Integer
        ' Val reads the leading numeric part and ignores the rest, e.g. "12abc" gives 12 and "abc"
        ' gives 0; the Double is then converted implicitly to Integer.
        Return Val(Str)
    End Function

    ''' <summary>
    ''' Tries CStr first; if that throws, UseToString allows a ToString attempt, and the last
    ''' fallback is a "[TypeName:hash code]" placeholder.
    ''' </summary>
    Public Shared Function ObjToStr(ByVal Obj As Object, Optional ByVal UseToString As Boolean = False) As String
        Try
            Return CStr(Obj)
        Catch ex As Exception
            If UseToString Then
                Try
                    Return Obj.ToString()
                Catch
                    Return "[" & Obj.GetType.Name & ":" & Obj.GetHashCode & "]"
                End Try
            Else
                Return "[" & Obj.GetType.Name & ":" & Obj.GetHashCode & "]"
            End If
        End Try
    End Function

    ''' <summary>
    ''' Read side of ToDBValue for the same ESQLVarType: booleans arrive as integers and any
    ''' non-zero value is True, and a date that CDate rejects is read as an OLE Automation date
    ''' number, the form ToDBValue writes.
    ''' </summary>
    Public Shared Function FromDBValue(ByVal Value As Object, ByVal VarType As ESQLVarType) As Object
        Try
            Select Case VarType
                Case ESQLVarType.vtUnknown : Return Value
                Case ESQLVarType.vtString : Return CStr(Value)
                Case ESQLVarType.vtInteger : Return CInt(Value)
                Case ESQLVarType.vtLong : Return CLng(Value)
                Case ESQLVarType.vtBoolean : Return IntToBool(CInt(Value))
                Case ESQLVarType.vtDateTime
                    Try
                        Return CDate(Value)
                    Catch
                        Return Date.FromOADate(CDbl(Value))
                    End Try
                Case ESQLVarType.vtDouble : Return CDbl(Value)
                ' vtBinary is refused here; ToDBValue only emits a "?" placeholder for it.
                Case ESQLVarType.vtBinary : Throw New System.NotSupportedException
                Case Else
                    Throw New Exception("funcs.ConvertToDBValue: Fehler")
            End Select
        Catch ex As Exception
            ' Every failure, including the two thrown above, is rethrown with the value and type
            ' appended; only the original message text is carried over.
            Throw New Exception(ex.Message & " Value: " & ObjToStr(Value) & ". SQLVarType: " & VarType.ToString & ".")
        End Try
    End Function

    ''' <summary>
    ''' SQLWildcards False: a string is a pattern for LIKE whose wildcards are * and ?; SQL's own
    ''' wildcard characters in it are escaped, and * and ? become % and _.
    ''' </summary>
    Public Shared Function ToDBValue(ByVal Value As Object, ByVal VarType As ESQLVarType, Optional ByVal PrepareForUnicode As Boolean = True, Optional ByVal SQLWildcards As Boolean = True) As String
        Try
            ' Nothing and DBNull become the SQL keyword NULL for every type except vtBinary, which
            ' yields "?" even for a null value.
            If (Value Is Nothing OrElse Value Is DBNull.Value) AndAlso VarType <> ESQLVarType.vtBinary Then Return "NULL"
            Select Case VarType
                Case ESQLVarType.vtUnknown : Return CStr(Value)
                Case ESQLVarType.vtString
                    ' Wildcard mode: "[" is bracketed first so the brackets added for "%" and "_"
                    ' are not escaped again, and only then do * and ? become % and _, so those
                    ' stay live wildcards. Example: "a_b*" becomes "a[_]b%".
                    If Not SQLWildcards Then
                        Value = Replace(Replace(Replace(CStr(Value), "[", "[[]"), "%", "[%]"), "_", "[_]")
                        Value = Replace(Replace(CStr(Value), "*", "%"), "?", "_")
                    End If
                    ' Single quotes are doubled inside the literal, and with PrepareForUnicode the
                    ' N prefix marks a Unicode string literal. Example: O'Neil gives N'O''Neil'.
                    Value = Replace(Value, "'", "''")
                    If PrepareForUnicode Then
                        Return "N'" & CStr(Value) & "'"
                    Else
                        Return "'" & CStr(Value) & "'"
                    End If
                Case ESQLVarType.vtInteger : Return CStr(CInt(Value))
                Case ESQLVarType.vtLong : Return CStr(CLng(Value))
                Case ESQLVarType.vtBoolean : Return CStr(BoolToInt(CBool(Value)))
                Case ESQLVarType.vtDateTime
                    ' Dates are written as OLE Automation numbers (days as a Double); a Double
                    ' input is taken as already being in that form. CStr formats with the current
                    ' culture, so the comma-to-dot swap turns a value like "1,5" into "1.5" for
                    ' SQL.
                    If Value.GetType.Name.ToLower = "double" Then
                        Return Replace(Value, ",", ".")
                    Else
                        Dim d As Date = CDate(Value)
                        Dim dbl As Double = d.ToOADate
                        Return Replace(CStr(dbl), ",", ".")
                    End If
                ' The Double becomes text implicitly when passed to Replace, so the same
                ' comma-to-dot handling applies.
                Case ESQLVarType.vtDouble : Return Replace(CDbl(Value), ",", ".")
                Case ESQLVarType.vtBinary : Return "?"
                Case Else
                    Throw New Exception("funcs.ConvertToDBValue: Fehler")
            End Select
        Catch ex As Exception
            Throw New Exception(ex.Message & " Value: " & ObjToStr(Value) & ". SQLVarType: " & VarType.ToString & ".")
        End Try
    End Function

    ''' <summary>
    ''' Booleans are stored as 1 and 0; reading treats any non-zero value as True, so 1 and -1 both
    ''' read back as True.
    ''' </summary>
    Public Shared Function IntToBool(ByVal value As Integer) As Boolean
        Return value <> 0
    End Function

    Public Shared Function BoolToInt(ByVal Bool As Boolean) As Integer
        If Bool Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Maps provider column types onto the coarser ESQLVarType: all character types become
    ''' vtString, the three date types vtDateTime, the binary types vtBinary, and integer types
    ''' vtInteger or vtLong by size, unsigned ones included.
    ''' </summary>
    Public Shared Function OleDBTypeToSQLVarType(ByVal OleDBType As System.Data.OleDb.OleDbType) As meltalin.db.ESQLVarType
        Select Case OleDBType
            Case System.Data.OleDb.OleDbType.Char : Return ESQLVarType.vtString
            Case System.Data.OleDb.OleDbType.LongVarChar : Return ESQLVarType.vtString
            Case System.Data.OleDb.OleDbType.LongVarWChar : Return ESQLVarType.vtString
            Case System.Data.OleDb.OleDbType.VarChar : Return ESQLVarType.vtString
            Case System.Data.OleDb.OleDbType.VarWChar : Return ESQLVarType.vtString
            Case System.Data.OleDb.OleDbType.WChar : Return ESQLVarType.vtString

            Case System.Data.OleDb.OleDbType.Date : Return ESQLVarType.vtDateTime
            Case System.Data.OleDb.OleDbType.DBDate : Return ESQLVarType.vtDateTime
            Case System.Data.OleDb.OleDbType.DBTimeStamp : Return ESQLVarType.vtDateTime
            Case System.Data.OleDb.OleDbType.Boolean : Return ESQLVarType.vtBoolean
            Case System.Data.OleDb.OleDbType.Binary : Return ESQLVarType.vtBinary
            Case System.Data.OleDb.OleDbType.VarBinary : Return ESQLVarType.vtBinary
            Case System.Data.OleDb.OleDbType.LongVarBinary : Return ESQLVarType.vtBinary

            ' Currency, Decimal, Numeric and Single map to vtDouble. OleDb types not
            ' listed here throw.
            Case System.Data.OleDb.OleDbType.BigInt : Return ESQLVarType.vtLong
            Case System.Data.OleDb.OleDbType.Currency : Return ESQLVarType.vtDouble
            Case System.Data.OleDb.OleDbType.Decimal : Return ESQLVarType.vtDouble
            Case System.Data.OleDb.OleDbType.Double : Return ESQLVarType.vtDouble
            Case System.Data.OleDb.OleDbType.Integer : Return ESQLVarType.vtInteger
            Case System.Data.OleDb.OleDbType.Numeric : Return ESQLVarType.vtDouble
            Case System.Data.OleDb.OleDbType.Single : Return ESQLVarType.vtDouble
            Case System.Data.OleDb.OleDbType.SmallInt : Return ESQLVarType.vtInteger
            Case System.Data.OleDb.OleDbType.TinyInt : Return ESQLVarType.vtInteger
            Case System.Data.OleDb.OleDbType.UnsignedBigInt : Return ESQLVarType.vtLong
            Case System.Data.OleDb.OleDbType.UnsignedInt : Return ESQLVarType.vtInteger
            Case System.Data.OleDb.OleDbType.UnsignedSmallInt : Return ESQLVarType.vtInteger
            Case System.Data.OleDb.OleDbType.UnsignedTinyInt : Return ESQLVarType.vtInteger

            Case Else : Throw New Exception("OleDBTypeToSQLVarType(): Unbekannter Datentyp")
        End Select
    End Function

    ''' <summary>
    ''' Types not listed throw.
    ''' </summary>
    Public Shared Function SQLVarTypeToOleDBType(ByVal SQLType As ESQLVarType) As System.Data.OleDb.OleDbType
        ' Not the inverse of OleDBTypeToSQLVarType: each ESQLVarType picks one OleDb type, so a
        ' column read as WChar or Decimal maps back to VarChar or Double, and vtUnknown maps to
        ' Variant.
        Select Case SQLType
            Case ESQLVarType.vtDouble : Return System.Data.OleDb.OleDbType.Double
            Case ESQLVarType.vtLong : Return System.Data.OleDb.OleDbType.BigInt
            Case ESQLVarType.vtBinary : Return System.Data.OleDb.OleDbType.Binary
            Case ESQLVarType.vtBoolean : Return System.Data.OleDb.OleDbType.Boolean
            Case ESQLVarType.vtDateTime : Return System.Data.OleDb.OleDbType.Date
            Case ESQLVarType.vtInteger : Return System.Data.OleDb.OleDbType.Integer
            Case ESQLVarType.vtString : Return System.Data.OleDb.OleDbType.VarChar
            Case ESQLVarType.vtUnknown : Return System.Data.OleDb.OleDbType.Variant
            Case Else : Throw New Exception("SQLVarTypeToOleDBType(): Unbekanter Datentyp")
        End Select
    End Function

    Public Enum EStringQuoting
        Normal
        Doppelt
        Einfach
    End Enum

    ''' <summary>
    ''' Normal returns the plain string; the other modes add double or single quotes around the
    ''' value and leave quote characters inside it unchanged.
    ''' </summary>
    Public Shared Function QuoteString(ByVal value As Object, ByVal Quoting As EStringQuoting) As String
        Select Case Quoting
            Case EStringQuoting.Normal : Return CStr(value)
            Case EStringQuoting.Doppelt : Return CStr("""" & value & """")
            Case EStringQuoting.Einfach : Return CStr("'" & value & "'")
            Case Else : Throw New Exception("funcs.ConvertToDBValue: Fehler")
        End Select
    End Function

    ''' <summary>
    ''' Builds "key&lt;separator&gt;value" for each entry in enumeration order and joins them, e.g.
    ''' a=1 and b=2 give "a=1;b=2"; an empty list yields "" because the array then has length zero.
    ''' </summary>
    Public Shared Function EntryListToString(ByVal EntryList As TEntryList, Optional ByVal SeperatorBetweenKeyItems As String = ";", Optional ByVal SeperatorBetweenKeyAndItem As String = "=") As String
        Dim c As Integer = 0
        Dim ar(EntryList.Count - 1) As String
        For Each Entry As DictionaryEntry In EntryList
            ar(c) = Entry.Key & SeperatorBetweenKeyAndItem & Entry.Value
            c += 1
        Next
        Return Join(ar, SeperatorBetweenKeyItems)
    End Function

    Public Shared Sub EntryListFromString(ByVal EntryList As TEntryList, ByRef Expression As String, Optional ByVal SeperatorBetweenKeyItems As String = ";", Optional ByVal SeperatorBetweenKeyAndItem As String = "=")
        Dim l, i As Integer
        Dim ar1(), ar2() As String
        Dim key, value As String
        ' An empty expression leaves EntryList untouched, old entries included; a non-empty one
        ' clears it before parsing.
        If Expression = "" Then Exit Sub
        ar1 = meltalinFunctions.SplitString(Expression, SeperatorBetweenKeyItems, True)
        EntryList.Clear()
        For l = 0 To ar1.Length - 1
            ar2 = meltalinFunctions.SplitString(ar1(l), SeperatorBetweenKeyAndItem, True)
            key = ""
            value = ""
            ' Parts after the first separator are joined again with it. "a=b=c" gives key
            ' "a" and value "b=c". An item without a separator gets an empty value.
            For i = 0 To ar2.Length - 1
                If i = 0 Then
                    key = ar2(0)
                Else
                    If i > 1 Then value &= SeperatorBetweenKeyAndItem
                    value &= ar2(i)
                End If
            Next
            EntryList.Add(key, value)
        Next
    End Sub

    ''' <summary>
    ''' Copies the dictionary into a TEntryList so the formatting rules live only in
    ''' EntryListToString.
    ''' </summary>
    Public Shared Function DictionaryToString(ByVal Dictionary As System.Collections.IDictionary, Optional ByVal SeperatorBetweenKeyItems As String = ";", Optional ByVal SeperatorBetweenKeyAndItem As String = "=") As String
        Dim el As New TEntryList
        el.AddRange(Dictionary)
        Return EntryListToString(el, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    ''' <summary>
    ''' Dictionary is not cleared first, and entries go through IDictionary.Add, which under the
    ''' interface's contract throws for a key already present.
    ''' </summary>
    Public Shared Sub DictionaryFromString(ByVal Dictionary As System.Collections.IDictionary, ByRef Expression As String, Optional ByVal SeperatorBetweenKeyItems As String = ";", Optional ByVal SeperatorBetweenKeyAndItem As String = "=")
        Dim el As New TEntryList, e As DictionaryEntry
        EntryListFromString(el, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
        For Each e In el
            Dictionary.Add(e.Key, e.Value)
        Next
    End Sub

    ''' <summary>
    ''' Unlike EntryListFromString, the list is cleared before the empty check, so an empty
    ''' expression leaves List empty.
    ''' </summary>
    Public Shared Sub ArrayListFromString(ByVal List As IList, ByRef Expression As String, Optional ByVal Seperator As String = ";")
        Dim ar() As String, s As String
        List.Clear()
        If Expression = "" Then Exit Sub
        ar = meltalinFunctions.SplitString(Expression, Seperator, True)
        For Each s In ar
            List.Add(s)
        Next
    End Sub

    Public Shared Function ArrayListToString(ByVal List As IList, ByVal Seperator As String) As String
        ' Items are copied into an Object array because Join needs an array; Join turns each item
        ' into text.
        Dim ar(List.Count - 1) As Object
        For i As Integer = 0 To List.Count - 1
            ar(i) = List(i)
        Next
        Return VarInitializer.ToString(Join(ar, Seperator))
    End Function

    ''' <summary>
    ''' LastSeperator goes only before the final item: with ", " and " and ", the list a, b, c gives
    ''' "a, b and c", two items give "a and b", one item gives just "a". Equal separators fall back
    ''' to the Join-based overload.
    ''' </summary>
    Public Shared Function ArrayListToString(ByVal List As IList, ByVal Seperator As String, ByVal LastSeperator As String) As String
        If Seperator = LastSeperator Then Return ArrayListToString(List, Seperator)
        Dim sb As New System.Text.StringBuilder()
        Dim i As Integer
        For i = 0 To List.Count - 1
            If i = 0 Then
                sb.Append(List(i))
            ElseIf i = List.Count - 1 Then
                sb.Append(LastSeperator & List(i))
            Else
                sb.Append(Seperator & List(i))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Nothing items print as "Nothing", others by ToString, joined with ", "; the cast-exception
    ''' messages above use it to show the failing value.
    ''' </summary>
    Public Shared Function ValuesToString(ByVal ParamArray Values() As Object) As String
        Dim string_from_objects As New meltalin.TStringList()
        For Each obj As Object In Values
            If obj Is Nothing Then
                string_from_objects.Add("Nothing")
            Else
                string_from_objects.Add(obj.ToString())
            End If
        Next
        Return string_from_objects.Text(", ")
    End Function

    ''' <summary>
    ''' Umwandeln eines Strings in einen Integer-Wert
    ''' </summary>
    ''' <param name="Value">Zu konvertierender String</param>
    ''' <param name="ShowException">Zeigt an, ob eine Exception geworfen werden soll oder nicht</param>
    ''' <param name="AllowNegativ">Zeigt an, ob negative Werte erlaubt sind oder geworfen werden soll</param>
    ''' <param name="AllowEmtpyString">Zeigt an, ob leere Strings erlaubt sind (hier wird 0 zurückgegeben)</param>
    ''' <param name="OnlyNumeric">Funktion IsNumeric prüfen</param>
    ''' <param name="OnlyDigits">Alle Zeichen einzeln prüfen</param>
    Public Shared Function CI(ByVal Value As String, Optional ByVal ShowException As Boolean = False, Optional ByVal AllowNegativ As Boolean = False, Optional ByVal AllowEmtpyString As Boolean = True, Optional ByVal OnlyNumeric As Boolean = False, Optional ByVal OnlyDigits As Boolean = False) As Integer
        ' Checks run in a fixed order: empty, digits only, numeric, sign, then CInt. ShowException
        ' decides only whether a failure throws or returns 0, except for the OnlyDigits check,
        ' which throws either way.
        Value = Trim(Value)

        If Value = "" Then
            If (AllowEmtpyString = False) AndAlso (ShowException = True) Then Throw New Exception("CI(" & Value & "): Leere Zeichenfolge ist nicht erlaubt")
            Return 0
        End If

        If OnlyDigits = True Then
            If CheckValue.IsDigitsOnly(Value) = False Then Throw New Exception("CI(" & Value & "): Es sind nur Ziffern erlaubt")
        End If

        ' A non-numeric string is cut to its leading number by Val, whose Double result is stored
        ' back as text. Example: " 12abc " is trimmed to "12abc", Val gives 12, and the method
        ' returns 12.
        If IsNumeric(Value) = False Then
            If (OnlyNumeric = True) AndAlso (ShowException = True) Then Throw New Exception("CI(" & Value & "): Die Zeichenfolge ist keine gültige Zahl")
            Try
                Value = Val(Value)
            Catch
                If ShowException Then Throw New Exception("CI(" & Value & "): Die Zeichenfolge konnte nicht in konvertiert werden")
                Return 0
            End Try
        End If

        ' With the default AllowNegativ False, "-3" returns 0 rather than -3 unless ShowException
        ' asks for an exception.
        If Not AllowNegativ Then
            If CDbl(Value) < 0 Then
                If ShowException Then Throw New Exception("CI(" & Value & "): Negative Zeichenfolge ist nicht erlaubt")
                Return 0
            End If
        End If

        ' CInt rounds fractions to the nearest even integer ("2.5" gives 2) and throws beyond the
        ' Integer range, which turns into 0 or an exception.
        Try
            Return CInt(Value)
        Catch
            If ShowException Then Throw New Exception("CI(" & Value & "): Die Zeichenfolge konnte nicht in Integer konvertiert werden")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Copies every entry into a new TSortedList and leaves the source unchanged.
    ''' </summary>
    Public Shared Function HashTableToSortedList(ByVal HashTable As THashTable) As meltalin.TSortedList
        Dim Entry As DictionaryEntry
        Dim sl As New meltalin.TSortedList
        For Each Entry In HashTable
            sl.Add(Entry.Key, Entry.Value)
        Next
        Return sl
    End Function

    ''' <summary>
    ''' Keys are converted with CStr on the way back, whatever their type in the sorted list.
    ''' </summary>
    Public Shared Function SortedListToHashTable(ByVal SortedList As meltalin.TSortedList) As meltalin.THashTable
        Dim Entry As DictionaryEntry
        Dim HashTable As New THashTable
        For Each Entry In SortedList
            HashTable.Add(CStr(Entry.Key), Entry.Value)
        Next
        Return HashTable
    End Function

End Class

''' <summary>
''' Klasse zum lesen und schreiben von *.ini - Dateien.
''' </summary>
Public Class TIniFile

    Inherits TSortedList

    ''' <summary>
    ''' Parses the whole file through LoadFromFile, so an instance built this way starts with every
    ''' section and entry the file holds.
    ''' </summary>
    Public Sub New(ByVal FileName As String)
        LoadFromFile(FileName)
    End Sub

    Public Sub New()
        'Keine Aktion nötig
    End Sub

    ''' <summary>
    ''' Casts whatever the base list holds under the section name to TIniFileSection; a name that
    ''' was never added is not created here, unlike in GetEntry.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Section As String) As TIniFileSection
        Get
            Return CType(MyBase.Item(CType(Section, Object)), TIniFileSection)
        End Get
    End Property

    Public Shadows ReadOnly Property ItemByIndex(ByVal Index As Integer) As TIniFileSection
        Get
            Return CType(MyBase.ItemByIndex(Index), TIniFileSection)
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty section and stores that same object under its name, so the caller can fill
    ''' the returned section and the change is seen through the list.
    ''' </summary>
    Public Shadows Function Add(ByVal Section As String) As TIniFileSection
        Add = New TIniFileSection(Section)
        MyBase.Add(Section, Add)
    End Function

    Public Sub SaveToFile(ByVal FileName As String)
        Dim IFS As TIniFileSection
        Dim IFE As TIniFileEntry
        Dim Out As TStringList = New TStringList
        ' Writes each section as a [Name] header followed by its entries as Key=Value with no
        ' padding; blank lines and lines without "=" that LoadFromFile skipped are not written
        ' back.
        For Each IFS In Values
            Call Out.Add("[" & IFS.SectionName & "]")
            For Each IFE In IFS.Values
                Call Out.Add(IFE.Key + "=" + IFE.Value)
            Next
        Next
        Out.SaveToFile(FileName, True)
    End Sub

    Public Sub LoadFromFile(ByVal FileName As String)
        Dim SL As TStringList = New TStringList
        Call SL.LoadFromFile(FileName)
        Dim Line As String
        Dim Section As TIniFileSection
        Dim Substr As String
        Dim P As Integer
        Dim Key As String
        Dim Value As String
        For Each Line In SL
            ' Only leading blanks are removed here, so an indented header is still recognised by
            ' its first character while the value text keeps its trailing spaces.
            Line = LTrim(Line)
            If Trim(Line).Length = 0 Then
                Continue For
            End If
            If Left(Line, 1) = "[" Then
                Line = Trim(Line)
                ' The whole trimmed line is cut by one character at each end, e.g. "[Main]  "
                ' becomes "[Main]" and Mid(Line, 2, 4) yields "Main".
                Section = Add(Mid(Line, 2, Line.Length - 2))
            Else
                P = InStr(Line, "=")
                ' A line without "=", such as a comment, holds no entry.
                If P = 0 Then Continue For
                ' Key and value are split at the first "=" and not trimmed further, e.g. "Name =
                ' a=b" gives key "Name " and value " a=b".
                Key = Left(Line, P - 1)
                Value = Mid(Line, P + 1)
                ' Entries are attached to the section from the most recent header line above them.
                Section.Add(Key).Value = Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up a section and key and creates whichever is missing, so every Read call adds its key
    ''' with the default and a later SaveToFile writes that default out.
    ''' </summary>
    Private Function GetEntry(ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As Object = Nothing) As TIniFileEntry
        Dim Sec As TIniFileSection
        If Contains(Section) Then
            Sec = Item(Section)
        Else
            Sec = Add(Section)
        End If
        If Sec.Contains(Key) Then
            GetEntry = Sec(Key)
        Else
            GetEntry = Sec.Add(Key)
            ' The default is converted to text through the Value setter; the Write methods pass no
            ' default and then overwrite the value through a typed property.
            GetEntry.Value = DefaultValue
        End If
    End Function

    Public Function ReadString(ByVal Section As String, ByVal Key As String, ByVal [Default] As String) As String
        Return GetEntry(Section, Key, [Default]).asString
    End Function
    Public Function ReadInteger(ByVal Section As String, ByVal Key As String, ByVal [Default] As Integer) As Integer
        Return GetEntry(Section, Key, [Default]).asInteger
    End Function
    Public Function ReadSBoolean(ByVal Section As String, ByVal Key As String, ByVal [Default] As Boolean) As Boolean
        ' The Boolean default is stored in its integer form so that asBoolean can parse it back
        ' with CInt.
        Return GetEntry(Section, Key, CVert.BoolToInt([Default])).asBoolean
    End Function

    Public Function ReadDate(ByVal Section As String, ByVal Key As String, ByVal [Default] As Date) As Date
        ' The date default is stored as its OLE Automation number, the same form that asDate reads
        ' through asDouble.
        Return GetEntry(Section, Key, [Default].ToOADate).asDate
    End Function
    Public Function ReadDouble(ByVal Section As String, ByVal Key As String, ByVal [Default] As Double) As Double
        Return GetEntry(Section, Key, [Default]).asDouble
    End Function
    Public Function ReadBinary(ByVal Section As String, ByVal Key As String) As Byte()
        Return GetEntry(Section, Key, "").asBinary
    End Function

    Public Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        GetEntry(Section, Key).asString = Value
    End Sub
    Public Sub WriteInteger(ByVal Section As String, ByVal Key As String, ByVal Value As Integer)
        GetEntry(Section, Key).asInteger = Value
    End Sub
    Public Sub WriteBoolean(ByVal Section As String, ByVal Key As String, ByVal Value As Boolean)
        GetEntry(Section, Key).asBoolean = Value
    End Sub

    Public Sub WriteDate(ByVal Section As String, ByVal Key As String, ByVal Value As Date)
        GetEntry(Section, Key).asDate = Value
    End Sub
    Public Sub WriteDouble(ByVal Section As String, ByVal Key As String, ByVal Value As Double)
        GetEntry(Section, Key).asDouble = Value
    End Sub
    Public Sub WriteBinary(ByVal Section As String, ByVal Key As String, ByVal Value As Byte())
        GetEntry(Section, Key).asBinary = Value
    End Sub

    Public Shadows Function ContainsKey(ByVal Section As String) As Boolean
        Return MyBase.ContainsKey(Section)
    End Function

    Public Shadows Function Contains(ByVal Section As String) As Boolean
        Return MyBase.Contains(Section)
    End Function

End Class

Public Class TIniFileSection

    Inherits TSortedList

    Private _SectionName As String
    Default Public Shadows ReadOnly Property Item(ByVal Key As String) As TIniFileEntry
        Get
            Return CType(MyBase.Item(CType(Key, Object)), TIniFileEntry)
        End Get
    End Property

    Public Shadows ReadOnly Property ItemByIndex(ByVal Index As Integer) As TIniFileEntry
        Get
            Return CType(MyBase.ItemByIndex(Index), TIniFileEntry)
        End Get
    End Property

    Public Shadows Function Add(ByVal Key As String) As TIniFileEntry
        Add = New TIniFileEntry(SectionName, Key, "")
        MyBase.Add(Key, Add)
    End Function

    Public Shadows Sub Add(ByVal Entry As TIniFileEntry)
        MyBase.Add(Entry.Key, Entry)
    End Sub

    Public ReadOnly Property SectionName() As String
        Get
            Return _SectionName
        End Get
    End Property

    Public Sub New(ByVal SectionName As String)
        _SectionName = SectionName
    End Sub

    Public Shadows Function Contains(ByVal Key As String) As Boolean
        Return MyBase.Contains(Key)
    End Function

    Public Shadows Function ContainsKey(ByVal Key As String) As Boolean
        Return MyBase.ContainsKey(Key)
    End Function

End Class

Public Class TIniFileEntry

    Private _Section As String
    Private _Key As String
    Private _Value As String
    Public ReadOnly Property Section() As String
        Get
            Return _Section
        End Get
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return _Key
        End Get
    End Property
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            ' InStr returns the position of the carriage return, so any non-zero position counts
            ' as True and the value is rejected, since a line break would split the entry across
            ' two lines when it is saved.
            If InStr(value, vbCr) Then Throw New Exception("TIniFileEntry.Value(): Es dürfen keine Zeilenumbrüche im Value vorhanden sein")
            _Value = value
        End Set
    End Property
    Public Property asString() As String
        Get
            Return Value
        End Get
        Set(ByVal value As String)
            Me.Value = value
        End Set
    End Property
    Public Property asInteger() As Integer
        Get
            ' CInt parses the stored text, so text that holds no number throws here rather than
            ' returning a default.
            Return CInt(_Value)
        End Get
        Set(ByVal value As Integer)
            _Value = CStr(value)
        End Set
    End Property
    Public Property asDate() As Date
        Get
            ' Dates are kept as OLE Automation numbers, whole days plus a fraction for the time,
            ' e.g. a time of noon adds 0.5 to the stored number.
            Return Date.FromOADate(asDouble)
        End Get
        Set(ByVal value As Date)
            asDouble = value.ToOADate
        End Set
    End Property
    Public Property asDouble() As Double
        Get
            ' A default that GetEntry stored through Value carries the culture's comma.
            Return Double.Parse(Replace(_Value, ",", "."), Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Double)
            _Value = Replace(CStr(value), ",", ".") 'Damit Double-Zahlen unabhängig vom Thread-Locale eingelesen werden können
        End Set
    End Property
    Public Property asBoolean() As Boolean
        Get
            ' The text is parsed as an integer and mapped to a Boolean by CVert, so the stored
            ' form is the one CVert.BoolToInt produces on write.
            Return CVert.IntToBool(CInt(_Value))
        End Get
        Set(ByVal value As Boolean)
            _Value = CStr(CVert.BoolToInt(value))
        End Set
    End Property

    Public Property asBinary() As Byte()
        Get
            'Aus RFC 1421: "The details of the encapsulation mechanism are otherwise described in Section 4.4 of [11],
            'and makes use of a subset of a 64-character alphabet."
            Try
                ' Text that is not valid Base64, including a default that was never written as
                ' binary, falls back to the CVert.StringToBuffer result instead of throwing.
                asBinary = Convert.FromBase64String(Value)
            Catch
                asBinary = CVert.StringToBuffer("")
            End Try
        End Get
        Set(ByVal value As Byte())
            ' The setter reads the property itself rather than the lowercase parameter, and stores
            ' the Base64 result through the Value setter.
            Me.Value = System.Convert.ToBase64String(Value)
        End Set
    End Property

    ''' <summary>
    ''' Assigns the fields directly, so the line-break check in the Value setter does not run for
    ''' the initial value.
    ''' </summary>
    Friend Sub New(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        _Section = Section
        _Key = Key
        _Value = Value
    End Sub

End Class

Public Class TRandomString

    ''' <summary>
    ''' These instance settings are only used by the parameterless Create, which passes them to the
    ''' shared overload.
    ''' </summary>
    Public CharacterSet As String = CharacterSets.AlphaNumeric
    Public MinLength As Integer = 16
    Public MaxLength As Integer = 16

    Public Function Create() As String
        Return Create(MinLength, MaxLength, CharacterSet)
    End Function

    ''' <summary>
    ''' Erzeugt einen zufälligen String der angegebenen Länge. Dabei wird AlphaNumeric als Zeichensatz verwendet.
    ''' </summary>
    Public Shared Function Create(ByVal Length As Integer) As String
        Return Create(Length, Length, CharacterSets.AlphaNumeric)
    End Function

    Public Shared Function Create(ByVal MinLength As Integer, ByVal MaxLength As Integer, Optional ByVal CharacterSet As String = CharacterSets.AlphaNumeric) As String
        ' The checks run before any random number is drawn, so the bad argument is reported even
        ' when the length would otherwise be fixed.
        If MinLength > MaxLength Then Throw New Exception("TRandomString.Create(): MinLength ist größer als MaxLength")
        If Math.Min(MinLength, MaxLength) < 0 Then Throw New Exception("TRandomString.Create(): MinLength und MaxLength dürfen nicht kleiner als 0 sein")
        If CharacterSet.Length = 0 Then Throw New Exception("TRandomString.Create(): Das CharacterSet darf nicht leer sein")
        Dim Length = MaxLength
        ' When both limits are equal the length is fixed and no random number is drawn for it;
        ' otherwise ZufallszahlEx chooses it from the two limits.
        If MaxLength <> MinLength Then Length = ZufallszahlEx(MaxLength, MinLength)
        Dim Result = New System.Text.StringBuilder(Length)
        Dim CLen = CharacterSet.Length
        For I = 0 To Length - 1
            ' Each character is taken by a random index into the set, e.g. Hexadecimal has 16
            ' characters, so ZufallszahlEx gets 15 as the highest index.
            Result.Append(CharacterSet.Substring(ZufallszahlEx(CLen - 1), 1))
        Next
        Return Result.ToString
    End Function

    Public Class CharacterSets
        ''' <summary>
        ''' Constants are joined at compile time, so the declaration order does not matter;
        ''' AlphaNumeric holds 26 capitals, 26 small letters and 10 digits, 62 characters in all.
        ''' </summary>
        Public Const AlphaNumeric As String = AlphaOnly & NumericOnly
        Public Const AlphaNumericSmallCase As String = AlphaOnly & NumericOnly
        Public Const AlphaOnly As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & AlphaOnlySmallCase
        Public Const AlphaOnlySmallCase As String = "abcdefghijklmnopqrstuvwxyz"
        Public Const NumericOnly As String = "0123456789"
        Public Const Hexadecimal As String = NumericOnly & "abcdef"
        Public Const Binary As String = "01"
    End Class


End Class

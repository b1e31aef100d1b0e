Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports System.Text

#Region "Imports..."
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports System.Threading.Thread
#End Region

Public Module meltalinFunctions
    Public Sub StringSaveToFileSecure(File As String, Text As String)
        StringSaveToFileSecure(File, Text, meltalin.CVert.DefaultEncoding)
    End Sub
    Public Sub StringSaveToFileSecure(File As String, Text As String, Enc As System.Text.Encoding)
        Dim Dir As String = AppendDirectorySeparator(Path.GetDirectoryName(File))
        Dim Name As String = Path.GetFileNameWithoutExtension(File)
        Dim NameWithExtension As String = Path.GetExtension(Name)

        'Dateipfade erzeugen
        Dim FileOrg As String = File
        Dim FileBak As String = Dir & Name & ".bak"
        Dim FileTmp As String = Dir & Name & ".tmp"

        'Verzeichnis ggf. anlegen
        If Dir <> "" AndAlso Not Directory.Exists(Dir) Then
            Directory.CreateDirectory(Dir)
        End If

        Dim str As FileStream = System.IO.File.Open(FileTmp, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
        Try
            Dim buffer As Byte() = StringToBuffer(Text, Enc)
            str.Write(buffer, 0, buffer.Length)
        Finally
            str.Flush()
            str.Close()
        End Try

        If System.IO.File.Exists(FileBak) Then
            System.IO.File.Delete(FileBak)
        End If

        If System.IO.File.Exists(FileOrg) Then
            System.IO.File.Move(FileOrg, FileBak)
        End If
        System.IO.File.Move(FileTmp, FileOrg)
        System.IO.File.Delete(FileBak)
    End Sub

    ''' <summary>
    ''' MD5 Hash erzeugen
    ''' </summary>
    Public Function MD5(UnCryptedPassword As String) As String
        Dim bytesToHash As Byte() = CVert.StringToBuffer(UnCryptedPassword, System.Text.Encoding.ASCII)

        Dim Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider
        Try
            bytesToHash = Hasher.ComputeHash(bytesToHash)
        Finally
            Hasher.Clear()
        End Try

        Dim sb As New System.Text.StringBuilder(bytesToHash.Length * 2)
        For i As Integer = 0 To bytesToHash.Length - 1
            'Conversion to hexadecimal
            Dim str As String = Hex(bytesToHash(i))

            'In den meisten Fällen wird bei einer Hexa - Zahl mit 2
            'Zeichen eine "0" weggelassen. Beispiel: &HF9-> &H9
            If str.Length = 1 Then
                sb.Append("0")
            End If

            sb.Append(str)
        Next

        Return sb.ToString().ToLower()
    End Function

    Public Function GetWebServiceUrl(Url As String) As System.ServiceModel.EndpointAddress
        Return New System.ServiceModel.EndpointAddress(Url)
    End Function

    Public Function GetWebServiceBinding() As System.ServiceModel.BasicHttpBinding
        Return New System.ServiceModel.BasicHttpBinding
    End Function

    Private _ProcessorCount As Integer = 0
    ''' <summary>
    ''' ermittelt die Anzahl der Kerne des Prozessors
    ''' </summary>
    Public ReadOnly Property ProcessorCount As Integer
        Get
            If _ProcessorCount = Nothing Then _ProcessorCount = Environment.ProcessorCount
            Return _ProcessorCount
        End Get
    End Property

    ''' <summary>
    ''' Ermittelt ob eine Zahl ungerade ist
    ''' </summary>
    Public Function IsOdd(n As Integer) As Boolean
        Return (((n \ 2I) * 2I) <> n)
    End Function

    ''' <summary>
    ''' Ermittelt einen Typ durch ein Assembly und einen Namen
    ''' </summary>
    Public Function GetTypeByName(AssemblyName As String, TypeName As String) As System.Type
        Dim Ass As Reflection.Assembly
        Dim T As System.Type

        Ass = Reflection.Assembly.Load(AssemblyName)
        T = Ass.GetType(TypeName, True, True)
        GetTypeByName = T
    End Function

    Public Function GetObjectFromType(Type As System.Type, ParamArray Args() As Object) As Object
        GetObjectFromType = If(Args Is Nothing OrElse Args.Length = 0, Activator.CreateInstance(Type), Activator.CreateInstance(Type, Args))
    End Function
    Public Function GetObjectFromType(AssemblyName As String, TypeName As String, ParamArray Args() As Object) As Object
        GetObjectFromType = GetObjectFromType(meltalinFunctions.GetTypeByName(AssemblyName, TypeName), Args)
    End Function

    Public Function CheckRowIsNothingException(Row As meltalin.db.IDataRowRecord) As meltalin.db.IDataRowRecord
        If Row Is Nothing Then
            Throw New Exception("CheckRowException(): Angegebene DataRow wurde auf keine Instanz festgelegt")
        Else
            CheckRowIsNothingException = Row
        End If
    End Function

    ''' <summary>
    ''' Durchsucht Text und eliminiert die Zeichen, die nicht in ValidChars enthalten sind
    ''' Beispiele:
    ''' 	FilterString("ab12cde56", "abcde") -> "abcde"
    ''' 	FilterString("PhoneNum: 85263-4758", "-0123456789") -> "85263-4758"
    ''' </summary>
    ''' <param name="text">Hier ist der Text einzugeben, der durchsucht werden soll</param>
    ''' <param name="ValidChars">Hier ist das erlaubte Zeichensatz einzugeben, mit dem Text verglichen werden soll</param>
    ''' <seealso cref="FilterDecimalString"></seealso>
    Public Function FilterString(ByVal text As String, ByVal ValidChars As String) As String
        Dim count As Long
        Dim length As Long
        Dim chars() As Char
        Dim nextChar As Integer
        If text Is Nothing Then  'darf nicht passieren...
            Return Nothing
        End If
        length = text.Length
        ReDim chars(0 To length - 1)
        nextChar = 0
        For count = 0 To length - 1
            If InStr(ValidChars, text(count)) Then
                chars(nextChar) = text(count)
                nextChar += 1
            End If
        Next
        Return New String(chars, 0, nextChar)
    End Function

    Public Function TrimToLength(RightString As String, TotalLength As Integer, Optional FillChar As String = "0") As String
        Dim sb As New StringBuilder

        For i As Integer = 0 To TotalLength - RightString.Length - 1
            sb.Append(FillChar)
        Next
        Return sb.ToString & RightString
    End Function

    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As System.Data.DataRow, Column As String, Value As Object)
        Row.Item(Column) = Value
    End Sub
    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As System.Data.DataRow, Index As Integer, Value As Object)
        Row.Item(Index) = Value
    End Sub

    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As TMemRow, Column As String, Value As Object)
        Row.Item(Column) = Value
    End Sub
    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As TMemRow, Index As Integer, Value As Object)
        Row.Item(Index) = Value
    End Sub

    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As meltalin.db.IDataRow, Column As String, Value As Object)
        CType(Row, meltalin.db.IDataRowRecord).Item(Column) = Value
    End Sub
    ''' <summary>
    ''' Setzt den Wert einer Column
    ''' </summary>
    Public Sub SetRowValue(Row As meltalin.db.IDataRow, Index As Integer, Value As Object)
        CType(Row, meltalin.db.IDataRowRecord).Item(Index) = Value
    End Sub

    ''' <summary>
    ''' Konvertiert ein Javascript-Befehl in ein Skriptblock ohne dem "javascript:" Prefix
    ''' </summary>
    Public Function JsCommandToSingleScript(JsCommand As String) As String
        Return "<script>" & RemoveJsPrefix(JsCommand) & "</script>"
    End Function

    ''' <summary>
    ''' Enfternt das Javascript Kennzeichnungs-Prefix "javascript:" aus einem Javascript-Befehl
    ''' </summary>
    Public Function RemoveJsPrefix(JsCommand As String) As String
        If JsCommand Is Nothing Then Return ""

        If HasJsPrefix(JsCommand) Then
            Return JsCommand.Substring(11)
        Else
            Return JsCommand
        End If
    End Function

    ''' <summary>
    ''' Fügt den Javascript Kennzeichnungs-Prefix "javascript:" zu einer Javascript-Befehl hinzu
    ''' </summary>
    Public Function AddJsPrefix(JsCommand As String) As String
        If JsCommand Is Nothing Then Return ""

        If HasJsPrefix(JsCommand) Then
            Return JsCommand
        Else
            Return "javascript:" & JsCommand
        End If
    End Function

    ''' <summary>
    ''' Ermittelt ob ein Javascript Kennzeichnungs-Prefix "javascript:" enthält
    ''' </summary>
    Public Function HasJsPrefix(JsCommand As String) As Boolean
        If JsCommand Is Nothing Then Return False
        Return JsCommand.StartsWith("javascript:")
    End Function

    ''' <summary>
    ''' Verbindet eine Liste von Javascript und fügt die notwendigen Semikolons hinzu
    ''' </summary>
    Public Function CombineJs(ParamArray Js() As String) As String
        Dim sb As New StringBuilder
        Dim jscmd As String

        For Each jscmd In Js
            If jscmd Is Nothing Then jscmd = ""
            jscmd = RemoveJsPrefix(jscmd)
            If Not jscmd.EndsWith(";") Then jscmd &= ";"
            sb.Append(jscmd)
        Next
        Return AddJsPrefix(sb.ToString)
    End Function

    ''' <summary>
    ''' Fügt dem Pfadangabe ein Backslash hinzu
    ''' </summary>
    Public Function AppendDirectorySeparator(Path As String) As String
        If Path = "" Then Return ""
        If Path.EndsWith(IO.Path.DirectorySeparatorChar) Then
            Return Path
        Else
            Return Path & IO.Path.DirectorySeparatorChar
        End If
    End Function

    Public Function AppendJs(Js1 As String, Js2 As String) As String
        If Js1 <> "" Then
            If Js1.EndsWith(";") Then
                Return Js1 & RemoveJsPrefix(Js2)
            Else
                Return Js1 & ";" & RemoveJsPrefix(Js2)
            End If
        Else
            Return AddJsPrefix(Js2)
        End If
    End Function

    'Laden als String
    Public Function StringLoadFromFile(File As String, Optional IgnoreIfFileNotExists As Boolean = False) As String
        Return StringLoadFromFile(File, meltalin.CVert.DefaultEncoding, IgnoreIfFileNotExists)
    End Function
    Public Function StringLoadFromFile(File As String, Enc As System.Text.Encoding, Optional IgnoreIfFileNotExists As Boolean = False) As String
        Dim str As System.IO.FileStream
        If File = "" OrElse Not System.IO.File.Exists(File) Then
            If IgnoreIfFileNotExists Then Return ""
            Throw New Exception("Datei " & File & " existiert nicht!")
        End If
        str = System.IO.File.Open(File, System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Try
            Dim buf(0 To str.Length - 1) As Byte

            str.Read(buf, 0, str.Length)
            str.Close()
            Return BufferToString(buf, Enc)
        Finally
            str.Close()
        End Try
    End Function

    'Speichern als String
    Public Sub StringSaveToFile(File As String, Text As String)
        StringSaveToFile(File, Text, meltalin.CVert.DefaultEncoding)
    End Sub
    ''' <summary>
    ''' Speichert einen String in einer Datei
    ''' </summary>
    Public Sub StringSaveToFile(File As String, Text As String, Enc As System.Text.Encoding)

        If System.IO.File.Exists(File) Then
            System.IO.File.Delete(File)
        End If
        Dim str As FileStream = System.IO.File.Open(File, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
        Try
            Dim buffer As Byte() = StringToBuffer(Text, Enc)
            str.Write(buffer, 0, buffer.Length)
        Finally
            str.Flush()
            str.Close()
        End Try
    End Sub

    Public Sub StringAppendToFile(File As String, Text As String)
        StringAppendToFile(File, Text, meltalin.CVert.DefaultEncoding)
    End Sub
    ''' <summary>
    ''' Hängt einen String an eine Datei an
    ''' </summary>
    Public Sub StringAppendToFile(File As String, Text As String, Enc As System.Text.Encoding)
        Dim str As FileStream = System.IO.File.Open(File, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
        Try
            Dim buffer As Byte() = StringToBuffer(Text, Enc)
            str.Write(buffer, 0, buffer.Length)
        Finally
            str.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Speichert ein Objekt in einer Datei
    ''' </summary>
    Public Sub ObjectSaveToFile(File As String, obj As Object)
        Dim formatter As IFormatter = New BinaryFormatter()
        Dim str As FileStream

        If System.IO.File.Exists(File) Then
            System.IO.File.Delete(File)
        End If
        str = System.IO.File.Open(File, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite)
        Try
            formatter.Serialize(str, obj)
        Finally
            str.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Ladet ein Objekt aus einer Datei
    ''' </summary>
    Public Function ObjectLoadFromFile(File As String) As Object
        Dim formatter As IFormatter = New BinaryFormatter()
        Dim str As FileStream

        If Not System.IO.File.Exists(File) Then
            Return Nothing
        Else
            str = System.IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Try
                Return formatter.Deserialize(str)
            Finally
                str.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Setzt bei einem booleschen Zustand, die Eigenschaft -OPTION auf JA
    ''' </summary>
    Public Function IncludeState(Enumeration As Integer, Value As Integer) As Integer
        Return Enumeration Or Value
    End Function
    ''' <summary>
    ''' Entfernt bei einem booleschen Zustand, die Eigenschaft -OPTION
    ''' </summary>
    Public Function ExcludeState(Enumeration As Integer, Value As Integer) As Integer
        Return Enumeration And Not Value
    End Function
    ''' <summary>
    ''' Prüft ob die Eigenschaft -OPTION festgelegt wurde
    ''' </summary>
    Public Function StateActive(Enumeration As Integer, Value As Integer) As Boolean
        Return (Enumeration And Value) = Value
    End Function

    Private RandomNumberGenerator As New meltalin.csharp.WELL512Generator
    Public Function Zufallszahl(Max As Long, Min As Long) As Integer
        SyncLock RandomNumberGenerator
            Return RandomNumberGenerator.Next(CInt(Min), CInt(Max))
        End SyncLock
    End Function
    Public Function Zufallszahl(Max As Long) As Integer
        SyncLock RandomNumberGenerator
            Return RandomNumberGenerator.Next(CInt(Max))
        End SyncLock
    End Function

    Private RandomNumberGeneratorEx As New meltalin.csharp.TrueRandomNumberGenerator
    Public Function ZufallszahlEx(Max As Long) As Integer
        SyncLock RandomNumberGeneratorEx
            Return RandomNumberGeneratorEx.Next(CInt(Max))
        End SyncLock
    End Function
    Public Function ZufallszahlEx(Max As Long, Min As Long) As Integer
        SyncLock RandomNumberGeneratorEx
            Return RandomNumberGeneratorEx.Next(CInt(Min), CInt(Max))
        End SyncLock
    End Function

    Public Property DebugLogFile As TLogFile

    Public Sub DebugWriteLine(Text As String)
        If DebugLogFile IsNot Nothing Then DebugLogFile.WriteLine(Text)
    End Sub
    Public Sub DebugWriteLine(ex As Exception)
        If DebugLogFile IsNot Nothing Then DebugLogFile.WriteLine(ex.ToString)
    End Sub
    Public Sub DebugWrite(Text As String)
        If DebugLogFile IsNot Nothing Then DebugLogFile.Write(Text)
    End Sub

    Public Function DateIsNull(d As Date) As Boolean
        Return d.ToOADate = 0
    End Function

    Public ReadOnly NullDate As Date = Date.FromOADate(0)

    ''' <summary>
    ''' Prüft ob ein Enumlement gültig ist, wenn es nicht der Fall ist, wird eine Exception ausgeworfen.
    ''' </summary>
    Public Sub CheckEnumException(Enumeration As System.Enum)
        If Not CheckEnum(Enumeration) Then Throw New Exception("CheckEnumException(" & Enumeration.ToString & "): Ungültiges Enumeration " & Enumeration.GetType.ToString)
    End Sub

    ''' <summary>
    ''' Wirft eine Enumiertion aus, indem auf -ERROR geprüft wird Beispiel: if(e = myEnum.ERROR)....Throw;
    ''' </summary>
    ''' <param name="e">Echte Enumeration (und nicht null)</param>
    Public Sub ThrowEnumException(e As System.Enum)
        Dim ename As String = e.GetType.ToString
        If CheckEnum(e) Then
            Throw New Exception("Die instanzierte Enumeration " & ename & "." & e.ToString & "(" & Convert.ToInt32(e) & ") ist im aktuellen Kontext unzusässig")
        Else
            Throw New Exception("Die Enumeration '" & ename & "' enthält kein Element mit dem Wert " & e.ToString)
        End If
    End Sub

    Public Function EnumToNameObjectList(Enumeration As Type) As TNameObjectList
        Dim l As New TNameObjectList(New Specialized.HybridDictionary(True))
        Dim e As Type = Enumeration
        Dim i As Integer
        Dim s As String

        For Each s In [Enum].GetNames(e)
            i = CInt([Enum].Parse(e, s))
            l.Add(s, i)
        Next
        Return l
    End Function

    ''' <summary>
    ''' Liefert die Anzahl der Treffer einer Zichenfolge
    ''' </summary>
    Public Function InStrCount(Str As String, SubStr As String) As Integer
        Dim t As String = Str
        Dim i As Integer
        If SubStr = "" Then Throw New Exception("InStrCount: SubString karf keine leere Zeichenfolge sein")
        If Str = "" Then Return 0
        Do Until t = Replace(t, SubStr, "")
            t = Replace(t, SubStr, "", 1, 1)
            i = i + 1
            If i > 10000 Then Throw New Exception("InStrCount: Schutz vor Endlosschleife")
        Loop
        Return i
    End Function

    ''' <summary>
    ''' Prüft ob eine Zahl Gerade ist
    ''' </summary>
    Public Function isEvenNumber(ByVal Number As Integer) As Boolean
        If Not Math.Round(Number / 2) = Number / 2 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Fügt einem XMLNode ein Attribut hinzu
    ''' </summary>
    Public Sub addXMLNodeAttribute(ByVal Key As String, ByVal Value As String, ByRef Node As XmlElement)
        Dim Dt As XmlAttribute

        Dt = Node.OwnerDocument.CreateAttribute(Key)
        Dt.Value = Value
        Node.Attributes.Append(Dt)
    End Sub

    ''' <summary>
    ''' Gibt den invertierten Wert eine boolschen Variabel, das Gegenstück von bb aus
    ''' </summary>
    Public Function cb(Bool As Boolean) As Boolean
        If Bool Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Lässt einen Thread ranzig werden.... das Hauptbehenben wird jedoch nicht abgewürk
    ''' </summary>
    ''' <param name="millisecoundsTimeout">Anzahl der Millisekunden, die gewartet werden</param>
    Public Sub Sleep(millisecoundsTimeout As Integer)
        System.Threading.Thread.Sleep(millisecoundsTimeout)
    End Sub
    ''' <summary>
    ''' Lässt einen Thread ranzig werden.... das Hauptbehenben wird jedoch nicht abgewürk
    ''' </summary>
    ''' <param name="Timeout">Die Zeit als Timespan, die gewartet wird</param>
    Public Sub Sleep(Timeout As TimeSpan)
        System.Threading.Thread.Sleep(Timeout)
    End Sub

    ''' <summary>
    ''' Prüft ob ein Enumlement gültig ist
    ''' </summary>
    Public Function CheckEnum(Enumeration As System.Enum) As Boolean
        Return System.Enum.IsDefined(Enumeration.GetType, Enumeration)
    End Function

#Region " Zwei-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal val1 As Byte, ByVal val2 As Byte) As Byte
        Return If(val1 < val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal val1 As Single, ByVal val2 As Single) As Single
        Return If(val1 < val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal val1 As Integer, ByVal val2 As Integer) As Integer
        Return If(val1 < val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal val1 As Int64, ByVal val2 As Int64) As Int64
        Return If(val1 < val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal val1 As Double, ByVal val2 As Double) As Double
        Return If(val1 < val2, val1, val2)
    End Function
#End Region

#Region " Drei-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Byte, ByVal Val2 As Byte, ByVal Val3 As Byte) As Byte
        Dim Ret As Byte = Val1

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Single, ByVal Val2 As Single, ByVal Val3 As Single) As Single
        Dim Ret As Single = Val1

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Integer, ByVal Val2 As Integer, ByVal Val3 As Integer) As Integer
        Dim Ret As Integer = Val1

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Int64, ByVal Val2 As Int64, ByVal Val3 As Int64) As Int64
        Dim Ret As Int64 = Val1

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Double, ByVal Val2 As Double, ByVal Val3 As Double) As Double
        Dim Ret As Double = Val1

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        Return Ret
    End Function
#End Region

#Region " N-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Byte, ByVal Val2 As Byte, ByVal Val3 As Byte, ByVal ParamArray ValN() As Byte) As Byte
        Dim Ret As Byte = Val1, i As Integer

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret > ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Single, ByVal Val2 As Single, ByVal Val3 As Single, ByVal ParamArray ValN() As Single) As Single
        Dim Ret As Single = Val1, i As Integer

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret > ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Integer, ByVal Val2 As Integer, ByVal Val3 As Integer, ByVal ParamArray ValN() As Integer) As Integer
        Dim Ret As Integer = Val1, i As Integer

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret > ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Int64, ByVal Val2 As Int64, ByVal Val3 As Int64, ByVal ParamArray ValN() As Int64) As Int64
        Dim Ret As Int64 = Val1, i As Integer

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret > ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den kleinsten Wert zurück
    ''' </summary>
    Public Function Min(ByVal Val1 As Double, ByVal Val2 As Double, ByVal Val3 As Double, ByVal ParamArray ValN() As Double) As Double
        Dim Ret As Double = Val1, i As Integer

        If Ret > Val2 Then Ret = Val2
        If Ret > Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret > ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
#End Region

#Region " Zwei-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den grösste Wert zurück
    ''' </summary>
    Public Function Max(ByVal val1 As Byte, ByVal val2 As Byte) As Byte
        Return If(val1 > val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den grösste Wert zurück
    ''' </summary>
    Public Function Max(ByVal val1 As Single, ByVal val2 As Single) As Single
        Return If(val1 > val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den grösste Wert zurück
    ''' </summary>
    Public Function Max(ByVal val1 As Integer, ByVal val2 As Integer) As Integer
        Return If(val1 > val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den grösste Wert zurück
    ''' </summary>
    Public Function Max(ByVal val1 As Int64, ByVal val2 As Int64) As Int64
        Return If(val1 > val2, val1, val2)
    End Function
    ''' <summary>
    ''' Gibt den grösste Wert zurück
    ''' </summary>
    Public Function Max(ByVal val1 As Double, ByVal val2 As Double) As Double
        Return If(val1 > val2, val1, val2)
    End Function
#End Region

#Region " Drei-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Byte, ByVal Val2 As Byte, ByVal Val3 As Byte) As Byte
        Dim Ret As Byte = Val1

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Single, ByVal Val2 As Single, ByVal Val3 As Single) As Single
        Dim Ret As Single = Val1

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Integer, ByVal Val2 As Integer, ByVal Val3 As Integer) As Integer
        Dim Ret As Integer = Val1

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Int64, ByVal Val2 As Int64, ByVal Val3 As Int64) As Int64
        Dim Ret As Int64 = Val1

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Double, ByVal Val2 As Double, ByVal Val3 As Double) As Double
        Dim Ret As Double = Val1

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        Return Ret
    End Function
#End Region

#Region " N-Min/MAX Funktionen "
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Byte, ByVal Val2 As Byte, ByVal Val3 As Byte, ByVal ParamArray ValN() As Byte) As Byte
        Dim Ret As Byte = Val1, i As Integer

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret < ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Single, ByVal Val2 As Single, ByVal Val3 As Single, ByVal ParamArray ValN() As Single) As Single
        Dim Ret As Single = Val1, i As Integer

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret < ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Integer, ByVal Val2 As Integer, ByVal Val3 As Integer, ByVal ParamArray ValN() As Integer) As Integer
        Dim Ret As Integer = Val1, i As Integer

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret < ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Int64, ByVal Val2 As Int64, ByVal Val3 As Int64, ByVal ParamArray ValN() As Int64) As Int64
        Dim Ret As Int64 = Val1, i As Integer

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret < ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Gibt den grössste Wert zurück
    ''' </summary>
    Public Function Max(ByVal Val1 As Double, ByVal Val2 As Double, ByVal Val3 As Double, ByVal ParamArray ValN() As Double) As Double
        Dim Ret As Double = Val1, i As Integer

        If Ret < Val2 Then Ret = Val2
        If Ret < Val3 Then Ret = Val3
        For i = 0 To ValN.Length - 1
            If Ret < ValN(i) Then Ret = ValN(i)
        Next
        Return Ret
    End Function
#End Region

    Public Function SplitString(ByVal Expression As String, Optional ByVal Seperator As String = ";", Optional RemoveEmptyEntries As Boolean = True) As String()
        If Expression Is Nothing OrElse Expression = "" Then Return New String() {}

        If RemoveEmptyEntries Then Return Split(Expression, Seperator).Where(Function(s) s <> "").ToArray()
        Return Split(Expression, Seperator)
    End Function
    Public Function RequestMultipleFormParameters(ByVal FormParameters As String) As TStringList
        Dim SL As New TStringList

        If FormParameters = "" Then Return SL
        SL.AddRange(SplitString(FormParameters, ",", True))
        Return SL
    End Function

#Region " Verschlüsselungsfunktionen "

    Public Function Crypt_Rijndael(Buffer As Byte(), Key As String, InitialisierungsVektorKey As String) As Byte()
        Dim Crypt As New RijndaelManaged
        Dim MD5 As New MD5CryptoServiceProvider
        Dim SHA1 As New SHA1CryptoServiceProvider

        Crypt.Key = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))
        Crypt.IV = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(InitialisierungsVektorKey))

        Return Crypt.CreateEncryptor().TransformFinalBlock(Buffer, 0, Buffer.Length)
    End Function

    Public Function DeCrypt_Rijndael(Buffer As Byte(), Key As String, InitialisierungsVektorKey As String) As Byte()
        Dim Crypt As New RijndaelManaged
        Dim MD5 As New MD5CryptoServiceProvider
        Dim SHA1 As New SHA1CryptoServiceProvider

        Crypt.Key = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))
        Crypt.IV = MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(InitialisierungsVektorKey))

        Return Crypt.CreateDecryptor().TransformFinalBlock(Buffer, 0, Buffer.Length)
    End Function

#End Region

    Function GetColorFromExpression(Expression As String) As Color
        If IsNumeric(Expression) Then
            Try
                Return Color.FromArgb(CInt(Expression))
            Catch ex As Exception
                'Default
                Return Color.FromArgb(0)
            End Try
        ElseIf Left(Expression, 1) = "#" Then
            Try
                If Expression.Length <> 7 Then Return Color.FromArgb(CInt(Mid(Expression, 2)))
                Dim rot As Integer = HexToDec(Mid(Expression, 2, 2))
                Dim grün As Integer = HexToDec(Mid(Expression, 4, 2))
                Dim blau As Integer = HexToDec(Mid(Expression, 6, 2))
                Return Color.FromArgb(rot, grün, blau)
            Catch
                'Default
                Return Color.FromArgb(0)
            End Try
        Else
            Dim c As Color
            c = Color.FromName(Expression)
            If c.ToArgb() = 0 Then
                Dim val As String = LCase(Expression)

                Select Case (val)
                    Case "grün" : Return Color.Green
                    Case "blau" : Return Color.Blue
                    Case "gelb" : Return Color.Yellow
                    Case "braun" : Return Color.Brown
                    Case "weiß" : Return Color.White
                    Case "weiss" : Return Color.White
                    Case "rot" : Return Color.Red
                    Case "lila" : Return Color.Pink
                    Case "grau" : Return Color.Gray
                    Case Else
                        Return c
                End Select
            Else
                Return c
            End If
        End If
    End Function

    Public Function ColorToExpression(Col As Color, Optional OnlyHex As Boolean = False) As String
        Dim kc As KnownColor = Col.ToKnownColor

        If kc <> Nothing AndAlso Not (OnlyHex) Then
            Return kc.ToString
        Else
            Return "#" &
                TrimToLength(Hex(Col.R), 2, "0") &
                TrimToLength(Hex(Col.G), 2, "0") &
                TrimToLength(Hex(Col.B), 2, "0")
        End If
    End Function

End Module

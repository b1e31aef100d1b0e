Imports meltalin.Casts

''' <summary>
''' Formatiert Daten und schreiben sie in einen Stream.
''' </summary>
''' <remarks>
''' Erstellungsdatum: 04.05.2007
''' </remarks>
Public Class TSerializationWriter

    Private Stream As System.IO.Stream
    Private Writer As System.IO.BinaryWriter
    ''' <summary>
    ''' 250 lies outside the values of System.TypeCode and marks an array in the type byte.
    ''' TSerializationReader declares the same value, and both must stay equal.
    ''' </summary>
    Private Const ArrayTypeCode As System.TypeCode = CType(250, System.TypeCode)
    Public ReadOnly Property BaseStream() As System.IO.Stream
        Get
            Return stream
        End Get
    End Property

    Public Sub New(ByVal BaseStream As System.IO.Stream)
        Me.Stream = BaseStream
        ' Strings and chars are encoded with CVert.DefaultEncoding, so the reader must use the
        ' same encoding.
        Me.Writer = New System.IO.BinaryWriter(Me.Stream, CVert.DefaultEncoding)
    End Sub

    ''' <summary>
    ''' schreibt ein beliebiges Objekt und prüft vor dem Schreiben, ob es sich um ein Array handelt.
    ''' Grundsätzlich wird immer ein Typbyte geschrieben. Der Objektlesealgorithmus kann also immer sicher mittels
    ''' GetObject sicher die richtige Leseroutine für die Objektinhalte aufrufen.  
    ''' </summary>
    ''' <param name="Value">das Objekt, das geschrieben werden soll</param>
    ''' <remarks></remarks> 
    Public Sub WriteObject(ByVal Value As Object)
        ' Layout: one type byte, then the value. Nothing is written as the Empty code alone, one
        ' byte with no data after it.
        If Value Is Nothing Then
            Me.WriteByte(System.TypeCode.Empty)
        Else
            Dim tc As System.TypeCode = System.Type.GetTypeCode(Value.GetType)

            ' Only arrays are redirected to the array code. Other objects keep TypeCode.Object and
            ' go on to the special or custom path.
            If tc = TypeCode.Object AndAlso Value.GetType.IsArray Then
                'Arrays bitte nur über WriteArray schreiben
                tc = ArrayTypeCode
            End If

            Me.WriteByte(tc)
            Me.WriteObject(Value, tc)
        End If

    End Sub
    ''' <summary>
    ''' schreibt ein beliebiges Objekt
    ''' </summary>
    ''' <param name="Value">das Objekt, das geschrieben werden soll</param>
    ''' <param name="WriteTypeCode">gibt an, ob über den Objektinhalt ein Byte als Typcode geschrieben werden soll.
    ''' Der Leser muss dieses Byte dann entsprechend über GetObjekt lesen</param>
    ''' <remarks>Für Arrays ist stets der zweite Overload zu verwenden!</remarks>
    Public Sub WriteObject(ByVal Value As Object, ByVal WriteTypeCode As Boolean)

        ' Value must not be Nothing here. An array passed to this overload keeps TypeCode.Object
        ' and does not get the array layout, so use the overload without a flag or WriteArray.
        Dim tc As System.TypeCode = System.Type.GetTypeCode(Value.GetType)
        If WriteTypeCode Then Me.WriteByte(tc)

        Me.WriteObject(Value, tc)
    End Sub
    ''' <summary>
    ''' schreibt einen Datenarray
    ''' </summary>
    ''' <param name="Value">das zu schreibende Array</param>
    ''' <remarks>multidimensionale Arrays werden vom Reader nicht unterstützt</remarks>
    Public Sub WriteArray(ByVal Value As System.Array)
        'gültige Typencodes von Daten im Array:
        'Boolean, Byte, Char, DateTime, Double, Int16, Int32, Int64, Object, Single, String
        Dim tc As System.TypeCode = System.Type.GetTypeCode(Value.GetType.GetElementType)
        ' No 250 byte is written here, so an array written by calling WriteArray directly must be
        ' read with GetArray(), not GetObject(). Layout: element type byte, four-byte length, then
        ' the elements.
        Me.WriteByte(tc)
        Me.WriteArray(Value, tc)

    End Sub
    Public Sub WriteArray(ByVal Value As System.Array, ByVal t As System.TypeCode)
        ' Example: an Int32 array {5, 7} passed to WriteObject gives 250, 9, the length 2 in four
        ' bytes and two four-byte values, 14 bytes in all.
        Dim length As Integer = Value.Length
        Me.WriteInteger(length)
        Select Case t
            Case System.TypeCode.Object
                ' Object elements may differ in type, so each one carries its own type byte. Typed
                ' elements are written without one.
                For index As Integer = 0 To length - 1
                    WriteObject(Value.GetValue(index))
                Next
            Case Else
                For index As Integer = 0 To length - 1
                    ' GetValue with a single index requires a one-dimensional array.
                    Me.WriteObject(Value.GetValue(index), t)
                Next
        End Select
    End Sub
    ''' <summary>
    ''' schreibt ein Objekt in der erforderlichen Formatierung in den Stream.
    ''' </summary>
    ''' <param name="Value">das Objekt, das in den Stream geschrieben werden soll</param>
    ''' <param name="t">gibt den Typ des Objektes an</param>
    ''' <remarks>Für Arrays ist stets der zweite Overload zu verwenden!</remarks>
    Public Sub WriteObject(ByVal Value As Object, ByVal t As System.TypeCode)
        Select Case t
            Case System.TypeCode.Int16
                Me.WriteShort(CShort(Value))
            Case System.TypeCode.Int32
                Me.WriteInteger(CInt(Value))
            Case System.TypeCode.Int64
                Me.WriteLong(CLng(Value))
            Case System.TypeCode.Boolean
                Me.WriteBoolean(CBool(Value))
            Case System.TypeCode.Byte
                Me.WriteByte(CByte(Value))
            Case System.TypeCode.Char
                Me.Writer.Write(CChar(Value))
            Case System.TypeCode.DateTime
                Me.WriteDate(CDate(Value))
            Case System.TypeCode.Double
                Me.WriteDouble(CDbl(Value))
            Case System.TypeCode.Single
                Me.WriteSingle(CSng(Value))
            Case System.TypeCode.String
                Me.WriteString(CStr(Value))
            Case ArrayTypeCode
                Me.WriteArray(CType(Value, Array))
            ' Empty and DBNull carry no data after their type byte, and the reader rebuilds them
            ' from the code alone.
            Case System.TypeCode.Empty
                Exit Sub
            Case System.TypeCode.DBNull
                Exit Sub
            Case System.TypeCode.Object
                ' After TypeCode.Object a marker byte follows: 0 for a special object written by
                ' WriteSpecialObject, 1 for a custom object. GetObject(TypeCode) reads this byte
                ' to choose the routine.
                If Not Me.WriteSpecialObject(Value) Then
                    Me.WriteByte(1)
                    If Not Me.WriteCustomObject(Value) Then Throw New Exception("Not supported type " & Value.GetType.Name)
                End If
            Case Else
                Throw New Exception("Nicht unterstützer Typecode: " & t.ToString)
        End Select
    End Sub
    ''' <summary>
    ''' Override this to write further object types after marker byte 1 and return True. Pair it
    ''' with an override of GetCustomObject that reads the same layout.
    ''' </summary>
    Protected Overridable Function WriteCustomObject(ByVal Value As Object) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Writes marker 0, the type name and then the ToString text. The reader rebuilds the object
    ''' with TDataNodeList.FromString.
    ''' </summary>
    Protected Function WriteSpecialObject(ByVal Value As Object) As Boolean

        'special object write
        If TypeOf (Value) Is TDataNodeList Then Me.WriteByte(0) : Me.WriteString("TDataNodeList") : Me.WriteString(Value.ToString) : Return True

        'failure
        Return False

    End Function

    Public Sub WriteInteger(ByVal Value As Integer)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteByteArray(ByVal Buffer() As Byte)
        Me.Stream.Write(Buffer, 0, Buffer.Length)
    End Sub
    Public Sub WriteByteArray(ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer)
        Me.Stream.Write(Buffer, Index, Length)
    End Sub

    Public Sub WriteShort(ByVal Value As Short)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteSingle(ByVal Value As Single)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteLong(ByVal Value As Long)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteDouble(ByVal Value As Double)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteDate(ByVal Value As Date)
        ' Stored as an OLE Automation date in eight bytes. DateTime.Kind is not kept, and GetDate
        ' returns the value as Unspecified.
        Me.Writer.Write(BitConverter.GetBytes(Value.ToOADate))
    End Sub

    Public Sub WriteByte(ByVal Value As Byte)
        ' Written straight to the stream, not through Writer. The reader's GetByte matches this
        ' with Stream.ReadByte.
        Me.Stream.WriteByte(Value)
    End Sub

    Public Sub WriteBoolean(ByVal Value As Boolean)
        Me.Writer.Write(Value)
    End Sub

    Public Sub WriteString(ByVal Value As String)
        Me.Writer.Write(Value)
    End Sub

End Class
''' <summary>
''' liest Objekteinhalte aus einem Datenstrom in ihr ursprüngliches Format.
''' </summary>
''' <remarks></remarks>
Public Class TSerializationReader

    Private Stream As System.IO.Stream
    Private Reader As System.IO.BinaryReader
    Private Const ArrayTypeCode As System.TypeCode = CType(250, System.TypeCode)
    Public ReadOnly Property BaseStream() As System.IO.Stream
        Get
            Return stream
        End Get
    End Property

    Public Sub New(ByVal BaseStream As System.IO.Stream)
        Me.Stream = BaseStream
        Me.Reader = New System.IO.BinaryReader(Me.Stream, CVert.DefaultEncoding)
    End Sub
    Public Sub New(ByVal Data() As Byte)
        ' A MemoryStream can seek, so GetArrayLength can limit array lengths to the bytes that
        ' remain.
        Me.Stream = New System.IO.MemoryStream(Data)
        Me.Reader = New System.IO.BinaryReader(Me.Stream, CVert.DefaultEncoding)
    End Sub

    ''' <summary>
    ''' untersucht die Daten im Stream, die Daten niemals unterbrechungsfrei im Zugriff sind, und ließt dann anhand des geladenen Typencodes 
    ''' das angegebene Element.
    ''' </summary>
    ''' <remarks>In jedem Fall wird ein eindimensionaler Array gelesen, sofern alle Weichenstellungen des Lesers korrekt sind.</remarks>
    Public Function GetObject() As Object
        Dim tc As System.TypeCode = Me.GetByte
        ' 250 is handled here because GetObject(TypeCode) has no branch for it and would throw.
        If tc = ArrayTypeCode Then
            Return Me.GetArray()
        Else
            Return Me.GetObject(tc)
        End If
    End Function

    ''' <summary>
    ''' leitet das einzulesende Objekt ein, liest es aus dem Stream ein und gibt es zurück
    ''' </summary>
    ''' <param name="t">der Objekttyp des einzulesenden Objektes. 
    ''' Hat dieser nicht den Wert Array, so wird der Objektwert wie der einer Variable über GetObject gelesen. Ist dieser jedoch Array,  
    ''' so wird aus dem Folgebyte des Streams der Typencode des Array-Datentypes gelesen.</param>
    ''' <returns>das eingelesene Objekt</returns>
    ''' <remarks>Grenzen werden nicht da geprüft, wo sie dem Programmierer unsinnig erscheinen</remarks>
    Public Function GetObject(ByVal t As System.TypeCode) As Object
        ' The type byte must already have been read, because this reads only the value.
        Select Case t
            Case System.TypeCode.Boolean
                Return Me.GetBoolean
            Case System.TypeCode.Byte
                Return Me.GetByte
            Case System.TypeCode.Char
                Return Me.GetChar
            Case System.TypeCode.DateTime
                Return Me.GetDate
            Case System.TypeCode.DBNull
                Return Me.GetDBNull
            Case System.TypeCode.Double
                Return Me.GetDouble
            Case System.TypeCode.Empty
                Return Me.GetNothing
            Case System.TypeCode.Int16
                Return Me.GetShort
            Case System.TypeCode.Int32
                Return Me.GetInteger
            Case System.TypeCode.Int64
                Return Me.GetLong
            Case System.TypeCode.Single
                Return Me.GetSingle
            Case System.TypeCode.String
                Return Me.GetString
            Case System.TypeCode.Object
                ' This is the marker byte the writer puts after TypeCode.Object. Any value other
                ' than 1 is read as a special object.
                Dim b As Byte = Me.Reader.ReadByte
                If b = 1 Then
                    Return Me.GetCustomObject()
                Else
                    Return Me.GetSpecialObject()
                End If
            Case Else
                Throw New Exception("Nicht unterstützer Typecode: " & t.ToString)
        End Select
    End Function

    Private Function GetSpecialObject() As Object


        Dim t As String = Me.GetString
        Select Case t
            ' The type name and the content are read in the order WriteSpecialObject wrote them.
            Case "TDataNodeList" : Return TDataNodeList.FromString(GetString)
            Case Else : Throw New Exception("Unkown type " & t)
        End Select

    End Function

    ''' <summary>
    ''' wirddurch GetObject für nicht unterstützte Objekte aufgerufen, die durch WriteObject geschrieben Wurden
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetCustomObject() As Object
        ' Override this together with WriteCustomObject. The base version always throws.
        Throw New Exception("Unkown custom type")
    End Function

    Public Function GetInteger() As Integer
        Return Me.Reader.ReadInt32
    End Function
    Public Function GetChar() As Char
        Return Me.Reader.ReadChar
    End Function
    Public Function GetDBNull() As System.DBNull
        Return DBNull.Value
    End Function
    Public Function GetNothing() As Object
        Return Nothing
    End Function
    Public Function GetByte() As Byte
        ' At the end of the stream ReadByte returns -1, and CByte then throws an
        ' OverflowException.
        Return CByte(Me.Stream.ReadByte)
    End Function
    Public Function GetBytes(ByVal count As Integer) As Byte()
        Return Me.Reader.ReadBytes(count)
    End Function

    Public Function GetBoolean() As Boolean
        Return Me.Reader.ReadBoolean
    End Function

    Public Function GetShort() As Short
        Return Me.Reader.ReadInt16
    End Function

    Public Function GetLong() As Long
        Return Me.Reader.ReadInt64
    End Function

    Public Function GetSingle() As Single
        Return Me.Reader.ReadSingle
    End Function

    Public Function GetDouble() As Double
        Return Me.Reader.ReadDouble
    End Function

    Public Function GetDate() As Date
        ' Matches WriteDate: eight bytes read as a Double holding an OLE Automation date.
        Return DateTime.FromOADate(Me.Reader.ReadDouble)
    End Function

    Public Function GetString() As String
        Return Me.Reader.ReadString
    End Function
    ''' <summary>
    ''' liest einen Array ein. WICHTIG: Der Typencode des Arrays ist hier das Byte direkt hinter dem Typencode 250
    ''' (ArrayTypeCode), daher kann das Array mittels einfacher GetObject-Methoden eingelesen werden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetArray() As System.Array
        Dim t As System.TypeCode = GetByte() '1 Byte maximal
        Return Me.GetArray(t)
    End Function

    ''' <param name="t">der Typencode des Datentys, der eingelesen werden soll</param>
    Public Function GetArray(ByVal t As System.TypeCode) As System.Array
        ' A length of zero gives an empty array, because an upper bound of -1 declares no
        ' elements.
        Dim length As Integer = GetArrayLength() ' 4 Bytes maximal
        Select Case t
            Case TypeCode.Boolean
                Dim Elements(length - 1) As Boolean
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetBoolean(), index)
                Next
                Return Elements
            Case TypeCode.Byte
                Dim Elements(length - 1) As Byte
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetByte(), index)
                Next
                Return Elements
            Case TypeCode.Char
                Dim elements(length - 1) As Char
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetChar(), index)
                Next
                Return Elements
            Case TypeCode.DateTime
                Dim Elements(length - 1) As Date
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetDate(), index)
                Next
                Return Elements
            Case TypeCode.Double
                Dim Elements(length - 1) As Double
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetDouble(), index)
                Next
                Return Elements
            Case TypeCode.Int16
                Dim Elements(length - 1) As Int16
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetShort(), index)
                Next
                Return Elements
            Case TypeCode.Int32
                Dim Elements(length - 1) As Int32
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetInteger(), index)
                Next
                Return Elements
            Case TypeCode.Int64
                Dim Elements(length - 1) As Int64
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetLong(), index)
                Next
                Return Elements
            Case TypeCode.Object
                Dim Elements(length - 1) As Object
                For index As Integer = 0 To length - 1
                    ' Each element is read with its own type byte, so nested arrays and mixed
                    ' types come back as written.
                    Elements.SetValue(Me.GetObject, index)
                Next
                Return Elements
            Case TypeCode.Single
                Dim Elements(length - 1) As Single
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetSingle(), index)
                Next
                Return Elements
            Case TypeCode.String
                Dim Elements(length - 1) As String
                For index As Integer = 0 To length - 1
                    Elements.SetValue(Me.GetString(), index)
                Next
                Return Elements
            Case Else
                Throw New Exception("Nicht unterstützer Typecode: " & t.ToString)
        End Select
    End Function

    Private Function GetArrayLength() As Integer
        'jedes Element belegt im Stream mindestens ein Byte
        Dim length As Integer = GetInteger()
        ' Every element takes at least one byte, since Empty is its type byte alone. On a seekable
        ' stream, a length larger than the remaining bytes cannot be valid. Example: with 10 bytes
        ' left, a length of 11 is refused. Streams that cannot seek only have the sign checked.
        If length < 0 OrElse (Me.Stream.CanSeek AndAlso length > Me.Stream.Length - Me.Stream.Position) Then
            Throw New Exception("Ungültige Arraylänge: " & length.ToString)
        End If
        Return length
    End Function

End Class

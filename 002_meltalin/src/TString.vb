' Keeps text either as one plain string or, once it grows past 100 characters, as a list of
' StringBuilders, each filled to at most 40000 characters. A TStringObject can instead be bound to
' an IProperty whose value is pulled into its own storage before most reads and edits. Edits such
' as SubString, Remove, Insert and Replace copy ranges through a TStringObjectWriter into a fresh
' instance and then take over its fields. Replacements can be queued with ReplacePrepare and
' applied together by ReplaceCommit. TStringCharEnumerator walks a character range while tracking
' which builder and which offset the position falls in.
Imports System.IO

''' <summary>
''' Walks a range of a TStringObject's characters. SBIndex -1 means the owner still uses its plain
''' string, and IndexInSB is then the plain position; otherwise the pair names a builder and an
''' offset in it, advanced by MoveNext without searching the list again.
''' </summary>
Public Class TStringCharEnumerator
    Implements System.Collections.IEnumerator

    Private Builder As TStringObject
    Private Position As Integer = -1
    Private SBIndex As Integer = -1
    Private IndexInSB As Integer = -1
    Private _Length As Integer = -1
    Private _Start As Integer = -1
    Friend Sub New(ByVal Builder As TStringObject)
        Me.Builder = Builder
        _Start = 0
        _Length = Builder.Length
    End Sub
    Friend Sub New(ByVal Builder As TStringObject, ByVal Start As Integer, ByVal Length As Integer)
        Me.Builder = Builder
        _Start = Start
        _Length = Length
        ' Position starts one before Start so that the first MoveNext lands on Start. With
        ' builders of 40000 and 5 characters and Start 40000, the recalculation maps 39999 to (0,
        ' 39999), and MoveNext then rolls over to (1, 0).
        Position = Start - 1
        RecalcSBIndex()
    End Sub

    Public ReadOnly Property Start() As Integer
        Get
            Return _Start
        End Get
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return _Length
        End Get
    End Property
    Public ReadOnly Property CurrentChar() As Char
        Get
            Return CChar(Current)
        End Get
    End Property
    Public ReadOnly Property CurrentPosition() As Integer
        Get
            Return Position
        End Get
    End Property

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            CheckSBIndex()
            Return Builder.GetChar(SBIndex, IndexInSB)
        End Get
    End Property
    Private Sub CheckSBIndex()
        ' The one-argument constructor never computes the builder pair, so it is worked out on
        ' first use. At position -1 the mapping gives builder 0 and offset -1, which the first
        ' MoveNext advances to offset 0.
        If SBIndex = -1 AndAlso Not Builder._sbList Is Nothing Then 'SBIndex undefiniert
            RecalcSBIndex()
        End If
    End Sub
    Private Sub RecalcSBIndex()
        If Builder._sbList Is Nothing Then 'String ist noch nicht in SBs geteilt
            IndexInSB = Position
        Else
            Dim tmpSBIndex As Integer, tmpIndexInSB As Integer
            Builder.GetStringBuilderIndexForCharIndex(Position, tmpSBIndex, tmpIndexInSB)
            SBIndex = tmpSBIndex
            IndexInSB = tmpIndexInSB
        End If
    End Sub

    'Go to the next item and return whether or not there is one
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        CheckSBIndex()
        ' The last valid position is Start + Length - 1; with a range length of 0 the first call
        ' already returns False.
        If Position >= Start + _Length - 1 Then
            Return False
        Else
            Position += 1
            If SBIndex = -1 Then
                IndexInSB += 1
            Else
                ' At the last character of a builder the walk moves to offset 0 of the next
                ' builder, since every character index maps to exactly one builder.
                If IndexInSB >= DirectCast(Builder._sbList(SBIndex), System.Text.StringBuilder).Length - 1 Then
                    SBIndex += 1
                    IndexInSB = 0
                Else
                    IndexInSB += 1
                End If
            End If
            Return True
        End If
    End Function

    'Reset to the initial load
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        SBIndex = -1
        IndexInSB = -1
        ' Goes back to one before Start, with SBIndex -1 so the builder pair is recalculated on
        ' the next use.
        Position = _Start - 1
    End Sub
End Class

''' <summary>
''' Text that grows in bounded StringBuilder chunks. _Length counts the characters held in _str or
''' in the builders, and _str is Nothing while builders are in use.
''' </summary>
Public Class TStringObject
    Implements System.Collections.IEnumerable
    Friend _str As String = "" 'wird zu Beginn benötigt
    Friend _sbList As System.Collections.ArrayList 'umgewandeltes string - gesplittet in SBs
    Friend _prop As IProperty 'vorbelegende Prpoerty
    ' nur für 64-Bit-Anwendungen relevant:
    ' Da ab .NET 2.0 auch 64bit-Anwendungen laufen, und .NET für 64 Bit mehr als 1G Speicher für
    ' eine einzelne String-Instanz unterstuetzt (bei 32-Bit ist die maximale String-Groesse 1G),
    ' muss darauf geachtet werden, dass die StringBuilder-Instanzen nicht größer werden als 2GB.
    ' Deshalb wird die folgende Konstante benötigt.
    Friend Const MaxStringSize As Integer = 100
    ''' <summary>
    ''' Builders are filled up to this many characters before AppendToStringBuilder starts a new
    ''' one.
    ''' </summary>
    Friend Const MaxStrinbBuilderSize As Integer = 40000

    Public Sub New()
        _Length = 0
    End Sub
    Public Sub New(ByVal Value As String)
        Me.Add(Value)
    End Sub
    ''' <summary>
    ''' Binds the instance to a property; its value is read only when an operation first needs the
    ''' characters.
    ''' </summary>
    Private Sub New(ByVal prop As IProperty)
        _prop = prop
    End Sub
    Public Shared Function FromProperty(ByVal prop As IProperty) As TStringObject
        Return New TStringObject(prop)
    End Function

    ''' <summary>
    ''' Writes straight into a builder, so the caller must have switched to builder storage and
    ''' mapped the index first.
    ''' </summary>
    Friend Sub SetChar(ByVal c As Char, ByVal SBIndex As Integer, ByVal IndexInSB As Integer)
        DirectCast(_sbList(SBIndex), System.Text.StringBuilder)(IndexInSB) = c
    End Sub

    Friend Function GetChar(ByVal SBIndex As Integer, ByVal IndexInSB As Integer) As Char
        If SBIndex = -1 Then
            Return _str.Chars(IndexInSB)
        Else
            Return DirectCast(_sbList(SBIndex), System.Text.StringBuilder).Chars(IndexInSB)
        End If
    End Function

    ''' <summary>
    ''' Maps a character index to a builder and an offset in it. Without builders the index is
    ''' returned as is, with SBIndex -1. An index equal to a running total lands at the start of the
    ''' next builder. With builders of 40000 and 5 chars: 39999 gives (0, 39999), 40000 gives
    ''' (1, 0), 40004 gives (1, 4), 40005 is past the end.
    ''' </summary>
    Friend Sub GetStringBuilderIndexForCharIndex(ByVal CharIdx As Integer, ByRef SBIndex As Integer, ByRef IndexInSB As Integer)
        IndexInSB = CharIdx 'Annahme
        SBIndex = -1 'Annahme
        If _sbList Is Nothing Then
            'String ist noch nicht verteilt, d.h.
            '-> Annahme stimmt, also nichts tun
        Else
            'ermitteln
            Dim CurrLen As Integer = 0
            For Each sb As System.Text.StringBuilder In _sbList
                SBIndex += 1
                If CurrLen + sb.Length <= CharIdx Then
                    CurrLen += sb.Length
                Else
                    IndexInSB = CharIdx - CurrLen
                    Return
                End If
            Next

            'Wenn bis hier gekommen, dann ist die Länge geringer als gefordert.
            SBIndex = -1
            IndexInSB = -1
        End If
    End Sub

    ''' <summary>
    ''' Copies the bound property's current value into the instance's own storage, after which the
    ''' binding is gone.
    ''' </summary>
    Friend Sub EnsurePropIsPulled()
        If _prop IsNot Nothing Then
            Dim value As String = CStr(_prop.Property)
            ' Clear drops _prop before Add runs, so Add's own call back into this method does
            ' nothing and does not read the property again.
            Clear()
            Add(value)
        End If
    End Sub

    'muss unmittelbar vor Erstellung des _sbList aufgerufen werden
    Friend Sub EnsureUseStringBuilder(Optional ByVal Capacity As Integer = -1)
        If _sbList Is Nothing Then
            If Capacity = -1 Then Capacity = _str.Length

            _sbList = New System.Collections.ArrayList
            _sbList.Add(New System.Text.StringBuilder(Capacity))
            Dim tmp As String = _str
            _str = Nothing
            _Length = 0 'String wird nun über StringBuilder verwaltet
            AppendToStringBuilder(tmp)
        End If
    End Sub

    Public Sub Add(ByVal Value As String)
        ' A Nothing value returns before the property is pulled, so it changes nothing, not even a
        ' bound instance.
        If Value Is Nothing Then Exit Sub
        EnsurePropIsPulled()
        If _sbList Is Nothing Then
            ' Example: with 90 characters held, adding 20 gives 110, over 100, so a builder with
            ' capacity 110 takes the old 90 and then the new 20. Totals above 40000 cap the first
            ' builder's capacity at that limit.
            If _Length + Value.Length <= MaxStringSize Then
                _str &= Value
                _Length += Value.Length
            Else
                If _Length + Value.Length <= MaxStrinbBuilderSize Then
                    EnsureUseStringBuilder(_Length + Value.Length)
                Else
                    EnsureUseStringBuilder(MaxStrinbBuilderSize)
                End If
                AppendToStringBuilder(Value)
            End If
        Else
            AppendToStringBuilder(Value)
        End If
    End Sub

    Public Sub Add(ByVal value As Char)
        Me.Add(CStr(value))
    End Sub

    Public Sub Add(ByVal buffer As Char(), ByVal index As Integer, ByVal count As Integer)
        Me.Add(New String(buffer, index, count))
    End Sub

    Public Sub Add(ByVal Value As TStringObject)
        If Value Is Nothing Then Exit Sub
        ' The source's property is pulled first so that its own fields hold the text; each of its
        ' builders is then re-added and rechunked by this instance's Add.
        Value.EnsurePropIsPulled()
        If Value._sbList Is Nothing Then
            Add(Value._str)
        Else
            For Each sb As System.Text.StringBuilder In Value._sbList
                Add(sb.ToString)
            Next
        End If
    End Sub

    Public Sub Add(ByVal tr As System.IO.TextReader)
        Const BLOCK_SIZE As Integer = 1000
        Dim buffer(BLOCK_SIZE - 1) As Char
        ' ReadBlock returns 0 only at the end of the reader. The buffer is reused because each
        ' block is copied into a new string before the next read.
        Dim readsize As Integer = tr.ReadBlock(buffer, 0, BLOCK_SIZE)
        Do While readsize > 0
            Me.Add(buffer, 0, readsize)
            readsize = tr.ReadBlock(buffer, 0, BLOCK_SIZE)
        Loop
    End Sub

    ''' <summary>
    ''' Takes over the storage of a temporary built by an edit; the temporary is not used
    ''' afterwards, so sharing its builder list is fine. Queued replacements are kept.
    ''' </summary>
    Private Sub MergeInstance(ByVal s As TStringObject)
        _Length = s._Length
        _prop = s._prop
        _sbList = s._sbList
        _str = s._str
    End Sub

    Public Sub SubString(ByVal Start As Integer)
        SubString(Start, Length - Start)
    End Sub
    Public Sub SubString(ByVal Start As Integer, ByVal Length As Integer)
        Dim tmp As New TStringObject
        CopyTo(tmp, Start, Length)
        MergeInstance(tmp)
    End Sub

    Public Function Copy() As TStringObject
        Dim tmp As New TStringObject
        CopyTo(tmp)
        Return tmp
    End Function

    Public Sub CopyTo(ByVal Destination As TStringObject)
        CopyTo(Destination, 0, Length)
    End Sub
    Public Sub CopyTo(ByVal Destination As TStringObject, ByVal Start As Integer)
        CopyTo(Destination, Start, Length - Start)
    End Sub
    Public Sub CopyTo(ByVal Destination As TStringObject, ByVal Start As Integer, ByVal Length As Integer)
        ' Copying into another TStringObject goes through its writer, so the target appends with
        ' Add and applies its own chunking.
        CopyTo(Destination.GetWriter, Start, Length)
    End Sub

    Public Sub CopyTo(ByVal Destination As System.IO.TextWriter)
        CopyTo(Destination, 0, Length)
    End Sub
    Public Sub CopyTo(ByVal Destination As System.IO.TextWriter, ByVal Start As Integer)
        CopyTo(Destination, Start, Length - Start)
    End Sub
    Public Sub CopyTo(ByVal Destination As System.IO.TextWriter, ByVal Start As Integer, ByVal Length As Integer)
        ' A zero length returns before the range check, so a Start equal to Length is accepted
        ' here. Edits rely on this when copying an empty tail.
        If Length = 0 Then Exit Sub
        ' Out-of-range input throws IndexOutOfRangeException instead of writing a partial copy.
        CheckCharRange(Start, Length, True)
        EnsurePropIsPulled()
        If _sbList Is Nothing Then
            Destination.Write(_str.Substring(Start, Length))
        Else
            'Nummer des StringBuilders und Index innerhalb des StringBuilders der beiden Indexe ermitteln
            Dim dest_SBIdxStart As Integer, dest_IdxInSBStart As Integer
            Dim dest_SBIdxEnd As Integer, dest_IdxInSBEnd As Integer
            GetStringBuilderIndexForCharIndex(Start, dest_SBIdxStart, dest_IdxInSBStart)
            GetStringBuilderIndexForCharIndex(Start + Length - 1, dest_SBIdxEnd, dest_IdxInSBEnd)
            ' The end offset is made exclusive. With builders of 40000 and 5, Start 39998 and
            ' Length 4 map to (0, 39998) and (1, 2), so the loop writes two characters from
            ' builder 0 and the first two of builder 1.
            dest_IdxInSBEnd += 1

            If dest_SBIdxStart = dest_SBIdxEnd Then
                Destination.Write(GetSB(dest_SBIdxStart).ToString.Substring(dest_IdxInSBStart, dest_IdxInSBEnd - dest_IdxInSBStart))
            Else
                For i As Integer = dest_SBIdxStart To dest_SBIdxEnd
                    Dim sb As System.Text.StringBuilder = GetSB(i)
                    If i = dest_SBIdxStart Then
                        Destination.Write(sb.ToString.Substring(dest_IdxInSBStart, sb.Length - dest_IdxInSBStart))
                    ElseIf i = dest_SBIdxEnd Then
                        Destination.Write(sb.ToString.Substring(0, dest_IdxInSBEnd))
                    Else
                        Destination.Write(sb.ToString)
                    End If
                Next
            End If
        End If
    End Sub

    Private Function CheckCharIndex(ByVal idx As Integer, Optional ByVal ThrowException As Boolean = False) As Boolean
        If idx >= Length OrElse idx < 0 Then
            If ThrowException Then
                Throw New System.IndexOutOfRangeException
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' A range is valid when Start is a valid index and, for a nonzero length, both Length - 1 and
    ''' the last index Start + Length - 1 are valid. Example: with 10 characters, Start 8 and Length
    ''' 3 fail because index 10 is out of range.
    ''' </summary>
    Public Function CheckCharRange(ByVal Start As Integer, ByVal Length As Integer, Optional ByVal ThrowException As Boolean = False) As Boolean
        If Not CheckCharIndex(Start, ThrowException) Then Return False
        If Length = 0 Then Return True
        If Not CheckCharIndex(Length - 1, ThrowException) Then Return False
        If Not CheckCharIndex(Start + Length - 1, ThrowException) Then Return False
        Return True
    End Function

    Public Sub ReplacePrepare(ByVal Start As Integer, ByVal Length As Integer, ByVal NewText As String)
        ReplacePrepare(Start, Length, New TStringObject(NewText))
    End Sub
    ''' <summary>
    ''' Positions refer to the text as it is before any queued entry is applied, because the commit
    ''' copies from the unchanged instance.
    ''' </summary>
    Public Sub ReplacePrepare(ByVal Start As Integer, ByVal Length As Integer, ByVal NewText As TStringObject)
        If _ReplacePrepareList Is Nothing Then _ReplacePrepareList = New System.Collections.ArrayList
        _ReplacePrepareList.Add(New TReplaceEntry(Start, Length, NewText))
    End Sub
    Private _ReplacePrepareList As System.Collections.ArrayList
    Public Sub ReplaceCommit()
        If _ReplacePrepareList Is Nothing Then Exit Sub
        ReplaceCommit(_ReplacePrepareList)
        _ReplacePrepareList = Nothing
    End Sub
    ''' <summary>
    ''' Applies the entries in order of Start and builds the result in a new instance. Example:
    ''' "abcdef" with (1, 2, "X") and (4, 1, "YY") copies "a", adds "X", copies "d", adds "YY", then
    ''' copies "f", giving "aXdYYf". An entry that starts inside an earlier replaced range throws.
    ''' </summary>
    Friend Sub ReplaceCommit(ByVal ReplacePrepareList As System.Collections.ArrayList)
        Dim Edit As New TStringObject
        ReplacePrepareList.Sort()

        Dim CurrPos As Integer = 0
        For i As Integer = 0 To ReplacePrepareList.Count - 1
            Dim entry As TReplaceEntry = DirectCast(ReplacePrepareList(i), TReplaceEntry)
            If entry.Start < CurrPos Then
                Throw New Exception("TString.ReplaceCommit(): Entry.Start < CurrPos")
            Else
                'Copy all up to the start of this replacement
                CopyTo(Edit, CurrPos, entry.Start - CurrPos)

                'Change to the new text for this replacement
                Edit.Add(entry.NewText)
                'Move the copy position so that we will not
                'copy data that was replaced
                CurrPos = entry.Start + entry.Length
            End If
        Next i

        'Add the final unmodifed segment to the buffer
        CopyTo(Edit, CurrPos)
        'Use the new buffer as the new backing store for this instance
        MergeInstance(Edit)
    End Sub

    Public Sub Replace(ByVal Start As Integer, ByVal Length As Integer, ByVal NewText As String)
        ' Any pending queue is committed first, so this replacement is not mixed with positions
        ' that refer to an older text.
        ReplaceCommit()
        ReplacePrepare(Start, Length, NewText)
        ReplaceCommit()
    End Sub
    Public Sub Replace(ByVal Start As Integer, ByVal Length As Integer, ByVal NewText As TStringObject)
        ReplaceCommit()
        ReplacePrepare(Start, Length, NewText)
        ReplaceCommit()
    End Sub
    Public Sub Replace(ByVal OldValue As String, ByVal NewValue As String, Optional ByVal IgnoreCase As Boolean = False)
        Replace(OldValue, New TStringObject(NewValue), IgnoreCase)
    End Sub
    Public Sub Replace(ByVal OldValue As String, ByVal NewValue As TStringObject, Optional ByVal IgnoreCase As Boolean = False)
        ReplaceCommit()
        ' The search resumes after each match, so matches never overlap, and all of them are taken
        ' from the text before the commit. "aaaa" with "aa" replaced by "b" becomes "bb". An empty
        ' OldValue finds nothing and changes nothing.
        Dim idx As Integer = IndexOf(OldValue, 0, IgnoreCase)
        While idx > -1
            ReplacePrepare(idx, OldValue.Length, NewValue)
            idx = IndexOf(OldValue, idx + OldValue.Length, IgnoreCase)
        End While
        ReplaceCommit()
    End Sub

    Public Function IndexOf(ByVal Value As String, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Return IndexOf(Value.ToCharArray, 0, Length, IgnoreCase)
    End Function
    Public Function IndexOf(ByVal Value As String, ByVal Start As Integer, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Return IndexOf(Value.ToCharArray, Start, Length - Start, IgnoreCase)
    End Function
    Public Function IndexOf(ByVal Value As String, ByVal Start As Integer, ByVal Length As Integer, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Return IndexOf(Value.ToCharArray, Start, Length, IgnoreCase)
    End Function
    Public Function IndexOf(ByVal Chars() As Char, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Return IndexOf(Chars, 0, Length, IgnoreCase)
    End Function
    Public Function IndexOf(ByVal Chars() As Char, ByVal Start As Integer, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Return IndexOf(Chars, Start, Length - Start, IgnoreCase)
    End Function
    ''' <summary>
    ''' Returns the absolute position of the first match that lies wholly inside the range, or -1.
    ''' An out-of-range Start or Length gives -1 instead of an exception.
    ''' </summary>
    Public Function IndexOf(ByVal Chars() As Char, ByVal Start As Integer, ByVal Length As Integer, Optional ByVal IgnoreCase As Boolean = False) As Integer
        If Chars Is Nothing Then Return -1
        If Chars.Length = 0 Then Return -1
        If Length = 0 Then Return -1
        If Not CheckCharRange(Start, Length) Then Return -1
        EnsurePropIsPulled()

        Dim c As New TStringCharEnumerator(Me, Start, Length)
        Dim IsMatch As Boolean
        Dim cfound As TStringCharEnumerator

        Dim lenChars As Integer = Chars.Length
        While c.MoveNext
            If CharEquals(c.CurrentChar, Chars(0), IgnoreCase) Then
                ' If the value cannot fit between this position and the end of the range, no later
                ' position can fit either, so the search stops. With Start 0, Length 5 and a
                ' 3-character value, a first-character hit at 3 ends the search.
                If c.CurrentPosition + lenChars > c.Start + c.Length Then Return -1

                ' This checks the remaining characters. For a one-character value this enumerator
                ' is empty and IsMatch stays True.
                cfound = New TStringCharEnumerator(Me, c.CurrentPosition + 1, lenChars - 1)
                IsMatch = True
                While cfound.MoveNext
                    If Not CharEquals(cfound.CurrentChar, Chars(cfound.CurrentPosition - c.CurrentPosition), IgnoreCase) Then
                        IsMatch = False
                        Exit While
                    End If
                End While

                If IsMatch Then
                    Return c.CurrentPosition
                End If
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Keeps [0, Start) and everything from Start + Length on. Both copies accept an empty part, so
    ''' removing a head or a tail works.
    ''' </summary>
    Public Sub Remove(ByVal Start As Integer, ByVal Length As Integer)
        If Length = 0 Then Exit Sub
        Dim tmp As New TStringObject
        CopyTo(tmp, 0, Start)
        CopyTo(tmp, Start + Length)
        MergeInstance(tmp)
    End Sub

    Public Function StartsWith(ByVal Value As String) As Boolean
        If Value Is Nothing OrElse Value.Length = 0 Then Return False
        ' The search is limited to the first Value.Length characters; a value longer than the text
        ' fails the range check and gives False.
        Return IndexOf(Value, 0, Value.Length, False) = 0
    End Function

    Public Function EndsWith(ByVal Value As String) As Boolean
        If Value Is Nothing OrElse Value.Length = 0 Then Return False
        Dim i As Integer = Length - Value.Length
        ' When Value is one character longer than the text, i is -1 and would equal IndexOf's "not
        ' found" result, so that case is rejected here.
        If i = -1 Then Return False
        Return IndexOf(Value, i, Value.Length, False) = i
    End Function

    ''' <summary>
    ''' Builds the text before Index, then the new string, then the rest. An Index equal to Length
    ''' appends, because the copy of the empty rest returns at once.
    ''' </summary>
    Public Sub Insert(ByVal Index As Integer, ByVal NewString As String)
        Dim tmp As New TStringObject
        CopyTo(tmp, 0, Index)
        tmp.Add(NewString)
        CopyTo(tmp, Index)
        MergeInstance(tmp)
    End Sub
    Public Sub Insert(ByVal Index As Integer, ByVal NewString As TStringObject)
        Dim tmp As New TStringObject
        CopyTo(tmp, 0, Index)
        tmp.Add(NewString)
        CopyTo(tmp, Index)
        MergeInstance(tmp)
    End Sub

    ''' <summary>
    ''' Ignoring case compares the upper-case forms in the current culture.
    ''' </summary>
    Private Function CharEquals(ByVal c1 As Char, ByVal c2 As Char, ByVal IgnoreCase As Boolean) As Boolean
        If IgnoreCase Then
            Return Char.ToUpper(c1).Equals(Char.ToUpper(c2))
        Else
            Return c1.Equals(c2)
        End If
    End Function

    Friend Function GetSB(ByVal SBIndex As Integer) As System.Text.StringBuilder
        Return DirectCast(_sbList(SBIndex), System.Text.StringBuilder)
    End Function

    ''' <summary>
    ''' The caller must already have switched to builder storage. Example: with 39990 characters in
    ''' the last builder, appending 25 puts 10 there, starts a new builder and puts the other 15 in
    ''' it.
    ''' </summary>
    Private Sub AppendToStringBuilder(ByVal Value As String)
        'Nun gibt es 2 Fälle (Verhindern der Erzeugung von zu großen StringBuilder-Instanzen):
        '   a. die Länge des hinzuzufügenden Strings ist größer als die maximale Stringbuilder-String-Länge.
        '       Dann:
        '           muessen die Strings in die Enzelteile zerstückelt werden, so dass
        '           der erste Teilstring dem verbleibenden Platz entspricht und
        '           alle folgenden Teilstrings eine max. Länge haben, die kleiner
        '           als die maximale Länge eines Stringbuilders ist
        '
        'Strategie:
        '   1. wenn anzuhängender String <= maximale SB-Größe ist,
        '           anfügen
        '   2. wenn anzuhängender String > maximale SB-Größe ist(möglicherweise
        '      auch nach Stückelung)
        '           Stückwelng:
        '               a. Kopieren eines Teils in letzten SB,
        '                  der entstehende SB darf nicht größer als maximale SB-Größe sein
        '               b. verbleibender Teil soll weiterhin an Stringbuilder anhängen, wobei
        '                  auf einen zu großen SB geachtet werden muss.

        '       Hier muss einschränkend gesagt werden, dass die Stückelung nicht geschehen muss, wenn
        '       Beschränkung 2 nicht greift. Trotzdem ist in solchem Falle die Stückelung von Vorteil,
        '       da sie die Strings kleiner hält, so dass die Strings einzeln besser verwaltet werden
        '       können. D.h. wenn der Bereich des zu entfernenden Strings nicht deckungsgleich mit
        '       den StringBuilder-Strings ist, dann wird mehr Speicher als notwendig verwaltet. Nur
        '       so ist zu gewährleisten, dass  das _sbList-Array die Gesamtgröße des Strings
        '       nicht größer als die 1,5fache Stringgröße ist.

        Dim idx As Integer = 0
        Dim restlen As Integer = Value.Length
        Do While 1 = 1
            Dim sb As System.Text.StringBuilder = DirectCast(_sbList(_sbList.Count - 1), System.Text.StringBuilder)
            If sb.Length + restlen <= MaxStrinbBuilderSize Then
                sb.Append(Value, idx, restlen)
                _Length += restlen
                Exit Do
            Else
                Dim usedinsb As Integer = MaxStrinbBuilderSize - sb.Length
                sb.Append(Value, idx, usedinsb)
                _Length += usedinsb
                idx += usedinsb
                restlen -= usedinsb

                _sbList.Add(New System.Text.StringBuilder)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns to an empty plain string and removes any property binding.
    ''' </summary>
    Public Sub Clear()
        _prop = Nothing
        _str = ""
        _sbList = Nothing
        _Length = 0
    End Sub

    Default Public Property Chars(ByVal idx As Integer) As Char
        Get
            EnsurePropIsPulled()
            Dim SBIndex As Integer, IndexInSB As Integer
            GetStringBuilderIndexForCharIndex(idx, SBIndex, IndexInSB)
            Return GetChar(SBIndex, IndexInSB)
        End Get
        Set(ByVal Value As Char)
            EnsurePropIsPulled()
            ' Setting a character always moves to builder storage, because a String cannot be
            ' changed in place.
            EnsureUseStringBuilder()
            Dim SBIndex As Integer, IndexInSB As Integer
            GetStringBuilderIndexForCharIndex(idx, SBIndex, IndexInSB)
            SetChar(Value, SBIndex, IndexInSB)
        End Set
    End Property

    Private _Length As Integer = 0
    ''' <summary>
    ''' While a property is bound, the value is read again on every call, so the length follows the
    ''' property's current value.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            If _prop IsNot Nothing Then
                Return CStr(_prop.Property).Length
            Else
                Return _Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' A queued replacement; CompareTo orders entries by Start alone so that ReplaceCommit can sort
    ''' them.
    ''' </summary>
    Private Class TReplaceEntry
        Implements System.IComparable
        Public Start As Integer
        Public Length As Integer
        Public NewText As TStringObject
        Public Sub New(ByVal Start As Integer, ByVal Length As Integer, ByVal NewText As TStringObject)
            Me.Start = Start
            Me.Length = Length
            Me.NewText = NewText
        End Sub
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Return Start.CompareTo(DirectCast(obj, TReplaceEntry).Start)
        End Function
    End Class

    Public Overrides Function ToString() As String
        If _prop IsNot Nothing Then Return CStr(_prop.Property)
        If _sbList Is Nothing Then Return _str
        If _sbList.Count = 1 Then
            Return CType(_sbList(0), System.Text.StringBuilder).ToString
        Else
            ' Several builders are joined into one string, with the builder pre-sized to the total
            ' length.
            Dim tmp As New System.Text.StringBuilder(_Length)
            For Each sb As System.Text.StringBuilder In _sbList
                tmp.Append(sb.ToString)
            Next
            Return tmp.ToString
        End If
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The property is pulled first, because the enumerator reads only _str and the builders.
        EnsurePropIsPulled()
        Return New TStringCharEnumerator(Me)
    End Function

    Public Function GetWriter() As System.IO.TextWriter
        Return New TStringObjectWriter(Me)
    End Function

    Public Sub SaveToFile(ByVal File As String)
        SaveToFile(File, CVert.DefaultEncoding)
    End Sub
    Public Sub SaveToFile(ByVal File As String, ByVal Enc As System.Text.Encoding)
        ' An existing file is deleted first, so that OpenOrCreate cannot leave old bytes behind
        ' when the new text is shorter.
        If System.IO.File.Exists(File) Then System.IO.File.Delete(File)
        Dim fs As System.IO.FileStream = System.IO.File.Open(File, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
        Dim sw As New System.IO.StreamWriter(fs, Enc)
        ' The writer is flushed before the stream closes so that its buffered characters reach the
        ' file even if CopyTo fails.
        Try : CopyTo(sw) : Finally : sw.Flush() : fs.Flush() : fs.Close() : End Try
    End Sub

    ' Funktions-Wrapper aus Legacy-Gründen
    Public Shared Function LoadFromFile(ByVal File As String, Optional ByVal IgnoreIfFileNotExists As Boolean = False) As String ' As String is correct here
        Return meltalinFunctions.StringLoadFromFile(File, CVert.DefaultEncoding, IgnoreIfFileNotExists)
    End Function

    Public Shared Function LoadFromFile(ByVal File As String, ByVal Enc As System.Text.Encoding, Optional ByVal IgnoreIfFileNotExists As Boolean = False) As TStringObject
        ' An empty name or a missing file gives an empty instance when IgnoreIfFileNotExists is
        ' set, and throws otherwise.
        If File = "" OrElse Not System.IO.File.Exists(File) Then
            If IgnoreIfFileNotExists Then
                Return New TStringObject
            Else
                Throw New Exception("Datei " & File & " existiert nicht!")
            End If
        End If

        Dim fs As System.IO.FileStream = System.IO.File.Open(File, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Dim sr As New System.IO.StreamReader(CType(fs, System.IO.Stream), Enc)
        Dim t As New TStringObject()
        Try : t.Add(CType(sr, System.IO.TextReader)) : Finally : fs.Close() : End Try
        Return t
    End Function
End Class

''' <summary>
''' A TextWriter that appends everything written to it to a TStringObject through Add. The base
''' class's Write overloads for other types end in the overrides below.
''' </summary>
Public Class TStringObjectWriter
    Inherits System.IO.TextWriter
    Private _StringObject As TStringObject

    Public ReadOnly Property StringObject() As TStringObject
        Get
            Return _StringObject
        End Get
    End Property

    Public Sub New()
        _StringObject = New TStringObject
    End Sub
    Public Sub New(ByVal StringObject As TStringObject)
        _StringObject = StringObject
    End Sub

    ''' <summary>
    ''' Only reported to callers: the text is stored as characters, and no encoding is applied when
    ''' writing.
    ''' </summary>
    Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
        Get
            Return CVert.DefaultEncoding
        End Get
    End Property

    Public Overrides Sub Write(ByVal value As Char)
        _StringObject.Add(value)
    End Sub
    Public Overrides Sub Write(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
        _StringObject.Add(buffer, index, count)
    End Sub
    Public Overrides Sub Write(ByVal value As String)
        _StringObject.Add(value)
    End Sub
    Public Overrides Function ToString() As String
        Return _StringObject.ToString
    End Function
End Class

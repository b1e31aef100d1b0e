Namespace Reflect
''' <summary>
''' dient dazu, ein Objektmitglied eines Objektes als Vergleichsgröße für Sortierfunktionen zu verwenden
''' </summary>
''' <remarks>
''' Erstellungsdatum: 04.05.2007
'''   bestehende Funktion:
'''     TCompareMember.New
'''     TCompareMember.Compare          IComparer.Compare
'''   keine die Klasse betreffenden Funktionen hinzugefügt
''' keine Änderungen an bestehende Funktionen vorgenommen
''' </remarks>
Public Class TCompareMember
    Implements System.Collections.IComparer


    Private _MemberCast As System.TypeCode = TypeCode.Object
    ''' <summary>
    ''' Both compared values are passed through Convert.ChangeType to this type code before
    ''' comparing. Example: a String member holding "9" and "12" sorts "12" first with the default
    ''' Object, but 9 before 12 when set to TypeCode.Int32.
    ''' </summary>
    Public Property MemberCast() As System.TypeCode
        Get
            Return Me._MemberCast
        End Get
        Set(ByVal value As System.TypeCode)
            Me._MemberCast = value
        End Set
    End Property

    ''' <summary>
    ''' die Datenquelle für den Vergleichswert einer Teilliste (eines Objektes)
    ''' </summary>
    ''' <remarks>Tip: ergänzen sie Comparables des gewünschten Typs bei Bedarf um einen Überladen 
    ''' Equals-Operator, um Vergleiche des Typs direkt mit dem internen Wert durchzuführen - sie sparen sich das explizite casten</remarks>
    Private _Member As TMemberField
    Public ReadOnly Property Member() As TMemberField
        Get
            Return Me._Member
        End Get
    End Property

    ''' <summary>
    ''' die Werte des Indexes, mit dem die Eigenschaft Member aufgerufen wird
    ''' </summary>
    ''' <remarks></remarks>
    Private _IndexValue() As Object
    ''' <summary>
    ''' For a property this is the index and for a method the call arguments. It is Nothing for a
    ''' field or a plain property. The same values are used for both objects in Compare.
    ''' </summary>
    Public Property IndexValue() As _
        Object()
        Get
            Return Me._IndexValue
        End Get
        Set(ByVal value() As Object)
            Me._IndexValue = value
        End Set
    End Property


    ''' <summary>
    ''' Reads the member from x and from y, converts both values and returns x compared with y, so a
    ''' sort that uses this comparer is ascending. Both converted values must implement IComparable.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        'Conversion auf IComparable ist natürlich nur möglich, wenn das betreffende Objekt das Interface auch implementiert
        Dim c1 As Object = Me.Member.GetValue(x, Me.IndexValue), c2 As Object = Me.Member.GetValue(y, Me.IndexValue)
        Dim i1 As System.IComparable = CType(Convert.ChangeType(c1, Me._MemberCast), IComparable), i2 As System.IComparable = CType(Convert.ChangeType(c2, Me._MemberCast), IComparable)
        If i1 Is Nothing Then
            If i2 Is Nothing Then Return 0
            Return -1
        End If
        Return i1.CompareTo(i2)
    End Function
    ''' <summary>
    ''' The member is checked by TMemberField, so a member of an unsupported kind fails here and not
    ''' at the first comparison.
    ''' </summary>
    Public Sub New(ByVal Member As System.Reflection.MemberInfo, Optional ByVal IndexValue() As Object = Nothing)
        'Char, NullString und alle Strukturen, die nicht IComparable implementieren, sind ungültigeElementtypen
        Me._Member = New TMemberField(Member)
        Me.IndexValue = IndexValue
    End Sub
    Public Sub New(ByVal Member As TMemberField, Optional ByVal IndexValue() As Object = Nothing)
        'Char, NullString und alle Strukturen, die nicht IComparable implementieren, sind ungültigeElementtypen
        Me._Member = Member
        Me.IndexValue = IndexValue
    End Sub
    ''' <summary>
    ''' erzeugt ein neues TCompareMember.
    ''' Die gültigen Elementtypen sind alle Typen, die sowohl IComparable als auch Class implementieren.
    ''' </summary>
    ''' <param name="MemberName">die Quelle des Datums bei der Sortierung eines Teilobjektes
    ''' unterstützte Member, von denen jedoch nur ein Feld oder eine Eigenschaft sinnvoll ist</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal t As System.Type, ByVal MemberName As String, Optional ByVal IndexValue() As Object = Nothing)
        'siehe Kommentar in TMemberField.New
        Me._Member = New TMemberField(t, MemberName)
        Me.IndexValue = IndexValue
    End Sub

End Class
End Namespace

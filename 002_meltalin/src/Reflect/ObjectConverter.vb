Namespace Reflect
''' <summary>
''' enthält einen Konverter, der ein Objekt in das Format TSortedHash und zurück konvertiert.
''' Dieser Konvertierer wird bei der Benutzung der Membervariable Fields unbedingt benötigt.
''' </summary>
''' <remarks>
''' Erstellungsdatum: 23.04.2007
'''   bestehende Funktion:
''' - ObjectToHashTable
''' Änderungen
'''  bestehende Funktion:
''' - GetSortedList -> ObjectToHashTable
'''   * nutzt nun TSortedHash
'''   * verwendet der Hashtable jetzt TMemberField
'''   * rekursionen aufgehoben
''' </remarks>
Public Class ObjectConverter
    ''' <summary>
    ''' Collects the instance properties and fields, public and non-public, of the runtime type of
    ''' obj, so obj must not be Nothing. Private members declared in base classes are not returned
    ''' with these binding flags.
    ''' </summary>
    Private Shared Function GetMemberFieldList(ByVal obj As Object, Optional ByVal OnlySimpleProperties As Boolean = True) As TMemberFieldList

        Dim Feldliste As New TMemberFieldList
        For Each p As System.Reflection.PropertyInfo In obj.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            'Indizierte Properties sind nicht zulässig
            If OnlySimpleProperties Then

                ' Indexed properties need index arguments, which the parameterless GetValue cannot
                ' supply, so they are skipped here.
                If p.GetIndexParameters.Length = 0 AndAlso p.CanRead Then Feldliste.Add(New TMemberField(p))
            Else
                Feldliste.Add(New TMemberField(p))
            End If
        Next p
        For Each f As System.Reflection.FieldInfo In obj.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            Feldliste.Add(New TMemberField(f))
        Next f
        Return Feldliste
    End Function
    ''' <summary>
    ''' liefert eine Liste der Feldnamen und Feldwerte eines gegebenen Objektes
    ''' </summary>
    ''' <param name="obj">das Objekt, aus dessen Feldern eine HashTable erstellt werden soll</param>
    ''' <returns>die TSortedList mit den Objektmitgliedernamen als Schlüssel und den zugehörigen Werten als Daten</returns>
    ''' <remarks></remarks>
    Public Shared Function ObjectToHashTable(ByVal obj As Object) As TSortedList

        Dim Fields As TMemberFieldList = GetMemberFieldList(obj)
        Dim sl As New TSortedList()
        For Each m As TMemberField In Fields
            ' Every property getter runs here, and an exception from any one getter ends the whole
            ' call.
            sl.Add(m.Name, m.GetValue(obj))
        Next m
        Return sl

    End Function

End Class
End Namespace

' Hashtable whose indexer only works on keys that already exist: reading or writing a missing key
' throws an exception that names the key. New entries must go in through Add, which is not
' overridden; after Add("a", 1), setting "a" to 2 works, while setting "b" to 3 throws. The
' constructors only forward to the matching Hashtable constructors.
Imports System.Runtime.Serialization

Namespace Types

<ScriptType()>
Public Class CKeyMustExistsHashTable
    Inherits Hashtable
    Public DefaultValue As Object

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Sub New(ByVal capacity As Integer, ByVal loadFactor As Single)
        MyBase.New(capacity, loadFactor)
    End Sub

    Sub New(ByVal capacity As Integer, ByVal loadFactor As Single, ByVal HashCodeProvider As IHashCodeProvider, ByVal comparer As IComparer)
        MyBase.New(capacity, loadFactor, HashCodeProvider, comparer)
    End Sub

    Sub New(ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(HashCodeProvider, Comparer)
    End Sub

    Sub New(ByVal Capacity As Integer, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Capacity, HashCodeProvider, Comparer)
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Sub New(ByVal Dictionary As IDictionary, ByVal loadFactor As Single)
        MyBase.New(Dictionary, loadFactor)
    End Sub

    Sub New(ByVal Dictionary As IDictionary, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Dictionary, HashCodeProvider, Comparer)
    End Sub

    Sub New(ByVal Dictionary As IDictionary, ByVal loadFactor As Single, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Dictionary, loadFactor, HashCodeProvider, Comparer)
    End Sub

    Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Default Public Overrides Property Item(ByVal Key As Object) As Object
        Get
            ' Checked before reading, so a missing key throws instead of returning Nothing as
            ' Hashtable would.
            If Not MyBase.ContainsKey(Key) Then Throw New Exception("TKeyMustExistsHashTable.Item() GET: Der Schlüssel [" & CVert.ObjToStr(Key, False) & "] wurde nicht gefunden")
            Return MyBase.Item(Key)
        End Get
        Set(ByVal value As Object)
            ' The setter also refuses missing keys, so the indexer can change entries but never
            ' add them.
            If Not MyBase.ContainsKey(Key) Then Throw New Exception("TKeyMustExistsHashTable.Item() SET: Der Schlüssel [" & CVert.ObjToStr(Key, False) & "] wurde nicht gefunden")
            MyBase.Item(Key) = value
        End Set
    End Property

End Class


End Namespace

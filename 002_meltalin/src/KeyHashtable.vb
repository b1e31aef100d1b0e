''' <summary>
''' Two Hashtable variants that change only how the indexer treats keys that are not present.
''' TDefaultValueHashTable answers a read of an absent key with its DefaultValue instead of Nothing,
''' while writes still add or replace entries. TKeyMustExistsHashTable throws when an absent key is
''' read or written, so new entries can only enter through the inherited Add or the copying
''' constructors. Each constructor forwards its remaining arguments to the matching Hashtable
''' constructor.
''' </summary>
Public Class TDefaultValueHashTable
    Inherits Hashtable

    ''' <summary>
    ''' Returned for reads of absent keys but never stored in the table, so Count and ContainsKey do
    ''' not see it. It is public and can be replaced after construction.
    ''' </summary>
    Public DefaultValue As Object
    Sub New(DefaultValue As Object)
        MyBase.New()
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, capacity As Integer)
        MyBase.New(capacity)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, capacity As Integer, loadFactor As Single)
        MyBase.New(capacity, loadFactor)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, capacity As Integer, loadFactor As Single, HashCodeProvider As System.Collections.IHashCodeProvider, comparer As System.Collections.IComparer)
        MyBase.New(capacity, loadFactor, HashCodeProvider, comparer)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, Capacity As Integer, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Capacity, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, Dictionary As System.Collections.IDictionary)
        MyBase.New(Dictionary)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, Dictionary As System.Collections.IDictionary, loadFactor As Single)
        MyBase.New(Dictionary, loadFactor)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, Dictionary As System.Collections.IDictionary, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Dictionary, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub
    Sub New(DefaultValue As Object, Dictionary As System.Collections.IDictionary, loadFactor As Single, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Dictionary, loadFactor, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub
    ''' <summary>
    ''' DefaultValue comes from the argument, not from the serialized info, so whoever restores a
    ''' table must supply it again.
    ''' </summary>
    Sub New(DefaultValue As Object, info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Me.DefaultValue = DefaultValue
    End Sub


    Public Overrides Property Item(Key As Object) As Object
        Get
            Dim v As Object = MyBase.Item(Key)
            ' A Nothing from the base can mean a missing key or a key stored with Nothing.
            ' ContainsKey tells the two apart, so a key explicitly mapped to Nothing still reads
            ' as Nothing rather than DefaultValue.
            If v Is Nothing Then
                If Me.ContainsKey(Key) = False Then Return Me.DefaultValue
            End If
            Return v
        End Get
        Set(value As Object)
            ' Writes keep Hashtable behaviour: an absent key is added and an existing key has its
            ' value replaced.
            MyBase.Item(Key) = value
        End Set
    End Property
End Class


Public Class TKeyMustExistsHashTable
    Inherits Hashtable
    Public DefaultValue As Object
    Sub New()
        MyBase.New()
    End Sub
    Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Sub New(capacity As Integer, loadFactor As Single)
        MyBase.New(capacity, loadFactor)
    End Sub
    Sub New(capacity As Integer, loadFactor As Single, HashCodeProvider As System.Collections.IHashCodeProvider, comparer As System.Collections.IComparer)
        MyBase.New(capacity, loadFactor, HashCodeProvider, comparer)
    End Sub
    Sub New(HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(HashCodeProvider, Comparer)
    End Sub
    Sub New(Capacity As Integer, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Capacity, HashCodeProvider, Comparer)
    End Sub
    Sub New(Dictionary As System.Collections.IDictionary)
        MyBase.New(Dictionary)
    End Sub
    Sub New(Dictionary As System.Collections.IDictionary, loadFactor As Single)
        MyBase.New(Dictionary, loadFactor)
    End Sub
    Sub New(Dictionary As System.Collections.IDictionary, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Dictionary, HashCodeProvider, Comparer)
    End Sub
    Sub New(Dictionary As System.Collections.IDictionary, loadFactor As Single, HashCodeProvider As System.Collections.IHashCodeProvider, Comparer As System.Collections.IComparer)
        MyBase.New(Dictionary, loadFactor, HashCodeProvider, Comparer)
    End Sub
    Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub


    Public Overrides Property Item(Key As Object) As Object
        Get
            ' The key is rendered with CVert.ObjToStr for the message. A plain Exception is
            ' thrown, so callers that catch by type must catch Exception itself.
            If MyBase.ContainsKey(Key) = False Then Throw New Exception("TKeyMustExistsHashTable.Item() GET: Der Schlüssel [" & meltalin.CVert.ObjToStr(Key, False) & "] wurde nicht gefunden")
            Return MyBase.Item(Key)

        End Get
        Set(value As Object)
            ' Unlike a normal Hashtable, assigning through the indexer never adds an entry. Call
            ' Add first; after that the indexer can replace the value.
            If MyBase.ContainsKey(Key) = False Then Throw New Exception("TKeyMustExistsHashTable.Item() SET: Der Schlüssel [" & meltalin.CVert.ObjToStr(Key, False) & "] wurde nicht gefunden")
            MyBase.Item(Key) = value
        End Set
    End Property
End Class

' Hashtable whose indexer returns a fixed default object for a key that was never added, instead
' of Nothing. Every constructor forwards its other arguments to the matching Hashtable constructor
' and then stores the default, so the default never comes from the dictionary or serialization
' data passed in.
Imports System.Runtime.Serialization

Namespace Types


<ScriptType()>
Public Class CDefaultValueHashTable
    Inherits Hashtable

    ''' <summary>
    ''' Returned as the same object for every missing key, not a copy; changing it changes what all
    ''' later misses return.
    ''' </summary>
    Public DefaultValue As Object


    Sub New(ByVal DefaultValue As Object)
        MyBase.New()
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal capacity As Integer)
        MyBase.New(capacity)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal capacity As Integer, ByVal loadFactor As Single)
        MyBase.New(capacity, loadFactor)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal capacity As Integer, ByVal loadFactor As Single, ByVal HashCodeProvider As IHashCodeProvider, ByVal comparer As IComparer)
        MyBase.New(capacity, loadFactor, HashCodeProvider, comparer)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal Capacity As Integer, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Capacity, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal Dictionary As IDictionary, ByVal loadFactor As Single)
        MyBase.New(Dictionary, loadFactor)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal Dictionary As IDictionary, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Dictionary, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub

    Sub New(ByVal DefaultValue As Object, ByVal Dictionary As IDictionary, ByVal loadFactor As Single, ByVal HashCodeProvider As IHashCodeProvider, ByVal Comparer As IComparer)
        MyBase.New(Dictionary, loadFactor, HashCodeProvider, Comparer)
        Me.DefaultValue = DefaultValue
    End Sub

    ''' <summary>
    ''' The default is taken from this argument, not read from the serialization info.
    ''' </summary>
    Sub New(ByVal DefaultValue As Object, ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Me.DefaultValue = DefaultValue
    End Sub

    Default Public Overrides Property Item(ByVal key As Object) As Object
        Get
            ' The base indexer gives Nothing both for a missing key and for a key stored with the
            ' value Nothing.
            Dim v = MyBase.Item(key)
            If v Is Nothing Then
                ' ContainsKey tells these apart: a key explicitly set to Nothing still returns
                ' Nothing, and only an absent key returns DefaultValue. Reading does not add the
                ' key.
                If Not ContainsKey(key) Then v = DefaultValue
            End If
            Return v
        End Get
        Set(ByVal value As Object)
            ' Writes go straight to Hashtable, so setting a new key adds it.
            MyBase.Item(key) = value
        End Set
    End Property

End Class
End Namespace

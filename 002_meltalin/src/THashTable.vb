' Wraps a TDictionaryBase store with String keys and Object values, so callers add, read, remove
' and test keys by string while the values stay uncast. The KeyMustExists constructor picks the
' inner store right after the base is built with Nothing. It uses a TKeyMustExistsHashTable when
' the flag is true and a plain Hashtable otherwise.
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' Key, Value auch noch später kastbar
''' </summary>
Public Class THashTable
    Inherits TDictionaryBase

    Public Sub New()
        MyBase.New(New Hashtable)
    End Sub

    Public Sub New(KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists Then
            SetInnerList(New TKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Public Sub New(Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub
    
    
    Overridable Sub Add(Key As String, Value As Object)
        BaseAdd(Key, Value)
    End Sub

    Default Overridable Shadows Property Item(Key As String) As Object
        Get
            Item = MyBase.Item(Key)
        End Get
        Set(value As Object)
            MyBase.Item(Key) = value
        End Set
    End Property

    Overridable Shadows Sub Remove(Key As String)
        BaseRemove(Key)
    End Sub

    Overridable Shadows Function ContainsKey(Key As String) As Boolean
        ContainsKey = BaseContainsKey(Key)
    End Function

End Class

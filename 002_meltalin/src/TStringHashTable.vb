' Maps String keys to String values on a TDictionaryBase store. The typed members call protected
' Base hooks, which this class overrides so each key and each added or assigned value passes
' through CStr. The KeyMustExists constructor picks the inner store before use. FromString and the
' ToString overloads parse and format through CVert, with ';' and '=' as defaults.
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' Key, Value auch noch später kastbar
''' </summary>
Public Class TStringHashTable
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
    
    
    Overridable Sub Add(Key As String, Value As String)
        BaseAdd(Key, Value)
    End Sub

    Default Overridable Shadows Property Item(Key As String) As String
        Get
            ' BaseItem converts the key with CStr before lookup, and the result is converted again
            ' here, so callers always receive a String.
            Return CStr(BaseItem(Key))
        End Get
        Set(value As String)
            BaseItem(Key) = value
        End Set
    End Property

    Overridable Shadows Sub Remove(Key As String)
        BaseRemove(Key)
    End Sub

    Overridable Shadows Function ContainsKey(Key As String) As Boolean
        ContainsKey = BaseContainsKey(Key)
    End Function

#Region "Serialisieren"
    Overrides Function ToString() As String
        ToString = Me.ToString(";", "=")
    End Function

    Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String) As String
        ToString = Me.ToString(SeperatorBetweenKeyItems, "=")
    End Function

    Overridable Overloads Function ToString(SeperatorBetweenKeyItems As String, SeperatorBetweenKeyAndItem As String) As String
        ToString = CVert.DictionaryToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    Shared Function FromString(ByRef Expression As String, Optional SeperatorBetweenKeyItems As String = ";", Optional SeperatorBetweenKeyAndItem As String = "=") As TStringHashTable
        ' The table is created empty and then filled by CVert, so the result holds only what
        ' Expression yields.
        FromString = New TStringHashTable
        CVert.DictionaryFromString(FromString, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

#End Region


    Protected Overrides Sub BaseAdd(key As Object, value As Object)
        ' Converting here means a key given as the number 5 and as the string "5" reach the same
        ' entry, and every stored value is a String.
        MyBase.BaseAdd(CStr(key), CStr(value))
    End Sub

    Protected Overrides Function BaseContainsKey(Key As Object) As Boolean
        Return MyBase.BaseContainsKey(CStr(Key))
    End Function

    Protected Overrides Property BaseItem(key As Object) As Object
        Get
            Return MyBase.Item(CStr(key))
        End Get
        Set(Value As Object)
            MyBase.Item(CStr(key)) = CStr(Value)
        End Set
    End Property

    Protected Overrides Sub BaseRemove(key As Object)
        MyBase.BaseRemove(CStr(key))
    End Sub


End Class

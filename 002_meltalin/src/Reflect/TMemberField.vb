' Wraps one reflected field, property or method, so that callers can read or write it through a
' single interface without checking the member kind themselves. Every constructor goes through
' _New, which rejects any other member kind, so Member is always one of those three. GetValue and
' SetValue then dispatch on MemberType and cast Member with asField, asProperty or asMethod.
Namespace Reflect
Public Class TMemberField
    Private Member As System.Reflection.MemberInfo 'Property/Field/Method


    Public ReadOnly Property DeclaringType() As System.Type
        Get
            Return Me.Member.DeclaringType
        End Get
    End Property

    Public Function GetCustomAttributes(ByVal attributeType As System.Type, ByVal inherit As Boolean) As Object()
        Return Me.Member.GetCustomAttributes(attributeType, inherit)
    End Function



    Public Function GetCustomAttributes(ByVal inherit As Boolean) As Object()
        Return Me.Member.GetCustomAttributes(inherit)
    End Function



    Public Function IsDefined(ByVal attributeType As System.Type, ByVal inherit As Boolean) As Boolean
        Return Me.Member.IsDefined(attributeType, inherit)
    End Function



    Public ReadOnly Property MemberType() As System.Reflection.MemberTypes
        Get
            Return Me.Member.MemberType
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.Member.Name
        End Get
    End Property

    Public ReadOnly Property ReflectedType() As System.Type
        Get
            Return Me.Member.ReflectedType
        End Get
    End Property

    ''' <summary>
    ''' The kind is checked before Member is assigned, so a rejected member makes the constructor
    ''' throw; for example, a constructor or event MemberInfo raises the "wird nicht unterstützt"
    ''' exception.
    ''' </summary>
    Private Sub _New(ByVal Member As System.Reflection.MemberInfo)
        Select Case Member.MemberType
            Case Reflection.MemberTypes.Field, Reflection.MemberTypes.Property, Reflection.MemberTypes.Method

            Case Else
                Throw New Exception("TMemberField.New(): " & Member.MemberType.ToString & " wird nicht unterstützt")
        End Select
        Me.Member = Member
    End Sub

    Public Sub New(ByVal Member As System.Reflection.MemberInfo)
        _New(Member)
    End Sub

    ''' <summary>
    ''' Type.GetMember(name) returns every public member with that name, so an overloaded method
    ''' yields several matches and is refused by the second check.
    ''' </summary>
    Public Sub New(ByVal t As System.Type, ByVal MemberName As String)
        'Bitte nicht verwenden, wenn es sich bei dem Membernamen um eine Methode handelt und sie mehrere gleichnamige Überladungen besitzt
        Dim m() As System.Reflection.MemberInfo = t.GetMember(MemberName)
        If m.Length = 0 Then Throw New Exception("TMemberField.New(): Member " & MemberName & " wurde nicht gefunden")
        If m.Length <> 1 Then Throw New Exception("TMemberField.New(): Member " & MemberName & " ist nicht eindeutig. Bitte verwenden sie nicht diesen Constructor zum instanzieren dieses Objektes")
        Me._New(m(0))
    End Sub

    ''' <summary>
    ''' These casts throw InvalidCastException when Member is of another kind; GetValue and SetValue
    ''' only call the cast that matches MemberType.
    ''' </summary>
    Public ReadOnly Property asProperty() As System.Reflection.PropertyInfo
        Get
            Return CType(Me.Member, System.Reflection.PropertyInfo)
        End Get
    End Property

    Public ReadOnly Property asField() As System.Reflection.FieldInfo
        Get
            Return CType(Me.Member, System.Reflection.FieldInfo)
        End Get
    End Property

    Public ReadOnly Property asMethod() As System.Reflection.MethodInfo
        Get
            Return CType(Me.Member, System.Reflection.MethodInfo)
        End Get
    End Property

    Public Function GetValue(ByVal obj As Object) As Object
        Return Me.GetValue(obj, Nothing)
    End Function
    ''' <summary>
    ''' Index means something different for each kind: it is ignored for fields, it holds the
    ''' indexer arguments for properties (Nothing for a plain property), and it holds the call
    ''' arguments for methods, whose return value becomes the result. The final Return Nothing is
    ''' reached only if MemberType is none of the three, which _New prevents.
    ''' </summary>
    Public Function GetValue(ByVal obj As Object, ByVal Index() As Object) As Object
        Select Case Me.Member.MemberType
            Case Reflection.MemberTypes.Field
                Return Me.asField.GetValue(obj)
            Case Reflection.MemberTypes.Property
                Return Me.asProperty.GetValue(obj, Index)
            Case Reflection.MemberTypes.Method
                Return Me.asMethod.Invoke(obj, Index)
        End Select
        Return Nothing
    End Function

    Public Sub SetValue(ByVal obj As Object, ByVal Value As Object)
        Me.SetValue(obj, Value, Nothing)
    End Sub
    ''' <summary>
    ''' The dispatch matches GetValue, except that methods throw because no value can be assigned to
    ''' them.
    ''' </summary>
    Public Sub SetValue(ByVal obj As Object, ByVal Value As Object, ByVal Index() As Object)
        Select Case Me.Member.MemberType
            Case Reflection.MemberTypes.Field
                Me.asField.SetValue(obj, Value)
            Case Reflection.MemberTypes.Property
                Me.asProperty.SetValue(obj, Value, Index)
            Case Reflection.MemberTypes.Method
                Throw New Exception("TMemberField.SetValue(): Einer Methode kann kein Wert zugewiesen werden")
        End Select
    End Sub

End Class
End Namespace

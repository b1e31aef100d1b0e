''' <summary>
''' A list of strings; Text joins the lines, FromString splits a text into lines.
''' </summary>
<Serializable()> _
Public Class TStringList
    Inherits TCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Collection As ICollection)
        MyBase.New(Collection)
    End Sub

    Public Overridable Function Add(ByVal Value As String) As Integer
        Return BaseAdd(Value)
    End Function

    Default Public Overridable Property Item(ByVal Index As Integer) As String
        Get
            Return CStr(MyBase.Item(Index))
        End Get
        Set(ByVal Value As String)
            MyBase.Item(Index) = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As String)
        BaseInsert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As String)
        BaseRemove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As String) As Boolean
        Return BaseContains(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As String) As Integer
        Return InnerList.IndexOf(Value)
    End Function

    ''' <summary>
    ''' Removes every occurrence of Value.
    ''' </summary>
    Public Overridable Sub DeleteItemsWhere(ByVal Value As String)
        BaseDeleteItemsWhere(Value)
    End Sub

    Public Overridable Overloads Function ToArray() As String()
        Return CType(InnerList.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' The lines joined by Seperator, vbCrLf by default.
    ''' </summary>
    Public Overridable ReadOnly Property Text(Optional ByVal Seperator As String = vbCrLf) As String
        Get
            Return String.Join(Seperator, ToArray())
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Overridable Overloads Function ToString(ByVal Seperator As String) As String
        Return Text(Seperator)
    End Function

    ''' <summary>
    ''' Replaces the content by the parts of Expression between the separators; with the default
    ''' separator vbCrLf, lone CR or LF line ends split as well.
    ''' </summary>
    Public Overridable Sub FromString(ByVal Expression As String, Optional ByVal Seperator As String = vbCrLf)
        Clear()
        If Expression Is Nothing OrElse Expression = "" Then Exit Sub
        If Seperator = vbCrLf Then
            InnerList.AddRange(Expression.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None))
        Else
            InnerList.AddRange(Split(Expression, Seperator))
        End If
    End Sub

    ''' <summary>
    ''' Writes the lines, each ending with vbCrLf; Overwrite False appends to an existing file.
    ''' </summary>
    Public Overridable Sub SaveToFile(ByVal FileName As String, ByVal Overwrite As Boolean)
        Dim sb As New System.Text.StringBuilder
        For Each s As String In InnerList
            sb.Append(s).Append(vbCrLf)
        Next
        If Overwrite Then
            IO.File.WriteAllText(FileName, sb.ToString, CVert.DefaultEncoding)
        Else
            IO.File.AppendAllText(FileName, sb.ToString, CVert.DefaultEncoding)
        End If
    End Sub

    Public Overridable Sub LoadFromFile(ByVal FileName As String)
        Dim s As String = IO.File.ReadAllText(FileName, CVert.DefaultEncoding)
        If s.EndsWith(vbLf) Then s = s.Substring(0, s.Length - If(s.EndsWith(vbCrLf), 2, 1))
        FromString(s)
    End Sub
End Class

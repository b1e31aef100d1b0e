Partial Public Class TDataNode

#Region " -------------------------------------------- tagging   -------------------------------------------- "

    ''' <summary>
    ''' for assigning any additional objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Tag As Object

#End Region

#Region " -------------------------------------------- structure -------------------------------------------- "

    Public ReadOnly Property ParentList As TDataNodeList
        Get
            Return _ParentList
        End Get
    End Property

    Public ReadOnly Property Parent As TDataNode
        Get
            If ParentList Is Nothing Then
                Return Nothing
            Else
                Return ParentList._Parent
            End If
        End Get
    End Property

    ''' <summary>
    ''' löst this aus seinem antecessor und mapied auch seine key aus dem dictionary des parents
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Detach()
        If HasParent Then
            ' Removal goes by Key, so it relies on the node being stored in the parent's list
            ' under its current key.
            Parent.Items.Remove(Key)
        End If
    End Sub

    ''' <summary>
    ''' changes the current key to newKey
    ''' </summary>
    ''' <param name="NewKey"></param>
    ''' <remarks></remarks>
    Public Sub Rename(NewKey As String)
        If HasParent Then
            ' With a parent, the list does the rename, so the key it indexes the node under stays
            ' equal to _Key.
            ParentList.Rename(_Key, NewKey)
        Else
            CheckKey(NewKey)
            _Key = NewKey
        End If
    End Sub

    ''' <summary>
    ''' keys can only consist of characters + digits + "_"
    ''' </summary>
    ''' <param name="Key">the key to be checked for validity</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckKey(Key As String, Optional ShowException As Boolean = True) As Boolean
        Dim erg As Boolean

        ' check key for validity
        Dim character As Char
        Dim endPosition = Key.Length - 1
        Dim valid = True

        If Key = "" Then
            valid = False

        Else
            For i As Integer = 0 To endPosition
                character = Key.Chars(i)
                ' Char.IsLetterOrDigit accepts any Unicode letter, so "Größe_1" passes, while
                ' "a.b" or "a-b" fails; a dot can therefore never appear inside a key and clash
                ' with the GetPath delimiter.
                If Not (Char.IsLetterOrDigit(character) OrElse (character = "_")) Then
                    valid = False
                    Exit For
                End If
            Next
        End If

        ' With ShowException left at its default an invalid key throws; pass False to test a key
        ' without an exception.
        If ShowException Then
            If Not valid Then Throw New Exception("Der Key '" & Key & "' ist ungültig")
        Else
            erg = valid
        End If

        Return erg
    End Function

#End Region

#Region " -------------------------------------------- attribute   -------------------------------------------- "

    ''' <summary>
    ''' the current value-attribute
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property Value As String

    ''' <summary>
    ''' returns an integer of the current Value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asInteger() As Integer
        Get
            Return CInt(_Value)
        End Get

        Set(value As Integer)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' returns a boolean-value of the current Value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asBoolean() As Boolean
        Get
            ' Val reads only a leading number and gives 0 for empty or non-numeric text, so such
            ' values read as the result of IntToBool(0).
            Return CVert.IntToBool(Val(_Value))
        End Get

        Set(value As Boolean)
            _Value = CVert.BoolToInt(value)
        End Set
    End Property

    ''' <summary>
    ''' returns a Val(value) - method result, allows Double and comma as input (12,8 is handled properly)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asDouble() As Double
        Get
            If _Value = "" Then
                Return 0
            Else
                ' Empty text yields 0 here, while asInteger throws on it, because CInt("") fails.
                Return Double.Parse(Replace(_Value, ",", "."), Globalization.CultureInfo.InvariantCulture)
            End If
        End Get

        Set(value As Double)
            ' The Double is converted with the current culture and any comma is swapped for a dot,
            ' so the stored text always uses "." as the decimal separator, e.g. 12.8 is stored as
            ' "12.8".
            _Value = Replace(value, ",", ".")
        End Set
    End Property

    ''' <summary>
    ''' returns a double of the current Value interpreted to be a OLE-datetime
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asDate() As Date
        Get
            ' An empty value reads as OLE date 0, which is 30 Dec 1899 at midnight.
            Return Date.FromOADate(asDouble)
        End Get

        Set(value As Date)
            asDouble = value.ToOADate()
        End Set
    End Property

    ''' <summary>
    ''' returns a Array of the byte-values of the Value-attribute
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asBinary() As Byte()
        Get
            Return CVert.FromAlphaNumeric(_Value)
        End Get

        Set(value As Byte())
            _Value = CVert.ToAlphaNumeric(value)
        End Set
    End Property

    ''' <summary>
    ''' returns a string of the current Value - useful for strings with no comma
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property asString As String
        Get
            Return _Value
        End Get

        Set(value As String)
            _Value = value
        End Set
    End Property

    Public ReadOnly Property VarType As meltalin.db.ESQLVarType

    Friend _Key As String
    ''' <summary>
    ''' key att
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

#End Region

#Region " -------------------------------------------- comments -------------------------------------------- "

    Public Property CommentTop As String

    Public Property CommentRight As String

#End Region

#Region " -------------------------------------------- sub-Nodes -------------------------------------------- "

    ''' <summary>
    ''' this method will automatically create its own TDataNodeList-instance, when not now existing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Items As TDataNodeList
        Get
            If _Items Is Nothing Then
                _Items = CreateNodeListInstance()
                ' Setting the owner is what lets the children's Parent property find this node.
                _Items._Parent = Me
            End If

            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' for derived node-lists
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function CreateNodeListInstance() As TDataNodeList
        Return New TDataNodeList
    End Function

    Default Public ReadOnly Property Item(Key As String) As TDataNode
        Get
            If HasChildren Then
                Return Items.Item(Key)
            Else
                ' A childless node throws here instead of passing the lookup to an empty list.
                Throw New Exception("TDataNode.Item(" & Key & "): Dieses Item hat keine Unter-Nodes")
            End If
        End Get
    End Property

    Public ReadOnly Property HasAttribute() As Boolean
        Get
            Return _Value <> ""
        End Get
    End Property

    Public ReadOnly Property HasChildren() As Boolean
        Get
            ' Items creates its list on first access, so this check allocates an empty list on
            ' every childless node.
            If Items Is Nothing Then
                Return False
            Else
                Return (Not Items.IsEmpty)
            End If
        End Get
    End Property

    Public ReadOnly Property HasParent() As Boolean
        Get
            Return Parent IsNot Nothing
        End Get
    End Property

#End Region

#Region " -------------------------------------------- path -------------------------------------------- "


    ''' <summary>
    ''' returns a path on the current node, starting with the "." delimiter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPath() As String
        Return GetPath(".")
    End Function

    ''' <summary>
    ''' returns a path on the current node
    ''' </summary>
    ''' <param name="Delimiter">the separator string between the node-keys, like "." of "_"</param>
    ''' <returns>the current path</returns>
    ''' <remarks></remarks>
    Public Function GetPath(Delimiter As String) As String
        ' Keys are collected from this node up to the root and then reversed, so for root "cfg",
        ' child "db" and grandchild "port" the result is "cfg.db.port": the root key comes first
        ' and there is no leading delimiter.
        Dim keyArray As New ArrayList
        Dim current = Me

        keyArray.Add(current.Key)
        While current.HasParent
            current = current.Parent
            keyArray.Add(current.Key)
        End While

        keyArray.Reverse()
        Dim path = DirectCast(keyArray.ToArray(GetType(String)), String())
        Return Join(path, Delimiter)
    End Function

#End Region

#Region " -------------------------------------------- creation -------------------------------------------- "

    ''' <summary>
    ''' Hauptkonstruktor, erstellt eine Item-Instanz, dieKey, Value und VarType kennt
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <param name="VarType"></param>
    ''' <remarks></remarks>
    Public Sub New(Key As String, Value As Object, VarType As meltalin.db.ESQLVarType)
        ' The key is stored without CheckKey; only Rename on a node without a parent validates
        ' here.
        _Key = Key
        _Value = Value
        Select Case VarType 'umlaut-bug: if bool, convert
            Case meltalin.db.ESQLVarType.vtBoolean
                ' This overwrites the raw text from the line above, so boolean values are stored
                ' as BoolToInt output, not as "True"/"False".
                asBoolean = Value
        End Select
        _VarType = VarType
    End Sub

#End Region

End Class

''' <summary>
''' ArrayList that raises OnCollectionChanged after Add, Insert and a changed Item. AddRange raises
''' it only for a non-empty collection, RemoveAt and Clear only when Count actually changed.
''' </summary>
Public Class TArray
    Inherits ArrayList


    ''' <summary>
    ''' Fired, when the Collection was Changed
    ''' </summary>
    Public Event OnCollectionChanged()



    Private _XMLDoc As System.Xml.XmlDocument
    ''' <summary>
    ''' Returns a XML document
    ''' </summary>
    Public Property XMLDoc As System.Xml.XmlDocument
        Get
            ' The document is created on first read. Setting XMLDoc to Nothing makes the next read
            ' start a fresh empty document.
            If _XMLDoc Is Nothing Then
                _XMLDoc = New Xml.XmlDocument
            End If
            Return _XMLDoc
        End Get
        Set(value As System.Xml.XmlDocument)
            _XMLDoc = value
        End Set
    End Property


    ''' <summary>
    ''' Adds an object to the end of the TArray
    ''' </summary>
    Public Overrides Function Add(Value As Object) As Integer
        Dim result = MyBase.Add(Value)
        RaiseEvent OnCollectionChanged()
        Return result
    End Function

    ''' <summary>
    ''' Adds the elements of an <see cref="System.Collections.ICollection"/> to the end of the <see cref="meltalin.TArray"/>.
    ''' </summary>
    ''' <param name="Collection">The Collection whose elements should be added to the end of the <see cref="meltalin.TArray"/>.
    ''' The Collection itself cannot be null, but it can contain null elements.</param>
    Public Overrides Sub AddRange(Collection As System.Collections.ICollection)
        MyBase.AddRange(Collection)
        ' Checked after the base call so that adding an empty collection stays silent.
        If Collection.Count <> 0 Then
            RaiseEvent OnCollectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Determines whether an element is in the <see cref="meltalin.TArray"/>.
    ''' </summary>
    Public Overrides Function Contains(Item As Object) As Boolean
        Return MyBase.Contains(Item)
    End Function

    ''' <summary>
    ''' Inserts an element into the <see cref="meltalin.TArray"/> at the specified index
    ''' </summary>
    Public Overrides Sub Insert(Index As Integer, Value As Object)
        MyBase.Insert(Index, Value)
        RaiseEvent OnCollectionChanged()
    End Sub

    ''' <summary>
    ''' Items of the TArray
    ''' </summary>
    Public Overrides Property Item(Index As Integer) As Object
        Get
            Return MyBase.Item(Index)
        End Get
        Set(value As Object)
            ' The old value is read before overwriting so that assigning a value equal by
            ' Object.Equals raises no event.
            Dim aktVal As Object = MyBase.Item(Index)
            MyBase.Item(Index) = value
            If Not Object.Equals(aktVal, value) Then
                RaiseEvent OnCollectionChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Searches for the specified Object and Returns the Zero Based Index of the First Occurance within the TArray.
    ''' </summary>
    Public Overrides Function IndexOf(Value As Object) As Integer
        Return MyBase.IndexOf(Value)
    End Function

    ''' <summary>
    ''' Searches for the Item and returns the Item Index
    ''' </summary>
    Public Overloads Overrides Function LastIndexOf(Value As Object) As Integer
        Return MyBase.LastIndexOf(Value)
    End Function

    ''' <summary>
    ''' deletes the First appearence of a value in a collection
    ''' </summary>
    ''' <param name="Obj">the Object to remove</param>
    Public Overrides Sub Remove(Obj As Object)
        MyBase.Remove(Obj)
        'Won't raise the Event because RemoveAt will do this.
    End Sub

    ''' <summary>
    ''' Removes the element at the specified index of the <see cref="meltalin.TArray"/>.
    ''' </summary>
    Public Overrides Sub RemoveAt(Index As Integer)
        ' Count is compared before and after so the event fires only when an element was really
        ' removed.
        Dim oldCount As Integer = Count
        MyBase.RemoveAt(Index)
        If Not (oldCount = Me.Count) Then
            RaiseEvent OnCollectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="meltalin.TArray"/> class that is empty and has the default initial capacity.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="meltalin.TArray"/> class that contains element copied the specified collection and has the same initial capacity as the number of elements copied.
    ''' </summary>
    ''' <param name="Collection">The Collection whose elements are copied to the new Array</param>
    Public Sub New(Collection As System.Collections.ICollection)
        MyBase.New(Collection)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="meltalin.TArray"/> class that is empty and has the specified initial capacity.
    ''' </summary>
    ''' <param name="Capacity">The initial capacity of the Array</param>
    Public Sub New(Capacity As Integer)
        MyBase.New(Capacity)
    End Sub

    ''' <summary>
    ''' Returns the Collection as a XML string
    ''' </summary>
    Public Overridable Function getXMLString() As String
        ' The document is rebuilt first, then the XML declaration is prepended by hand to its
        ' InnerXml.
        getXMLDocument()
        Dim xml As String = "<?xml version=""1.0""?>"
        xml &= XMLDoc.InnerXml
        Return xml
    End Function

    ''' <summary>
    ''' Builds the XML document of the Collection
    ''' </summary>
    Public Overridable Function getXMLDocument() As System.Xml.XmlDocument
        ' Each call clears and refills the cached XMLDoc. Each element needs a CStr conversion and a type,
        ' e.g. Integer 5 gives value "5" and type "int32".
        XMLDoc.RemoveAll()
        Dim root As System.Xml.XmlElement = XMLDoc.CreateElement("tree")
        XMLDoc.AppendChild(root)
        For i As Integer = 0 To Count - 1
            Dim node As System.Xml.XmlElement = XMLDoc.CreateElement("tree")
            meltalinFunctions.addXMLNodeAttribute("value", CStr(Me.Item(i)), node)
            meltalinFunctions.addXMLNodeAttribute("type", If(Me.Item(i) Is Nothing, "", Me.Item(i).GetType().Name.ToString().ToLower()), node)
            root.AppendChild(node)
        Next
        Return XMLDoc
    End Function

    ''' <summary>
    ''' Adds all given values to the end of the TArray
    ''' </summary>
    Public Sub AddValues(ParamArray Values() As Object)
        ' The values go in as one array, so at most one event is raised, and none when no values
        ' are passed.
        AddRange(Values)
    End Sub

    ''' <summary>
    ''' Deletes every appearence of a value in the collection
    ''' </summary>
    Public Overridable Sub DeleteItemsWhere(Value As Object)
        ' Each pass removes only the first match, so n occurrences take n + 1 passes. The loop
        ' ends once Count stops changing.
        Do While True
            Dim oldCount As Integer = Count
            MyBase.Remove(Value)
            If oldCount = Count Then Return
        Loop
    End Sub

    ''' <summary>
    ''' Returns True, if the TArray has no elements
    ''' </summary>
    Public Overridable Function isEmpty() As Boolean
        If Count = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts how often a value appears in the TArray
    ''' </summary>
    Public Function ValueCount(Value As Object) As Integer
        Dim n As Integer
        For i As Integer = 0 To Count - 1
            ' The element's own Equals decides, so a boxed Integer 1 does not count a Long 1.
            If Object.Equals(Me.Item(i), Value) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Moves an element from one index to another
    ''' </summary>
    Public Overridable Sub Move(IndexFrom As Integer, IndexTo As Integer)
        ' IndexTo counts positions after the removal. For [a, b, c], Move(0, 2) gives [b, c] and
        ' then [b, c, a]. RemoveAt and Insert raise their own events, so three fire when the
        ' indices differ.
        Dim obj As Object = Me.Item(IndexFrom)
        RemoveAt(IndexFrom)
        Insert(IndexTo, obj)
        If IndexFrom <> IndexTo Then
            RaiseEvent OnCollectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns True, if the Index lies within the TArray
    ''' </summary>
    Public Function CheckIndex(Index As Integer) As Boolean
        ' An empty TArray returns False for every index.
        If Index >= 0 AndAlso Index <= Count - 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds the values of a field of every row of the table
    ''' </summary>
    Public Sub Load(Table As meltalin.db.TDataTable, FieldName As String)
        ' Add is called per row, so each row raises its own event.
        For Each row As DataRow In Table.Rows
            Add(row(FieldName))
        Next
    End Sub

    ''' <summary>
    ''' Adds the values of a field of every record of the query
    ''' </summary>
    Public Sub Load(Query As meltalin.db.TQuery, FieldName As String)
        ' Reads until Query.Next returns False, raising one event per record.
        While Query.Next()
            Add(Query.Item(FieldName))
        End While
    End Sub

    ''' <summary>
    ''' Removes all elements from the TArray
    ''' </summary>
    Public Overrides Sub Clear()
        ' Clearing an empty TArray raises no event.
        Dim oldCount As Integer = Count
        MyBase.Clear()
        If oldCount <> Count Then
            RaiseEvent OnCollectionChanged()
        End If
    End Sub
End Class

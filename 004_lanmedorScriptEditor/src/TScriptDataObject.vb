Imports System.Text
Imports meltalin

''' <summary>
''' A script is online when ScriptID is not -1, local when it only has a LocalPath, and temp when it
''' has neither; these three cases never overlap.
''' </summary>
<Serializable()> Public Class TScriptDataObject
    Public Property Name As String = ""
    Public Property Source As String
        Get
            ' On first read the text is loaded lazily from FullFileName; writing the field
            ' directly leaves SourceModified untouched.
            If _Source Is Nothing Then _Source = StringLoadFromFile(Me.FullFileName, False)

            Return _Source
        End Get
        Set(ByVal value As String)
            ' Any assignment, even of identical text, sets the flag; Save then compares with the
            ' file on disk before writing.
            Me.SourceModified = True
            _Source = value
        End Set
    End Property
    Private _Source As String
    Public SourceModified As Boolean = False
    Public Property ScriptID As Int32 = -1
    Public Property OpenIndex As Integer = -1

    Public Property LocalPath As String = ""
    Public Sub SetNameFromFileName()
        Name = System.IO.Path.GetFileNameWithoutExtension(LocalPath)
    End Sub

    Public ReadOnly Property IsOpend As Boolean
        Get
            Return OpenIndex <> -1
        End Get
    End Property

    Public ReadOnly Property IsTemp As Boolean
        Get
            Return ScriptID = -1 AndAlso LocalPath = ""
        End Get
    End Property

    Public ReadOnly Property IsOnline As Boolean
        Get
            Return ScriptID <> -1
        End Get
    End Property

    Public ReadOnly Property IsLocal As Boolean
        Get
            Return ScriptID = -1 AndAlso LocalPath <> ""
        End Get
    End Property

    ''' <summary>
    ''' Online scripts get a name built from ID and script name without characters that are invalid
    ''' in file names: ID 12 with name "a/b:c" gives "12 - abc.ls". Local scripts keep their own
    ''' file name.
    ''' </summary>
    Public Function GetFileName() As String
        If IsOnline Then
            Dim InvalidFileNameChars As String = "/\:*?""<>|"
            Dim b As New StringBuilder
            For i As Integer = 0 To Name.Length - 1
                Dim c As Char = Name(i)
                If InvalidFileNameChars.IndexOf(c) = -1 Then
                    b.Append(c)
                End If
            Next
            Return ScriptID & " - " & b.ToString & ".ls"
        Else
            Return System.IO.Path.GetFileName(LocalPath)
        End If
    End Function

    Public ReadOnly Property FilePath As String
        Get
            If IsOnline Then
                ' Online scripts are cached per server in a folder named after the lower-cased
                ' ServerAcronym, so Config must be loaded before this is read.
                Return "cache\scripts\" & Config.ServerAcronym.ToLower & "\"
            ElseIf IsLocal Then
                Return System.IO.Path.GetDirectoryName(LocalPath) & System.IO.Path.DirectorySeparatorChar
            Else
                ' A temp script has no folder, and its file name is empty as well, so FullFileName
                ' is empty.
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property FullFileName As String
        Get
            Return Me.FilePath & GetFileName()
        End Get
    End Property

    Public Sub Load()
        If System.IO.File.Exists(Me.FullFileName) Then
            Me.Source = StringLoadFromFile(Me.FullFileName, False)

        Else
            ' When the file is missing, Save creates it from the current Source, provided the
            ' script is not temp and was modified.
            Me.Save()
        End If
    End Sub
    Public Sub Save()
        If Not Me.IsTemp AndAlso Me.SourceModified Then

            ' Skips the write if the file already holds exactly this text.
            If System.IO.File.Exists(Me.FullFileName) AndAlso
                StringLoadFromFile(Me.FullFileName, False) = Me.Source Then Return

            If Not System.IO.Directory.Exists(Me.FilePath) Then System.IO.Directory.CreateDirectory(Me.FilePath)
            ' An empty Source creates no new file but does overwrite an existing one.
            If Me.Source <> "" OrElse System.IO.File.Exists(Me.FullFileName) Then StringSaveToFile(Me.FullFileName, Me.Source)
        End If
    End Sub
End Class
<Serializable()> Public Class TScriptDataObjectList
    Inherits List(Of TScriptDataObject)

    Public Function ItemByID(ByVal ID As Integer) As TScriptDataObject
        For Each itm As TScriptDataObject In Me
            If itm.ScriptID = ID Then Return itm
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the own file of each matching non-temp script, then writes an index with keys numbered
    ''' from 0. FilePath holds the full file name, which Load reads back into LocalPath.
    ''' </summary>
    Public Sub Save(ByVal Online As Boolean)
        Dim ScriptTable As New TDataNodeList
        Dim ScriptID As Integer = 0
        For Each itm As TScriptDataObject In Me
            If itm.IsOnline = Online AndAlso Not itm.IsTemp Then
                itm.Save()
                Dim ScriptNode As TDataNode = ScriptTable.Add(ScriptID)
                ScriptNode.Items.Add("ScriptID", itm.ScriptID)
                ScriptNode.Items.Add("Name", itm.Name)
                ScriptNode.Items.Add("OpenIndex", itm.OpenIndex)
                ScriptNode.Items.Add("FilePath", itm.FullFileName)
                ScriptID += 1
            End If
        Next
        If Online Then
            StringSaveToFileSecure("cache\scripts\" & Config.ServerAcronym.ToLower & "\Scritps.dnl", ScriptTable.ToString(True))
        Else
            StringSaveToFileSecure("cache\LocalScritps.dnl", ScriptTable.ToString(True))
        End If

    End Sub

    ''' <summary>
    ''' Does not clear the list: an entry is added only when its file exists and no equivalent item
    ''' is in the list yet, so repeated loads add no duplicates.
    ''' </summary>
    Public Sub Load(ByVal Online As String)
        Dim filename As String
        If Online Then
            filename = "cache\scripts\" & Config.ServerAcronym.ToLower & "\Scritps.dnl"
        Else
            filename = "cache\LocalScritps.dnl"
        End If
        If Not System.IO.File.Exists(filename) Then Return
        Dim ScriptTable As TDataNodeList = TDataNodeList.FromFile(filename)
        For Each ScriptNode As TDataNode In ScriptTable.Values
            Dim itm As New TScriptDataObject
            itm.ScriptID = ScriptNode("ScriptID").Value
            itm.Name = ScriptNode("Name").Value
            itm.OpenIndex = ScriptNode("OpenIndex").Value
            itm.LocalPath = ScriptNode("FilePath").Value
            If System.IO.File.Exists(itm.FullFileName) AndAlso FindItem(itm) Is Nothing Then Add(itm)
        Next
    End Sub

    ''' <summary>
    ''' For an equivalent item that is a different object, name and source are copied into the
    ''' existing item, which marks it as modified; the same object is left as is.
    ''' </summary>
    Public Function TryAdd(ByVal itm As TScriptDataObject)
        Dim existitm As TScriptDataObject = FindItem(itm)
        If existitm Is Nothing Then
            Me.Add(itm)
        Else
            If existitm IsNot itm Then
                existitm.Name = itm.Name
                existitm.Source = itm.Source
            End If
        End If
    End Function

    ''' <summary>
    ''' The kind of the listed item decides the match: online items by ScriptID, local ones by full
    ''' file name, temp ones by name. The first match is returned.
    ''' </summary>
    Public Function FindItem(ByVal itm As TScriptDataObject)
        For Each oitm As TScriptDataObject In Me
            If oitm.IsOnline AndAlso oitm.ScriptID = itm.ScriptID Then Return oitm
            If oitm.IsLocal AndAlso oitm.FullFileName = itm.FullFileName Then Return oitm
            If oitm.IsTemp AndAlso oitm.Name = itm.Name Then Return oitm
        Next
        Return Nothing
    End Function
End Class

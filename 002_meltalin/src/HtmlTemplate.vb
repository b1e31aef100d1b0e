' Parses an HTML template string into a tree of named blocks marked by <!-- BEGIN name --> and
' <!-- END name --> comments, and resolves {const:path} placeholders when the template is
' rendered. The constructor passes a DocumentRoot block to the base class and then calls
' LoadBlocks. LoadBlocks first strips an optional <const>...</const> section into the local
' constant list, then walks the BEGIN/END tags to fill each block's inner and outer HTML. ToString
' renders through the base class and afterwards replaces constants, looking each one up in the
' local list before the global one.
Imports System.Text.RegularExpressions

Public Class THtmlTemplate
    Inherits TTemplateLine

    ''' <summary>
    ''' Findet alle BEGIN o. END Tags 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared BlockFinder As Regex = New Regex("<!--\s+BEGIN\s+[ÄäÖöÜüß._a-zA-Z0-9]*\s+-->|<!--\s+END\s+[ÄäÖöÜüß._a-zA-Z0-9]*\s+-->")
    ''' <summary>
    ''' Findet alle Konstanten 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared ConstFinder As Regex = New Regex("{const:[ÄäÖöÜüß._a-zA-Z0-9]*}", RegexOptions.RightToLeft)
    ''' <summary>
    ''' Findet alle Variablen mit Standardkonstante 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared VarDefaultConstFinder As Regex = New Regex("{[ÄäÖöÜüß._a-zA-Z0-9]*=[ÄäÖöÜüß._a-zA-Z0-9]*}", RegexOptions.RightToLeft)
    ''' <summary>
    ''' The lazy .*? stops a match at the first "'}", so several defaults on a line stay apart.
    ''' </summary>
    Friend Shared VarDefaultValueFinder As Regex = New Regex("{[ÄäÖöÜüß._a-zA-Z0-9]*='.*?'}", RegexOptions.RightToLeft)
    ''' <summary>
    ''' Greedy .* with Singleline spans from the first &lt;const&gt; to the last &lt;/const&gt;,
    ''' line breaks included, so a template yields at most one constant section.
    ''' </summary>
    Friend Shared ConstTagFinder As Regex = New Regex("<const>.*</const>", RegexOptions.Singleline)

    ''' <summary>
    ''' Looks up a dotted path such as a.b in the constants from the template's &lt;const&gt;
    ''' section first, then in the global constants, so local values shadow global ones; returns
    ''' Nothing if neither list exists or neither holds the path.
    ''' </summary>
    Friend Function GetConstant(ByVal Path As String) As String
        If Not _LocalConstants Is Nothing Then
            Dim Node As TDataNode = _LocalConstants.FindNode(Path, ".", False)
            If Not Node Is Nothing Then
                Return Node.Value
            End If
        End If
        If Not _GlobalConstants Is Nothing Then
            Dim Node As TDataNode = _GlobalConstants.FindNode(Path, ".", False)
            If Not Node Is Nothing Then
                Return Node.Value
            End If
        End If
        Return Nothing
    End Function

    Friend Sub LoadBlocks(ByVal TemplateString As String)
        If TemplateString = "" Then Return
        Dim Match As Match
        Dim ConstString As String
        Match = ConstTagFinder.Match(TemplateString)
        If Match.Success Then
            ' Index is zero-based and Mid one-based: Index+1 is the '<', and skipping the 7
            ' characters of <const> gives Index+8; Length-15 drops both tags (7+8). E.g. a match
            ' at index 10 of length 30 yields 15 characters starting at Mid position 18.
            ConstString = Mid(TemplateString, Match.Index + 8, Match.Length - 15)
            ' The constant section is removed before block parsing, so every block character
            ' position below refers to the template without it.
            TemplateString = Replace(TemplateString, Match.Value, "")
            _LocalConstants = TDataNodeList.FromString(ConstString)
        End If

        Dim mc As MatchCollection
        Dim MatchString As String
        Dim BlockName As String

        Dim Block As THtmlTemplateBlock = Me.Block, TargetBlock As THtmlTemplateBlock
        ' The root starts as the whole template, and only END tags set a block's HTML, which never
        ' happens for the root, so its inner and outer HTML stay the full text.
        Block._OuterHtml = TemplateString
        Block._InnerHtml = TemplateString

        mc = BlockFinder.Matches(TemplateString)

        For Each Match In mc

            MatchString = Match.Value

            If InStr(MatchString, "BEGIN") Then
                BlockName = GetBlockName(MatchString, True)
                ' A repeated BEGIN with the same name under the same parent reuses the existing
                ' block instead of adding a second one; its HTML is then overwritten by the later
                ' occurrence.
                If Block.Blocks.ContainsKey(BlockName) Then
                    TargetBlock = Block.Blocks(BlockName)
                Else
                    TargetBlock = New THtmlTemplateBlock(BlockName, Block)
                    Block.Blocks.Add(TargetBlock)
                End If

                ' The BEGIN tag's position is stored on the parent, not on the new block, and the
                ' matching END reads it through Block.Parent; each BEGIN under the same parent
                ' overwrites it, so it always describes the most recent child's BEGIN tag.
                Block.EndCharIndex = Match.Index + Match.Value.Length
                Block.StartCharIndex = Match.Index

                Block = TargetBlock

            Else
                ' An END while the root is current has no open block to close; the name in an END
                ' tag is used only for this message, and any END closes the current block.
                If Block.Parent Is Nothing Then
                    Throw New Exception("begin of block " & GetBlockName(MatchString, False) & " not found")
                End If

                ' Example: for A<!-- BEGIN x -->B<!-- END x -->C the BEGIN tag starts at index 1
                ' with length 16 (EndCharIndex 17) and END starts at 18, so InnerHtml = Mid(s, 18,
                ' 1) = B and OuterHtml = Mid(s, 2, 17 + 14), covering both tags.
                Block._InnerHtml = Mid(TemplateString, Block.Parent.EndCharIndex + 1, Match.Index - Block.Parent.EndCharIndex)
                Block._OuterHtml = Mid(TemplateString, Block.Parent.StartCharIndex + 1, Match.Index - Block.Parent.StartCharIndex + Match.Value.Length)

                Block = Block.Parent

            End If
        Next
    End Sub

    Public Property ShowEmptyBlocks() As Boolean = False

    ''' <summary>
    ''' Reads the whole file through StringLoadFromFile and parses it exactly like the string
    ''' constructor.
    ''' </summary>
    Public Shared Function CreateFromFile(ByVal Filename As String) As THtmlTemplate
        Return New THtmlTemplate(meltalinFunctions.StringLoadFromFile(Filename, False))
    End Function

    Public Sub New(ByVal TemplateString As String)
        MyBase.New(New THtmlTemplateBlock("DocumentRoot", Nothing), Nothing, Nothing)
        _RootLine = Me
        LoadBlocks(TemplateString)
    End Sub

    ''' <summary>
    ''' Removes exactly '&lt;!-- BEGIN ' (or END) and ' --&gt;' with single spaces; BlockFinder
    ''' accepts any whitespace, so other spacing stays in the name, e.g. &lt;!-- BEGIN  row --&gt;
    ''' gives ' row'.
    ''' </summary>
    Private Function GetBlockName(ByVal Expression As String, ByVal IsBegin As Boolean) As String
        Dim Keyword As String
        If IsBegin Then
            Keyword = "BEGIN"
        Else
            Keyword = "END"
        End If
        Dim RetVal As String = Expression
        RetVal = RetVal.Replace("<!-- " & Keyword & " ", "")
        RetVal = RetVal.Replace(" -->", "")
        Return RetVal
    End Function

    ''' <summary>
    ''' Replaces any previously loaded global constants with those parsed from the file; they are
    ''' consulted only when a path is not found locally.
    ''' </summary>
    Public Sub LoadGlobalConstants(ByVal FileName As String)
        _GlobalConstants = TDataNodeList.FromString(meltalinFunctions.StringLoadFromFile(FileName, False))
    End Sub

    Public Property GlobalConstants() As TDataNodeList

    Public Property LocalConstants() As TDataNodeList

    ''' <summary>
    ''' Each {const:path} tag is replaced everywhere in the text by one String.Replace call, so
    ''' later matches of the same tag find nothing left. SHORTDATE, SHORTTIME, LONGDATE and LONGTIME
    ''' give the current time in the current culture; other paths go to GetConstant, and unknown
    ''' ones stay in the output unchanged.
    ''' </summary>
    Private Function ReplaceConst(ByVal Text As String) As String
        Dim ConstValue As String
        If Text = "" Then Return ""
        For Each Match As Match In ConstFinder.Matches(Text)
            Dim Path As String
            Path = Replace(Match.Value, "{const:", "")
            Path = Replace(Path, "}", "")
            Select Case Path
                Case "SHORTDATE"
                    Text = Text.Replace(Match.Value, Now.ToShortDateString)
                Case "SHORTTIME"
                    Text = Text.Replace(Match.Value, Now.ToShortTimeString)
                Case "LONGDATE"
                    Text = Text.Replace(Match.Value, Now.ToLongDateString)
                Case "LONGTIME"
                    Text = Text.Replace(Match.Value, Now.ToLongTimeString)

                Case Else
                    ConstValue = GetConstant(Path)
                    If Not ConstValue Is Nothing Then
                        Text = Text.Replace(Match.Value, ConstValue)
                    End If
            End Select
        Next
        Return Text
    End Function

    ''' <summary>
    ''' Constants are resolved after the base class has produced the text, so any {const:...} in the
    ''' rendered output is replaced, whatever produced it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ReplaceConst(MyBase.ToString())
    End Function

End Class

''' <summary>
''' One named section of the template. StartCharIndex and EndCharIndex are set while its children
''' are parsed and hold the position of the latest child's BEGIN tag.
''' </summary>
Public Class THtmlTemplateBlock

    Friend StartCharIndex As Integer
    Friend EndCharIndex As Integer

    Public ReadOnly Property Name() As String

    Friend _InnerHtml As String

    Public ReadOnly Property InnerHtml() As String
        Get
            Return _InnerHtml
        End Get
    End Property

    Friend _OuterHtml As String

    Public ReadOnly Property OuterHtml() As String
        Get
            Return _OuterHtml
        End Get
    End Property

    Public ReadOnly Property Parent() As THtmlTemplateBlock

    Public ReadOnly Property Blocks() As THtmlTemplateBlockList

    ''' <summary>
    ''' Parent is Nothing only for the root; LoadBlocks relies on that to detect an END without an
    ''' open block.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Parent As THtmlTemplateBlock)
        _Blocks = New THtmlTemplateBlockList
        _Name = Name
        _Parent = Parent
    End Sub

End Class

' Represents one filled-in instance of an HTML template block: it holds variable values and, for
' each sub-block name, a list of child instances created through NewLine. ToString renders
' recursively, replacing each sub-block's markup with its children's output. It then fills in
' variables and the two kinds of defaulted placeholders found by the root template's patterns.
' SetBlock and SetFile change the root template's markup, not this line's.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

Public Class TTemplateLine
    Protected _RootLine As THtmlTemplate
    Public ReadOnly Property RootLine As THtmlTemplate
        Get
            Return _RootLine
        End Get
    End Property


    Private _Vars As New Specialized.StringDictionary
    Public ReadOnly Property Vars As Specialized.StringDictionary
        Get
            Return _Vars
        End Get
    End Property
#Region "SetVar"
    Public Sub [Set](Key As String, Value As String)
        SetVar(Key, Value)
    End Sub
    Public Sub [Set](dict As IDictionary)
        SetVar(dict)
    End Sub
    Public Sub SetVar(Key As String, Value As String)
        ' StringDictionary compares keys without regard to case, and this line overwrites an
        ' existing value, whereas SetVar with a dictionary uses Add and throws on a key that is
        ' already present.
        _Vars(Key) = Value
    End Sub
    Public Sub SetVar(dict As IDictionary)
        For Each tmp As DictionaryEntry In dict
            _Vars.Add(CStr(tmp.Key), CStr(tmp.Value))
        Next
    End Sub
    Public Sub SetFile(Key As String, Filename As String)
        SetBlock(Key, meltalinFunctions.StringLoadFromFile(Filename, False))
    End Sub
#End Region

    Public Sub SetBlock(Key As String, Expression As String)
        ' Replaces {Key} case-sensitively in the root block's outer markup and hands the result to
        ' RootLine.LoadBlocks.
        RootLine.LoadBlocks(Replace(RootLine.Block._OuterHtml, "{" & Key & "}", Expression, , , vbBinaryCompare))
    End Sub


    Private _Block As THtmlTemplateBlock
    Public ReadOnly Property Block As THtmlTemplateBlock
        Get
            Return _Block
        End Get
    End Property

    Private _Lines As New TTemplateLineListHash(Me)
    Public ReadOnly Property Lines As TTemplateLineListHash
        Get
            Return _Lines
        End Get
    End Property

    Private _ParentLine As TTemplateLine
    Public ReadOnly Property ParentLine As TTemplateLine
        Get
            Return _ParentLine
        End Get
    End Property

    Public Function NewLine(BlockName As String) As TTemplateLine
        Return NewLine(_Block.Blocks(BlockName))
    End Function
    Public Function NewLine(Block As THtmlTemplateBlock) As TTemplateLine
        Dim tmp As New TTemplateLine(Block, Me, _RootLine)
        ' The child is filed under its block's name, which is the key ToString looks up when it
        ' renders.
        Lines(Block.Name).Add(tmp)
        Return tmp
    End Function

    Sub New(Block As THtmlTemplateBlock, ParentLine As TTemplateLine, RootLine As THtmlTemplate)
        _ParentLine = ParentLine
        _Block = Block
        _RootLine = RootLine
    End Sub

    Public Overrides Function ToString() As String
        Dim Key As String

        Dim _Html = Block.InnerHtml

        For Each Key In Block.Blocks.Keys
            Dim tmp_sb_1 As New System.Text.StringBuilder
            If Lines.ContainsKey(Key) = True Then
                Dim tmp_Liste = Lines(Key)
                For Each currLine As TTemplateLine In tmp_Liste
                    Dim tmp = currLine.ToString
                    tmp_sb_1.Append(tmp)
                Next
                ' Children are rendered before this line's variables are applied, so any
                ' placeholders they leave open are filled from this line's Vars below.
                _Html = _Html.Replace(Block.Blocks(Key).OuterHtml, tmp_sb_1.ToString)
            Else
                ' A sub-block with no children keeps its template markup when ShowEmptyBlocks is
                ' on and is removed otherwise; a failed replace is thrown again carrying only the
                ' block name.
                If RootLine.ShowEmptyBlocks = False Then
                    Try
                        _Html = _Html.Replace(Block.Blocks(Key).OuterHtml, "")
                    Catch : Throw New Exception(Block.Blocks(Key).Name)
                    End Try
                End If
            End If
        Next

        For Each Key In Vars.Keys
            ' StringDictionary returns its keys in lower case, so only lower-case placeholders
            ' match here.
            _Html = _Html.Replace("{" & Key & "}", Vars(Key))
        Next

        If _Html <> "" Then
            For Each tmp_Match As Match In THtmlTemplate.VarDefaultConstFinder.Matches(_Html)
                Dim InsertPos = InStr(tmp_Match.Value, "=")
                ' For a match such as {a=B}, InsertPos is 3, the name is "a" and the constant name
                ' is "B"; if GetConstant returns Nothing, the match stays in place.
                Dim tmp_Variable = Mid(tmp_Match.Value, InsertPos + 1, tmp_Match.Value.Length - InsertPos - 1)
                Dim tmp_VariableName = Mid(tmp_Match.Value, 2, InsertPos - 2)

                Dim result As String
                If Vars.ContainsKey(tmp_VariableName) = True Then
                    result = Vars.Item(tmp_VariableName)
                Else
                    result = RootLine.GetConstant(tmp_Variable)
                End If
                If result IsNot Nothing Then _Html = _Html.Replace(tmp_Match.Value, result)
            Next
        End If

        If _Html <> "" Then
            For Each tmp_Match As Match In THtmlTemplate.VarDefaultValueFinder.Matches(_Html)
                Dim InsertPos = InStr(tmp_Match.Value, "'")
                ' For {a='x'}, the quote is at position 4, the name is "a" and the default is "x",
                ' taken by dropping the closing quote and the last character; unlike constants,
                ' these matches are always replaced.
                Dim tmp_VariableName = Mid(tmp_Match.Value, 2, InsertPos - 3)
                Dim result As String
                If Vars.ContainsKey(tmp_VariableName) = True Then
                    result = Vars.Item(tmp_VariableName)
                Else
                    result = Mid(tmp_Match.Value, InsertPos + 1, tmp_Match.Value.Length - InsertPos - 2)
                End If
                _Html = _Html.Replace(tmp_Match.Value, result)
            Next
        End If

        Return _Html
    End Function

End Class

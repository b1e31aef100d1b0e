' One script editor tab: an AvalonEdit TextEditor inside a TabItem, bound to a TScriptDataObject
' and its script client. Editing sets NeedCorrection. When the caret then leaves that line,
' CorrectLines records the line's text as a TCorrectLineItem and signals the background compiler.
' The compiler later calls UpdateLine with the formatted text, which is applied only if the item
' is still pending and the line is unchanged. CorrectingEnabled is turned off while the completion
' window is open and while a corrected line is written. Typing "." compiles the source and lists
' the members of the variable last looked up.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.IO.Compression

Imports ICSharpCode.AvalonEdit
Imports ICSharpCode.AvalonEdit.Highlighting
Imports ICSharpCode.AvalonEdit.Highlighting.Xshd

Imports ICSharpCode.AvalonEdit.CodeCompletion
Imports ICSharpCode.AvalonEdit.Document
Imports ICSharpCode.AvalonEdit.Editing
Imports ICSharpCode.AvalonEdit.Utils
Imports System.Windows
Imports System.Windows.Media

Imports meltalin
Imports meltalin.scripting
Imports meltalin.scripting.Args
Imports meltalin.scripting.Expressions

Imports lanmedor.ScriptClient

Public Class TScriptTab

    ''' <summary>
    ''' Line is a zero-based document line; OldText is its content when correction was requested,
    ''' used to spot edits made since.
    ''' </summary>
    Public Class TCorrectLineItem
        Public Line As Integer
        Public OldText As String
    End Class

    Public Tab As TabItem
    Public Editor As TextEditor
    Public Client As TScriptClient
    Public completionWindow As CompletionWindow

    ''' <summary>
    ''' Caret position from the previous event, compared with the new one to tell when the caret has
    ''' left a line.
    ''' </summary>
    Private StoredCarentLocation As TextLocation
    Public LineChangeItems As List(Of TCorrectLineItem)
    Public CorrectingEnabled As Boolean
    Public NeedCorrection As Boolean

    Public Sub New(Script As TScriptDataObject)
        ScriptObject = Script
        LineChangeItems = New List(Of TCorrectLineItem)
        Editor = New TextEditor
        ' The highlighting definition is XSHD text stored as a string resource and parsed from
        ' memory.
        Using reader As New System.Xml.XmlTextReader(New System.IO.StringReader(My.Resources.highlighting))
            Editor.SyntaxHighlighting = HighlightingLoader.Load(reader, HighlightingManager.Instance)
        End Using
        Tab = New TabItem
        Tab.Content = Editor
        Tab.Tag = Me
        ' Loading the source happens before the Changed handler is attached, so the initial text
        ' does not set NeedCorrection.
        UpdateTab()
        Client = New TScriptClient(Auth)
        Client.OnOutputAvailable = AddressOf GlobalModule.MainForm.OnOutPutAvailable
        StoredCarentLocation = Editor.TextArea.Caret.Location
        AddHandler Editor.TextArea.Caret.PositionChanged, AddressOf OnCaretPositionChanged
        AddHandler Editor.Document.Changed, AddressOf OnDocumentChanged
        AddHandler Editor.TextArea.TextEntered, AddressOf OnTextEntered
        AddHandler Editor.TextArea.TextCopied, AddressOf OnTextCopied
        CorrectingEnabled = True
    End Sub

    Public Sub OnCaretPositionChanged(sender As Object, e As EventArgs)
        Dim CurLocation As TextLocation = Editor.TextArea.Caret.Location
        If StoredCarentLocation.Line <> CurLocation.Line Then
            If CorrectingEnabled AndAlso NeedCorrection Then
                CorrectLines(StoredCarentLocation.Line - 1, 1)
                NeedCorrection = False
            End If
        End If
        StoredCarentLocation = CurLocation
    End Sub

    ''' <summary>
    ''' Linear search returning the first match; CorrectLines removes any existing item before
    ''' adding, so it keeps one item per line.
    ''' </summary>
    Public Function FindCorrectLineItem(Line As Integer) As TCorrectLineItem
        For Each itm As TCorrectLineItem In LineChangeItems
            If itm.Line = Line Then Return itm
        Next
        Return Nothing
    End Function

    Public Sub AddCorrectLineItem(itm As TCorrectLineItem)
        LineChangeItems.Add(itm)
    End Sub

    Public Sub CorrectLines(StartLine As Integer, Lines As Integer)
        If Not CorrectingEnabled Then Return
        ' With Lines = 0 the loop does nothing, but the background compiler is still signalled
        ' below.
        For L As Integer = StartLine To StartLine + Lines - 1
            ' Skips lines that no longer exist, for example when the line was deleted before the
            ' request.
            If Not (L >= 0 AndAlso L <= Document.Lines.Count - 1) Then Continue For
            Dim itm As TCorrectLineItem = FindCorrectLineItem(L)
            If itm IsNot Nothing Then
                ' Replacing the item means a result still in flight for the older item fails the
                ' identity check in UpdateLine and is dropped.
                LineChangeItems.Remove(itm)
            End If
            itm = New TCorrectLineItem()
            Dim l1 As DocumentLine = Document.Lines(L)
            itm.Line = L
            itm.OldText = Document.Text.Substring(l1.Offset, l1.Length)
            AddCorrectLineItem(itm)
        Next
        GlobalModule.MainForm.BackgroundCompiler.CorrectLines()
    End Sub

    Public Sub UpdateLine(itm As TCorrectLineItem, NewText As String)
        ' Reference equality confirms this exact request is still the pending one for the line,
        ' not a newer one.
        If FindCorrectLineItem(itm.Line) Is itm Then
            Dim l1 As DocumentLine = Document.Lines(itm.Line)
            Dim OldText As String = Document.Text.Substring(l1.Offset, l1.Length)
            Editor.Document.BeginUpdate()
            Dim WasCorrectingEnabled As Boolean = CorrectingEnabled
            ' Turned off so caret moves caused by the replacement do not start another correction;
            ' the previous value comes back in Finally.
            CorrectingEnabled = False
            Try
                ' If the user changed the line after the request, the formatted text would
                ' overwrite their edit, so it is skipped.
                If OldText = itm.OldText Then
                    UpdateLine(itm.Line, NewText)
                End If
            Finally
                CorrectingEnabled = WasCorrectingEnabled
                Editor.Document.EndUpdate()
            End Try
        End If
        ' The item is removed whether or not the line was replaced.
        LineChangeItems.Remove(itm)
    End Sub

    Private Sub OnTextCopied(sender As Object, e As TextEventArgs)
    End Sub

    Private Sub OnDocumentChanged(sender As Object, e As DocumentChangeEventArgs)
        NeedCorrection = True
    End Sub

    Private Sub OnTextEntered(sender As Object, e As TextCompositionEventArgs)
        If (e.Text = ".") Then
            ' Open code completion after the user has pressed dot:
            completionWindow = New CompletionWindow(Editor.TextArea)
            Dim data As IList(Of ICompletionData) = completionWindow.CompletionList.CompletionData
            Dim s As New TScript

            s.SetOutput(New TBackgroundCompiler.TDummyScriptOutput())
            ' The whole current text is compiled, and the completion list comes from
            ' s.Compiler.LastLookup after compiling.
            s.Source = Source

            s.Compile()

            If TypeOf s.Compiler.LastLookup Is TCodeExpressionVar Then
                Dim v As TCodeExpressionVar = CType(s.Compiler.LastLookup, TCodeExpressionVar)
                Dim dic As New Hashtable

                Dim list As TScriptObjectMemberList = v.Type.GetMembers()
                ' Sorting fixes the list order; the Hashtable keeps only the first member of each
                ' name, so overloads appear once.
                list.SortByName()

                For Each m As TScriptObjectMember In list
                    If (dic.Contains(m.Name) OrElse m.Name = ".ctor" OrElse m.Name = "GetHashCode" OrElse m.Name = "GetType") Then
                        Continue For
                    End If

                    dic.Add(m.Name, m)

                    data.Add(New MyCompletionData(m.Name))
                Next m
            End If
            AddHandler completionWindow.Closed, New EventHandler(AddressOf CompletionWindowClosed)
            ' Correction stays off while the window is open; CompletionWindowClosed turns it back
            ' on.
            CorrectingEnabled = False
            completionWindow.Show()

        End If
    End Sub

    Public Sub CompletionWindowClosed(sender As Object, e As EventArgs)
        completionWindow = Nothing
        CorrectingEnabled = True
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return ScriptObject.Name
        End Get
    End Property

    Public Property ScriptObject() As TScriptDataObject
    Public ReadOnly Property TabTitle() As String
        Get
            Return Name
        End Get
    End Property

    Public Property Source() As String
        Get
            Return Editor.Text
        End Get
        Set(value As String)
            Editor.Text = value
        End Set
    End Property


    ''' <summary>
    ''' Replaces only the line's content, not its delimiter, then puts the caret back at its earlier
    ''' line and column.
    ''' </summary>
    Public Sub UpdateLine(Line As Integer, text As String)
        Dim CurrentCaretLocation As TextLocation = Editor.TextArea.Caret.Location
        Dim l As DocumentLine = Document.Lines(Line)
        Document.Replace(l.Offset, l.Length, text)
        Editor.TextArea.Caret.Location = CurrentCaretLocation

    End Sub

    Public ReadOnly Property Document() As TextDocument
        Get
            Return Editor.Document
        End Get
    End Property


    ''' <summary>
    ''' Copies editor text into the data object; UpdateTab goes the other way and also refreshes the
    ''' header.
    ''' </summary>
    Public Sub UpdateDataObject()
        ScriptObject.Source = Source

    End Sub

    Public Sub UpdateTab()
        Source = ScriptObject.Source
        Tab.Header = Name
    End Sub

    Public ReadOnly Property LineCount() As Integer
        Get
            Return Editor.Document.Lines.Count
        End Get
    End Property

    Public Property CurrentLine() As Integer
        Get
            ' Exposed as zero-based to match Document.Lines indexes and TCorrectLineItem.Line.
            Return Editor.TextArea.Caret.Line - 1
        End Get
        Set(value As Integer)
            Editor.TextArea.Caret.Line = Min(value, LineCount) + 1
            Editor.ScrollToLine(Editor.TextArea.Caret.Line)
        End Set
    End Property

    Public Class MyCompletionData
        Implements ICompletionData
        Private m_Text As String

        Public Sub New(text As String)
            Me.m_Text = text
        End Sub

        Public ReadOnly Property Image() As System.Windows.Media.ImageSource Implements ICompletionData.Image
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Text() As String Implements ICompletionData.Text
            Get
                Return m_Text
            End Get
        End Property

        ' Use this property if you want to show a fancy UIElement in the list.
        Public ReadOnly Property Content() As Object Implements ICompletionData.Content
            Get
                Return Text
            End Get
        End Property

        Public ReadOnly Property Description() As Object Implements ICompletionData.Description
            Get
                Return "Description for " & Text
            End Get
        End Property

        Public Sub Complete(textArea As Editing.TextArea, completionSegment As ISegment, insertionRequestEventArgs As EventArgs) Implements ICompletionData.Complete
            ' Replaces the segment the completion window tracks with the chosen member name.
            textArea.Document.Replace(completionSegment, Text)
        End Sub

        Public ReadOnly Property Priority() As Double Implements ICompletionData.Priority
            Get
                Return 0.0
            End Get
        End Property
    End Class
End Class

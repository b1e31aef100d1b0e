' A single shared output window that appends colored text runs to one paragraph of a rich text
' box. Current creates it on first use, and closing it only hides it, so Current keeps returning
' the same instance and its text.
Imports System.Windows
Imports System.Windows.Media
Imports System.ComponentModel

Class OutputWindow

  Public Tab As TScriptTab
  Shared _Current As OutputWindow
  Public Shared ReadOnly Property Current As OutputWindow
    Get
      If _Current Is Nothing Then
        _Current = New OutputWindow()
      End If
      Return _Current
    End Get
  End Property

  Public CurrentParagraph As Documents.Paragraph

  Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    LoadWindowPosition(Me)

    Clear()

  End Sub

  Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

  End Sub
  Public Sub Clear()
    With rtbOut
      Dim doc As Documents.FlowDocument = .Document
      doc.Blocks.Clear()
      ' With a page width of 1500, long lines wrap only past that width instead of at the
      ' control's edge.
      doc.PageWidth = 1500
      ' Write appends to CurrentParagraph, so Clear must run before any Write; the constructor
      ' does this.
      CurrentParagraph = New Documents.Paragraph
      doc.Blocks.Add(CurrentParagraph)
    End With
  End Sub

  Public Sub WriteLine(Text As String)
    Write(Text & vbNewLine)
  End Sub

  Public Sub WriteLine(Text As String, Color As Color, Bold As Boolean)
    Write(Text & vbNewLine, Color, Bold)
  End Sub
  Public Sub Write(Text As String)
    ' Plain writes use this default light grey, not bold.
    Write(Text, GetColor("#C7C4BB"), False)
  End Sub
  Public Sub Write(Text As String, Color As Color, Bold As Boolean)
    With rtbOut
      Dim doc As Documents.FlowDocument = .Document
      Dim r As New Documents.Run(Text)
      r.Foreground = New SolidColorBrush(Color)
      If Bold Then r.FontWeight = FontWeights.Bold
      ' All text goes into the one paragraph; new lines come only from the vbNewLine that
      ' WriteLine adds to the run text.
      CurrentParagraph.Inlines.Add(r)
      rtbOut.ScrollToEnd()
    End With
  End Sub

  Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    SaveWindowPosition(Me)
    ' Cancelling the close and hiding keeps the instance that Current hands out.
    e.Cancel = True
    Hide()
  End Sub

End Class

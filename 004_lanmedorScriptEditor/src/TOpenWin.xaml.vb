' A dialog that lists the online scripts by name and, when one is chosen, stores its ID in
' ResultScriptID and closes. A nested command enables the Open button only while a grid row is
' selected, and grid selection changes raise its CanExecuteChanged so the button checks again. A
' double-click goes through the same command. Button1 reloads the scripts and rebuilds the grid.
Imports System.Data
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input

Class OpenScriptWindow

  ''' <summary>
  ''' Stays -1 if the window is closed without a script being opened.
  ''' </summary>
  Public ResultScriptID As Integer = -1

  Class TcmdOpen
    Implements ICommand
    Public win As OpenScriptWindow

    Public Sub New(win As OpenScriptWindow)
      Me.win = win
    End Sub
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
      Dim dg As DataGrid = win.DataGrid1
      ' True whenever any row is selected; the selected row's content is not checked.
      Return (dg.SelectedItem Is Nothing = False)
    End Function
    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' WPF command sources such as butOpen call CanExecute again when this event fires;
    ''' DataGrid1_SelectionChanged triggers it.
    ''' </summary>
    Public Sub Changed(sender As Object, e As EventArgs)
      RaiseEvent CanExecuteChanged(sender, e)
    End Sub
    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
      Dim Row As DataRowView
      Dim dg As DataGrid = win.DataGrid1
      Row = dg.SelectedItem
      ' SelectedItem is a DataRowView because FillGrid binds the grid to a DataView; its ID column
      ' holds the script's ScriptID.
      win.ResultScriptID = Row.Row("ID")
      win.Close()
    End Sub

  End Class

  Public cmdOpen As TcmdOpen

  Sub New()

    InitializeComponent()

    LoadWindowPosition(Me)

    ' The script list must be loaded before FillGrid reads ScriptDataObjectList.
    LoadScripts(True)

    FillGrid()
    cmdOpen = New TcmdOpen(Me)
    butOpen.Command = cmdOpen

  End Sub

  ''' <summary>
  ''' Lists the online scripts of ScriptDataObjectList; Refresh calls it again after the download.
  ''' </summary>
  Private Sub FillGrid()
    Dim t As New DataTable
    t.Columns.Add("ID", GetType(Integer))
    t.Columns.Add("Name", GetType(String))
    ' Offline entries are left out, so they cannot be opened from here.
    For Each s As TScriptDataObject In ScriptDataObjectList
      If s.IsOnline Then
        Dim r As DataRow = t.NewRow
        r("ID") = s.ScriptID
        r("Name") = s.Name
        t.Rows.Add(r)
      End If
    Next

    Dim dv As New DataView(t)
    ' Sorting the view by Name makes the grid order independent of the list's order.
    dv.Sort = "Name"
    DataGrid1.ItemsSource = dv

  End Sub

  Private Sub DataGrid1_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DataGrid1.MouseDoubleClick
    ' With nothing selected, a double-click does nothing.
    If cmdOpen.CanExecute(Nothing) Then cmdOpen.Execute(Nothing)
  End Sub

  Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
    LoadScripts(False)
    FillGrid()
  End Sub

  Private Sub butOpen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles butOpen.Click

  End Sub

  Private Sub DataGrid1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGrid1.SelectionChanged
    cmdOpen.Changed(sender, e)
  End Sub

  Private Sub OpenWin_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    SaveWindowPosition(Me)
  End Sub
End Class

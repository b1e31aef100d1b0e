' The main editor window keeps one tab per open script in the tab control tc and sends shortcuts,
' menu commands and toolbar actions to the script in the selected tab. The constructor loads
' configuration and window placement. The Loaded handler then reopens the scripts flagged as open,
' in their saved tab order, wires up find/replace and the shortcuts, and starts the background
' compiler. The cur* properties all derive from tc.SelectedItem, so every command acts on
' whichever tab is selected. On closing, UpdateOpenIndex records tab positions before the script
' lists, config and storage are saved, and Window_Closed then ends the process.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports lanmedor.ScriptClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel
Imports meltalin
Imports ICSharpCode.AvalonEdit

Public Class TMainWin
    Inherits Window

    ''' <summary>
    ''' Stays Nothing until Window_Loaded creates and starts it.
    ''' </summary>
    Public BackgroundCompiler As TBackgroundCompiler

    Public FindReplaceManager As New FindReplace.FindReplaceMgr

    Public Shared rcExecute As New RoutedCommand


    Sub New()

        ' Zero marks the handle as not yet fetched; the Handle property resolves it lazily.
        _Handle = IntPtr.Zero

        ' When the application is already quitting, the component setup and all initialisation are
        ' skipped; Window_Loaded checks the same flag.
        If My.Application.Quit Then
            Return
        End If


        ' This call is required by the designer.
        InitializeComponent()

        ' Init global things, and set main form reference
        GlobalModule.MainForm = Me

        ' Errors from config loading or window placement are shown rather than thrown, so the
        ' window is still constructed.
        Try
            ' Load config, read command line arguments
            GlobalModule.InitApplication()

            'load main window position
            GlobalModule.LoadWindowPosition(Me)


        Catch ex As Exception
            GlobalModule.ShowException(ex)
        End Try

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If My.Application.Quit Then
            Return
        End If


        Try

            'Init and Show Console Window
            OutputWindow.Current.Show()

            'set focus to mainform
            Me.Focus()

            If IsDebug Then
                miDebug.Visibility = Windows.Visibility.Visible
                butTest1.Visibility = Windows.Visibility.Visible
            End If

            ' Only scripts with IsOpend set are collected, then sorted by OpenIndex so the tabs
            ' come back in the order UpdateOpenIndex last stored.
            Dim TmpList As New TScriptDataObjectList
            For Each o In GlobalModule.ScriptDataObjectList
                If o.IsOpend Then TmpList.Add(o)
            Next

            'sort by open index
            TmpList.Sort(New TOpenIndexComparer)

            'open every previously open scripts again
            For Each DataObj In TmpList
                OpenScript(DataObj)
            Next

            'on first startup open empty script
            If tc.Items.Count = 0 Then
                ' When no tab was reopened, a new temporary script is created so at least one tab
                ' exists.
                cmdNew()
            End If


            'init FindReplaceManager
            FindReplaceManager.ShowSearchIn = False
            FindReplaceManager.OwnerWindow = Me
            ' These bindings let the find/replace manager's commands be handled at window level.
            Me.CommandBindings.Add(FindReplaceManager.FindBinding)
            Me.CommandBindings.Add(FindReplaceManager.ReplaceBinding)
            Me.CommandBindings.Add(FindReplaceManager.FindNextBinding)


            'add costom shortcuts
            AddShortcut("F5", AddressOf cmdExecute)
            AddShortcut("F6", AddressOf cmdCheckCode)
            AddShortcut("CTRL+S", AddressOf cmdCheckCodeAndSave)
            AddShortcut("CTRL+ALT+L", AddressOf cmdLogin)
            AddShortcut("CTRL+W", AddressOf cmdClose)
            AddShortcut("CTRL+O", AddressOf cmdOpenOnline)
            AddShortcut("CTRL+L", AddressOf cmdOpenLocal)
            AddShortcut("CTRL+G", AddressOf cmdGotoLine)
            AddShortcut("CTRL+N", AddressOf cmdNew)


            'start background compiler
            BackgroundCompiler = New TBackgroundCompiler
            ' Started last, after the tabs and command bindings are in place.
            BackgroundCompiler.Start()


        Catch ex As Exception
            GlobalModule.ShowException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Parses a gesture string such as "CTRL+ALT+L" with KeyGestureConverter and wraps the delegate
    ''' in a TCustomCommand. The binding's Executed event goes to CommandExecuted, which invokes
    ''' that delegate.
    ''' </summary>
    Public Sub AddShortcut(Shortcut As String, func As DCommand, Optional Name As String = "")

        Dim inp As System.Windows.Input.InputGestureCollection = New System.Windows.Input.InputGestureCollection
        Dim ig = New System.Windows.Input.KeyGestureConverter
        inp.Add(ig.ConvertFromString(Shortcut))

        ' With no name given, a random 10-character name is generated for the command.
        If Name = "" Then Name = TRandomString.Create(10)

        Dim cmd = New TCustomCommand(Name, Me.GetType, inp, func)
        Dim cb As New System.Windows.Input.CommandBinding(cmd)
        AddHandler cb.Executed, AddressOf CommandExecuted
        Me.CommandBindings.Add(cb)

    End Sub

    ''' <summary>
    ''' The cast assumes a TCustomCommand; only bindings added by AddShortcut attach this handler.
    ''' </summary>
    Public Sub CommandExecuted(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim cmd As TCustomCommand = e.Command
        cmd.del.Invoke()

    End Sub

    Public Sub cmdOpenOnline()
        'Show script selection dialog
        Dim win As New OpenScriptWindow
        win.ShowDialog()

        ' -1 means the dialog was closed without choosing a script.
        If win.ResultScriptID = -1 Then Return

        'return ID set, so user want to open script. Find datasetobject
        Dim script = GlobalModule.ScriptDataObjectList.ItemByID(win.ResultScriptID)
        OpenScript(script)
    End Sub

    Public Sub cmdOpenLocal()

        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.FileName = "Meltalin Script"
        dlg.DefaultExt = ".ls"
        dlg.Filter = "Meltalin Script|*.ls|All files|*.*"

        ' Show open file dialog box
        Dim result? As Boolean = dlg.ShowDialog()

        ' ShowDialog returns a nullable Boolean; GetValueOrDefault treats Nothing the same as
        ' False, which is a cancel.
        If Not result.GetValueOrDefault() Then Return 'user canceled open dialog

        'create new scriptdataobject for local file
        Dim obj As New TScriptDataObject
        obj.LocalPath = dlg.FileName
        obj.Name = System.IO.Path.GetFileNameWithoutExtension(dlg.FileName)
        obj.Load()

        ' The tab is opened on the entry that FindItem returns from the local list, not directly
        ' on obj.
        GlobalModule.ScriptDataObjectListLocal.TryAdd(obj)
        GlobalModule.UpdateScriptListCollection()

        OpenScript(GlobalModule.ScriptDataObjectListLocal.FindItem(obj))

    End Sub

    ''' <summary>
    ''' Each call adds a new tab, even for a script that is already open. Selecting the tab raises
    ''' tc_SelectionChanged, which retargets find/replace and focuses the editor.
    ''' </summary>
    Public Sub OpenScript(Script As TScriptDataObject)

        'add new script tab object, create client
        Dim tab As New TScriptTab(Script)
        tc.Items.Add(tab.Tab)
        tc.SelectedItem = tab.Tab

    End Sub

    Public Sub cmdLogin()
        Dim win As New LoginWin
        win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Sends the current editor text to the tab's client. If the result carries non-empty
    ''' FormatedCode, the editor text is replaced with that formatted version.
    ''' </summary>
    Public Sub cmdExecute()

        Try
            'show console
            OutputWindow.Current.Show()
            OutputWindow.Current.BringIntoView()

            Dim ExecResult As TExecuteResult = curClient.Execute(curTab.Source, True)

            ' A Nothing result leaves the editor unchanged.
            If ExecResult Is Nothing Then Return

            If ExecResult.CodeCheckResult.FormatedCode <> "" Then
                curTab.Source = ExecResult.CodeCheckResult.FormatedCode
            End If

        Catch ex As Exception
            'sollte hier trotzdem abgefangen werden, könnte sonst zu einem crash führen
            OutputWindow.Current.WriteLine(ex.ToString, Colors.Red, False)
        End Try


    End Sub

    Private Sub ExecutedCustomCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        System.Windows.MessageBox.Show("Custom Command Executed")
    End Sub

    ''' <summary>
    ''' The command is enabled only when the event source is a Control.
    ''' </summary>
    Private Sub CanExecuteCustomCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        'instance of a Control
        Dim target As Controls.Control = TryCast(e.Source, Controls.Control)

        If Not (target Is Nothing) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub


    Public Sub cmdCheckCode()
        CheckCode()
    End Sub

    ''' <summary>
    ''' First copies the editor text into the script object, then branches on its kind. Online
    ''' scripts are checked with their ScriptID passed as SaveToScriptID. Local scripts are written
    ''' to their file. Temporary scripts get a Save dialog and are then moved from the temp list
    ''' into the local list.
    ''' </summary>
    Public Sub cmdCheckCodeAndSave()

        If curScript Is Nothing Then Return

        curScript.Source = curTab.Source

        If curScript.IsOnline Then

            CheckCode(curScript.ScriptID)

        ElseIf curScript.IsLocal Then

            curScript.Save()

        ElseIf curScript.IsTemp Then

            Dim dlg As New Microsoft.Win32.SaveFileDialog
            dlg.FileName = "Script"
            dlg.DefaultExt = ".ls"
            dlg.Filter = "Meltalin Script|*.ls"
            dlg.AddExtension = True

            'let user choose file path
            Dim res = dlg.ShowDialog()
            ' Cancelling the dialog leaves the script temporary and unchanged.
            If res Then

                curScript.LocalPath = dlg.FileName
                curScript.Save()
                ' The name is taken from the chosen file, and UpdateTab refreshes the tab to show
                ' it.
                curScript.SetNameFromFileName()
                curTab.UpdateTab()

                ' After this move the script is tracked in the local list instead of the temp
                ' list.
                GlobalModule.ScriptDataObjectListTemp.Remove(curScript)
                GlobalModule.ScriptDataObjectListLocal.Add(curScript)

            End If


        End If

    End Sub

    ''' <summary>
    ''' The default of -1 passes no save target to the client's code check.
    ''' </summary>
    Public Sub CheckCode(Optional SaveToScriptID As Integer = -1)

        Try
            'show console
            OutputWindow.Current.Show()
            OutputWindow.Current.BringIntoView()

            Dim CodeResult As TCodeCheckResult = curClient.CheckCode(curTab.Source, SaveToScriptID)

            If CodeResult Is Nothing Then Return

            If CodeResult.FormatedCode <> "" Then
                curTab.Source = CodeResult.FormatedCode
            End If

        Catch ex As Exception
            'sollte hier trotzdem abgefangen werden, könnte sonst zu einem crash führen
            OutputWindow.Current.WriteLine(ex.ToString, Colors.Red, False)
        End Try


    End Sub


    ''' <summary>
    ''' The new script goes into both the temp list and the main list, so it is saved with the main
    ''' list and can later move to the local list through cmdCheckCodeAndSave.
    ''' </summary>
    Public Sub cmdNew()

        'Add new script and open it
        Dim scriptdata As New TScriptDataObject
        scriptdata.Name = "Unnamed"
        scriptdata.Source = "WriteLine('Hello universe!');"

        GlobalModule.ScriptDataObjectListTemp.Add(scriptdata)
        GlobalModule.ScriptDataObjectList.Add(scriptdata)

        OpenScript(scriptdata)

    End Sub

    ''' <summary>
    ''' After removing the tab, the last remaining tab is selected; with no tabs left the index is
    ''' -1 and nothing is selected. UpdateOpenIndex then renumbers the remaining tabs.
    ''' </summary>
    Public Sub cmdClose()

        If curClient Is Nothing Then Return

        tc.Items.Remove(curTab.Tab)

        tc.SelectedIndex = tc.Items.Count - 1

        UpdateOpenIndex()

    End Sub

    ''' <summary>
    ''' Builds two archives from the current directory. For the first, files ending in .vshost.exe
    ''' or .Setup.exe are skipped, and only .dll, .exe, .pdb, readme.txt and changelog.txt files are
    ''' kept.
    ''' </summary>
    Public Sub cmdMakeZip()

        Using zip = TZipArchive.Create("lanmedor.ScriptEditor.zip")
            zip.BeginUpdate()


            For Each entry In System.IO.Directory.GetFiles(Environment.CurrentDirectory)

                If entry.EndsWith(".vshost.exe") OrElse entry.EndsWith(".Setup.exe") Then
                    Continue For
                ElseIf entry.EndsWith(".dll") OrElse entry.EndsWith(".exe") Then
                    'ok
                ElseIf entry.EndsWith(".pdb") Then
                    'ok
                ElseIf entry.EndsWith("readme.txt") OrElse entry.EndsWith("changelog.txt") Then
                    'ok
                Else
                    Continue For
                End If


                ' Files whose path contains "lanmedor.ScriptEditor." and the .txt files are added
                ' with the default entry name. Everything else goes under system\lib, so "Foo.dll"
                ' becomes "system\lib\Foo.dll".
                If entry.Contains("lanmedor.ScriptEditor.") OrElse entry.EndsWith(".txt") Then
                    zip.AddFile(entry)
                Else
                    zip.AddFile(entry, "system\lib\" + System.IO.Path.GetFileName(entry))
                End If


            Next

            zip.EndUpdate()
        End Using


        Using zip = TZipArchive.Create("lanmedor.ScriptEditor.setup.zip")
            zip.BeginUpdate()


            For Each entry In System.IO.Directory.GetFiles(Environment.CurrentDirectory)
                zip.AddFile("lanmedor.ScriptEditor.exe")
                zip.AddFile("readme.txt")
            Next

            zip.EndUpdate()
        End Using

    End Sub

    Public Sub cmdDownloadSDK()
        System.Diagnostics.Process.Start("http://download.example/scripteditor/lanmedor.ScriptClient.sdk.zip")
    End Sub

    ''' <summary>
    ''' Round-trips a sample string through compression and decompression and shows the result.
    ''' </summary>
    Public Sub cmdTest1()
        Dim CC = TZipHelper.CompressStringToAlphaNumeric("blubb")
        MsgBox(TZipHelper.DecompressString(CC))
    End Sub

    ''' <summary>
    ''' Scans the tokens linearly and returns the first one whose MatchOffset accepts the caret
    ''' offset of the current editor, or Nothing if none matches.
    ''' </summary>
    Public Function GetTokenAtCaret(Script As TScript) As scripting.Tokenizer.TCodeToken

        Dim Offset As Integer = curEditor.TextArea.Caret.Offset

        For i As Integer = 0 To Script.Tokens.Count - 1

            Dim Token As scripting.Tokenizer.TCodeToken = Script.Tokens(i)

            If Token.MatchOffset(Offset) Then Return Script.Tokens(i)

        Next

        Return Nothing

    End Function

    Public Sub cmdDownloadClientAssembly()

        GlobalModule.App.DownloadClientAssembly(False)
        ' The message tells the user that the download only takes effect after a restart.
        MsgBox("Download complete. You need to restart the application!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Application restart needed")

    End Sub

    Public Sub cmdFind()
        FindReplaceManager.ShowAsFind(curEditor)
    End Sub

    Public Sub cmdReplace()
        FindReplaceManager.ShowAsReplace(curEditor)
    End Sub

    Public Sub cmdGotoLine()
        If curTab Is Nothing Then Return
        Dim line As Integer
        Dim s As String = InputBox("Line number (1 - " & curEditor.TextArea.Document.Lines.Count & "):", "Goto line", curTab.CurrentLine + 1)

        While Not Integer.TryParse(s, line)
            ' InputBox returns an empty string on Cancel, which ends the loop without moving.
            If s = "" Then Return 'user canceled input dialog
            MsgBox("Not a valid number.")
            s = InputBox("Line number (1 - " & curEditor.TextArea.Document.Lines.Count & "):", "Goto line", curTab.CurrentLine + 1)
        End While

        ' The prompt asks for a 1-based line; CurrentLine is zero-based.
        curTab.CurrentLine = line - 1

    End Sub

    'Show/Set current script tab
    Public Property curTab As TScriptTab
        Get
            ' The TScriptTab is stored in the selected TabItem's Tag; the setter selects that
            ' tab's TabItem.
            If tc.SelectedItem Is Nothing Then Return Nothing
            Return DirectCast(DirectCast(tc.SelectedItem, TabItem).Tag, TScriptTab)
        End Get
        Set(value As TScriptTab)
            tc.SelectedItem = value.Tab
        End Set
    End Property

    'Show curent selected client
    Public ReadOnly Property curClient As TScriptClient
        Get
            ' Nothing when no tab is selected; the same pattern applies to curEditor and
            ' curScript.
            If curTab Is Nothing Then Return Nothing
            Return curTab.Client
        End Get
    End Property

    'Show current selected editor
    Public ReadOnly Property curEditor As TextEditor
        Get
            If curTab Is Nothing Then Return Nothing
            Return curTab.Editor
        End Get
    End Property

    'Show current selected script
    Public ReadOnly Property curScript As TScriptDataObject
        Get
            If curTab Is Nothing Then Return Nothing
            Return curTab.ScriptObject
        End Get
    End Property


    ''' <summary>
    ''' Output of type 0 is written in the default colour and any other type in orange, both decoded
    ''' with CVert.DefaultEncoding.
    ''' </summary>
    Public Sub OnOutPutAvailable(type As Integer, subtype As Integer, data() As Byte)

        'Was für eine art, und getter für type hat einen fehler

        If type = 0 Then
            OutputWindow.Current.Write(CVert.DefaultEncoding.GetString(data))
        Else
            OutputWindow.Current.Write(CVert.DefaultEncoding.GetString(data), Colors.Orange, False)
        End If

    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        'Beendet alle threads, und auch irgendwie nicht verwalteten threads blub
        System.Diagnostics.Process.GetCurrentProcess().Kill()

    End Sub


    ''' <summary>
    ''' UpdateOpenIndex runs before the script list is saved, so the stored indices match the tab
    ''' order that Window_Loaded restores on the next start.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        'Save window positions
        GlobalModule.SaveWindowPosition(OutputWindow.Current)
        GlobalModule.SaveWindowPosition(Me)

        'save script list
        UpdateOpenIndex()
        GlobalModule.ScriptDataObjectList.Save(True)
        GlobalModule.ScriptDataObjectList.Save(False)

        'Save local config
        GlobalModule.Config.Save()

        'save storage
        GlobalModule.SaveStorage()

    End Sub

    ''' <summary>
    ''' Every script is first reset to -1, then each tab's script gets its tab position. For
    ''' example, three tabs give 0, 1 and 2, and every closed script keeps -1.
    ''' </summary>
    Public Sub UpdateOpenIndex()
        For Each dataobj In GlobalModule.ScriptDataObjectList
            dataobj.OpenIndex = -1
        Next
        'Update OpenIndex
        For i As Integer = 0 To tc.Items.Count - 1
            Dim ti As TabItem = tc.Items(i)
            Dim tst As TScriptTab = ti.Tag
            tst.ScriptObject.OpenIndex = i
        Next
    End Sub

    Private Sub tc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tc.SelectionChanged

        If curTab Is Nothing Then Return

        ' Find/replace always targets the editor of the newly selected tab.
        FindReplaceManager.CurrentEditor = New FindReplace.TextEditorAdapter(curTab.Editor)

        curEditor.Focus()
    End Sub


    Private _Handle As IntPtr

    Public ReadOnly Property Handle As IntPtr
        Get

            ' WindowInteropHelper returns zero until the window has a native handle, so the lookup
            ' is repeated on later calls until it succeeds, and the result is then cached.
            If _Handle = IntPtr.Zero Then _Handle = New System.Windows.Interop.WindowInteropHelper(Me).Handle

            Return _Handle

        End Get

    End Property

    Private Sub butOpen_Click(sender As Object, e As RoutedEventArgs) Handles butOpen.Click

        ' The open menu is shown anchored to the button that was clicked.
        ContextMenuOpen.PlacementTarget = sender
        ContextMenuOpen.IsOpen = True

    End Sub


    ''' <summary>
    ''' A RoutedCommand that carries the delegate CommandExecuted invokes for it.
    ''' </summary>
    Public Class TCustomCommand
        Inherits RoutedCommand
        Public Sub New(Name As String, t As Type, inp As Input.InputGestureCollection, del As DCommand)
            MyBase.New(Name, t, inp)
            Me.del = del
        End Sub

        Public del As DCommand
    End Class

    Public Class TOpenIndexComparer

        Implements IComparer(Of TScriptDataObject)

        ''' <summary>
        ''' Orders scripts by ascending OpenIndex.
        ''' </summary>
        Public Function Compare(x As TScriptDataObject, y As TScriptDataObject) As Integer Implements IComparer(Of TScriptDataObject).Compare

            Return x.OpenIndex.CompareTo(y.OpenIndex)

        End Function
    End Class

    Public Delegate Sub DCommand()

End Class

' Reformats the current script on a background thread and writes the changed lines back into the
' active editor tab. CorrectLines runs on the UI thread: it snapshots the tab's pending line items
' and line count, then signals an AutoResetEvent. The worker wakes, reads the source through the
' Dispatcher and formats and compiles it with output discarded. It splits the result into lines
' and, if the line count still matches, applies them through the Dispatcher. CorrectLineItems and
' OldLineCount are written by the UI thread and read by the worker.
Imports System.Threading

Imports meltalin
Imports meltalin.scripting
Imports meltalin.scripting.Args

Public Class TBackgroundCompiler

    ''' <summary>
    ''' IsBackground is set in Start, so this thread does not keep the process alive after the main
    ''' window closes.
    ''' </summary>
    Public WorkerThread As Thread
    ' Dispatcher.Invoke takes a Delegate: these give the lambdas below their types.
    Public Delegate Function ValueProvider(Of T)() As T
    Public Delegate Sub NoArgCallback()
    ''' <summary>
    ''' AutoResetEvent lets one waiting pass through per Set; several signals sent before the worker
    ''' waits again merge into a single pass.
    ''' </summary>
    Private Waiter As System.Threading.AutoResetEvent = New System.Threading.AutoResetEvent(False)

    Private Enum EType
        None
        CorrectLine
    End Enum

    Private ActionType As EType = EType.None
    Public CorrectLineItems As List(Of TScriptTab.TCorrectLineItem)
    Private OldLineCount As Integer = -1

    Public Sub Start()
        WorkerThread = New Thread(New ThreadStart(AddressOf Main))
        WorkerThread.IsBackground = True
        WorkerThread.Start()
    End Sub

    Private Sub DoWork()
        Waiter.Set()
    End Sub

    Public Sub CorrectLines()
        ActionType = EType.CorrectLine
        ' Copying makes the worker loop over a fixed list, since the tab's own LineChangeItems
        ' changes while the UI thread runs.
        CorrectLineItems = New List(Of TScriptTab.TCorrectLineItem)(MainForm.curTab.LineChangeItems)
        OldLineCount = MainForm.curTab.LineCount
        DoWork()
    End Sub

    Public Sub Main()
        Waiter.WaitOne()
        Do
            Try
                ' The editor belongs to the UI thread, so Dispatcher.Invoke reads the text there
                ' synchronously and hands it back to the worker.
                Dim Source As String = CStr(MainForm.Dispatcher.Invoke(New ValueProvider(Of String)(Function() MainForm.curTab.Source)))
                Dim s As New TScript
                s.SetOutput(New TDummyScriptOutput())
                s.Source = Source
                s.FormatSource()
                s.Compile()
                s.WriteTokens()
                Dim CompiledLines As New TStringList
                ' Formatted line i is matched to document line i, which only holds when both texts
                ' have the same number of lines.
                CompiledLines.FromString(s.Source, vbCrLf)

                ' If formatting changed the line count, for example 10 lines becoming 11, the
                ' indexes no longer line up and the pass is dropped; Continue Do still runs
                ' Finally, so the worker waits for the next signal.
                If CompiledLines.Count <> OldLineCount Then Continue Do
                MainForm.Dispatcher.Invoke(New NoArgCallback(Sub()
                                                                 ' Checked again on the UI thread because the user
                                                                 ' may have added or removed lines while the worker
                                                                 ' was compiling.
                                                                 If OldLineCount <> MainForm.curTab.LineCount Then Return
                                                                 For Each itm As TScriptTab.TCorrectLineItem In CorrectLineItems
                                                                     MainForm.curTab.UpdateLine(itm, CompiledLines(itm.Line))
                                                                 Next
                                                             End Sub))
            Catch
            Finally
                ' Each pass, including one that failed or was dropped, ends here waiting for the
                ' next DoWork.
                Waiter.WaitOne()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' InternalWrite does nothing, so messages from background and completion compiles are
    ''' discarded.
    ''' </summary>
    Public Class TDummyScriptOutput
        Inherits TScriptOutput
        Protected Overrides Sub InternalWrite(msg As String)

        End Sub
    End Class
End Class

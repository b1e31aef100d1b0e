' Compile-only stand-in for the FindReplace dialog library for AvalonEdit (FindReplaceMgr,
' TextEditorAdapter), which the package registry here does not serve. Only the members
' lanmedor.ScriptEditor uses; nothing here searches or shows a dialog.
Imports System.Windows
Imports System.Windows.Input
Imports ICSharpCode.AvalonEdit

Public Class FindReplaceMgr
    Public Property ShowSearchIn As Boolean
    Public Property OwnerWindow As Window
    Public Property CurrentEditor As Object
    Public ReadOnly Property FindBinding As CommandBinding
    Public ReadOnly Property ReplaceBinding As CommandBinding
    Public ReadOnly Property FindNextBinding As CommandBinding

    Public Sub ShowAsFind(target As TextEditor)
        Throw New NotImplementedException("compile-only stand-in")
    End Sub

    Public Sub ShowAsReplace(target As TextEditor)
        Throw New NotImplementedException("compile-only stand-in")
    End Sub
End Class

Public Class TextEditorAdapter
    Public Sub New(editor As TextEditor)
        Throw New NotImplementedException("compile-only stand-in")
    End Sub
End Class

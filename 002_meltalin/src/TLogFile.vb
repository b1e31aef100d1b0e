' Appends text, with an optional timestamp in front of each line, to a log file that stays open
' through a StreamWriter. Every write goes through one locked path that writes the text and then
' checks the file size. Once the file reaches SplitSize bytes, it is closed, moved aside under a
' time-stamped name and reopened empty under the same path. Close and Dispose both release the
' stream.
Option Explicit On
Option Strict On

Imports System.IO

Public Class TLogFile
    Implements IDisposable

    Private Stream As StreamWriter

    Private _FilePath As String
    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    ''' <summary>
    ''' Kept apart from the stream so that a stream reopened after a split gets the same AutoFlush
    ''' setting.
    ''' </summary>
    Private _AutoFlush As Boolean = True
    Public Property AutoFlush As Boolean
        Get
            Return Stream.AutoFlush
        End Get
        Set(value As Boolean)
            _AutoFlush = value : Stream.AutoFlush = value
        End Set
    End Property

    Private _EnableTimeStamp As Boolean = True
    Public Property EnableTimeStamp As Boolean
        Get
            Return _EnableTimeStamp
        End Get
        Set(value As Boolean)
            _EnableTimeStamp = value
        End Set
    End Property

    Private _SplitSize As Integer = 0
    Public Property SplitSize() As Integer
        Get
            Return _SplitSize
        End Get
        Set(value As Integer)
            _SplitSize = value
        End Set
    End Property


    Private Sub Create(ByVal FilePath As String)
        _FilePath = FilePath
        Open()
    End Sub
    Sub New(ByVal FilePath As String)
        Create(FilePath)
    End Sub
    Sub New(ByVal FilePath As String, SplitSizeInBytes As Integer)
        Me.SplitSize = SplitSizeInBytes
        Create(FilePath)
    End Sub

    Public Sub Open()
        Dim FileDir = IO.Path.GetDirectoryName(FilePath)
        ' A bare file name has an empty directory part, so no directory is created for it.
        If FileDir <> "" AndAlso IO.Directory.Exists(FileDir) = False Then IO.Directory.CreateDirectory(FileDir)
        Stream = System.IO.File.AppendText(FilePath)
        Stream.AutoFlush = _AutoFlush
    End Sub
    Public Sub Close()
        If Stream IsNot Nothing Then
            Stream.Close() : Stream = Nothing
        End If
    End Sub
    Public Sub Flush()
        Stream.Flush()
    End Sub

    Private Sub CheckSplit()
        ' FileLen reads the size on disk, so text still held in the buffer while AutoFlush is off
        ' is not counted yet; a SplitSize of 0 or less turns splitting off.
        If SplitSize > 0 AndAlso FileLen(FilePath) >= SplitSize Then

            Close()

            Dim newFilePath = FilePath
            Dim PointPos = FilePath.LastIndexOf(".")
            ' The stamp goes in before the last dot, so app.log becomes app<stamp>.log; a path
            ' with no dot gets the stamp added at the end.
            If PointPos > -1 Then
                newFilePath = newFilePath.Insert(PointPos, Now.ToString("%_yyyy_MM_dd__HH-mm-ss"))
            Else
                newFilePath = newFilePath & Now.ToString("%_yyyy_MM_dd__HH-mm-ss")
            End If

            ' A second split within the same second finds the stamped file there already, and
            ' the text is added to it.
            If IO.File.Exists(newFilePath) Then
                IO.File.AppendAllText(newFilePath, IO.File.ReadAllText(FilePath)) : IO.File.Delete(FilePath)
            Else
                Rename(FilePath, newFilePath)
            End If

            Open()

        End If
    End Sub

    Private Sub InternalWrite(ByVal Value As String)
        ' The lock keeps a write and any split that follows it together when several threads log
        ' at the same time.
        SyncLock Me
            Stream.Write(Value)
            CheckSplit()
        End SyncLock
    End Sub

    Sub Write(ByVal Value As String)
        InternalWrite(Value)
    End Sub
    Sub Write(ByVal StringList As TStringList)
        For Each tmp_String As String In StringList
            WriteLine(tmp_String)
        Next
    End Sub


    Sub WriteLine(ByVal Value As String, Datum As DateTime)
        Dim tmp_Datum As String
        ' The date is turned into text with the current culture's default format; when stamps are
        ' off, the prefix stays Nothing and joins as empty text.
        If EnableTimeStamp = True Then tmp_Datum = "[" & Datum & "] "
        InternalWrite(tmp_Datum & Value & vbNewLine)
    End Sub
    Sub WriteLine(ByVal Value As String)
        WriteLine(Value, Now)
    End Sub
    Sub WriteSeperator()
        WriteSeperator("-")
    End Sub
    Sub WriteSeperator(ByVal SeperatorChar As String)
        WriteSeperator(SeperatorChar, 100)
    End Sub
    ''' <summary>
    ''' The default call writes 100 dashes as one line; a Count of zero or less writes the line with
    ''' no separator text.
    ''' </summary>
    Sub WriteSeperator(ByVal SeperatorChar As String, ByVal Count As Integer)
        Dim TrennerString As String
        For i = 0 To Count - 1
            TrennerString &= SeperatorChar
        Next
        WriteLine(TrennerString)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class

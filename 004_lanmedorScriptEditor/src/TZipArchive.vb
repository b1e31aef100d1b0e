Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Public Class TZipArchive
    Implements System.IDisposable

    ''' <summary>
    ''' The wrapped SharpZipLib archive. Every member of this class works on it, and Dispose closes
    ''' it.
    ''' </summary>
    Private archive As ZipFile
    Public Sub New(ZipFile As String)
        Me.archive = New ICSharpCode.SharpZipLib.Zip.ZipFile(ZipFile)
    End Sub
    ''' <summary>
    ''' Lets Create wrap an archive that SharpZipLib has already created, so nothing is opened a
    ''' second time.
    ''' </summary>
    Protected Sub New(Zip As ZipFile)
        Me.archive = Zip
    End Sub

    ''' <summary>
    ''' Any existing file at the path is deleted first, so the returned archive always starts empty.
    ''' </summary>
    Public Shared Function Create(ZipFile As String) As TZipArchive
        If File.Exists(ZipFile) Then File.Delete(ZipFile)
        Return New TZipArchive(ICSharpCode.SharpZipLib.Zip.ZipFile.Create(ZipFile))
    End Function
    Public Sub New(s As IO.Stream)
        archive = New ICSharpCode.SharpZipLib.Zip.ZipFile(s)
    End Sub

    Public Sub AddFile(File As String)
        ' The entry is named by the file name alone, so "C:\a\b.txt" is stored as "b.txt". Two
        ' files with the same name from different folders get the same entry name.
        archive.Add(File, System.IO.Path.GetFileName(File))
    End Sub

    Public Sub AddFile(File As String, EntryName As String)
        archive.Add(File, EntryName)
    End Sub

    ''' <summary>
    ''' Adds are staged by SharpZipLib. BeginUpdate must come before AddFile, and EndUpdate commits
    ''' the staged entries to the archive.
    ''' </summary>
    Public Sub BeginUpdate()
        archive.BeginUpdate()
    End Sub

    Public Sub EndUpdate()
        archive.CommitUpdate()
    End Sub

    Public Sub ExtractFile(ArchiveFile As String, DestDir As String, Optional DestFile As String = "")
        ' When DestFile is omitted, the entry's own path is reused under DestDir.
        If DestFile = "" Then
            DestFile = ArchiveFile
        End If
        ' A missing trailing separator is appended, so on Windows "out" and "x.txt" give
        ' "out\x.txt".
        If DestDir.Length > 0 AndAlso Not DestDir.Last = Path.DirectorySeparatorChar Then
            DestDir &= Path.DirectorySeparatorChar
        End If

        DestFile = DestDir & DestFile

        ' With an empty DestDir the file goes to the current directory, and no folder is created.
        If Not DestDir = "" AndAlso Not Directory.Exists(Path.GetDirectoryName(DestFile)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(DestFile))
        End If

        ' The lookup ignores case. If no entry matches, the method returns without writing
        ' anything.
        Dim entryIndex As Integer = archive.FindEntry(ArchiveFile, True)
        If entryIndex < 0 Then
            Return
        End If

        Dim entry As ZipEntry = archive(entryIndex)
        If File.Exists(DestFile) Then File.Delete(DestFile)

        Using s As System.IO.Stream = archive.GetInputStream(entry)
            ' The buffer is sized from the entry's uncompressed size. Read is repeated because one
            ' call may return fewer bytes, and the loop stops early if the stream ends.
            Dim data((CType(entry.Size, Integer) - 1)) As Byte
            Dim offset As Integer = 0
            Do While offset < data.Length
                Dim n As Integer = s.Read(data, offset, data.Length - offset)
                If n <= 0 Then Exit Do
                offset += n
            Loop
            File.WriteAllBytes(DestFile, data)
        End Using
    End Sub


    Public Function GetFiles() As String()
        Dim l As New List(Of String)
        For i As Integer = 0 To CType(archive.Count - 1, Integer)
            Dim ze As ZipEntry = archive(i)
            Dim name As String = ze.Name
            l.Add(name)
        Next
        Return l.ToArray
    End Function


    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls close the archive only once.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            archive.Close()
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

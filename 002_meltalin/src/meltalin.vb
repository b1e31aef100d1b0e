' Groups small helpers: zip access through SharpZipLib, a command-line parser, single-value
' reference boxes and event argument types for row and column changes. TZipArchive opens an
' archive for random access to list, add and extract entries. TZipReader and TZipWriter instead
' stream entries in order. TZipHelper pairs that writer and reader to store a string as a
' one-entry archive named data and read it back with the same encoding. TCommandLineArguments
' builds its name-to-value table once, in its constructor.
#Region "Imports"
Imports meltalin.VarPointer
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
#End Region


#Region "Zip"

''' <summary>
''' Wraps a SharpZipLib ZipFile; AddFile changes are grouped by BeginUpdate and written when
''' EndUpdate commits them.
''' </summary>
Public Class TZipArchive
    Implements IDisposable

    Private zip As ZipFile

    Sub New(ByVal ZipFile As String)
        zip = New ZipFile(ZipFile)
    End Sub

    Protected Sub New(ByVal Zip As ZipFile)
        Me.zip = Zip
    End Sub

    ''' <summary>
    ''' Any existing file is deleted first so the new archive starts empty.
    ''' </summary>
    Public Shared Function Create(ByVal ZipFile As String) As TZipArchive
        If System.IO.File.Exists(ZipFile) Then
            System.IO.File.Delete(ZipFile)
        End If
        Return New TZipArchive(ICSharpCode.SharpZipLib.Zip.ZipFile.Create(ZipFile))
    End Function

    Sub New(ByVal s As Stream)
        zip = New ZipFile(s)
    End Sub

    ''' <summary>
    ''' Die Datei wird unter EntryName (ohne Pfadangabe!) eingefügt
    ''' </summary>
    ''' <param name="File"></param>
    ''' <remarks></remarks>
    Sub AddFile(ByVal File As String)
        zip.Add(File, IO.Path.GetFileName(File))
    End Sub

    ''' <summary>
    ''' Die Datei wird unter EntryName (inkl. Pfadangabe!) eingefügt
    ''' </summary>
    ''' <param name="File"></param>
    ''' <param name="EntryName"></param>
    ''' <remarks></remarks>
    Sub AddFile(ByVal File As String, ByVal EntryName As String)
        zip.Add(File, EntryName)
    End Sub

    Sub BeginUpdate()
        zip.BeginUpdate()
    End Sub

    Sub EndUpdate()
        zip.CommitUpdate()
    End Sub

    ''' <summary>
    ''' Extracts one entry by name into DestDir, using the entry name as the file name when DestFile
    ''' is empty.
    ''' </summary>
    Sub ExtractFile(ByVal ArchiveFile As String, ByVal DestDir As String, Optional ByVal DestFile As String = "")
        ' Recorded before DestFile is overwritten, so the containment check below still runs for
        ' archive-supplied names when DestDir is empty.
        Dim nameFromArchive As Boolean = (DestFile = "")
        If DestFile = "" Then
            DestFile = ArchiveFile
        End If

        DestDir = meltalinFunctions.AppendDirectorySeparator(DestDir)
        DestFile = DestDir & DestFile

        ' Both paths are made absolute and compared ignoring case; e.g. DestDir C:\out\ and entry
        ' ..\x.txt resolve to C:\x.txt, which doesn't start with C:\out\, so an IOException is
        ' thrown before anything is written.
        If DestDir <> "" OrElse nameFromArchive Then
            Dim baseDir As String = IO.Path.GetFullPath(If(DestDir = "", ".", DestDir))
            ' The trailing separator keeps a sibling such as C:\outer from passing as inside
            ' C:\out.
            If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then
                baseDir &= IO.Path.DirectorySeparatorChar
            End If
            Dim fullDest As String = IO.Path.GetFullPath(DestFile)
            If Not fullDest.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Entry '" & ArchiveFile & "' resolves outside of the destination directory.")
            End If
        End If

        ' Folders are created before the entry lookup, so a missing entry can still leave an empty
        ' folder behind.
        If IO.Path.GetDirectoryName(DestFile) <> "" Then
            If IO.Directory.Exists(IO.Path.GetDirectoryName(DestFile)) = False Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DestFile))
            End If
        End If

        ' The lookup ignores case; a negative index means no match, and the method returns without
        ' writing a file.
        Dim num As Integer = zip.FindEntry(ArchiveFile, True)

        If num < 0 Then Exit Sub

        Dim r As ZipEntry = zip.EntryByIndex(num)
        If IO.File.Exists(DestFile) Then
            IO.File.Delete(DestFile)
        End If

        Using s = zip.GetInputStream(r)
            ' The buffer is sized from the entry's uncompressed size and filled completely; for a
            ' 0-byte entry the bound is -1 and the array is empty.
            Dim b(r.Size - 1) As Byte
            ICSharpCode.SharpZipLib.Core.StreamUtils.ReadFully(s, b)
            IO.File.WriteAllBytes(DestFile, b)
        End Using
    End Sub

    ''' <summary>
    ''' Lists each entry's stored name in index order.
    ''' </summary>
    Function GetFiles() As String()
        Dim l As New List(Of String)
        For i = 0 To zip.Count - 1
            Dim z As ZipEntry = zip.EntryByIndex(i)
            Dim s As String = z.Name
            l.Add(s)
        Next
        Return l.ToArray
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' So dazu, wenn sich mehrere Dispose-Aufrufe überlappen

    ' Diese Codeänderung wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Close runs at most once, whether or not disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            zip.Close()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class

''' <summary>
''' Reads entries forward only, so each ExtractData call continues where the last one stopped; an
''' entry passed over earlier is not found again on the same reader.
''' </summary>
Public Class TZipReader
    Implements IDisposable

    Dim reader As ZipInputStream
    ''' <summary>
    ''' Set only by the file-path constructor; Dispose closes it in addition to the reader.
    ''' </summary>
    Dim FileStream As Stream

    Sub New(ByVal File As String)
        FileStream = IO.File.Open(File, FileMode.Open)
        reader = New ZipInputStream(FileStream)
    End Sub

    Sub New(ByVal s As Stream)
        reader = New ZipInputStream(s)
    End Sub

    Function ExtractString(ByVal EntryName As String) As String
        ' Decodes with CVert.DefaultEncoding, the encoding TZipWriter.AddString uses, so strings
        ' written there round-trip.
        Return CVert.DefaultEncoding.GetString(ExtractData(EntryName))
    End Function

    Function ExtractData(ByVal EntryName As String) As Byte()
        Dim result As New MemoryStream
        ExtractData(EntryName, result)
        Return result.ToArray
    End Function

    ''' <summary>
    ''' The target file is recreated even when the entry is not found; it then stays empty and False
    ''' is returned.
    ''' </summary>
    Function ExtractFile(ByVal EntryName As String, ByVal File As String) As Boolean
        If IO.File.Exists(File) Then
            IO.File.Delete(File)
        End If
        Using s = IO.File.Open(File, FileMode.Create)
            Return ExtractData(EntryName, s)
        End Using
    End Function

    Function ExtractData(ByVal EntryName As String, ByVal s As Stream) As Boolean
        Dim entry As ZipEntry = reader.GetNextEntry
        ' The loop also ends when the reader's Available is 0; after a non-matching entry the same
        ' test returns False instead of moving on.
        While Not entry Is Nothing AndAlso reader.Available <> 0
            If entry.Name = EntryName Then
                ' Copies the matching entry in chunks of 1001 bytes (bounds 0 to 1000) until Read
                ' returns 0, then reports success.
                Dim b(1000) As Byte
                Dim read = reader.Read(b, 0, b.Length)
                Do While (read > 0)
                    s.Write(b, 0, read)
                    read = reader.Read(b, 0, b.Length)
                Loop
                Return True
            End If

            If reader.Available = 0 Then
                Return False
            Else
                entry = reader.GetNextEntry
            End If
        End While
        Return False
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So dazu, wenn sich mehrere Dispose-Aufrufe überlappen

    ' Diese Codeänderung wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                reader.Close()
                If Not FileStream Is Nothing Then
                    FileStream.Close()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
#Region " IDisposable Support "
    Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class

''' <summary>
''' Stores a string as a single entry named data in an in-memory archive and reads it back; the
''' alphanumeric overloads wrap these bytes with CVert.
''' </summary>
Public Class TZipHelper

    Shared Function CompressString(ByVal str As String) As Byte()
        Dim result As New System.IO.MemoryStream
        Using zipper As New TZipWriter(result)
            zipper.AddString("data", str)
        End Using
        ' ToArray comes after the Using block so the archive end written by Close through Finish
        ' is included.
        Return result.ToArray
    End Function

    Shared Function CompressStringToAlphaNumeric(ByVal str As String) As String
        Return CVert.ToAlphaNumeric(CompressString(str))
    End Function

    Shared Function DecompressString(ByVal compressedAlphaNumericString As String) As String
        Return DecompressString(CVert.FromAlphaNumeric(compressedAlphaNumericString))
    End Function

    Shared Function DecompressString(ByVal compressedString As Byte()) As String
        Dim result As New System.IO.MemoryStream(compressedString)
        Using zipper As New TZipReader(result)
            Return zipper.ExtractString("data")
        End Using
    End Function

End Class

''' <summary>
''' Writes entries in sequence to a ZipOutputStream; the archive is only complete once Close, which
''' Dispose calls, has finished it.
''' </summary>
Public Class TZipWriter
    Implements IDisposable

    Dim FileStream As Stream
    Dim writer As ZipOutputStream

    ''' <summary>
    ''' An existing file is replaced; unlike the stream constructor, no compression level is set, so
    ''' the library default applies.
    ''' </summary>
    Sub New(ByVal File As String)
        If IO.File.Exists(File) Then
            IO.File.Delete(File)
        End If
        FileStream = IO.File.Open(File, FileMode.CreateNew)
        writer = New ZipOutputStream(FileStream)
    End Sub

    ''' <summary>
    ''' The writer cannot add to a finished archive, so the entries already in File are read first
    ''' and written again ahead of the new ones.
    ''' </summary>
    Shared Function OpenAppend(ByVal File As String) As TZipWriter
        ' A missing file gives an empty array, so nothing is copied and a fresh archive is
        ' written.
        Dim Old As Byte() = If(IO.File.Exists(File), IO.File.ReadAllBytes(File), New Byte() {})
        ' FileMode.Create truncates the file, which is why its old bytes were read into memory
        ' first.
        Dim s As Stream = IO.File.Open(File, FileMode.Create)
        Dim result As New TZipWriter(s)
        ' Assigning FileStream makes Close close this file stream too.
        result.FileStream = s
        If Old.Length > 0 Then
            Using reader As New ZipInputStream(New MemoryStream(Old))
                Dim entry As ZipEntry = reader.GetNextEntry
                While entry IsNot Nothing
                    ' Only the name and timestamp carry over; the data is read from the input
                    ' stream and compressed again at level 9.
                    result.AddData(New ZipEntry(entry.Name) With {.DateTime = entry.DateTime}, reader)
                    entry = reader.GetNextEntry
                End While
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    ''' Level 9 asks for maximum compression for every entry this instance writes.
    ''' </summary>
    Sub New(ByVal s As Stream)
        writer = New ZipOutputStream(s)
        writer.SetLevel(9)
    End Sub

    Sub AddString(ByVal EntryName As String, ByVal Text As String)
        Using s As New MemoryStream(CVert.DefaultEncoding.GetBytes(Text))
            AddData(New ZipEntry(EntryName), s)
        End Using
    End Sub

    Sub AddFile(ByVal EntryName As String, ByVal File As String)
        Using s As Stream = IO.File.Open(File, FileMode.Open)
            AddData(New ZipEntry(EntryName), s)
        End Using
    End Sub

    Sub AddData(ByVal EntryName As String, ByVal s As Stream)
        AddData(New ZipEntry(EntryName), s)
    End Sub

    Sub AddData(ByVal Entry As ZipEntry, ByVal s As Stream)
        ' s is read to its end but not closed, so the caller keeps ownership of it.
        writer.PutNextEntry(Entry)

        ' Using a fixed size buffer here makes no noticeable difference for output
        ' but keeps a lid on memory usage.
        Dim localBuffer(8192 - 1) As Byte
        Dim bytesRead As Integer
        bytesRead = s.Read(localBuffer, 0, localBuffer.Length)
        Do While bytesRead > 0
            writer.Write(localBuffer, 0, bytesRead)
            bytesRead = s.Read(localBuffer, 0, localBuffer.Length)
        Loop

    End Sub

    Sub Close()
        ' Finish writes the archive's closing directory before the stream closes; FileStream is
        ' then cleared so a later Close does not close it again.
        writer.Finish()
        writer.Close()
        If Not FileStream Is Nothing Then
            FileStream.Close()
            FileStream = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So dazu, wenn sich mehrere Dispose-Aufrufe überlappen

    ' Diese Codeänderung wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
#Region " IDisposable Support "
    Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(ByVal disposing As Boolean) weiter oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
#End Region

#Region "Kommandozeile"

''' <summary>
''' Parses arguments into names and values; a value is the next plain word or the text after = or :,
''' and a name with no value maps to True.
''' </summary>
Public Class TCommandLineArguments

    ''' <summary>
    ''' Default Hashtable keys are case-sensitive, so lookups must match the spelling on the command
    ''' line.
    ''' </summary>
    Private Parameters As IDictionary = New Hashtable

    Sub New(ByVal Args() As String)
        ' Splits on a leading -, -- or /, and on = or :; a count of 3 keeps the rest after the
        ' second separator whole, so -a:b=c gives "", "a" and "b=c".
        Dim Spliter As New Regex("^-{1,2}|^/|=|:", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' Strips one optional single or double quote from each end, so 'abc' becomes abc.
        Dim Remover As New Regex("^['""]?(.*?)['""]?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' Name still waiting for its value from the next argument.
        Dim Parameter As String = Nothing
        Dim Parts() As String

        For Each Txt As String In Args
            ' Only arguments starting with - or / are split, so a plain value such as C:\x keeps
            ' its colon; -out:C:\x gives "", "out" and "C:\x" because of the count.
            Parts = If(Txt Like "[-/]*", Spliter.Split(Txt, 3), New String() {Txt})
            Select Case Parts.Length
                ' A plain word is the value of the pending name; with no pending name it is
                ' dropped.
                Case 1
                    If Not Parameter Is Nothing Then
                        ' The first occurrence of a name wins; later values for it are ignored.
                        If Not Parameters.Contains(Parameter) Then
                            Parts(0) = Remover.Replace(Parts(0), "$1")
                            Parameters.Add(Parameter, Parts(0))
                        End If
                        Parameter = Nothing
                    End If
                ' A lone switch turns any pending name into True, then waits for its own value: -v
                ' -o file.txt gives v = True and o = "file.txt".
                Case 2
                    If Not Parameter Is Nothing Then
                        If Not Parameters.Contains(Parameter) Then Parameters.Add(Parameter, True)
                    End If
                    Parameter = Parts(1)
                Case 3
                    If Not Parameter Is Nothing Then
                        If Not Parameters.Contains(Parameter) Then Parameters.Add(Parameter, True)
                    End If
                    Parameter = Parts(1)
                    If Not Parameters.Contains(Parameter) Then
                        Parts(2) = Remover.Replace(Parts(2), "$1")
                        Parameters.Add(Parameter, Parts(2))
                    End If
                    Parameter = Nothing
            End Select
        Next

        ' A name still waiting at the end becomes True.
        If Not Parameter Is Nothing Then
            If Not Parameters.Contains(Parameter) Then Parameters.Add(Parameter, True)
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal Param As String) As Object
        Get
            ' Yields a String or True; Hashtable returns Nothing for a name that never appeared.
            Return Parameters(Param)
        End Get
    End Property

End Class

#End Region

#Region "Variablen Zeiger"

Namespace VarPointer

    ''' <summary>
    ''' Each of these classes boxes one value in the public field var so every holder of the
    ''' instance sees and can change it; the parameterless constructor leaves var at its type's
    ''' default.
    ''' </summary>
    Public Class TObjVar
        Public [var] As Object
        Sub New(ByVal [var] As Object)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TStrVar
        Public [var] As String
        Sub New(ByVal [var] As String)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TCharVar
        Public [var] As Char
        Sub New(ByVal [var] As Char)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TBoolVar
        Public [var] As Boolean
        Sub New(ByVal [var] As Boolean)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TByteVar
        Public [var] As Byte
        Sub New(ByVal [var] As Byte)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TShortVar
        Public [var] As Short
        Sub New(ByVal [var] As Short)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TSingleVar
        Public [var] As Single
        Sub New(ByVal [var] As Single)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TIntVar
        Public [var] As Integer
        Sub New(ByVal [var] As Integer)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TLongVar
        Public [var] As Long
        Sub New(ByVal [var] As Long)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TDoubleVar
        Public [var] As Double
        Sub New(ByVal [var] As Double)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TDecimalVar
        Public [var] As Decimal
        Sub New(ByVal [var] As Decimal)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

    Public Class TDateVar
        Public [var] As Date
        Sub New(ByVal [var] As Date)
            Me.var = [var]
        End Sub
        Sub New()

        End Sub
    End Class

End Namespace

#End Region

#Region "MemTable"
''' <summary>
''' Fixed after construction: handlers get the row, the DataRowAction and the OldValues array passed
''' in.
''' </summary>
Public Class TMemRowChangeEventArgs
    Inherits System.EventArgs
    Private _row As TMemRow
    Private _action As System.Data.DataRowAction
    Private _OldValues() As Object

    Public Sub New(ByVal row As TMemRow, ByVal action As System.Data.DataRowAction, ByVal OldValues() As Object)
        _row = row
        _action = action
        ' The array is stored as given, not copied, so later changes to it show through OldValues.
        _OldValues = OldValues
    End Sub

    Public ReadOnly Property Action() As System.Data.DataRowAction
        Get
            Return _action
        End Get
    End Property

    Public ReadOnly Property OldValues() As Object()
        Get
            Return _OldValues
        End Get
    End Property

    Public ReadOnly Property Row() As TMemRow
        Get
            Return _row
        End Get
    End Property

End Class

''' <summary>
''' ProposedValue is the only writable property here, so a handler can replace the value it carries.
''' </summary>
Public Class TMemColumnChangeEventArgs
    Inherits System.EventArgs
    Private _column As TMemColumn = Nothing
    Private _row As TMemRow = Nothing
    Private _proposedValue As Object = Nothing


    Public Sub New(ByVal row As TMemRow, ByVal column As TMemColumn, ByVal value As Object)
        _column = column
        _row = row
        _proposedValue = value
    End Sub

    Public ReadOnly Property Column() As TMemColumn
        Get
            Return _column
        End Get
    End Property

    Public Property ProposedValue() As Object
        Get
            Return _proposedValue
        End Get
        Set(ByVal Value As Object)
            _proposedValue = Value
        End Set
    End Property

    Public ReadOnly Property Row() As TMemRow
        Get
            Return _row
        End Get
    End Property

End Class


#End Region

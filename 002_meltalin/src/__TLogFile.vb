' A TextWriter that appends text to a log file, optionally stamps lines with the date and time,
' and rolls the file over once it reaches a size limit. Each real write runs BeforeWrite to open
' the file if needed, writes through a TextWriter.Synchronized wrapper, then runs AfterWrite.
' AfterWrite closes the file again when AutoOpenClose is set and checks the split size. Typed
' overloads turn their value into a string and forward to the String or Char-array overloads,
' which take the instance lock through MethodImplOptions.Synchronized.
Imports System.Runtime.CompilerServices

Public Class __TLogFile
    Inherits System.IO.TextWriter

    ''' <summary>
    ''' True opens and closes the file around every write, so no handle is held between writes.
    ''' False keeps the file open until CloseFile or Dispose.
    ''' </summary>
    Public AutoOpenClose As Boolean = True
    ''' <summary>
    ''' Applies only to the String and Char-array WriteLine overloads and the overloads that forward
    ''' to them. Write and the empty WriteLine never add a stamp.
    ''' </summary>
    Public EnableTimeStamp As Boolean = True

    ''' <summary>
    ''' StreamWriter is the raw file writer and _TextWriter is its synchronized wrapper. IsOpen
    ''' looks only at the wrapper, and both are set and cleared together.
    ''' </summary>
    Private StreamWriter As System.IO.StreamWriter
    Private _TextWriter As System.IO.TextWriter
    Private ReadOnly Property TextWriter As System.IO.TextWriter
        Get
            Return Me._TextWriter
        End Get
    End Property
    ''' <summary>
    ''' Size limit in bytes; zero or less turns splitting off.
    ''' </summary>
    Private SplitSize As Integer = 0
    Private FilePath As String = ""

    Public Sub test()
    End Sub

    ''' <summary>
    ''' The file is not opened here; the first write opens it through BeforeWrite.
    ''' </summary>
    Public Sub New(ByVal FilePath As String)
        Me.FilePath = FilePath
    End Sub

    Public Sub New(ByVal FilePath As String, ByVal SplitSizeInBytes As Integer)
        Me.New(FilePath)
        Me.SplitSize = SplitSizeInBytes
    End Sub

    Public Sub New(ByVal FilePath As String, ByVal Open As Boolean)
        Me.New(FilePath)
        If Open Then Me.OpenFile()
    End Sub

    Public Sub New(ByVal FilePath As String, ByVal SplitSizeInBytes As Integer, ByVal Open As Boolean)
        Me.New(FilePath)
        Me.SplitSize = SplitSizeInBytes
        If Open Then Me.OpenFile()
    End Sub

    Public Sub OpenFile()
        If Me.IsOpen Then Exit Sub
        ' Opens in append mode, so earlier log content is kept.
        StreamWriter = New IO.StreamWriter(Me.FilePath, True, CVert.DefaultEncoding)
        Me._TextWriter = System.IO.TextWriter.Synchronized(StreamWriter)
    End Sub

    Public Sub CloseFile()
        If Me.IsOpen = False Then Exit Sub
        Me._TextWriter.Close()
        StreamWriter.Close()
        ' Clearing both fields makes IsOpen False, so OpenFile can open the file again.
        StreamWriter = Nothing
        Me._TextWriter = Nothing
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Not (Me._TextWriter Is Nothing)
        End Get
    End Property

    Private Sub CheckSplit()
        If SplitSize < 1 Then Exit Sub
        If FileLen(Me.FilePath) < Me.SplitSize Then Exit Sub
        Me.CloseFile()
        Dim NewFilePath As String = Me.FilePath

        Dim idx = Me.FilePath.LastIndexOf(".")
        If idx > -1 Then
            ' The rolled file gets an underscore and the current date and time, in the pattern
            ' yyyy_MM_dd__HH-mm-ss, inserted before the last dot or appended when there is none.
            ' For example, app.log becomes app_ plus the stamp plus .log.
            NewFilePath = NewFilePath.Insert(idx, Now.ToString("%_yyyy_MM_dd__HH-mm-ss"))
        Else
            NewFilePath &= Now.ToString("%_yyyy_MM_dd__HH-mm-ss")
        End If
        ' A second split within the same second finds the stamped file there already, and the text
        ' is added to it. After that, the next write creates a fresh file at FilePath.
        If IO.File.Exists(NewFilePath) Then
            IO.File.AppendAllText(NewFilePath, IO.File.ReadAllText(Me.FilePath, CVert.DefaultEncoding), CVert.DefaultEncoding) : IO.File.Delete(Me.FilePath)
        Else
            Rename(Me.FilePath, NewFilePath)
        End If

        ' In keep-open mode the writer is reopened here, which creates a new empty file at
        ' FilePath. In auto mode the next write does that.
        If Me.AutoOpenClose = False Then Me.OpenFile()
    End Sub

    ''' <summary>
    ''' Reports the same encoding that OpenFile uses for the file.
    ''' </summary>
    Public Overrides ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return CVert.DefaultEncoding
        End Get
    End Property

#Region "Dispose"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.CloseFile()
    End Sub
#End Region

#Region "Overrides"
#Region "WriteSeperator"
    Public Sub WriteSeperator()
    End Sub
#End Region

#Region "WriteLine"
    Private Sub BeforeWrite()
        Me.OpenFile()
    End Sub

    ''' <summary>
    ''' In auto mode, closing first flushes the StreamWriter, so the size CheckSplit reads includes
    ''' the text just written. The split check runs after every write, even one that threw.
    ''' </summary>
    Private Sub AfterWrite()
        If Me.AutoOpenClose Then Me.CloseFile()
        Me.CheckSplit()
    End Sub

    ''' <summary>
    ''' Writes through the raw StreamWriter instead of the wrapper and adds no timestamp.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overrides Sub WriteLine()
        Me.BeforeWrite()
        Try
            Me.StreamWriter.WriteLine()
        Finally
            Me.AfterWrite()
        End Try
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Boolean)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Char)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As String)
        ' The timestamp is taken at the call, before waiting for the instance lock.
        Me.WriteLine(value, Now)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Sub WriteLine(ByVal value As String, ByVal Datum As Date)
        Me.BeforeWrite()
        Try
            ' Concatenating a Date with & uses Visual Basic's default date-to-string conversion,
            ' which gives lines like [date time] message.
            If Me.EnableTimeStamp Then Me.TextWriter.Write("[" & Datum & "] ")
            Me.TextWriter.WriteLine(value)
        Finally
            Me.AfterWrite()
        End Try
    End Sub

    Public Overrides Sub WriteLine(ByVal buffer As Char(), ByVal index As Integer, ByVal count As Integer)
        Me.WriteLine(buffer, index, count, Now)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Sub WriteLine(ByVal buffer As Char(), ByVal index As Integer, ByVal count As Integer, ByVal Datum As Date)
        Me.BeforeWrite()
        Try
            If Me.EnableTimeStamp Then Me.TextWriter.Write("[" & Datum & "] ")
            Me.TextWriter.WriteLine(buffer, index, count)
        Finally
            Me.AfterWrite()
        End Try
    End Sub


    Public Overrides Sub WriteLine(ByVal value As Decimal)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Double)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Integer)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Long)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Single)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal format As String, ByVal arg0 As Object)
        ' These format overloads call String.Format without FormatProvider, unlike the Write
        ' format overloads below.
        Me.WriteLine(String.Format(format, arg0))
    End Sub

    Public Overrides Sub WriteLine(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
        Me.WriteLine(String.Format(format, arg0, arg1))
    End Sub

    Public Overrides Sub WriteLine(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
        Me.WriteLine(String.Format(format, arg0, arg1, arg2))
    End Sub

    Public Overrides Sub WriteLine(ByVal format As String, ByVal ParamArray arg() As Object)
        Me.WriteLine(String.Format(format, arg))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As Object)
        ' A Nothing value is logged as the literal text Nothing.
        If value Is Nothing Then
            Me.WriteLine("Nothing")
        Else
            Me.WriteLine(value.ToString())
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal value As UInteger)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub WriteLine(ByVal value As ULong)
        Me.WriteLine(value.ToString(Me.FormatProvider))
    End Sub
#End Region

#Region "Write"
    Public Overrides Sub Write(ByVal value As Boolean)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As Char)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overrides Sub Write(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
        Me.BeforeWrite()
        Try
            Me.TextWriter.Write(buffer, index, count)
        Finally
            Me.AfterWrite()
        End Try
    End Sub

    Public Overrides Sub Write(ByVal value As Decimal)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As Double)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As Integer)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As Long)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As Single)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overrides Sub Write(ByVal value As String)
        Me.BeforeWrite()
        Try
            Me.TextWriter.Write(value)
        Finally
            Me.AfterWrite()
        End Try
    End Sub

    Public Overrides Sub Write(ByVal format As String, ByVal arg0 As Object)
        Me.Write(String.Format(Me.FormatProvider, format, arg0))
    End Sub

    Public Overrides Sub Write(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
        Me.Write(String.Format(Me.FormatProvider, format, arg0, arg1))
    End Sub

    Public Overrides Sub Write(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
        Me.Write(String.Format(Me.FormatProvider, format, arg0, arg1, arg2))
    End Sub

    Public Overrides Sub Write(ByVal format As String, ByVal ParamArray arg() As Object)
        Me.Write(String.Format(Me.FormatProvider, format, arg))
    End Sub

    Public Overrides Sub Write(ByVal value As Object)
        If value Is Nothing Then
            Me.Write("Nothing")
        Else
            Me.Write(value.ToString())
        End If
    End Sub

    Public Overrides Sub Write(ByVal value As UInteger)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub

    Public Overrides Sub Write(ByVal value As ULong)
        Me.Write(value.ToString(Me.FormatProvider))
    End Sub
#End Region
#End Region
End Class

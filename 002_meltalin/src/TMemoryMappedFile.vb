Imports System.Runtime.InteropServices
Imports meltalin.Api

''' <summary>
''' A named Win32 file mapping in the paging file (Windows only), shared between processes by its name.
''' </summary>
Public Class TMemoryMappedFile
    Private Handle As IntPtr

    Private Sub New(ByVal Handle As IntPtr)
        If Handle = IntPtr.Zero Then Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error)
        Me.Handle = Handle
    End Sub

    Public Shared Function Create(ByVal Protection As Kernel32.MapProtection, ByVal Size As Integer, ByVal Name As String) As TMemoryMappedFile
        Return New TMemoryMappedFile(Kernel32.CreateFileMapping(New IntPtr(-1), IntPtr.Zero, Protection, 0, Size, Name))
    End Function

    Public Shared Function Open(ByVal Access As Kernel32.MapAccess, ByVal Name As String) As TMemoryMappedFile
        Return New TMemoryMappedFile(Kernel32.OpenFileMapping(Access, False, Name))
    End Function

    Public Function MapView2(ByVal Access As Kernel32.MapAccess, ByVal Offset As Integer, ByVal Size As Integer) As TMemoryMappedFileView
        Dim Address = Kernel32.MapViewOfFile(Handle, Access, 0, Offset, New IntPtr(Size))
        If Address = IntPtr.Zero Then Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error)
        Return New TMemoryMappedFileView(Address)
    End Function

    Public Sub Close()
        Kernel32.CloseHandle(Handle)
    End Sub
End Class

''' <summary>
''' A mapped view of a TMemoryMappedFile; offsets count from the start of the view.
''' </summary>
Public Class TMemoryMappedFileView
    Private Address As IntPtr

    Friend Sub New(ByVal Address As IntPtr)
        Me.Address = Address
    End Sub

    Public Sub WriteInteger(ByVal Value As Integer, ByVal Offset As Integer)
        Marshal.WriteInt32(Address, Offset, Value)
    End Sub

    Public Function ReadInteger(ByVal Offset As Integer) As Integer
        Return Marshal.ReadInt32(Address, Offset)
    End Function

    ''' <summary>
    ''' Writes the whole buffer at Offset.
    ''' </summary>
    Public Sub Write(ByVal Buffer() As Byte, ByVal Offset As Integer)
        Marshal.Copy(Buffer, 0, IntPtr.Add(Address, Offset), Buffer.Length)
    End Sub

    ''' <summary>
    ''' Fills the whole buffer from Offset and returns its length.
    ''' </summary>
    Public Function Read(ByVal Buffer() As Byte, ByVal Offset As Integer) As Integer
        Marshal.Copy(IntPtr.Add(Address, Offset), Buffer, 0, Buffer.Length)
        Return Buffer.Length
    End Function

    Public Sub Close()
        Kernel32.UnmapViewOfFile(Address)
    End Sub
End Class

Namespace Api
    ''' <summary>
    ''' Win32 file mappings (kernel32.dll, Windows only), used by TMemoryMappedFile.
    ''' </summary>
    Public NotInheritable Class Kernel32
        ''' <summary>
        ''' Protection for CreateFileMapping's flProtect, which TMemoryMappedFile.Create passes
        ''' through unchanged.
        ''' </summary>
        Public Enum MapProtection As Integer
            PageReadWrite = &H4
        End Enum

        Public Enum MapAccess As Integer
            ''' <summary>
            ''' Used both as OpenFileMapping's desired access and as the access of a view from
            ''' MapViewOfFile.
            ''' </summary>
            FileMapAllAccess = &HF001F
        End Enum

        ''' <summary>
        ''' TMemoryMappedFile.Create passes hFile as -1, so the mapping lives in the paging file;
        ''' the size is split into high and low 32-bit halves, and a zero handle means failure.
        ''' </summary>
        Public Declare Auto Function CreateFileMapping Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpAttributes As IntPtr, ByVal flProtect As MapProtection, ByVal dwMaximumSizeHigh As Integer, ByVal dwMaximumSizeLow As Integer, ByVal lpName As String) As IntPtr
        Public Declare Auto Function OpenFileMapping Lib "kernel32.dll" (ByVal dwDesiredAccess As MapAccess, ByVal bInheritHandle As Boolean, ByVal lpName As String) As IntPtr
        ''' <summary>
        ''' The view length is IntPtr because SIZE_T is pointer-sized; a zero address means failure.
        ''' </summary>
        Public Declare Function MapViewOfFile Lib "kernel32.dll" (ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As MapAccess, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As IntPtr) As IntPtr
        Public Declare Function UnmapViewOfFile Lib "kernel32.dll" (ByVal lpBaseAddress As IntPtr) As Boolean
        Public Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
    End Class
End Namespace

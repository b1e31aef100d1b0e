Imports System.IO
Imports System.Windows

Partial Public Class Application

    ''' <summary>
    ''' This is compared with the integer downloaded from the version file. Any larger remote value
    ''' triggers a full download.
    ''' </summary>
    Public Const AppVersion As Integer = 4
    Private UpdateWin As UpdateWin
    ''' <summary>
    ''' This relative folder is probed by LoadAssembly. A libpath line without exactly one "=" sets
    ''' it to empty, which turns LoadAssembly off.
    ''' </summary>
    Private LibPath As String = "system\lib\"
    ''' <summary>
    ''' When true, LoadAssembly fetches SharpZipLib from the server instead of reading it from
    ''' LibPath.
    ''' </summary>
    Private DownLoadZipLib As Boolean = False
    Public Quit As Boolean = False

    ''' <summary>
    ''' Pumps the WinForms message loop so the update window repaints during the blocking downloads.
    ''' </summary>
    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        Try

            Dim installed As Boolean = False
            If File.Exists("lanmedor.ScriptEditor.cfg") Then
                Dim cfg As String = System.IO.File.ReadAllText("lanmedor.ScriptEditor.cfg", System.Text.Encoding.UTF8)
                ' Splitting on both CR and LF, with empty entries removed, accepts either line
                ' ending. Because lines split on every "=", a line such as "libpath=a=b" has three
                ' parts and clears LibPath.
                Dim lines() As String = cfg.Split(vbNewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                For Each line In lines
                    Dim s() As String = line.Split("=".ToCharArray)
                    If s.Length >= 1 Then
                        Select Case s(0)
                            Case "installed"
                                If s.Length = 2 AndAlso s(1) = "1" Then installed = True
                            Case "libpath"
                                If s.Length = 2 Then
                                    LibPath = s(1)
                                Else
                                    LibPath = ""
                                End If
                        End Select
                    End If
                Next
            End If

            ' Load Assemblies from LibPath
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf LoadAssembly

            ' Running as the main exe while the update exe still exists means an update has just
            ' finished. The file is deleted with up to ten tries one second apart, since the
            ' updater may still hold it.
            If File.Exists("lanmedor.ScriptEditor.update.exe") AndAlso Not GetType(Application).Assembly.Location.Contains("lanmedor.ScriptEditor.update.exe") Then
                For i = 0 To 9
                    Try
                        File.Delete("lanmedor.ScriptEditor.update.exe")
                        Exit For
                    Catch ex As Exception
                        System.Threading.Thread.Sleep(1000)
                    End Try
                Next i
                UpdateWin = New UpdateWin
                UpdateWin.Show()

                UpdateWin.tbStatus.Text = "Software update complete. Application is installed in the following directory: " & vbNewLine & vbNewLine &
                    Environment.CurrentDirectory

            End If

            ' Running as the update copy: it overwrites the main exe with itself, starts it and
            ' exits. The new main exe then removes the update copy through the branch above.
            If GetType(Application).Assembly.Location.Contains("lanmedor.ScriptEditor.update.exe") Then
                ' Aktualisiere die Anwendung -> Kopiere mich
                File.Copy("lanmedor.ScriptEditor.update.exe", "lanmedor.ScriptEditor.exe", True)
                System.Diagnostics.Process.Start("lanmedor.ScriptEditor.exe")
                Environment.Exit(0)
                Quit = True
                Exit Sub
            End If

            Dim appPath As String = ""
            Dim downloadCount As Boolean = False
            ' The ScriptClient pdb inside LibPath serves as the marker that the libraries are
            ' present. Without it, the home folder is the current directory when installed,
            ' otherwise a folder on the desktop.
            If Not File.Exists(LibPath & "lanmedor.ScriptClient.pdb") Then

                If installed Then
                    appPath = Environment.CurrentDirectory & "\"
                Else
                    appPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\lanmedor.ScriptEditor\"
                End If

                If Not Directory.Exists(appPath) Then
                    Directory.CreateDirectory(appPath)
                End If

                ' This overwrites any config in that folder with only installed=1, so a custom
                ' libpath there is dropped.
                File.WriteAllText(appPath & "lanmedor.ScriptEditor.cfg", "installed=1")

                If File.Exists(appPath & LibPath & "lanmedor.ScriptClient.pdb") Then
                    ' Lib exists -> start it
                    Dim psi As New System.Diagnostics.ProcessStartInfo(appPath & "lanmedor.ScriptEditor.exe")
                    psi.WorkingDirectory = appPath
                    System.Diagnostics.Process.Start(psi)
                    Environment.Exit(0)
                    Quit = True

                    Exit Sub
                Else
                    downloadcount = True
                End If

            Else
                ' The reply is converted with CType. A non-numeric reply throws and ends up in the
                ' outer Catch.
                Using wc As New System.Net.WebClient
                    Dim ver As Integer = CType(wc.DownloadString("http://lanmedor.example/download/lanmedor.scripteditor/version.txt"), Integer)
                    If ver > AppVersion Then downloadcount = True
                End Using
            End If

            ' On the path where the libraries are present but outdated, appPath is still empty, so
            ' the files are extracted relative to the current directory.
            If downloadcount Then
                ' Load ZIP Lib and Download Editor
                UpdateWin = New UpdateWin
                UpdateWin.Show()

                DoEvents()
                Using wc As New System.Net.WebClient
                    ' This is set before TZipArchive is first used, so that when SharpZipLib is
                    ' requested it is loaded from downloaded bytes.
                    DownLoadZipLib = True
                    If File.Exists(LibPath & "ICSharpCode.SharpZipLib.dll") Then File.Delete(LibPath & "ICSharpCode.SharpZipLib.dll")
                    Dim data() As Byte = wc.DownloadData("http://lanmedor.example/download/lanmedor.scripteditor/lanmedor.ScriptEditor.zip")
                    Dim s As New System.IO.MemoryStream(data)
                    DoEvents()
                    ' Extract
                    Dim zipArchive As New TZipArchive(s)
                    ' Extract App
                    For Each entry In zipArchive.GetFiles
                        ' The editor exe is written under the update name while every other entry
                        ' keeps its archive path. The update copy is then started and takes over
                        ' through the branch at the top.
                        If entry.Contains("lanmedor.ScriptEditor.exe") Then
                            zipArchive.ExtractFile(entry, appPath, "lanmedor.ScriptEditor.update.exe")
                        Else
                            zipArchive.ExtractFile(entry, appPath, entry)
                        End If
                        DoEvents()
                    Next

                End Using
                Dim psi_ As New System.Diagnostics.ProcessStartInfo(appPath & "lanmedor.ScriptEditor.update.exe")
                psi_.WorkingDirectory = appPath
                System.Diagnostics.Process.Start(psi_)
                Environment.Exit(0)
                Quit = True

                Exit Sub

            End If

            ' After switching to a LibPath layout, dll and pdb files left in the working directory
            ' are deleted, except the editor's own files.
            If installed AndAlso LibPath <> "" AndAlso File.Exists("lanmedor.ScriptClient.pdb") Then

                ' Cleanup
                Dim di As DirectoryInfo = New DirectoryInfo(Environment.CurrentDirectory)
                For Each fi As FileInfo In di.GetFiles()
                    If Not fi.Name.Contains("lanmedor.ScriptEditor.") Then
                        If fi.Extension = ".pdb" OrElse fi.Extension = ".dll" Then
                            fi.Delete()
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
            ' Any startup failure is only shown in a message box; it is not rethrown.
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Function LoadAssembly(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly

        If LibPath = "" Then Return Nothing

        Dim name() As String = args.Name.Split(",".ToCharArray)
        Try
            If args.Name.Contains("ICSharpCode.SharpZipLib") AndAlso DownLoadZipLib Then
                ' Special case
                Using wc As New System.Net.WebClient
                    Dim data As Byte() = wc.DownloadData("http://lanmedor.example/download/lanmedor.scripteditor/ICSharpCode.SharpZipLib.dll")
                    Return System.Reflection.Assembly.Load(data)
                End Using
            ElseIf Not name(0).Contains("\\") AndAlso File.Exists(LibPath & name(0) & ".dll") Then
                ' Load Dynamic from LibPath
                Return System.Reflection.Assembly.LoadFile(Environment.CurrentDirectory & "\" & LibPath & name(0) & ".dll")
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' Returning Nothing leaves the runtime to fail the load in the usual way.
        Return Nothing
    End Function

End Class

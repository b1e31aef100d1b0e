Imports lanmedor.ScriptClient

Partial Public Class LoginWin
    Public Servers As TServerList
	
	Public Sub New() 
		
		' Dieser Aufruf ist erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        lbServer.Items.Clear()

        ' Items are added in list order, so a list box index equals the matching index in Servers,
        ' which the button handler relies on.
        Servers = EditorClient.GetServers()
        For Each s As TServer In Servers
            lbServer.Items.Add(s.Acronym)
        Next
        ' Preselects the entry whose acronym equals the saved one; if none matches, nothing is
        ' selected.
        lbServer.SelectedItem = Config.ServerAcronym

        tbLogin.Text = Config.Username
        tbPassword.Password = Config.Password
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' Without a selection the click does nothing and the window stays open.
        If lbServer.SelectedIndex < 0 Then Exit Sub
        Dim s As TServer = Servers(lbServer.SelectedIndex)

        Config.ServerAcronym = s.Acronym
        Config.HttpHost = s.Host
        Config.HttpPath = s.Path
        Config.ServerID = s.ServerID
        Config.Username = tbLogin.Text
        Config.Password = tbPassword.Password


        ' Auth is filled from Config only after Config holds the new selection and credentials.
        Auth.ServerUrl = Config.ServerUrl
        Auth.Username = Config.Username
        Auth.Password = Config.Password

        Me.Close()
    End Sub
End Class

Public Class TGlobalCommands
    Public Shared rcExecute As Windows.Input.RoutedCommand
    Public Property rcExecute2 As Windows.Input.RoutedCommand
End Class

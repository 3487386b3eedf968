''' <summary>
''' Shown modally by MainWindow at start: loads the config and user data from the web service into
''' the stores, logs in to the provider and refreshes missing or old channel files, then closes.
''' </summary>
Public Class splashscreen

    Public Sub New(_mainwindow As MainWindow)
        InitializeComponent()
        Owner = _mainwindow
    End Sub

    Private Async Sub Window_ContentRendered(sender As Object, e As EventArgs)
        Dim profile As userdetails = CType(Application.Current, Application).userprofile

        lblStatus.Text = "Getting config and user data..."
        ' A stored username asks for that user's data (type 1), otherwise only the config (type 0).
        MainWindow.strAllConfigAndUserData = Await generic.GetFullConfigAndUserData(If(String.IsNullOrEmpty(profile.Username), 0, 1))
        Dim strAll As String = MainWindow.strAllConfigAndUserData

        ' An empty section (the call failed) makes getConfig fall back to defaultOptions.
        MainWindow.getConfig(ParseSection(strAll, "CONFIG"))
        LoadFavourites(ParseSection(strAll, "FAVOURITES"))
        LoadWatchlist(ParseSection(strAll, "WATCHLIST"))
        LoadPlaylist(ParseSection(strAll, "PLAYLIST"))
        LoadBookmarks(ParseSection(strAll, "BOOKMARKS"))
        LoadAlerts(ParseSection(strAll, "ALERTS"))
        LoadRecordingSchedule(ParseSection(strAll, "RECORDING SCHEDULE"))
        lblStatus.Text = LoadEPG(ParseSection(strAll, "EPG AVAILABLE"))
        MainWindow.strUserPIN = ParseSection(strAll, "USER PIN")

        If Not String.IsNullOrEmpty(profile.Username) AndAlso Not String.IsNullOrEmpty(profile.Password) Then
            lblStatus.Text = "Logging in..."
            Await profile.GetSubInfo()
        End If

        ' Refreshing needs a connected profile, as the Refresh Channels button does.
        If CheckChannelFiles() AndAlso profile.AlphaConnected Then ShowChannelUpdate(Me)
        Close()
    End Sub

End Class

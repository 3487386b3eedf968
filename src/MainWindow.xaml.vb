Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Devices
Imports Newtonsoft.Json
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Threading
Imports System.Windows.Input
Imports LibVLCSharp.Shared
Imports System.Threading
Imports System.Linq
Imports System.Windows.Media.Animation
Imports System.Data

Partial Public Class MainWindow
    Inherits Window

#Region "Subs"

    Private Sub SetOperatingMode(ByVal bytMode As Byte)

        'This is a global sub that controls the look and interface of the screen
        'based on bytMode.  Some buttons are disabled if bytMode = 0 (No Playlist loaded) for example
        'while others are disabled for live tv and not disabled for tv catchup.
        With Me


            Select Case bytMode

                Case 0

                    'Case 0 means there is no Alpha connected, disable everything bar the volume button
                    btnEPG.IsEnabled = False
                    btnSearch.IsEnabled = False
                    btnChannelManager.IsEnabled = False
                    btnRefreshChannels.IsEnabled = False
                    btnPlayPause.IsEnabled = False
                    btnStop.IsEnabled = False
                    btnRewind.IsEnabled = False
                    btnFastForward.IsEnabled = False
                    btnFullScreen.IsEnabled = False
                    btnPopOut.IsEnabled = False
                    btnAspectRatio.IsEnabled = False
                    btnRecordStartStop.IsEnabled = False
                    btnBookmarkPosition.IsEnabled = False
                    btnBookmarkPosition.Visibility = Visibility.Hidden
                    btnCastingStartStop.IsEnabled = False
                    btnVolumeToggle.IsEnabled = True


                Case OperatingModes.Channels

                    'Case 1 means we are operating in Live TV Mode

                    'If the player is running then make sure it is stopped
                    If playingTimer.IsEnabled = True Then
                        mediabuttons.StopPressed()
                    End If

                    'enable the EPG,Search and channel manager and refresh buttons
                    btnEPG.IsEnabled = True
                    btnSearch.IsEnabled = True
                    btnChannelManager.IsEnabled = True
                    btnRefreshChannels.IsEnabled = True

                    'Get rid of any channel data so as to not slow the application down
                    Channels = Nothing
                    TvShows = Nothing
                    TvShowData = Nothing
                    Movies = Nothing

                    ChannelList = Nothing
                    TVList = Nothing
                    MovieList = Nothing


                    'enable and disable media control buttons as appropriate
                    btnPlayPause.IsEnabled = True
                    btnStop.IsEnabled = True
                    btnRewind.IsEnabled = False
                    btnFastForward.IsEnabled = False
                    btnFullScreen.IsEnabled = True
                    btnPopOut.IsEnabled = True
                    btnAspectRatio.IsEnabled = True
                    btnRecordStartStop.IsEnabled = True
                    btnBookmarkPosition.IsEnabled = False
                    btnBookmarkPosition.Visibility = Visibility.Hidden
                    btnCastingStartStop.IsEnabled = True
                    btnVolumeToggle.IsEnabled = True

                    'This MS control is apparently not bound and it has to be done manually
                    '(or I can't work out how to automate that)
                    lblTotalRunningTime.Text = "00:00:00"

                    'Set the progress bar value to zero
                    pbrProgressBar.Value = 0

                    'Only display the multiview button if more than one connection is allowed
                    'The actual number of allowable channels is set manually on the xaml of the btnMultiview grid
                    If profile.SubMaxConnections > 1 Then
                        btnMultiview.Visibility = Visibility.Visible
                        btnMultiview.ToolTip = "Multiview"
                    Else
                        btnMultiview.Visibility = Visibility.Hidden
                    End If

                    'Clear out the channel list if you are coming here from Play back TV mode
                    If ChannelList IsNot Nothing Then
                        ChannelList.Clear()
                    End If

                    'Set the Binding Cell of the datagrid to the Channel Name column 
                    DirectCast(dgChannels.Columns(0), DataGridTextColumn).Binding = New Binding("ChannelName")
                    dgChannels.ItemsSource = ChannelList

                    'Update the title bar (Total number of channels)
                    UpdateChannelListCount(bytMode, dgChannels, False)

                    'These will always be allowed in live tv mode or replay mode
                    imgBookmark.Visibility = Visibility.Hidden
                    imgPlaylist.Visibility = Visibility.Hidden

                    'Reset (and repopulate) the category datagrid
                    PopulateCategory(OperatingModes.Channels, dgCategory, Nothing)

                Case OperatingModes.Series

                    'Case 2 means that we are back to Play back TV mode

                    'If the player is running then make sure it is stopped
                    If playingTimer.IsEnabled = True Then
                        mediabuttons.StopPressed()
                    End If

                    imgFavouriteChannel.Visibility = Visibility.Hidden
                    imgHidden.Visibility = Visibility.Hidden

                    'disable the EPG button and enable the Search, channel manager and refresh buttons
                    btnEPG.IsEnabled = False
                    btnSearch.IsEnabled = True
                    btnChannelManager.IsEnabled = True
                    btnRefreshChannels.IsEnabled = True

                    'Get rid of any channel data (or tvshow or movie for that matter)
                    'so as to not slow the application down
                    Channels = Nothing
                    TvShows = Nothing
                    TvShowData = Nothing
                    Movies = Nothing

                    ChannelList = Nothing
                    TVList = Nothing
                    MovieList = Nothing

                    'enable and disable media control buttons as appropriate
                    btnPlayPause.IsEnabled = True
                    btnStop.IsEnabled = True
                    btnRewind.IsEnabled = True
                    btnFastForward.IsEnabled = True
                    btnFullScreen.IsEnabled = True
                    btnPopOut.IsEnabled = True
                    btnAspectRatio.IsEnabled = True
                    btnRecordStartStop.IsEnabled = False 'False as you cant record TV shows in Stingray
                    btnBookmarkPosition.IsEnabled = True 'Save Position is always true in play back TV mode
                    btnBookmarkPosition.Visibility = Visibility.Visible
                    btnCastingStartStop.IsEnabled = True
                    btnVolumeToggle.IsEnabled = True


                    'Set the progress bar value to zero
                    pbrProgressBar.Value = 0

                    'We cannot digest multiple channel in this mode
                    btnMultiview.Visibility = Visibility.Hidden

                    'Clear out the channel list if you are coming here from Live TV Mode
                    If TVList IsNot Nothing Then
                        TVList.Clear()
                    End If

                    'Set the Binding Cell of the datagrid to the correct column
                    DirectCast(dgChannels.Columns(0), DataGridTextColumn).Binding = New Binding("ShowName")
                    dgChannels.ItemsSource = TVList

                    'Update the title bar (Total number of channels)
                    UpdateChannelListCount(bytMode, dgChannels, False)

                    'We cannot bookmark the play list in this mode
                    'so only the unwatchlisted icon is displayed
                    SetBookmarkUNAIcon(bytMode)

                    'And we cannot add this channel to a playlist so only the 
                    'see a list of playlists icon is visible
                    SetPlaylistUNAIcon(bytMode)

                    'Reset (and repopulate) the category datagrid
                    PopulateCategory(OperatingModes.Series, dgCategory, Nothing)

                Case OperatingModes.Movies

                    'If the player is running then make sure it is stopped
                    If playingTimer.IsEnabled = True Then
                        mediabuttons.StopPressed()
                    End If

                    imgFavouriteChannel.Visibility = Visibility.Hidden
                    imgHidden.Visibility = Visibility.Hidden

                    'disable the EPG button and enable the Search, channel manager and refresh buttons
                    btnEPG.IsEnabled = False
                    btnSearch.IsEnabled = True
                    btnChannelManager.IsEnabled = True
                    btnRefreshChannels.IsEnabled = True

                    'Get rid of any channel data so as to not slow the application down
                    Channels = Nothing
                    TvShows = Nothing
                    TvShowData = Nothing
                    Movies = Nothing

                    ChannelList = Nothing
                    TVList = Nothing
                    MovieList = Nothing


                    'enable and disable media control buttons as appropriate
                    btnPlayPause.IsEnabled = True
                    btnStop.IsEnabled = True
                    btnRewind.IsEnabled = True
                    btnFastForward.IsEnabled = True
                    btnFullScreen.IsEnabled = True
                    btnPopOut.IsEnabled = True
                    btnAspectRatio.IsEnabled = True
                    btnRecordStartStop.IsEnabled = False
                    btnBookmarkPosition.IsEnabled = True
                    btnBookmarkPosition.Visibility = Visibility.Visible
                    btnCastingStartStop.IsEnabled = True
                    btnVolumeToggle.IsEnabled = True


                    'Set the progress bar value to zero
                    pbrProgressBar.Value = 0

                    'We cannot digest multiple channel in this mode
                    btnMultiview.Visibility = Visibility.Hidden

                    'Clear out the channel list if you are coming here from Live TV Mode
                    If TVList IsNot Nothing Then
                        TVList.Clear()
                    End If

                    'Set the Binding Cell of the datagrid to the Movie Name column 
                    DirectCast(dgChannels.Columns(0), DataGridTextColumn).Binding = New Binding("MovieName")
                    dgChannels.ItemsSource = MovieList

                    'Update the title bar (Total number of channels)
                    UpdateChannelListCount(bytMode, dgChannels, False)

                    'We cannot bookmark the play list in this mode
                    'so only the unwatchlisted icon is displayed
                    SetBookmarkUNAIcon(bytMode)

                    'And we cannot add this channel to a playlist so only the 
                    'see a list of playlists icon is visible
                    SetPlaylistUNAIcon(bytMode)

                    'Reset (and repopulate) the category datagrid
                    PopulateCategory(OperatingModes.Movies, dgCategory, Nothing)
            End Select

            bytOperatingMode = bytMode

        End With

    End Sub


#End Region

#Region "Functions"


    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click

        Me.Close()

    End Sub


    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click

        ShowSettings(Me)

    End Sub


    Private Sub dgCategory_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCategory.MouseLeftButtonUp

        CategoryClickedOrChanged()

    End Sub

    Private Sub CategoryClickedOrChanged()

        If dgCategory.SelectedIndex >= 0 Then

            'Get the selected category
            Dim selectedCategory As Category = TryCast(dgCategory.SelectedItem, Category)
            PopulateChannelList(bytOperatingMode, selectedCategory.CategoryID, selectedCategory.CategoryAttribute, dgChannels, Nothing)

        End If


    End Sub

    Public Shared Sub defaultOptions()

        'Create a default set of options to be inserted into the database
        strAlphaURL = "https://streams.example:443/"
        strLatestVersion = strAppVersion


    End Sub


    Private Sub UpdateUpdater(ByVal strLocation As String, ByVal strLatestVersion As String)

        'This makes sure that the updater is always up to date with the very latest version available

        If File.Exists(strLocation & "Updater.exe") Then

            'get the version of updater.exe
            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(strLocation & "Updater.exe")

            'Compare strings instead of integers as you don't want to have to change the Updater.exe every time
            'That would be annoying

            If versionInfo.FileVersion <> strUpdaterVersion Then

                'Download a fresh copy
                DownloadFileAsync(strGalvitecURL & "stingray/download/Updater.exe", strLocation & "Updater.exe")

            End If

        Else

            'There is no updater file so download it via asynch download
            DownloadFileAsync(strGalvitecURL & "stingray/download/Updater.exe", strLocation & "Updater.exe")

        End If


    End Sub

    Sub SetupVLC()

        'Create the Player (for viewing)
        libVLC = New LibVLC()
        castables.GetCastables(libVLC)
        libVLC.SetUserAgent("Stingray (MP4)", "Stingray (MP4)")
        Player = New MediaPlayer(libVLC)

        'And another one (for recording perhaps)
        Recorder = New MediaPlayer(libVLC)

        'Bind the Player to the videoview
        mainVideoView.MediaPlayer = Player

        'Set the player
        Player.AspectRatio = "Best Fit"
        Player.Scale = 0
        Player.EnableHardwareDecoding = True
        Player.SetAudioOutput("waveout")
        Player.EnableMouseInput = False

    End Sub


#End Region

#Region "Button Presses"

    Private Sub btnRefreshChannels_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshChannels.Click

        ShowChannelUpdate(Me)
        If bytOperatingMode > 0 Then PopulateCategory(bytOperatingMode, dgCategory)

    End Sub


    Private Sub btnLiveTV_Click(sender As Object, e As RoutedEventArgs) Handles btnLiveTV.Click

        If profile.AlphaConnected Then
            SetOperatingMode(OperatingModes.Channels)
        End If

    End Sub


#End Region

#Region "Populate Lists"

    Public Sub PopulateCategory(ByVal bytMode As Byte, ByVal dgDatagrid As DataGrid, Optional ByVal filteredCategories As List(Of Category) = Nothing)

        Try

            'Read the serialised categories
            Dim strJson As String = System.IO.File.ReadAllText(strDataPath & bytMode.ToString & "-cat")

            'DeSerialise it back into categories
            Categories = JsonConvert.DeserializeObject(Of List(Of Category))(strJson)

            'Filter the hidden categories here
            Select Case bytMode

                Case OperatingModes.Channels

                    'Mark any Category that is Hidden and set the flag on the favourites bar icon, 
                    'Mark any Category that is Locked
                    Dim blnFound As Boolean = False

                    For Each objHide In FavouritesStore.Instance.FaveList

                        If objHide.optionType = "H" Or objHide.optionType = "L" Then

                            'Find the Category related to this hide or lock request
                            Dim objCategory As Category = Categories.FirstOrDefault(Function(c) c.CategoryID = objHide.optionId And c.CategoryAttribute = vbNullChar)
                            If objHide.optionType = "H" Then
                                blnFound = True
                            End If

                            If objCategory IsNot Nothing Then
                                objCategory.CategoryAttribute = objHide.optionType
                            End If

                        End If

                    Next

                    'Add the favourites category
                    If dgDatagrid.Name <> "dgCMCategory" Then
                        Categories.Add(New Category With {.CategoryName = "** Favourites **", .CategoryID = "0000", .CategoryAttribute = "F"})
                    End If

                    If dgDatagrid.Name = "dgCategory" Or dgDatagrid.Name = "dgCMCategory" Then

                        'Delete the Hidden Categories
                        Select Case dgDatagrid.Name

                            Case "dgCategory"
                                Categories = Categories.Where(Function(c) c.CategoryAttribute <> "H").ToList

                            Case "dgCMCategory"
                                Categories = Categories.Where(Function(c) c.CategoryAttribute = vbNullChar).ToList

                        End Select

                        If blnFound = True Then
                            imgHidden.Visibility = Visibility.Visible
                        End If

                    End If

                    'Repeat the process for channels
                    strJson = System.IO.File.ReadAllText(strDataPath & bytMode.ToString & "-str")

                    'DeSerialise it back into channels
                    Channels = JsonConvert.DeserializeObject(Of List(Of channel))(strJson)

                    'Mark the favourite channels
                    For Each objFave In FavouritesStore.Instance.FaveList

                        If objFave.optionType = "F" Then

                            'Find the channel related to this favourite
                            Dim objChannel As channel = Channels.FirstOrDefault(Function(c) c.StreamID = objFave.optionId)

                            'Set the favourites attributre to F
                            If objChannel IsNot Nothing Then
                                objChannel.IsFavourite = True
                            End If

                        End If

                    Next

                    epg_mapping_store.Instance.InjectMappings()

                Case OperatingModes.Series, OperatingModes.Movies

                    'TV Show or Movie Mode

                    'Add the recently added category
                    Categories.Add(New Category With {.CategoryName = "** Recently Added **", .CategoryID = "0000", .CategoryAttribute = "R"})

                    strJson = System.IO.File.ReadAllText(strDataPath & bytMode.ToString & "-str")

                    'DeSerialise it back into channels

                    Select Case bytMode

                        Case OperatingModes.Series

                            TvShows = JsonConvert.DeserializeObject(Of List(Of tvshow))(strJson)

                            'Set any watchlists that exist
                            For Each objWatch In WatchlistStore.Instance.WatchlistList

                                'Find the tvshow related to this watchlist
                                Dim objShow As tvshow = TvShows.FirstOrDefault(Function(t) t.SeriesID = objWatch.SeriesOrMovieId)

                                'If it exists set the watchlist flag
                                If objShow IsNot Nothing Then
                                    objShow.OnWatchlist = True
                                End If

                            Next


                        Case OperatingModes.Movies
                            Movies = JsonConvert.DeserializeObject(Of List(Of movie))(strJson).Where(Function(m) Not String.IsNullOrEmpty(m.MovieName)).ToList()

                            'Set any watchlists that exist
                            For Each objWatch In WatchlistStore.Instance.WatchlistList

                                'Find the movie related to this watchlist
                                Dim objMovie As movie = Movies.FirstOrDefault(Function(m) m.MovieID = objWatch.SeriesOrMovieId)

                                'If it exists set the watchlist flag
                                If objMovie IsNot Nothing Then
                                    objMovie.OnWatchlist = True
                                End If

                            Next

                    End Select

            End Select

            'Add the filtered category if that flag is set
            If filteredCategories IsNot Nothing Then
                'Add the favourites category
                filteredCategories.Add(New Category With {.CategoryName = "** Favourites **", .CategoryID = "0000", .CategoryAttribute = "F"})
                filteredCategories.Sort(Function(a, b) a.CategoryName.CompareTo(b.CategoryName))
                dgDatagrid.ItemsSource = filteredCategories
            Else
                Categories.Sort(Function(a, b) a.CategoryName.CompareTo(b.CategoryName))
                dgDatagrid.ItemsSource = Categories
            End If

            Select Case bytMode

                Case OperatingModes.Channels
                    dgDatagrid.Columns(0).Header = "Categories" & " (" & dgDatagrid.Items.Count.ToString & ")"

                Case OperatingModes.Series, OperatingModes.Movies
                    dgDatagrid.Columns(0).Header = "Genres" & " (" & dgDatagrid.Items.Count.ToString & ")"

            End Select

        Catch ex As Exception

            ShowMessageBox("Could not load/parse Category/Channels")

        End Try


    End Sub

    Public Sub PopulateChannelList(ByVal bytMode As Byte, ByVal strCategoryId As String, ByVal chrCategoryAttribute As Char, ByVal dgDatagrid As DataGrid, Optional ByVal filteredChannels As List(Of channel) = Nothing)

        Select Case bytMode

            Case OperatingModes.Channels

                'Live tv mode
                With Me

                    If strCategoryId = "0000" Then

                        'Add the favourite channels
                        If filteredChannels IsNot Nothing Then
                            If filteredChannels.Count > 0 Then
                                ChannelList = filteredChannels.Where(Function(c) c.IsFavourite = True).ToList
                            Else
                                ChannelList = Channels.Where(Function(c) c.IsFavourite = True).ToList
                            End If
                        Else
                            ChannelList = Channels.Where(Function(c) c.IsFavourite = True).ToList
                        End If


                    Else

                        'If the category is locked then
                        If chrCategoryAttribute = "L" AndAlso blnPINEntered = False Then

                            'Show the locked icon and set the categoryid to Lock so 
                            'that you get absolutely nothing to display
                            imgLocked.Visibility = Visibility.Visible
                            strCategoryId = "LOCK"

                        Else

                            imgLocked.Visibility = Visibility.Hidden

                        End If

                        'And add the selected channels
                        If filteredChannels IsNot Nothing Then
                            If filteredChannels.Count > 0 Then
                                ChannelList = filteredChannels.Where(Function(c) c.CategoryID.Contains(strCategoryId)).ToList
                            Else
                                ChannelList = Channels.Where(Function(c) c.CategoryID.Contains(strCategoryId)).ToList
                            End If
                        Else
                            ChannelList = Channels.Where(Function(c) c.CategoryID.Contains(strCategoryId)).ToList
                        End If

                    End If

                    'If this is a copy of the whole channel list the remove any favourites that were added earlier
                    If dgDatagrid.Name = "dgCMChannels" Then
                        ChannelList = ChannelList.Where(Function(c) c.IsFavourite = False).ToList
                    End If

                    ChannelList.Sort(Function(a, b) a.ChannelName.CompareTo(b.ChannelName))

                    dgDatagrid.ItemsSource = ChannelList

                    'Update the title bar (Total number of channels)
                    UpdateChannelListCount(bytOperatingMode, dgDatagrid, False)

                End With

            Case OperatingModes.Series

                'TV Show mode
                If strCategoryId = "0000" Then

                    'Add only a few recent shows
                    TVList = TvShows.AsEnumerable.Reverse.Take(100).ToList

                Else

                    'Add the tv shows matching this genreid (or those starting with this letter)
                    TVList = TvShows.Where(Function(c) c.CategoryId.Contains(strCategoryId)).ToList

                End If

                'Sort them by show name
                TVList.Sort(Function(a, b) a.ShowName.CompareTo(b.ShowName))

                dgDatagrid.ItemsSource = TVList

                'Update the title bar (Total number of channels)
                UpdateChannelListCount(bytOperatingMode, dgDatagrid, False)


            Case OperatingModes.Movies

                'Movie mode
                If strCategoryId = "0000" Then

                    'Add only a few recent movies
                    MovieList = Movies.AsEnumerable.Reverse.Take(100).ToList

                Else

                    'Add the movies matching this genreid (or those starting with this letter)
                    MovieList = Movies.Where(Function(c) c.CategoryId.Contains(strCategoryId)).ToList

                End If

                'Sort them by movie name
                MovieList.Sort(Function(a, b) a.MovieName.CompareTo(b.MovieName))

                dgDatagrid.ItemsSource = MovieList

                'Update the title bar (Total number of channels)
                UpdateChannelListCount(bytOperatingMode, dgDatagrid, False)

        End Select

    End Sub

#End Region

End Class

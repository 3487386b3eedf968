Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports LibVLCSharp.Shared

Partial Public Class MainWindow
    Inherits System.Windows.Window

    'Core Lists and Variables
    Public ChannelList As List(Of channel)
    ''' <summary>
    ''' The username from this profile goes into every favourites and watchlist web call and into
    ''' the playlist key.
    ''' </summary>
    Private profile As userdetails

    'VLC Objects
    Public libVLC As LibVLCSharp.Shared.LibVLC
    Public Player As LibVLCSharp.Shared.MediaPlayer

    'Constants
    Public Const strGalvitecURL As String = "https://www.stream-portal.example/"

    'Variables for handling streaming
    Public connectingTimer As DispatcherTimer
    ''' <summary>
    ''' ConnectAndPlay uses its IsEnabled state to test whether a stream is playing.
    ''' </summary>
    Public playingTimer As DispatcherTimer

    'Alpha URL here for expediency
    Public Shared strAlphaURL As String

    '1 = Live TV
    '2 = TV Series
    '3 = Movie
    Public Shared bytOperatingMode As Byte
    Public blnPlayingRecording As Boolean

    'Variable for overlays
    Public scrEPG As epg
    Public scrEPGSearch As epg_search



    ''' <summary>
    ''' Updates the count of channels in the header of the datagrid
    ''' </summary>
    Public Sub UpdateChannelListCount(bytOpMode As Byte, dgDatagrid As DataGrid, blnSearchResults As Boolean)

        ' Only modes 1 to 3 are handled, and any other value leaves the header unchanged. The
        ' count is the number of rows currently bound to the grid, so a filtered list shows its
        ' own size.
        Select Case bytOpMode

            Case OperatingModes.Channels
                If blnSearchResults = False Then
                    dgDatagrid.Columns(0).Header = "Channels (" & dgDatagrid.Items.Count.ToString & ")"
                Else
                    dgDatagrid.Columns(0).Header = "Search Results: Channels (" & dgDatagrid.Items.Count.ToString & ")"
                End If

            Case OperatingModes.Series
                If blnSearchResults = False Then
                    dgDatagrid.Columns(0).Header = "TV Shows (" & dgDatagrid.Items.Count.ToString & ")"
                Else
                    dgDatagrid.Columns(0).Header = "Search Results: TV Shows (" & dgDatagrid.Items.Count.ToString & ")"
                End If

            Case OperatingModes.Movies
                If blnSearchResults = False Then
                    dgDatagrid.Columns(0).Header = "Movies (" & dgDatagrid.Items.Count.ToString & ")"
                Else
                    dgDatagrid.Columns(0).Header = "Search Results: Movies (" & dgDatagrid.Items.Count.ToString & ")"
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Specialised Stream Connect routine - used when tuning to a stream
    ''' </summary>
    ''' <param name="clsStreamDetails">The stream details object to build the stream upon.</param>
    ''' <param name="strPlayUrl">The URL of the stream that will be played.</param>
    ''' <param name="strNowPlaying">The Now Playing Channel Name.</param>
    ''' <param name="strStreamId">The Stream Id of the stream to be played.</param>
    ''' <param name="blnIsFavourite">True, if the stream to be played is a Favourite.</param>
    ''' <param name="strContainerExt">The container extension of the stream to be played.</param>
    ''' <param name="intBMPos">The position to start playing from.</param>
    Public Sub ConnectAndPlay(clsStreamDetails As streamdetails, strPlayUrl As String, strNowPlaying As String, strStreamId As String, blnIsFavourite As Boolean, strContainerExt As String, intBMPos As Integer, epgId As String, epgType As String)

        'Subroutine to Connect and Play the requested stream - used when clicking on anything

        Try

            'Step 1 : If Playing is playing then stop it
            If playingTimer.IsEnabled = True Then
                ' An enabled playingTimer is taken as the sign that a stream is playing. The old
                ' stream is stopped before the new Media is built and played.
                mediabuttons.StopPressed()
            End If

            'Step 2 : Build the Media Object
            Dim objMedia As New LibVLCSharp.Shared.Media(libVLC, New Uri(strPlayUrl))

            'Step 3 : Set any options, any AudioTrack selection should go here
            objMedia.SetMeta(MetadataType.Title, strNowPlaying)
            ' A bookmark position is given to libVLC as the start time, as a seek made before
            ' playback starts is ignored.
            If intBMPos > 0 Then objMedia.AddOption(":start-time=" & intBMPos \ 1000)

            'Step 4 : Enable Connecting Timer - when Playing fires, timer gets disabled
            connectingTimer.IsEnabled = True

            connectingTimer.Start()

            'Step 5 : Play direct to the buffer
            Player.Play(objMedia)
            objMedia.Dispose()

            'Step 6 : Start the Connecting Animation
            Me.OverlayPopup.IsOpen = True

            'Step 7 : Update the streamdetails object
            clsStreamDetails.currentStreamId = strStreamId
            clsStreamDetails.nowPlaying = strNowPlaying
            clsStreamDetails.isFavourite = blnIsFavourite
            clsStreamDetails.containerExtension = strContainerExt
            ' EPG now and next are cleared so the previous stream's programme details are not
            ' carried over to the new one.
            clsStreamDetails.epgNow = Nothing
            clsStreamDetails.epgNext = Nothing
            clsStreamDetails.epgId = epgId
            clsStreamDetails.epgType = epgType
            btnFullScreen.IsEnabled = True

            'Step 8 : Set the stream to start playing from the requested position
            Player.Time = intBMPos
            blnPlayingRecording = False

            'Step 9: Close any open EPGs
            If Not scrEPG Is Nothing Then
                ' Open guide overlays are closed and their references dropped, so a later check
                ' sees them as closed.
                scrEPG.Close()
                scrEPG = Nothing
            End If
            If Not scrEPGSearch Is Nothing Then
                scrEPGSearch.Close()
                scrEPGSearch = Nothing
            End If

        Catch ex As Exception

            'Usual reasons : Invalid url, vlc saying "buffers are full", etc.
            generic.ShowMessageBox("Connect and Play failed!")
            ' The first box gives a short notice. The second shows the full exception text,
            ' including the stack trace.
            generic.ShowMessageBox(ex.ToString)

        End Try

    End Sub

    'Connection status handler
    Private Sub OnConnectedChanged(value As Boolean)

        ' The refresh and mode buttons follow the connection state and are enabled only while
        ' value is True.
        btnRefreshChannels.IsEnabled = value
        btnLiveTV.IsEnabled = value
        btnTVSeries.IsEnabled = value
        btnVOD.IsEnabled = value

    End Sub

    ''' <summary>
    ''' Preload right-click selection fix
    ''' </summary>
    Private Sub dgChannels_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        ' Get the mouse position relative to the DataGrid
        Dim pt As Point = e.GetPosition(dgChannels)

        ' Perform hit test to find the visual element at the mouse position
        Dim hitTest As HitTestResult = VisualTreeHelper.HitTest(dgChannels, pt)

        ' Traverse up to find the DataGridRow
        Dim objVisual As DependencyObject = hitTest.VisualHit
        ' Walks up from the element under the pointer until a DataGridRow is found. A click on a
        ' header, scrollbar or empty area reaches the root and leaves the selection as it was.
        While objVisual IsNot Nothing AndAlso Not TypeOf objVisual Is DataGridRow
            objVisual = VisualTreeHelper.GetParent(objVisual)
        End While
        Dim dgr As DataGridRow = TryCast(objVisual, DataGridRow)

        ' A right-click does not move the DataGrid selection by itself, so without this the menu
        ' built in ContextMenuOpening would act on the previously selected row.
        If dgr IsNot Nothing Then

            ' Set the selected item to the right-clicked row's data
            dgChannels.SelectedItem = dgr.Item

        End If

    End Sub

    ''' <summary>
    ''' The menu is rebuilt on every opening, so each entry reflects the item's current favourite,
    ''' watchlist and playlist state.
    ''' </summary>
    Private Sub dgChannels_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

        ' Get the clicked item
        Dim objItem As Object

        ' objItem is declared As Object, so the property reads below are late-bound and resolved
        ' at run time. If the mode is not 1 to 3, or the selected item is not of the type for the
        ' current mode, objItem stays Nothing and the previous ContextMenu is left in place.
        Select Case bytOperatingMode

            Case OperatingModes.Channels
                objItem = TryCast(dgChannels.SelectedItem, channel)

            Case OperatingModes.Series
                objItem = TryCast(dgChannels.SelectedItem, tvshow)

            Case OperatingModes.Movies
                objItem = TryCast(dgChannels.SelectedItem, movie)

        End Select

        'Make sure the selected item is filled in
        If Not objItem Is Nothing Then

            'Progress
            Dim strContext As String
            Dim blnIsFavouritesSearch As Boolean

            'Get Category Id and Favourites Search status
            If dgCategory.SelectedItem Is Nothing Then
                ' With no category selected, the item's own category decides whether this counts
                ' as the Favourites view.
                strContext = objItem.CategoryId
            Else
                strContext = dgCategory.SelectedItem.CategoryId
            End If

            'If it is a Favourites Context (CatId = "0000") then set Context True
            If strContext = "0000" Then
                blnIsFavouritesSearch = True
            Else
                blnIsFavouritesSearch = False
            End If

            ' Create the ContextMenu
            Dim contextMenu As New ContextMenu()

            Select Case bytOperatingMode

                Case OperatingModes.Channels

                    'Is the selected Channel Already Playing?
                    Dim blnIsAlreadyConnected As Boolean
                    ' This flag is passed as blnUpdateStreamData, so streamData.isFavourite only
                    ' changes when the affected channel is the one playing.
                    If objItem.StreamID = streamData.currentStreamId Then
                        blnIsAlreadyConnected = True
                    Else
                        blnIsAlreadyConnected = False
                    End If

                    ' Add Favourites Item options

                    If objItem.IsFavourite = True Then

                        ' Add the Remove from Favourites Item - clicking this automatically updates the Favourites DataGrid
                        Dim RemoveFavouritesItem As New Wpf.Ui.Controls.MenuItem()
                        RemoveFavouritesItem.Header = "Remove from Favourites"
                        AddHandler RemoveFavouritesItem.Click, Sub(s, args)

                                                                   ' The lambda captures objItem when the menu is
                                                                   ' built, so the click acts on that item even if the
                                                                   ' selection has moved since.
                                                                   AddOrRemoveFavourite("R", objItem.StreamID, objItem.ChannelName, blnIsFavouritesSearch, blnIsAlreadyConnected, True)

                                                               End Sub
                        contextMenu.Items.Add(RemoveFavouritesItem)

                    Else

                        ' Add the Add to FavouritesItem - clicking this automatically adds to Favourites DataGrid
                        Dim AddFavouritesItem As New Wpf.Ui.Controls.MenuItem()
                        AddFavouritesItem.Header = "Add to Favourites"
                        AddHandler AddFavouritesItem.Click, Sub(s, args)

                                                                AddOrRemoveFavourite("A", objItem.StreamID, objItem.ChannelName, blnIsFavouritesSearch, blnIsAlreadyConnected, True)

                                                            End Sub
                        contextMenu.Items.Add(AddFavouritesItem)

                    End If

                    contextMenu.Items.Add(New Separator())

                    ' Add the Channel Category
                    Dim ChannelCategoryItem As New Wpf.Ui.Controls.MenuItem()
                    ChannelCategoryItem.Header = "What Category is this Channel in?"
                    AddHandler ChannelCategoryItem.Click, AddressOf DisplayMessage_Channel
                    contextMenu.Items.Add(ChannelCategoryItem)

                    contextMenu.Items.Add(New Separator())

                    ' Add the record without playing
                    Dim recordNoPlayOption As New Wpf.Ui.Controls.MenuItem()
                    recordNoPlayOption.Header = "Record without playing"
                    AddHandler recordNoPlayOption.Click, AddressOf portalWrapper.Record_Channel
                    contextMenu.Items.Add(recordNoPlayOption)

                    'Add the option to create a manual recording
                    Dim manualCaptureOption As New Wpf.Ui.Controls.MenuItem() With {.Header = "Add a Manual Recording"}
                    AddHandler manualCaptureOption.Click, AddressOf portalWrapper.ManualRecording
                    contextMenu.Items.Add(manualCaptureOption)

                Case OperatingModes.Series

                    ' Add Watchlist Item options
                    If isOnWatchlist(objItem.SeriesID, bytOperatingMode) = True Then

                        ' Add the Remove from Watchlist Item
                        Dim watchlistOption As New Wpf.Ui.Controls.MenuItem()
                        watchlistOption.Header = "Remove from Watchlist"
                        AddHandler watchlistOption.Click, AddressOf portalWrapper.Remove_TVShow_Watchlist
                        contextMenu.Items.Add(watchlistOption)

                    Else

                        ' Add the Add to Watchlist Item
                        Dim watchlistOption As New Wpf.Ui.Controls.MenuItem()
                        watchlistOption.Header = "Add to Watchlist"
                        AddHandler watchlistOption.Click, AddressOf portalWrapper.Add_TVShow_Watchlist
                        contextMenu.Items.Add(watchlistOption)

                    End If

                    contextMenu.Items.Add(New Separator())

                    ' Add the TV Series Category
                    Dim ChannelCategoryItem As New Wpf.Ui.Controls.MenuItem()
                    ChannelCategoryItem.Header = "What Genre is this TV Show in?"
                    AddHandler ChannelCategoryItem.Click, AddressOf DisplayMessage_TVSeries
                    contextMenu.Items.Add(ChannelCategoryItem)

                Case OperatingModes.Movies

                    ' Add Watchlist Item options
                    If isOnWatchlist(objItem.MovieId, bytOperatingMode) = True Then

                        ' Add the Remove from Watchlist Item
                        Dim watchlistOption As New Wpf.Ui.Controls.MenuItem()
                        watchlistOption.Header = "Remove from Watchlist"
                        AddHandler watchlistOption.Click, AddressOf portalWrapper.Remove_Movie_Watchlist
                        contextMenu.Items.Add(watchlistOption)

                    Else

                        ' Add the Add to Watchlist Item
                        Dim watchlistOption As New Wpf.Ui.Controls.MenuItem()
                        watchlistOption.Header = "Add to Watchlist"
                        AddHandler watchlistOption.Click, AddressOf portalWrapper.Add_Movie_Watchlist
                        contextMenu.Items.Add(watchlistOption)

                    End If

                    contextMenu.Items.Add(New Separator())

                    ' Add ADD/REMOVE to Playlist Item
                    Dim strPlaylistItem As String = profile.Username & objItem.MovieId & 3
                    Dim intPlaylistItemId As Integer = generic.GetStableHash(strPlaylistItem)

                    ' Add to playlist
                    If IsOnPlaylist(intPlaylistItemId, bytOperatingMode) Then

                        ' Add the Remove from Playlist Item

                        Dim removefromPlaylistOption As New Wpf.Ui.Controls.MenuItem()
                        removefromPlaylistOption.Header = "Remove from Playlist"
                        AddHandler removefromPlaylistOption.Click, AddressOf portalWrapper.Remove_Movie_Playlist
                        contextMenu.Items.Add(removefromPlaylistOption)

                    Else

                        ' Add the Add to Playlist Item
                        Dim addToPlaylistOption As New Wpf.Ui.Controls.MenuItem()
                        addToPlaylistOption.Header = "Add to Playlist"
                        AddHandler addToPlaylistOption.Click, AddressOf portalWrapper.Add_Movie_Playlist
                        contextMenu.Items.Add(addToPlaylistOption)

                    End If

                    ' Separator
                    contextMenu.Items.Add(New Separator())

                    Dim playNowOption As New Wpf.Ui.Controls.MenuItem()
                    playNowOption.Header = "Play Title Now"
                    AddHandler playNowOption.Click, Sub(s, args)

                                                        ' Unlike the favourite handlers, this reads the
                                                        ' selection at click time rather than using the
                                                        ' captured objItem.
                                                        Dim selectedMovie As movie = TryCast(dgChannels.SelectedItem, movie)

                                                        ' Use a stream data object here to play it direct
                                                        Dim strPlayUrl As String = generic.GeneratePlayUrl(strAlphaURL, bytOperatingMode, selectedMovie.MovieId, String.Empty, selectedMovie.ContainerExtension)
                                                        ' -1 is passed as the start position, and the EPG id
                                                        ' and type are Nothing for a movie.
                                                        ConnectAndPlay(streamData, strPlayUrl, selectedMovie.MovieName, selectedMovie.MovieId, False, selectedMovie.ContainerExtension, -1, Nothing, Nothing)

                                                    End Sub
                    contextMenu.Items.Add(playNowOption)

                    contextMenu.Items.Add(New Separator())

                    ' Add the Movie Category
                    Dim ChannelCategoryItem As New Wpf.Ui.Controls.MenuItem()
                    ChannelCategoryItem.Header = "What Genre is this Movie in?"
                    AddHandler ChannelCategoryItem.Click, AddressOf DisplayMessage_Movie
                    contextMenu.Items.Add(ChannelCategoryItem)

            End Select

            ' Attach the ContextMenu to the DataGrid
            dgChannels.ContextMenu = contextMenu

        End If

    End Sub

    ''' <summary>
    ''' Any mode other than 2 is looked up in Movies. An item counts only if an entry with that id
    ''' also has OnWatchlist set.
    ''' </summary>
    Private Function isOnWatchlist(strSeriesOrMovieId As String, bytOpMode As Byte) As Boolean

        If bytOpMode = OperatingModes.Series Then
            ' Look for the tvshow on the watchlist
            If TvShows.FirstOrDefault(Function(m) m.SeriesID = strSeriesOrMovieId AndAlso m.OnWatchlist) Is Nothing Then
                Return False
            End If
            Return True
        End If

        ' Look for the movie on the watchlist
        If Movies.FirstOrDefault(Function(m) m.MovieId = strSeriesOrMovieId AndAlso m.OnWatchlist) IsNot Nothing Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' The parameters are untyped and therefore Object, so they are used late-bound. Any action
    ''' other than "A" is treated as a remove. Local flags and the favourites list are updated
    ''' before the web call is made.
    ''' </summary>
    Public Sub AddOrRemoveFavourite(chrAction, strStreamId, strChannelName, blnRefreshDataGrid, blnUpdateStreamData, blnShowSnackbar)

        'Step 1: If the action is "A" (Add) then:
        If chrAction = "A" Then

            'Update the streamdata object if we're updating
            If blnUpdateStreamData = True Then
                streamData.isFavourite = True
            End If

            'Find the associated channel in the Channels list and adjust to add to Favourites
            Channels(generic.GetChannelIndex(strStreamId)).IsFavourite = True

            'Add Favourites clicked item to the FavouritesList - note the conversion to friendly
            'This is so we can workaround "Channels and their URLs" rather than trying to add to it.
            FavouritesStore.Instance.FaveList.Add(New favourites With {.optionId = strStreamId, .optionType = "F"c})
            ' Only the channel name passes through convertToFriendly. The username and stream id
            ' go into the query string as they are.
            generic.MakeWebCall(strGalvitecURL & "stingray/php/adduserdata.php?username=" & profile.Username & "&id=" & strStreamId & "&type=F" & "&name=" & generic.convertToFriendly(strChannelName))

            'Show the snackbar
            If blnShowSnackbar = True Then
                showSnackbar("Favourite Added", strChannelName & " added to Favourites")
            End If

            'Step 2: Do the same for "R" (Remove)
        Else

            'Update the streamdata object if we're updating
            If blnUpdateStreamData = True Then
                streamData.isFavourite = False
            End If

            ' Update the channel in the Channels list
            Channels(generic.GetChannelIndex(strStreamId)).IsFavourite = False

            ' Update the FavouritesList to reflect deletion
            Dim objFaveToRemove As favourites = FavouritesStore.Instance.FaveList.FirstOrDefault(Function(f) f.optionId = strStreamId)
            If objFaveToRemove IsNot Nothing Then
                ' Only the first entry with this id is removed, matching on optionId alone. An id
                ' not in the list is ignored.
                FavouritesStore.Instance.FaveList.Remove(objFaveToRemove)
            End If

            generic.MakeWebCall(strGalvitecURL & "stingray/php/deluserdata.php?username=" & profile.Username & "&id=" & strStreamId & "&type=F")

            'Show the snackbar
            If blnShowSnackbar = True Then
                showSnackbar("Favourite Removed", strChannelName & " removed from Favourites")
            End If

        End If

        'Update the channels datagrid if called for
        If blnRefreshDataGrid = True Then

            ' The grid is rebuilt from Channels as favourites only, sorted by name, so this
            ' refresh suits only the Favourites view. The context menu passes True only in that
            ' context.
            ChannelList = Channels.Where(Function(c) c.IsFavourite = True).ToList()
            ChannelList.Sort(Function(a, b) a.ChannelName.CompareTo(b.ChannelName))

            dgChannels.ItemsSource = ChannelList
            UpdateChannelListCount(bytOperatingMode, dgChannels, False)
        End If

    End Sub

    ''' <summary>
    ''' Mode 2 means a TV show, and any other mode is treated as a movie. The web call is made
    ''' before the local list and the item's OnWatchlist flag are changed. Removal takes its index
    ''' from returnWatchlistIndex.
    ''' </summary>
    Public Sub AddOrRemoveWatchlist(chrAction, objWatchlist, dgDataGrid, strSeriesOrMovieId, strSeriesOrMovieName, chrSeriesOrVod, blnRefreshDataGrid, blnShowSnackbar, bytOpMode)

        'Step 1 : Do we wish to add this item to the Watchlist
        If chrAction = "A" Then

            'Step 1 : If yes, then :-

            'Add the clicked item to the Watchlist - note the conversion to friendly

            generic.MakeWebCall(strGalvitecURL & "stingray/php/addwatchlist.php?username=" & profile.Username & "&id=" & strSeriesOrMovieId & "&type=" & chrSeriesOrVod & "&name=" & generic.convertToFriendly(strSeriesOrMovieName))
            objWatchlist.Add(New watchlist With {.SeriesOrMovieId = strSeriesOrMovieId, .WatchName = strSeriesOrMovieName, .WatchType = chrSeriesOrVod})

            If bytOpMode = 2 Then
                ' Mark the tvshow as on the watchlist
                Dim objShow = TvShows.FirstOrDefault(Function(m) (m.SeriesID = strSeriesOrMovieId))
                If objShow IsNot Nothing Then objShow.OnWatchlist = True
            Else
                ' Mark the movie as on the watchlist
                Dim objMovie = Movies.FirstOrDefault(Function(m) (m.MovieId = strSeriesOrMovieId))
                If objMovie IsNot Nothing Then objMovie.OnWatchlist = True
            End If

            'Show the snackbar
            If blnShowSnackbar = True Then
                showSnackbar("Watchlist Added", strSeriesOrMovieName & " added to Watchlist")
            End If

        Else

            'Step 2: If no then :

            generic.MakeWebCall(strGalvitecURL & "stingray/php/delwatchlist.php?username=" & profile.Username & "&id=" & strSeriesOrMovieId & "&type=" & chrSeriesOrVod)

            ' Update the watchlist list to reflect deletion
            objWatchlist.RemoveAt(returnWatchlistIndex(objWatchlist, strSeriesOrMovieId, chrSeriesOrVod))

            If bytOpMode = 2 Then
                ' Mark the tvshow as not on the watchlist
                Dim objShow = TvShows.FirstOrDefault(Function(m) (m.SeriesID = strSeriesOrMovieId))
                If objShow IsNot Nothing Then objShow.OnWatchlist = False
            Else
                ' Mark the movie as not on the watchlist
                Dim objMovie = Movies.FirstOrDefault(Function(m) (m.MovieId = strSeriesOrMovieId))
                If objMovie IsNot Nothing Then objMovie.OnWatchlist = False
            End If

            'Show the snackbar
            If blnShowSnackbar = True Then
                showSnackbar("Watchlist Removed", strSeriesOrMovieName & " removed from Watchlist")
            End If

        End If

        'Refresh the watchlist datagrid if this is called for

        'Step 3 : If Refresh Required
        If blnRefreshDataGrid = True Then

            ' List.Sort without a comparer uses the items' default comparison, so watchlist
            ' entries must be comparable or Sort throws InvalidOperationException.
            WatchlistStore.Instance.WatchlistList.Sort()
            dgDataGrid.ItemsSource = WatchlistStore.Instance.WatchlistList

        End If

        'Step 4 : Set the bookmark icon state
        generic.SetBookmarkUNAIcon(bytOperatingMode)

    End Sub

    ''' <summary>
    ''' When nothing matches, or the list is empty, the function returns its default value of 0.
    ''' </summary>
    Public Function returnWatchlistIndex(objWatchlist, strSeriesOrMovieId, chrSeriesOrVod) As Integer

        'Enumerate the Watchlist array searching for the object containing the required item
        'Return the index reference

        Dim intCounter As Integer

        'If there's only one object, save some CPU cycles and get on with it
        If objWatchlist.count = 1 Then
            ' A list of exactly one entry returns 0 without checking the id or type.
            returnWatchlistIndex = 0
            Exit Function

        Else

            'Search the array downward from the top
            For intCounter = 0 To objWatchlist.count - 1

                'Stop at the first match
                If objWatchlist(intCounter).SeriesOrMovieId = strSeriesOrMovieId AndAlso objWatchlist(intCounter).WatchType = chrSeriesOrVod Then
                    returnWatchlistIndex = intCounter
                    Exit Function
                End If

            Next

        End If

    End Function

    ''' <summary>
    ''' When nothing matches, or the list is empty, the function returns its default value of 0. A
    ''' list of exactly one entry returns 0 without checking the id or PlaylistType.
    ''' </summary>
    Public Function returnPlaylistIndex(objPlaylist, strSeriesOrMovieId, chrSeriesOrVod) As Integer

        'Enumerate the Playlist array searching for the object containing the required item
        'Return the index reference

        Dim intCounter As Integer

        'If there's only one object, save some CPU cycles and get on with it
        If objPlaylist.count = 1 Then
            returnPlaylistIndex = 0
            Exit Function

        Else

            'Search the array downward from the top
            For intCounter = 0 To objPlaylist.count - 1

                'Stop at the first match
                If objPlaylist(intCounter).SeriesOrMovieId = strSeriesOrMovieId AndAlso objPlaylist(intCounter).PlaylistType = chrSeriesOrVod Then
                    returnPlaylistIndex = intCounter
                    Exit Function
                End If

            Next

        End If

    End Function

End Class

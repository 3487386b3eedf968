''' <summary>
''' Click handlers of the channel grid's context menu (MainWindow.dgChannels_ContextMenuOpening).
''' Each acts on the grid's selected channel, show or movie.
''' </summary>
Module portalWrapper

    ''' <summary>
    ''' The main window is looked up again on every call, and CType throws if the application's main
    ''' window is not a MainWindow.
    ''' </summary>
    Private Function MainWin() As MainWindow
        Return CType(Application.Current.MainWindow, MainWindow)
    End Function

    Public Sub Record_Channel(sender As Object, e As RoutedEventArgs)
        MainWin.RecordWithoutPlaying(TryCast(MainWin.dgChannels.SelectedItem, channel))
    End Sub

    Public Sub ManualRecording(sender As Object, e As RoutedEventArgs)
        Dim selectedChannel As channel = TryCast(MainWin.dgChannels.SelectedItem, channel)
        ' "ADDM" opens the recording manager with the selected channel's category, stream id and
        ' name already filled in.
        MainWin.ShowRecMan("ADDM", New addmanualrequest With {.CategoryID = selectedChannel.CategoryId, .ChannelID = selectedChannel.StreamID, .ChannelName = selectedChannel.ChannelName})
    End Sub

    Public Sub Add_TVShow_Watchlist(sender As Object, e As RoutedEventArgs)
        ' "A" adds and "R" removes. The same pattern is used by the other five handlers, which
        ' pass the letter straight through as chrAction.
        TVShowWatchlist("A")
    End Sub

    Public Sub Remove_TVShow_Watchlist(sender As Object, e As RoutedEventArgs)
        TVShowWatchlist("R")
    End Sub

    Public Sub Add_Movie_Watchlist(sender As Object, e As RoutedEventArgs)
        MovieWatchlist("A")
    End Sub

    Public Sub Remove_Movie_Watchlist(sender As Object, e As RoutedEventArgs)
        MovieWatchlist("R")
    End Sub

    Public Sub Add_Movie_Playlist(sender As Object, e As RoutedEventArgs)
        MoviePlaylist("A")
    End Sub

    Public Sub Remove_Movie_Playlist(sender As Object, e As RoutedEventArgs)
        MoviePlaylist("R")
    End Sub

    Private Sub TVShowWatchlist(chrAction As Char)
        Dim show As tvshow = TryCast(MainWin.dgChannels.SelectedItem, tvshow)
        ' The type letter is "S" for a series, while MovieWatchlist passes "V" for a movie. The
        ' other arguments are identical in both calls.
        MainWin.AddOrRemoveWatchlist(chrAction, WatchlistStore.Instance.WatchlistList, Nothing, show.SeriesID, show.ShowName, "S"c, False, True, MainWindow.bytOperatingMode)
    End Sub

    Private Sub MovieWatchlist(chrAction As Char)
        Dim film As movie = TryCast(MainWin.dgChannels.SelectedItem, movie)
        MainWin.AddOrRemoveWatchlist(chrAction, WatchlistStore.Instance.WatchlistList, Nothing, film.MovieId, film.MovieName, "V"c, False, True, MainWindow.bytOperatingMode)
    End Sub

    ''' <summary>
    ''' The play id is the same hash the context menu checks with IsOnPlaylist.
    ''' </summary>
    Private Sub MoviePlaylist(chrAction As Char)
        Dim film As movie = TryCast(MainWin.dgChannels.SelectedItem, movie)
        ' The integer 3 is concatenated as the text "3", so username "u" and MovieId "42" hash
        ' "u423", the same string ShowMovieExplorer builds. Changing either side breaks the
        ' on-playlist check.
        Dim intPlayId As Integer = generic.GetStableHash(CType(Application.Current, Application).userprofile.Username & film.MovieId & 3)
        MainWin.AddOrRemovePlaylist(chrAction, playliststore.Instance.PlaylistList, Nothing, film.MovieId, film.MovieName, "V"c, False, intPlayId, film.ContainerExtension, True)
    End Sub

End Module

' Runs the main window's startup once it first renders, and routes clicks in the main grid to
' playback or to explorer dialogs. On first render a modal splash runs, then cast and update icons
' are shown or hidden, recording and alert icons are refreshed, the EPG is downloaded, the startup
' mode is set and home data is fetched on a background thread. getConfig fills the shared
' strAlphaURL and version strings, which later drive play URLs and the download icon. Around each
' modal dialog, AnotherScreenOpen is set to True and then back to False, and in the explorers the
' overlay popup is closed and then restored to its earlier state.
Imports System.Windows
Imports Newtonsoft.Json.Linq

Partial Public Class MainWindow

    Inherits Window

#Region "Window and Splash Settings"

    ''' <summary>
    ''' Everything after ShowDialog runs only once the splash is closed.
    ''' </summary>
    Private Async Sub mainWin_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles mainWin.ContentRendered

        ' Only load the window when the Splash form has completed
        Dim sf As New splashscreen(Me)
        FlushDispatcher()
        AnotherScreenOpen = True
        sf.ShowDialog()
        UpdateUpdater(AppContext.BaseDirectory, strLatestVersion)

        ' The cast button is shown only when at least one renderer is known; the else branch hides
        ' the button but leaves imgCast unchanged.
        If castables.RendererItems.count > 0 Then
            imgCast.Visibility = Visibility.Visible
            btnCastingStartStop.Visibility = Visibility.Visible
        Else
            btnCastingStartStop.Visibility = Visibility.Hidden
        End If

        ' This is a plain string comparison, so any difference shows the icon, whether the version
        ' is older or newer; for example "1.2" and "1.10" differ.
        If strAppVersion <> strLatestVersion Then
            imgDownload.Visibility = Visibility.Visible
        End If

        AnotherScreenOpen = False

        strAllConfigAndUserData = Nothing ' Free up memory

        recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)

        ' SortAndSetLabel runs even when the folder is empty, but the icon is refreshed only when
        ' a folder is set.
        If Not String.IsNullOrEmpty(profile.RecordingFolder) Then SetRecordingsUNAIcon(profile.RecordingFolder)

        alertstore.Instance.RefreshUNAIcon()

        ' Get new EPG file
        Await epg_available_store.Instance.CheckAndDownloadEPG()

        ' The saved default mode is applied only while profile.AlphaConnected is True.
        If profile.AlphaConnected Then SetOperatingMode(profile.ConvertDefaultStartup(profile.DefaultStartMode, "ToSettings"))

        ' Task.Run keeps fetchHomeViewData off the UI thread.
        Await Task.Run(Sub() fetchHomeViewData())

    End Sub

    ''' <summary>
    ''' There is no Await inside, so the body runs synchronously and callers cannot await it.
    ''' Unknown configitem keys are ignored, and a missing key leaves its string unchanged. If
    ''' parsing fails, for example on malformed JSON or a non-array, the message is shown and
    ''' defaultOptions is called; values assigned before the exception stay set.
    ''' </summary>
    Public Shared Async Sub getConfig(ByVal strConfig As String)

        ' Get various config options from the Remote Server

        Try

            Dim configItems = JArray.Parse(strConfig)

            For Each token In configItems

                Select Case CStr(token.SelectToken("configitem"))

                    Case "alphaurl"
                        strAlphaURL = token.SelectToken("configvalue")

                    Case "appversion"
                        strLatestVersion = token.SelectToken("configvalue")

                    Case "updaterversion"
                        strUpdaterVersion = token.SelectToken("configvalue")

                End Select

            Next

        Catch

            generic.ShowMessageBox("Unable to get the Config from the server!" + Environment.NewLine + Environment.NewLine +
                                   "Check your connection, Anti-Virus, Firewall etc." + Environment.NewLine + Environment.NewLine +
                                   "Using default config (Favourites etc may not be available at this time).")

            defaultOptions()

        End Try

    End Sub
#End Region

    Public Async Sub ShowSeriesExplorer(ByVal selectedTVShow As tvshow)

        Dim wasOpen As Boolean = OverlayPopup.IsOpen

        If selectedTVShow IsNot Nothing Then

            ' The fetched data is passed to seriesexplorer unchanged.
            Dim responseData As Object = Await generic.GetSeriesSpecificData(selectedTVShow.SeriesID)

            OverlayPopup.IsOpen = False

            Dim SE As New seriesexplorer(selectedTVShow, responseData)

            FlushDispatcher()

            AnotherScreenOpen = True

            Dim dialogueResult As Boolean = SE.ShowDialog

            AnotherScreenOpen = False

            OverlayPopup.IsOpen = wasOpen

            ' Playback happens only when ShowDialog returns True; any other result just closes the
            ' explorer.
            If dialogueResult Then

                ' Get Episode and Play
                If SE.SelectedEpisode IsNot Nothing Then

                    ' The stream type is empty; the episode's container extension chooses the file
                    ' type.
                    Dim strPlayURL As String = generic.GeneratePlayUrl(strAlphaURL, bytOperatingMode, SE.SelectedEpisode.Id, "", SE.SelectedEpisode.ContainerExtension)

                    If strPlayURL IsNot Nothing Then
                        ConnectAndPlay(streamData, strPlayURL, SE.SelectedEpisode.Title, SE.SelectedEpisode.Id, False, SE.SelectedEpisode.ContainerExtension, -1, Nothing, Nothing)
                    Else
                        generic.ShowMessageBox("Error trying to play - URL not generated!")
                    End If

                Else

                    generic.ShowMessageBox("Missing Episode Data, cannot play this episode")

                End If

            End If

        Else

            generic.ShowMessageBox("Couldn't get series data - Series may not be present anymore or there's a problem accessing the server")

        End If

    End Sub

    ''' <summary>
    ''' All the work sits inside Try, so a fetch or parse failure lands in Catch. A response with no
    ''' "info" key leaves movieinforesult as Nothing, which throws at HasValues and also ends in
    ''' Catch.
    ''' </summary>
    Public Async Sub ShowMovieExplorer(ByVal selectedMovie As movie)

        ' Show the Movie Explorer for the user to select a movie.

        Try

            If selectedMovie IsNot Nothing Then

                Dim responseData As String = Await generic.GetExtraMovieData(selectedMovie.MovieId)

                Dim jo As JObject = JObject.Parse(responseData)
                Dim movieinforesult As JToken = jo.Item("info")

                ' Image, TMDB URL and duration are overwritten only when "info" has children;
                ' otherwise the movie keeps its earlier values.
                If movieinforesult.HasValues Then

                    selectedMovie.MovieImageURL = movieinforesult(key:="movie_image")
                    selectedMovie.TMDBURL = movieinforesult(key:="kinopoisk_url")
                    selectedMovie.MovieDuration = movieinforesult(key:="duration")

                End If

                responseData = Nothing
                movieinforesult = Nothing


                ' The ID is a hash of the concatenated username, movie ID and "3", so the same
                ' user and movie always give the same ID; for user "bob" and movie 42 the string
                ' hashed is "bob423".
                Dim movieStreamID As Integer = generic.GetStableHash(profile.Username & selectedMovie.MovieId & "3")

                ' True = On File, False = Not
                Dim isOnFile As Boolean = IsOnPlaylist(movieStreamID, bytOperatingMode)

                ' Movie window - Pass movie data and if on file (playlist)
                Dim [ME] As New movieexplorer(selectedMovie, isOnFile)

                ' Unlike the series explorer, the popup state is captured after the fetch.
                Dim wasOpen As Boolean = OverlayPopup.IsOpen

                OverlayPopup.IsOpen = False

                FlushDispatcher()

                AnotherScreenOpen = True
                Dim dialogueResult As Boolean = [ME].ShowDialog
                OverlayPopup.IsOpen = wasOpen

                If dialogueResult Then

                    Dim strPlayURL As String = generic.GeneratePlayUrl(strAlphaURL, bytOperatingMode, selectedMovie.MovieId, "", selectedMovie.ContainerExtension)

                    If strPlayURL IsNot Nothing Then
                        ConnectAndPlay(streamData, strPlayURL, selectedMovie.MovieName, selectedMovie.MovieId, False, selectedMovie.ContainerExtension, -1, Nothing, Nothing)
                    Else
                        generic.ShowMessageBox("Error trying to play - URL not generated!")
                    End If

                End If

                AnotherScreenOpen = False

            Else

                generic.ShowMessageBox("Couldn't get extra movie data - Movie may not be present anymore or there's a problem accessing the server")

            End If

        Catch

            generic.ShowMessageBox("Couldn't get extra movie data - Movie may not be present anymore or there's a problem accessing the server")

        End Try

    End Sub

    Private Async Sub dgChannels_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgChannels.MouseLeftButtonUp

        ' The Main dgChannels datagrid is used for Channels, Series and Movies
        ' The item that was clicked is a Channel, TV Show or Movie depending on the operating mode

        If dgChannels.SelectedIndex >= 0 Then

            ' The recording flag is cleared before any mode-specific action, so the next play is
            ' treated as a live or on-demand stream.
            If blnPlayingRecording Then blnPlayingRecording = False

            Select Case bytOperatingMode

                Case OperatingModes.Channels

                    Dim selectedChannel = TryCast(dgChannels.SelectedItem, channel)

                    Dim strPlayURL As String = generic.GeneratePlayUrl(strAlphaURL, bytOperatingMode, selectedChannel.StreamID, profile.StreamType, "")

                    If strPlayURL IsNot Nothing Then

                        ' Channels play straight away with their favourite flag and EPG ids;
                        ' series and movies go through an explorer first.
                        ConnectAndPlay(streamData, strPlayURL, selectedChannel.ChannelName, selectedChannel.StreamID, selectedChannel.IsFavourite, Nothing, -1, selectedChannel.EpgId, selectedChannel.EpgType)

                        ' Now/next is requested only for channels that have an EPG id, after
                        ' playback has started.
                        If selectedChannel.EpgId IsNot Nothing Then generic.GetNowNext(selectedChannel.EpgId, selectedChannel.EpgType, False, streamData)

                    Else

                        generic.ShowMessageBox("Error trying to play - URL not generated!")

                    End If

                Case OperatingModes.Series

                    Dim selectedTVShow = TryCast(dgChannels.SelectedItem, tvshow)
                    ' This Async Sub is not awaited, so the handler returns while the explorer
                    ' fetches its data; a Nothing from TryCast reaches the explorer's own error
                    ' message.
                    ShowSeriesExplorer(selectedTVShow)

                Case OperatingModes.Movies

                    Dim selectedMovie = TryCast(dgChannels.SelectedItem, movie)
                    ShowMovieExplorer(selectedMovie)

            End Select

        End If

    End Sub

End Class

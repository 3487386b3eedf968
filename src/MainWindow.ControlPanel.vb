' Drives the player's control panel: its playback buttons pass straight to mediabuttons, while
' fullscreen and pop-out modes move every RootLayout child and the mwCpanel between this window
' and a FullscreenWindow and back. Modal screens all open the same way: remember whether
' OverlayPopup was open, close it, flush the dispatcher, set generic.AnotherScreenOpen, show the
' dialog, then restore both. Recording runs on its own LibVLC player, Recorder: StartRecording
' fills the shared currentlyRecording, plays a stream-output media that writes to a file and
' starts both recording timers, and StopRecording reverses each step and may run a post-record
' action. The record button, StartRecording and the window-closing handler all treat
' recordingTimer.IsEnabled as the sign that a recording is in progress. Playlist and bookmark
' changes are sent to the web service first and only then applied to the local collection.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Passed as it is to OpenCastListScreen when the cast image is clicked.
    ''' </summary>
    Public castables As Object
    ''' <summary>
    ''' Separate from Player, so a channel can be recorded while something else plays;
    ''' StartRecording gives it the stream-output media and StopRecording stops it.
    ''' </summary>
    Public Recorder As LibVLCSharp.Shared.MediaPlayer
    ''' <summary>
    ''' Shared record of the active recording: StartRecording clears and refills it, StopRecording
    ''' clears it, and the record button and closing handler read its ChannelName and
    ''' PostRecordActionCode.
    ''' </summary>
    Public Shared Property currentlyRecording As recordingnow
    ''' <summary>
    ''' StartRecording appends folder, filename and a closing brace, so folder C:\Rec and filename
    ''' a.mp4 give ":sout=#std{access=file,mux=mp4,dst=C:\Rec\a.mp4}".
    ''' </summary>
    Private Const record_mp4_options As String = ":sout=#std{access=file,mux=mp4,dst="
    ''' <summary>
    ''' Used for every RecordingType other than "mp4"; it names only the destination and sets no
    ''' muxer.
    ''' </summary>
    Private Const record_ts_options As String = ":sout=#file{dst="
    ''' <summary>
    ''' Its IsEnabled flag is set and cleared only by StartRecording and StopRecording, so the rest
    ''' of this class reads it as "recording in progress".
    ''' </summary>
    Public recordingTimer As DispatcherTimer
    ''' <summary>
    ''' Started and stopped in step with recordingTimer.
    ''' </summary>
    Public recordingMonitorTimer As DispatcherTimer
    ''' <summary>
    ''' Set True only after a correct PIN is entered through the locked image, just before the
    ''' category view is rebuilt.
    ''' </summary>
    Public Shared blnPINEntered As Boolean
    ''' <summary>
    ''' Set from the item picked in the playlist manager, before playback of that item starts.
    ''' </summary>
    Public Shared intPlaylistId As Integer
    Public Shared strPlaylistStreamId As String
    ''' <summary>
    ''' Passed to the search screen together with the locked checkbox state.
    ''' </summary>
    Public blnHiddenCheckboxState As Boolean
    Public blnLockedCheckboxState As Boolean
    ''' <summary>
    ''' Nothing means the video is embedded in this window; any other value means fullscreen or
    ''' popped-out, and FullscreenToggle uses this to decide which way to switch.
    ''' </summary>
    Public fullscreenWindow As FullscreenWindow
    ''' <summary>
    ''' Holds a value only while ShowRecMan's dialog is open, so a recording that starts or stops
    ''' meanwhile can update that screen's expander live.
    ''' </summary>
    Public scrRecMan As recman


    ''' <summary>
    ''' Any chrAction other than "A" deletes. The parameters are untyped, so they are late-bound.
    ''' The web call goes out before the local list changes, in both branches.
    ''' </summary>
    Public Sub AddOrRemovePlaylist(chrAction, objPlaylist, dgDataGrid, strSeriesOrMovieStreamId, strSeriesOrMovieName, chrSeriesOrVod, blnRefreshDataGrid, intPlayId, strContainerExtension, blnShowSnackbar)
        'Add or Delete a Playlist item
        If chrAction = "A" Then
            'Adding
            generic.MakeWebCall(strGalvitecURL & "stingray/php/addplaylist.php?playid=" & intPlayId & "&username=" & profile.Username & "&type=" & chrSeriesOrVod & "&desc=" & generic.convertToFriendly(strSeriesOrMovieName) & "&streamid=" & strSeriesOrMovieStreamId & "&ext=" & strContainerExtension)
            ' The description is stored as given, while the web call above sends it through
            ' convertToFriendly.
            objPlaylist.Add(New playlist With {.ContainerExtension = strContainerExtension, .PlaylistDescription = strSeriesOrMovieName, .PlaylistPlayId = intPlayId, .PlaylistType = chrSeriesOrVod, .SeriesOrMovieId = strSeriesOrMovieStreamId, .TimestampAdded = Now})
            If blnShowSnackbar Then showSnackbar("Playlist Added", strSeriesOrMovieName & " added to Playlist")
        Else
            'Deleting
            generic.MakeWebCall(strGalvitecURL & "stingray/php/delplaylist.php?playid=" & intPlayId)
            ' The local index is found by stream id and series/VOD type, while the web delete
            ' above is keyed only by intPlayId.
            objPlaylist.RemoveAt(returnPlaylistIndex(objPlaylist, strSeriesOrMovieStreamId, chrSeriesOrVod))
            If blnShowSnackbar Then showSnackbar("Playlist Removed", strSeriesOrMovieName & " removed from Playlist")
        End If
        ' The icon refresh uses the current operating mode, not chrSeriesOrVod.
        generic.SetPlaylistUNAIcon(bytOperatingMode)
    End Sub

    ''' <summary>
    ''' A match needs both the play id and the type derived from bytOpMode, so the same id used for
    ''' a series and a movie stays distinct. It returns on the first hit, and an empty list gives
    ''' False.
    ''' </summary>
    Public Function IsOnPlaylist(intPlayId, bytOpMode)
        'Look through the playlist to find a match on the sequential playlist id and series/vod
        Dim chrSeriesOrVod As Char = generic.SeriesOrVod(bytOpMode)
        For Each item In playliststore.Instance.PlaylistList
            If item.PlaylistPlayId = intPlayId AndAlso item.PlaylistType = chrSeriesOrVod Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sends the bookmark to the web service, then adds it locally with an expiry two months after
    ''' today at midnight, e.g. added on the 10th, it expires on the 10th two months later.
    ''' </summary>
    Public Sub AddBookmark(chrBookmarkType, strStreamId, strBookmarkName, intBookmarkPosition, strExtension, intStingrayId, objBookmarks, blnShowSnackbar)
        'MW Version used by Recording Manager
        generic.MakeWebCall(strGalvitecURL & "stingray/php/addbookmark.php?username=" & profile.Username & "&type=" & chrBookmarkType & "&streamid=" & strStreamId & "&name=" & generic.convertToFriendly(strBookmarkName) & "&position=" & intBookmarkPosition & "&ext=" & strExtension & "&stingrayid=" & intStingrayId)
        objBookmarks.Add(New bookmark With {.BookmarkDescription = strBookmarkName, .BookmarkExpires = DateTime.Today.AddMonths(2), .BookmarkPosition = intBookmarkPosition, .BookmarkType = chrBookmarkType, .ContainerExtension = strExtension, .SeriesOrMovieId = strStreamId, .StingrayId = intStingrayId})
        If blnShowSnackbar Then showSnackbar("Bookmark Added", "Current position added to Bookmarks")
        generic.SetBookmarkUNAIcon(bytOperatingMode)
    End Sub

    ''' <summary>
    ''' Control panel buttons act on mouse-up and only forward to mediabuttons.
    ''' </summary>
    Private Sub btnPlayPause_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnPlayPause.MouseLeftButtonUp
        mediabuttons.PlayPause()
    End Sub

    Private Sub btnStop_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnStop.MouseLeftButtonUp
        mediabuttons.StopPressed()
    End Sub

    Private Sub btnVolumeToggle_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnVolumeToggle.MouseLeftButtonUp
        mediabuttons.MutePressed()
    End Sub

    Private Sub VolumeSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        mediabuttons.VolumeChanged()
    End Sub

    Private Sub btnFullScreen_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnFullScreen.MouseLeftButtonUp
        ' False means true fullscreen, so the pop-out button stays enabled.
        FullscreenToggle(False)
    End Sub

    ''' <summary>
    ''' Does nothing unless playingTimer is running. Elements are snapshotted, then detached, then
    ''' re-added, because a WPF element can have only one parent and adding one that is still
    ''' attached elsewhere throws.
    ''' </summary>
    Public Sub FullscreenToggle(blnIsPoppingOut As Boolean)
        ' Handles fullscreen mode by toggling between embedded in MainWindow and fullscreen in a new window
        If playingTimer.IsEnabled Then
            If fullscreenWindow Is Nothing Then
                ' Create a new fullscreen window
                fullscreenWindow = New FullscreenWindow(mainVideoView, blnIsPoppingOut, streamData.nowPlaying, OverlayPopup)
                lblAspectRatio.Visibility = Visibility.Visible
                ' Fullscreen starts at the profile's default aspect ratio; leaving fullscreen sets
                ' "Best Fit" again.
                Player.AspectRatio = profile.DefaultAspectRatio  ' Reset aspect ratio to default for fullscreen mode
                ' Decouple the mwCpanel from the mwCPanelHost in the main window
                Dim mwCPanelHostBorder As Border = mwCpanel.Parent
                ' The panel must leave its host border first, or assigning it to fsCPanel.Child
                ' below would fail because it still has a parent.
                mwCPanelHostBorder.Child = Nothing
                ' Move all elements from the main window's RootLayout to the fullscreen window
                Dim elementsToMove = RootLayout.Children.Cast(Of UIElement).ToList()  ' Snapshot of elements to move
                Dim fullscreenWindowLayout As Grid = fullscreenWindow.RootLayout
                RootLayout.Children.Clear()  ' Clear the RootLayout before moving elements
                For Each element In elementsToMove
                    fullscreenWindowLayout.Children.Add(element)  ' Add element from the main window's RootLayout to the fullscreen window's RootLayout
                Next
                ' If we're popping out, disable the pop out button
                If blnIsPoppingOut Then btnPopOut.IsEnabled = False
                ' Move the mwCpanel to the fullscreen window's fsCPanel
                fullscreenWindow.fsCPanel.Child = mwCpanel  ' Set the child of the fsCPanel to the mwCpanel
                ' Show the fullscreen window
                fullscreenWindow.Show()
                ' The overlay opens only after the new window is shown, so it has a visible window
                ' to sit over.
                OverlayPopup.IsOpen = True
            Else
                ' Exit fullscreen mode and rebind mwCpanel to mwCPanelHost
                ' Detach mwCpanel from fsCPanel
                fullscreenWindow.fsCPanel.Child = Nothing

                ' Attach mwCpanel to mwCPanelHost
                Dim mainWin = CType(Application.Current.MainWindow, MainWindow) ' Access main window
                mainWin.mwCPanelHost.Child = mainWin.mwCpanel

                ' Attached just before Close, so ResetCursor runs when this close raises Closed.
                AddHandler fullscreenWindow.Closed, Sub()
                                                        ' Reset cursor logic when fullscreen window closes
                                                        generic.ResetCursor()
                                                    End Sub

                ' Close the fullscreen window
                fullscreenWindow.Close()

                ' The closed window's RootLayout still holds the moved elements until it is
                ' cleared, so they are copied out and returned here.
                Dim elementsToMove = fullscreenWindow.RootLayout.Children.Cast(Of UIElement).ToList()
                Dim mainWindowRootLayout As Grid = RootLayout

                fullscreenWindow.RootLayout.Children.Clear()
                For Each element In elementsToMove
                    mainWindowRootLayout.Children.Add(element)
                Next

                ' Reset MediaPlayer scaling
                Player.AspectRatio = "Best Fit"

                ' Enable POP OUT
                btnPopOut.IsEnabled = True

                lblAspectRatio.Visibility = Visibility.Hidden

                ' Update references and state
                fullscreenWindow = Nothing
                ' Closing the popup, running a layout pass and reopening it makes it open again
                ' after the elements have moved back.
                OverlayPopup.IsOpen = False
                OverlayPopup.UpdateLayout()
                OverlayPopup.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A left double-click toggles fullscreen either way. A right click only toggles the title bar,
    ''' and only when a popped-out window exists.
    ''' </summary>
    Public Sub CaptureMouseEvents(sender As Object, e As MouseButtonEventArgs)
        Select Case e.ChangedButton
            Case MouseButton.Left
                If e.ClickCount = 2 Then
                    FullscreenToggle(False)
                End If
            Case MouseButton.Right
                If fullscreenWindow IsNot Nothing Then
                    If fullscreenWindow.blnPoppedOut Then fullscreenWindow.ToggleTitleBar()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Each call makes a new Snackbar on MainSnackbarPresenter that hides itself after three
    ''' seconds.
    ''' </summary>
    Public Sub showSnackbar(strTitle As String, strContent As String)
        Dim newSnackBar As New Wpf.Ui.Controls.Snackbar(MainSnackbarPresenter) With {
            .Title = strTitle,
            .Content = strContent,
            .Appearance = Wpf.Ui.Controls.ControlAppearance.Primary,
            .Timeout = TimeSpan.FromSeconds(3)
        }
        newSnackBar.Show()
    End Sub

    ''' <summary>
    ''' Hides the overlay popup while the application is inactive; OnAppActivated reopens it.
    ''' </summary>
    Private Sub OnAppDeactivated(sender As Object, e As EventArgs)
        If OverlayPopup IsNot Nothing Then
            If OverlayPopup.IsOpen Then
                OverlayPopup.IsOpen = False
                FlushDispatcher()   ' Update the UI to hide the popup
            End If
        End If
    End Sub

    ''' <summary>
    ''' A recording in progress is stopped with its own post-record code, but StopRecording runs
    ''' post-record actions only for source "SCHEDULER", so none run from here.
    ''' </summary>
    Private Sub btnRecordStartStop_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnRecordStartStop.MouseLeftButtonUp
        If recordingTimer.IsEnabled Then
            StopRecording("CPANEL", currentlyRecording.PostRecordActionCode, currentlyRecording.ChannelName)
        Else
            ' Instant recording starts only while a live stream plays, not while a recording is
            ' played back; the item has no start or stop times.
            If playingTimer.IsEnabled AndAlso Not blnPlayingRecording Then
                Dim ItemToRecord As New recordscheduleitem With {.ChannelName = streamData.nowPlaying, .PostRecordActionCode = 0, .PostRecordActionString = "Nothing", .ProgrammeName = streamData.epgNow, .StreamId = streamData.currentStreamId}
                StartRecording("I"c, ItemToRecord, profile.RecordingFolder, profile.RecordingType, profile.StreamType, "CPANEL")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reopens the overlay only while playing and while no modal screen has set AnotherScreenOpen,
    ''' so it does not cover an open dialog.
    ''' </summary>
    Private Sub OnAppActivated(sender As Object, e As EventArgs)
        If Player IsNot Nothing Then
            If playingTimer.IsEnabled AndAlso Not generic.AnotherScreenOpen Then
                OverlayPopup.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' True builds the FullscreenWindow in popped-out mode and disables the pop-out button.
    ''' </summary>
    Private Sub btnPopOut_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnPopOut.MouseLeftButtonUp
        If fullscreenWindow Is Nothing Then
            Me.FullscreenToggle(True)
        End If
    End Sub

    Private Sub dgCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCategory.SelectionChanged
        CategoryClickedOrChanged()
    End Sub

    Private Sub btnCastingStartStop_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnCastingStartStop.MouseLeftButtonUp
        mediabuttons.CastPressed()
    End Sub

    Private Sub imgCast_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgCast.MouseLeftButtonUp
        OpenCastListScreen(False, Me.castables)
    End Sub

    ''' <summary>
    ''' Returns the chosen device number when prompting and the user confirms, -1 when prompting and
    ''' the user cancels, and 0 when the list is only being viewed.
    ''' </summary>
    Public Function OpenCastListScreen(blnPromptToSelect, objCastables) As Integer
        Dim scrCastList As castdevicelist, blnResponse As Boolean, wasOpen As Boolean = OverlayPopup.IsOpen
        OverlayPopup.IsOpen = False
        scrCastList = New castdevicelist(blnPromptToSelect, objCastables)
        ' Processes the pending popup close before the modal dialog blocks this window.
        FlushDispatcher()
        generic.AnotherScreenOpen = True
        blnResponse = scrCastList.ShowDialog()
        OverlayPopup.IsOpen = wasOpen
        generic.AnotherScreenOpen = False
        If blnPromptToSelect Then    ' User has selected a Cast device to use for casting
            If blnResponse Then  ' User has pressed O.K.
                Return scrCastList.SelectedDeviceNumber
            Else
                Return -1
            End If
        Else
            scrCastList = Nothing
            Return 0
        End If
    End Function

    ''' <summary>
    ''' After a correct PIN, the category handling runs again with blnPINEntered set.
    ''' </summary>
    Private Sub imgLocked_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgLocked.MouseLeftButtonUp
        If generic.CheckUserPIN("Enter User PIN") Then
            blnPINEntered = True
            CategoryClickedOrChanged()
        End If
    End Sub

    Private Sub btnTVSeries_Click(sender As Object, e As RoutedEventArgs) Handles btnTVSeries.Click
        ' Switches mode only when profile.AlphaConnected is true; btnVOD does the same for Movies.
        If profile.AlphaConnected Then SetOperatingMode(OperatingModes.Series)
    End Sub

    Private Sub pbrProgressBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles pbrProgressBar.MouseDown
        ChangeProgress(pbrProgressBar, e)
    End Sub

    Private Sub pbrProgressBar_MouseMove(sender As Object, e As MouseEventArgs) Handles pbrProgressBar.MouseMove
        ChangeProgress(pbrProgressBar, e)
    End Sub

    ''' <summary>
    ''' Seeks by click or drag, ignored for live channels unless a recording is playing.
    ''' Player.Position is a 0 to 1 fraction, so a click at x = 150 on a 600-wide bar gives 0.25, a
    ''' quarter of the way in.
    ''' </summary>
    Private Sub ChangeProgress(bar As ProgressBar, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed AndAlso playingTimer.IsEnabled AndAlso (bytOperatingMode <> OperatingModes.Channels Or blnPlayingRecording) Then   ' User is playing Live so ignore. For all other operating modes carry on...
            Dim position As Point = e.GetPosition(pbrProgressBar)
            Dim percentage As Double = position.X / pbrProgressBar.ActualWidth
            Player.Position = percentage
        End If
    End Sub

    Private Sub btnRewind_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnRewind.MouseLeftButtonUp
        mediabuttons.RewindPressed()
    End Sub

    Private Sub btnFastForward_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnFastForward.MouseLeftButtonUp
        mediabuttons.FastForwardPressed()
    End Sub

    Private Sub btnBookmarkPosition_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnBookmarkPosition.MouseLeftButtonUp
        Dim strNowPlayingDescription As String, intStingrayId As Integer
        ' Only in modes after Channels, while playing and not playing a recording. A title longer
        ' than 200 characters is cut to its first 199, e.g. 250 becomes 199.
        If playingTimer.IsEnabled AndAlso bytOperatingMode > OperatingModes.Channels AndAlso Not blnPlayingRecording Then
            strNowPlayingDescription = streamData.nowPlaying
            If strNowPlayingDescription.Length > 200 Then strNowPlayingDescription = strNowPlayingDescription.Substring(0, 199)
            ' The id hashes the username, title, current player time and mode, so bookmarking the
            ' same title at the same time in the same mode gives the same id.
            intStingrayId = generic.GetStableHash(profile.Username & strNowPlayingDescription & Player.Time & bytOperatingMode)
            AddBookmark(generic.SeriesOrVod(bytOperatingMode), streamData.currentStreamId, strNowPlayingDescription, Player.Time, streamData.containerExtension, intStingrayId, bookmarkstore.Instance.BookmarkList, True)
        End If
    End Sub

    ''' <summary>
    ''' Besides the main overlay, a fullscreen window's popup is hidden and its inactivity timer
    ''' stopped while the settings dialog is open, then both are restored.
    ''' </summary>
    Private Sub btnAspectRatio_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnAspectRatio.MouseLeftButtonUp
        If playingTimer.IsEnabled AndAlso Not blnPlayingRecording Then
            Dim scrPlayerSettings As New playersettings(bytOperatingMode, Player, profile)
            Dim wasOpen As Boolean = OverlayPopup.IsOpen
            OverlayPopup.IsOpen = False
            If fullscreenWindow IsNot Nothing Then
                fullscreenWindow.pop.IsOpen = False
                fullscreenWindow.inactivityTimer.Stop()
                generic.ResetCursor()
            End If
            FlushDispatcher() ' Force hide of popup
            generic.AnotherScreenOpen = True
            scrPlayerSettings.ShowDialog()
            generic.AnotherScreenOpen = False
            OverlayPopup.IsOpen = wasOpen
            If fullscreenWindow IsNot Nothing Then
                fullscreenWindow.pop.IsOpen = True
                fullscreenWindow.inactivityTimer.Start()
            End If
        End If
    End Sub

    Private Sub btnVOD_Click(sender As Object, e As RoutedEventArgs) Handles btnVOD.Click
        If profile.AlphaConnected Then SetOperatingMode(OperatingModes.Movies)
    End Sub

    ''' <summary>
    ''' On OK, the chosen item's ids are stored in the shared fields; playback starts only in Series
    ''' or Movies mode. AnotherScreenOpen stays set until after ConnectAndPlay returns.
    ''' </summary>
    Private Sub imgPlaylist_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgPlaylist.MouseLeftButtonUp
        Dim scrPlaylist As playlistmanager, blnRet As Boolean, wasOpen As Boolean = OverlayPopup.IsOpen, strPlayURL As String
        OverlayPopup.IsOpen = False
        FlushDispatcher()
        generic.AnotherScreenOpen = True
        scrPlaylist = New playlistmanager(playliststore.Instance, bytOperatingMode)
        blnRet = scrPlaylist.ShowDialog()
        OverlayPopup.IsOpen = wasOpen
        If blnRet Then
            intPlaylistId = scrPlaylist.selectedplaylistitem.PlaylistPlayId
            strPlaylistStreamId = scrPlaylist.selectedplaylistitem.SeriesOrMovieId
            Select Case bytOperatingMode
                Case OperatingModes.Series, OperatingModes.Movies
                    strPlayURL = generic.GeneratePlayUrl(strAlphaURL, bytOperatingMode, scrPlaylist.selectedplaylistitem.SeriesOrMovieId, "", scrPlaylist.selectedplaylistitem.ContainerExtension)
                    ConnectAndPlay(streamData, strPlayURL, scrPlaylist.selectedplaylistitem.PlaylistDescription, scrPlaylist.selectedplaylistitem.SeriesOrMovieId, False, scrPlaylist.selectedplaylistitem.ContainerExtension, -1, Nothing, Nothing)
            End Select
        End If
        scrPlaylist = Nothing
        generic.AnotherScreenOpen = False
    End Sub

    Private Sub btnChannelManager_Click(sender As Object, e As RoutedEventArgs) Handles btnChannelManager.Click
        generic.ShowChannelManager(bytOperatingMode)
    End Sub

    ''' <summary>
    ''' The bookmark and hidden images open the same channel manager as its button.
    ''' </summary>
    Private Sub imgBookmark_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgBookmark.MouseLeftButtonUp
        generic.ShowChannelManager(bytOperatingMode)
    End Sub

    Private Sub imgHidden_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgHidden.MouseLeftButtonUp
        generic.ShowChannelManager(bytOperatingMode)
    End Sub

    ''' <summary>
    ''' Both grids are cleared before searching, and dgChannels is given to the search screen.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        dgCategory.UnselectAll()
        dgChannels.UnselectAll()
        Dim scrSearch As New search(bytOperatingMode, dgChannels, blnHiddenCheckboxState, blnLockedCheckboxState)
        Dim wasOpen As Boolean = OverlayPopup.IsOpen
        OverlayPopup.IsOpen = False
        FlushDispatcher()
        generic.AnotherScreenOpen = True
        scrSearch.ShowDialog()
        OverlayPopup.IsOpen = wasOpen
        generic.AnotherScreenOpen = False
    End Sub

    Private Sub btnRecordingManager_Click(sender As Object, e As RoutedEventArgs) Handles btnRecordingManager.Click
        ShowRecMan("LOAD", Nothing)
    End Sub

    ''' <summary>
    ''' Hidden, not Collapsed, so the image keeps its layout space when not shown.
    ''' </summary>
    Public Sub ShowOrHideHiddenUNA(blnShow As Boolean)
        If blnShow Then imgHidden.Visibility = Visibility.Visible Else imgHidden.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' scrRecMan is set before ShowDialog and cleared after it, which is what lets StartRecording
    ''' and StopRecording update that screen while it is open.
    ''' </summary>
    Friend Sub ShowRecMan(strActionMode As String, manualrequest As addmanualrequest)
        scrRecMan = New recman(currentlyRecording, recordingschedulestore.Instance, profile, strActionMode, manualrequest, Nothing)
        Dim wasOpen As Boolean = OverlayPopup.IsOpen
        OverlayPopup.IsOpen = False
        FlushDispatcher()
        generic.AnotherScreenOpen = True
        scrRecMan.ShowDialog()
        OverlayPopup.IsOpen = wasOpen
        scrRecMan = Nothing
        generic.AnotherScreenOpen = False
    End Sub

    ''' <summary>
    ''' chrMode "I" (instant) runs the connection and folder checks with message boxes; any other
    ''' mode only gets a snackbar for a missing folder. An existing recording is always stopped
    ''' before the new one starts.
    ''' </summary>
    Public Sub StartRecording(chrMode As Char, ItemToRecord As recordscheduleitem, RecordingFolder As String, RecordingType As String, StreamType As String, strSource As String)
        ' Refreshes the connection count before the limit check below.
        profile.GetActiveConnections(True)
        If chrMode = "I" Then
            ' Only source "RWOP" asks before replacing; other sources fall through and the running
            ' recording is stopped further down without asking.
            If strSource = "RWOP" AndAlso recordingTimer.IsEnabled Then
                If Not generic.ShowMessageBoxYesNo("You are already recording, do you want to record " & ItemToRecord.ChannelName & " instead?") Then
                    Exit Sub
                Else
                    StopRecording(strSource, 0, currentlyRecording.ChannelName)
                End If
            End If
            ' One more connection must fit, e.g. 2 active with a maximum of 2 gives 3 > 2, so it
            ' is refused.
            If profile.SubActiveConnections + 1 > profile.SubMaxConnections Then
                generic.ShowMessageBox("You do not have enough free connections for Instant recording, check devices in use and try again.")
                Exit Sub    ' Already in use
            Else
                If String.IsNullOrEmpty(profile.RecordingFolder) Then
                    generic.ShowMessageBox("You are trying to Instant Record but your Recording Folder is not set." & Environment.NewLine & Environment.NewLine & "Set the folder on the Settings screen.")
                    Exit Sub
                End If
            End If
        End If
        ' Modes other than "I" reach here; a snackbar reports the missing folder without a
        ' blocking dialog.
        If String.IsNullOrEmpty(profile.RecordingFolder) Then
            showSnackbar("Cannot Record", "Recording Folder is not set.")
            Exit Sub
        End If
        Dim strRecordingFilename As String = generic.GetRecordingFilename(ItemToRecord.ChannelName, ItemToRecord.ProgrammeName, RecordingType)
        ' A UNC folder has every backslash turned into a forward slash, e.g. \\nas\rec becomes
        ' //nas/rec, and then "//nas/rec\" after the separator is appended below.
        If RecordingFolder.Substring(0, 2) = "\\" Then RecordingFolder = RecordingFolder.Replace("\", "/")
        ' Stop the recorder if it's running, some places might call this directly without stopping themselves
        If recordingTimer.IsEnabled Then StopRecording(strSource, 0, currentlyRecording.ChannelName)

        Dim strStreamURL As String = generic.GeneratePlayUrl(strAlphaURL, 1, ItemToRecord.StreamId, profile.StreamType, "")

        ' Add the media to the VLC
        Dim Recording_media
        RecordingFolder = RecordingFolder & "\"
        If profile.RecordingType = "mp4" Then
            ' ":sout-keep" tells LibVLC to keep the stream output open.
            Recording_media = New LibVLCSharp.Shared.Media(libVLC, New Uri(strStreamURL), {record_mp4_options & RecordingFolder & strRecordingFilename & "}", ":sout-keep"})
        Else
            Recording_media = New LibVLCSharp.Shared.Media(libVLC, New Uri(strStreamURL), {record_ts_options & RecordingFolder & strRecordingFilename & "}", ":sout-keep"})
        End If
        ' ClearAll first so no field from an earlier recording carries over; RecordPath takes the
        ' profile folder, not the rewritten argument.
        With currentlyRecording
            .ClearAll() ' Nuke any previous record values
            .ChannelName = ItemToRecord.ChannelName
            .ProgrammeName = ItemToRecord.ProgrammeName
            .RecordingType = GetRecordingTypeDescription(chrMode)
            .PostRecordActionCode = ItemToRecord.PostRecordActionCode
            .PostRecordActionString = ItemToRecord.PostRecordActionString
            .RecordPath = profile.RecordingFolder
            .Filename = strRecordingFilename
            .StartDateTime = ItemToRecord.DateTimeStart ' Source of this is xml DateTime text so already in correct format
            .StopDateTime = ItemToRecord.DateTimeStop
            .RecorderPreviousTime = "0"
        End With
        Recorder.Play(Recording_media)
        Recording_media.Dispose()
        recordingTimer.IsEnabled = True : recordingTimer.Start()    ' Just how often we update the UI, no other purpose
        recordingMonitorTimer.IsEnabled = True : recordingMonitorTimer.Start()  ' Long running timer, used to check if recording has silently stopped
        ' Counted again so the new recording is included.
        profile.GetActiveConnections(True)
        ' The machine is kept awake while recording.
        generic.sleepDisallow()
        generic.MakeWebCall(strGalvitecURL & "stingray/php/addrecordlog.php?username=" & profile.Username & "&event=" & "START" & "&source=" & strSource)
        showSnackbar("Recorder", "Started Recording " & ItemToRecord.ChannelName)
        If scrRecMan IsNot Nothing Then
            scrRecMan.expRecordingExpander.IsEnabled = True
            scrRecMan.expRecordingExpander.IsExpanded = True
        End If
        ' A scheduled start takes the first schedule entry as the one now recording, removes it,
        ' then re-sorts and relabels the rest.
        If chrMode = "S" Then
            recordingschedulestore.Instance.RecordingScheduleList.RemoveAt(0)
            recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)
        End If
        btnRecordStartStop.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Clears both timers, which marks "not recording" for the rest of the class. The channel name
    ''' comes in as an argument because currentlyRecording is cleared here before the post-record
    ''' action uses the name.
    ''' </summary>
    Public Sub StopRecording(strSource As String, bytPostRecAction As Byte, strChannelName As String)
        Recorder.Stop()   ' Stop recording
        ' Update the recording log online
        generic.MakeWebCall(strGalvitecURL & "stingray/php/addrecordlog.php?username=" & profile.Username & "&event=" & "STOP" & "&source=" & strSource)
        showSnackbar("Recorder", "Stopped Recording " & strChannelName)
        recordingTimer.IsEnabled = False : recordingTimer.Stop()
        recordingMonitorTimer.IsEnabled = False : recordingMonitorTimer.Stop()
        If Not String.IsNullOrEmpty(profile.RecordingFolder) Then generic.SetRecordingsUNAIcon(profile.RecordingFolder) ' check if we should show/hide UNA icon now in case this is the last recording on the list
        currentlyRecording.ClearAll()
        btnRecordStartStop.Background = Brushes.Transparent
        If scrRecMan IsNot Nothing Then
            scrRecMan.expRecordingExpander.IsEnabled = False
            scrRecMan.expRecordingExpander.IsExpanded = False
        End If
        ' Sleep stays blocked while any scheduled recording remains, so the machine is awake for
        ' it.
        If recordingschedulestore.Instance.RecordingScheduleList.Count > 0 Then
            generic.sleepDisallow()
        Else
            generic.sleepAllow()
        End If
        profile.GetActiveConnections(True)

        ' Post-record actions run only for scheduler stops: 1 raises an alert, 2 shuts down, 3
        ' sleeps, and any other code does nothing.
        If strSource = "SCHEDULER" AndAlso bytPostRecAction > 0 Then
            ' Handle post rec actions
            Select Case bytPostRecAction
                Case 1
                    ' Create an alert for completed recording
                    alertstore.Instance.CreateAlert("R004", strChannelName)
                Case 2
                    Dim psiShutdown As New ProcessStartInfo()
                    psiShutdown.FileName = "shutdown"
                    ' Shutdown in 10 seconds
                    psiShutdown.Arguments = "-s -t 10"
                    ' RedirectStandardOutput needs UseShellExecute set to False, or Process.Start
                    ' throws.
                    psiShutdown.UseShellExecute = False
                    psiShutdown.RedirectStandardOutput = True
                    Dim procShutdown As New Process()
                    procShutdown.StartInfo = psiShutdown
                    procShutdown.Start()
                Case 3
                    ' Sleep is allowed first because the schedule check above may have just
                    ' disallowed it.
                    generic.sleepAllow()
                    shutdownpc.Sleep()
            End Select
        End If
    End Sub

    Private Sub imgRecordings_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgRecordings.MouseLeftButtonUp
        ShowRecMan("LOAD", Nothing)
    End Sub

    ''' <summary>
    ''' Any code other than "I" is reported as Scheduled.
    ''' </summary>
    Public Function GetRecordingTypeDescription(chrCode As Char) As String
        If chrCode = "I" Then Return "Instant" Else Return "Scheduled"
    End Function

    ''' <summary>
    ''' The programme name is looked up only when the channel has an EpgId, otherwise it stays
    ''' Nothing; start and stop times are empty, and source "RWOP" asks before replacing a running
    ''' recording.
    ''' </summary>
    Friend Sub RecordWithoutPlaying(selectedchannel As channel)
        Dim objNowProgramme = Nothing
        If selectedchannel.EpgId IsNot Nothing Then
            objNowProgramme = generic.GetNowNext(selectedchannel.EpgId, selectedchannel.EpgType, True, Nothing)
        End If
        Dim ItemToRecord As New recordscheduleitem With {.ChannelName = selectedchannel.ChannelName, .PostRecordActionCode = 0, .PostRecordActionString = "Nothing", .ProgrammeName = objNowProgramme, .StreamId = selectedchannel.StreamID, .DateTimeStart = "", .DateTimeStop = ""}
        StartRecording("I"c, ItemToRecord, profile.RecordingFolder, profile.RecordingType, profile.StreamType, "RWOP")
    End Sub

    ''' <summary>
    ''' The alert icon is refreshed after the dialog closes, so it shows the store's state at that
    ''' point.
    ''' </summary>
    Private Sub bdgAlerts_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles bdgAlerts.MouseLeftButtonUp
        Dim wasOpen As Boolean = OverlayPopup.IsOpen, scrAlertViewer As New alertviewer(alertstore.Instance)
        OverlayPopup.IsOpen = False
        FlushDispatcher()
        generic.AnotherScreenOpen = True
        scrAlertViewer.ShowDialog()
        OverlayPopup.IsOpen = wasOpen
        generic.AnotherScreenOpen = False
        alertstore.Instance.RefreshUNAIcon()
    End Sub

    ''' <summary>
    ''' Closing while recording asks first: yes stops the recording with code 0, so no post-record
    ''' action runs; no cancels the close.
    ''' </summary>
    Private Sub mainWin_Closing(sender As Object, e As CancelEventArgs) Handles mainWin.Closing
        If recordingTimer.IsEnabled Then
            If generic.ShowMessageBoxYesNo("You are recording, are you sure you want to exit?") Then
                StopRecording("EXITAPP", 0, currentlyRecording.ChannelName)
            Else
                e.Cancel = True
            End If
        End If
    End Sub

End Class

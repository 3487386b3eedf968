' Holds the tick handlers for the main window's timers, and each handler reads and writes the
' window and its shared static state. The clock handler updates the local and UK time labels once
' per second and starts the first schedule entry when its time matches. The recording handler
' stops a scheduled recording by the same label text. The connecting handler polls until the
' player reports playing, then starts the playing timer, which keeps position, labels and stream
' statistics current. Other handlers flash the casting and recording buttons, watch a recording
' for a stalled clock, and refresh connections and now/next guide data.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LibVLCSharp.Shared

Module timers
    ''' <summary>
    ''' Counts connecting ticks since the last success or timeout; both paths reset it to 0, and
    ''' reaching 60 ends the attempt.
    ''' </summary>
    Public intConnectingCounter As Integer = 0

    Public Sub ClockTimer_Tick(sender As Object, e As EventArgs)
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' The clock ticks several times a second so that no second is skipped; only the first
        ' tick of each second goes on, so a due entry is started once.
        Dim strNow As String = Now
        If mainWin.tbLocalTime.Text = strNow Then Exit Sub
        ' This Windows zone id gives the UK clock including its summer time offset.
        Dim ukTime As DateTime = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(DateTime.UtcNow, "GMT Standard Time")
        ' Both labels take the default string form of a DateTime. The schedule checks compare
        ' this text as a date, because a schedule time at midnight is held without its time.
        mainWin.tbLocalTime.Text = strNow
        mainWin.tbUKTime.Text = ukTime

        ' Only the first schedule entry is checked. The start must match the second the clock
        ' label shows.
        If recordingschedulestore.Instance.RecordingScheduleList.Count > 0 Then
            If CDate(recordingschedulestore.Instance.RecordingScheduleList(0).DateTimeStart) = CDate(mainWin.tbLocalTime.Text) Then
                Dim profile As userdetails = DirectCast(Application.Current, Application).userprofile
                ' The first entry is passed with the profile's folder, recording type and stream
                ' type. The once-per-second guard above keeps this to one call per match.
                mainWin.StartRecording("S"c, recordingschedulestore.Instance.RecordingScheduleList(0), profile.RecordingFolder, profile.RecordingType, profile.StreamType, "SCHEDULER")
            End If
        End If

    End Sub

    Public Sub ConnectingTimer_Tick(sender As Object, e As EventArgs)

        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)

        ' The indicators are shown on every tick and hidden again only on success or timeout.
        mainWin.pgrConnecting.Visibility = Visibility.Visible
        mainWin.lblConnecting.Visibility = Visibility.Visible

        intConnectingCounter += 1

        ' Once the player reports playing, the connection counts as made: sound is restored if
        ' muted, and the playing timer takes over.
        If mainWin.Player.IsPlaying Then
            mainWin.pgrConnecting.Visibility = Visibility.Hidden
            mainWin.lblConnecting.Visibility = Visibility.Hidden
            mainWin.btnPlayPause.Source = New BitmapImage(mainWin.pauseimage)
            intConnectingCounter = 0
            Dim profile As userdetails = DirectCast(Application.Current, Application).userprofile

            If mainWin.Player.Mute = True Then
                mainWin.Player.Mute = False
                mainWin.btnVolumeToggle.Source = New BitmapImage(mainWin.soundimage)
            End If
            profile.GetActiveConnections(False)
            mainWin.playingTimer.IsEnabled = True
            mainWin.playingTimer.Start()
            ' Outside Channels mode the media length is used. Duration is in milliseconds, so
            ' 5,025,000 gives a TimeSpan of 1:23:45 and the label reads 01:23:45; the progress bar
            ' maximum takes the same milliseconds.
            If MainWindow.bytOperatingMode > OperatingModes.Channels Then
                Dim totalDuration As TimeSpan = TimeSpan.FromMilliseconds(mainWin.Player.Media.Duration)
                mainWin.lblTotalRunningTime.Text = String.Format("{0:00}", totalDuration.Hours) _
                    & ":" & String.Format("{0:00}", totalDuration.Minutes) _
                    & ":" & String.Format("{0:00}", totalDuration.Seconds)
                mainWin.pbrProgressBar.Maximum = Convert.ToInt32(mainWin.Player.Media.Duration)
                mainWin.Player.Media.Parse()
                ' The first subtitle track named Disable is selected, so subtitles start switched
                ' off.
                For Each track As Object In mainWin.Player.SpuDescription
                    If track.Name = "Disable" Then
                        mainWin.Player.SetSpu(track.Id)
                        Exit For
                    End If
                Next
                ' A nonzero playlist id marks the playing item for removal from the playlist; both
                ' ids are then cleared, so this runs only once.
                If MainWindow.intPlaylistId <> 0 Then
                    'remove this channel from the playlist
                    mainWin.AddOrRemovePlaylist("R", playliststore.Instance.PlaylistList, Nothing, MainWindow.strPlaylistStreamId, Nothing, generic.SeriesOrVod(MainWindow.bytOperatingMode), False, MainWindow.intPlaylistId, Nothing, False)
                    MainWindow.intPlaylistId = 0
                    MainWindow.strPlaylistStreamId = Nothing
                    generic.SetPlaylistUNAIcon(MainWindow.bytOperatingMode)
                End If
            End If
            ' Polling ends here, and the counter is already 0, so the timeout check below cannot
            ' fire on this tick.
            mainWin.connectingTimer.Stop()
        End If

        If intConnectingCounter = 60 Then
            generic.ShowMessageBox("Connecting timed out")
            mainWin.pgrConnecting.Visibility = Visibility.Hidden
            mainWin.lblConnecting.Visibility = Visibility.Hidden
            intConnectingCounter = 0
            mainWin.connectingTimer.Stop()
            mainWin.Player.Stop()
        End If

    End Sub

    Public Sub PlayingTimer_Tick(sender As Object, e As EventArgs)
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)

        ' Exceptions in this block are swallowed so they do not escape the handler.
        Try
            If mainWin.Player.Media IsNot Nothing Then
                ' The bar only moves in seekable modes or for a recording, and only for a time
                ' above 0 and not past Maximum; otherwise it keeps its last value.
                If Not Convert.ToInt32(mainWin.Player.Time) > mainWin.pbrProgressBar.Maximum Then
                    If Convert.ToInt32(mainWin.Player.Time) > 0 Then
                        If MainWindow.bytOperatingMode > OperatingModes.Channels Or mainWin.blnPlayingRecording Then
                            mainWin.pbrProgressBar.Value = Convert.ToInt32(mainWin.Player.Time)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Any exception in this block ends it for the tick, so the fields set after that point
            ' keep their previous values.
            Dim currentDuration As TimeSpan = TimeSpan.FromMilliseconds(mainWin.Player.Time)
            mainWin.lblCurrentRunningTime.Text = String.Format("{0:00}", currentDuration.Hours) _
                & ":" & String.Format("{0:00}", currentDuration.Minutes) _
                & ":" & String.Format("{0:00}", currentDuration.Seconds)

            ' For a recording, the total length and bar maximum are re-read on every tick.
            If mainWin.blnPlayingRecording Then
                Dim totalDuration As TimeSpan = TimeSpan.FromMilliseconds(mainWin.Player.Media.Duration)
                mainWin.lblTotalRunningTime.Text = String.Format("{0:00}", totalDuration.Hours) _
                    & ":" & String.Format("{0:00}", totalDuration.Minutes) _
                    & ":" & String.Format("{0:00}", totalDuration.Seconds)
                mainWin.pbrProgressBar.Maximum = Convert.ToInt32(mainWin.Player.Media.Duration)
            End If

            ' The frame rate is rounded half away from zero: 24.5 gives 25 and 29.97 gives 30.
            MainWindow.streamData.streamFPS = Math.Round(mainWin.Player.Fps, MidpointRounding.AwayFromZero).ToString()
            Dim width As String
            Dim height As String
            mainWin.Player.Size(0, width, height)
            MainWindow.streamData.streamResolution = width & " x " & height
            ' The input bitrate is multiplied by 8 and held to two decimals, so 0.5 becomes 4.00.
            MainWindow.streamData.streamBitRate = (mainWin.Player.Media.Statistics.InputBitrate * 8%).ToString("F2")

            If MainWindow.bytOperatingMode = OperatingModes.Channels AndAlso MainWindow.streamData.isFavourite Then
                mainWin.imgFavouriteChannel.Visibility = Visibility.Visible
            Else
                mainWin.imgFavouriteChannel.Visibility = Visibility.Hidden
            End If

            ' This repeats the progress update above. With And, all three conditions are
            ' evaluated, even when the first one is false.
            If MainWindow.bytOperatingMode > OperatingModes.Channels Or mainWin.blnPlayingRecording Then
                If mainWin.Player.Media IsNot Nothing And Not Convert.ToInt32(mainWin.Player.Time) > mainWin.pbrProgressBar.Maximum And Convert.ToInt32(mainWin.Player.Time) > 0 Then
                    mainWin.pbrProgressBar.Value = Convert.ToInt32(mainWin.Player.Time)
                End If
            End If

        Catch ex As Exception
            'Do nowt!
        End Try

    End Sub

    Public Sub CastingTimer_Tick(sender As Object, e As EventArgs)
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' Each tick swaps the button between transparent and AliceBlue. StartCasting clears the
        ' flag, so the first tick shows AliceBlue.
        If MainWindow.CastingFlashState = True Then
            mainWin.btnCastingStartStop.Background = Brushes.Transparent
        Else
            mainWin.btnCastingStartStop.Background = Brushes.AliceBlue
        End If
        MainWindow.CastingFlashState = Not MainWindow.CastingFlashState
    End Sub

    Public Sub RecordingTimer_Tick()
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' The record button flashes red the same way, and the recording statistics are refreshed
        ' on each tick.
        If MainWindow.RecordingFlashState = True Then
            mainWin.btnRecordStartStop.Background = Brushes.Transparent
        Else
            mainWin.btnRecordStartStop.Background = Brushes.Red
        End If
        MainWindow.RecordingFlashState = Not MainWindow.RecordingFlashState
        MainWindow.currentlyRecording.RecordingBitRate = (mainWin.Recorder.Media.Statistics.InputBitrate * 8%).ToString("F2")
        MainWindow.currentlyRecording.BytesRead = mainWin.Recorder.Media.Statistics.ReadBytes
        MainWindow.currentlyRecording.RecorderState = generic.ReturnRecorderState(CInt(mainWin.Recorder.State))
        ' A recorder state of Error or any higher value raises alert R003 and stops the recording
        ' with action code 0.
        If mainWin.Recorder.State >= VLCState.Error Then
            alertstore.Instance.CreateAlert("R003", MainWindow.currentlyRecording.ChannelName)
            mainWin.StopRecording("MONITOR", 0, MainWindow.currentlyRecording.ChannelName)
        End If
        If MainWindow.currentlyRecording.RecordingType = "Scheduled" Then
            ' The stop time must match the clock label's second, as the scheduled start does.
            If CDate(MainWindow.currentlyRecording.StopDateTime) = CDate(mainWin.tbLocalTime.Text) Then
                mainWin.StopRecording("SCHEDULER", MainWindow.currentlyRecording.PostRecordActionCode, MainWindow.currentlyRecording.ChannelName)
            End If
        End If
    End Sub

    Public Sub RecordingMonitorTimer_Tick()
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' Stalls take two strikes. Times 40000, 40000, 40000 raise R001 on the first repeat, then
        ' R003 and stop the recording. Times 40000, 40000, 45000 raise R001 and then R002, which
        ' clears the warning.
        If mainWin.Recorder.Time = CDbl(MainWindow.currentlyRecording.RecorderPreviousTime) Then
            If MainWindow.currentlyRecording.RecorderWarning = True Then
                alertstore.Instance.CreateAlert("R003", MainWindow.currentlyRecording.ChannelName)
                mainWin.StopRecording("MONITOR", 0, MainWindow.currentlyRecording.ChannelName)
            Else
                alertstore.Instance.CreateAlert("R001", MainWindow.currentlyRecording.ChannelName)
                MainWindow.currentlyRecording.RecorderWarning = True
                MainWindow.currentlyRecording.RecorderPreviousTime = mainWin.Recorder.Time
            End If
        Else
            If MainWindow.currentlyRecording.RecorderWarning = True Then
                alertstore.Instance.CreateAlert("R002", MainWindow.currentlyRecording.ChannelName)
                MainWindow.currentlyRecording.RecorderWarning = False
            End If
            ' The latest time is stored on each moving tick, so each comparison is with the
            ' previous tick.
            MainWindow.currentlyRecording.RecorderPreviousTime = mainWin.Recorder.Time
        End If
    End Sub

    Public Async Sub FiveMinuteTasksTimer_Tick(sender As Object, e As EventArgs)

        Dim profile As userdetails = DirectCast(Application.Current, Application).userprofile
        Dim mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' Connections are refreshed only while AlphaConnected is set.
        If profile.AlphaConnected Then profile.GetActiveConnections(False)
        ' Now/next guide data is refreshed into the shared streamData only while a channel is
        ' playing.
        If MainWindow.bytOperatingMode = OperatingModes.Channels Then
            If mainWin.Player.IsPlaying Then
                generic.GetNowNext(MainWindow.streamData.epgId, MainWindow.streamData.epgType, False, MainWindow.streamData)
            End If
        End If

    End Sub
End Module

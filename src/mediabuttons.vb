' Handles the player control buttons: play/pause, stop, mute, volume, fullscreen, ten-second
' seeking and casting. Each one acts on the main window's player and its controls. Whether the
' playing timer is enabled, not what the player reports, decides whether play/pause pauses or
' resumes and whether stop acts at all. Starting a cast enables the casting timer, whose ticks
' flash the cast button until the cast is ended here.
Imports LibVLCSharp.Shared
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Module mediabuttons
    ''' <summary>
    ''' Both fields are set once, when the module is first used, so they keep the window and profile
    ''' present at that moment. Profile is typed Object, so its members are bound late, at run time.
    ''' </summary>
    Private mainWin As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
    Private profile As Object = DirectCast(Application.Current, Application).userprofile

    Public Sub PlayPause()
        If mainWin.Player.Media IsNot Nothing Then
            If mainWin.fullscreenWindow Is Nothing Then
                mainWin.OverlayPopup.IsOpen = True
            End If
            ' A running playing timer is taken to mean playback is under way, so pausing stops it
            ' and resuming restarts it.
            If mainWin.playingTimer.IsEnabled Then
                mainWin.Player.Pause()
                mainWin.btnPlayPause.Source = New BitmapImage(mainWin.playimage)
                mainWin.playingTimer.Stop()
            Else
                mainWin.Player.Play()
                mainWin.btnPlayPause.Source = New BitmapImage(mainWin.pauseimage)
                mainWin.playingTimer.Start()
                mainWin.btnFullScreen.IsEnabled = True
            End If
        End If
    End Sub

    Public Sub StopPressed()
        If mainWin.Player.Media IsNot Nothing Then
            ' A paused player has its playing timer stopped, so stop does nothing until playback
            ' resumes.
            If mainWin.playingTimer.IsEnabled Then
                ' Fullscreen is left before the player is stopped and its media dropped.
                If mainWin.fullscreenWindow IsNot Nothing Then
                    ToggleFullscreen()
                End If
                mainWin.Player.Stop()
                mainWin.btnPlayPause.Source = New BitmapImage(mainWin.playimage)
                MainWindow.streamData.epgNow = ""
                MainWindow.streamData.epgNext = ""
                MainWindow.streamData.currentStreamId = ""
                MainWindow.streamData.streamResolution = ""
                MainWindow.streamData.nowPlaying = ""
                MainWindow.streamData.streamBitRate = 0
                MainWindow.streamData.streamFPS = 0
                MainWindow.streamData.isFavourite = False
                mainWin.playingTimer.Stop()
                mainWin.playingTimer.IsEnabled = False
                mainWin.lblCurrentRunningTime.Text = "00:00:00"
                mainWin.lblTotalRunningTime.Text = "00:00:00"
                mainWin.pbrProgressBar.Value = 0
                mainWin.Player.Media = Nothing
                mainWin.btnFullScreen.IsEnabled = False
                mainWin.OverlayPopup.IsOpen = False
                profile.GetActiveConnections(True)
                mainWin.blnPlayingRecording = False
            End If
        End If
    End Sub

    Public Sub MutePressed()
        If mainWin.Player.Mute = True Then
            mainWin.Player.Mute = False
            mainWin.btnVolumeToggle.Source = New BitmapImage(mainWin.soundimage)
        Else
            mainWin.Player.Mute = True
            mainWin.btnVolumeToggle.Source = New BitmapImage(mainWin.muteimage)
        End If
    End Sub

    Public Sub VolumeChanged()
        If mainWin.Player IsNot Nothing Then
            ' The stored profile volume is pushed to the player, so the profile must already hold
            ' the new value when this is called.
            mainWin.Player.Volume = profile.Volume
        End If
    End Sub

    Public Sub ToggleFullscreen()
        mainWin.FullscreenToggle(False)
    End Sub

    Public Sub FastForwardPressed()
        ' Seeking only applies in operating modes above Channels or while a recording plays.
        ' Player.Time is in milliseconds, so 5000 becomes 15000; no upper bound is applied.
        If MainWindow.bytOperatingMode > OperatingModes.Channels Or mainWin.blnPlayingRecording Then
            mainWin.Player.Time = mainWin.Player.Time + 10000
        End If
    End Sub

    Public Sub RewindPressed()
        If MainWindow.bytOperatingMode > OperatingModes.Channels Or mainWin.blnPlayingRecording Then
            ' Rewinding clamps at the start: 25000 becomes 15000, while 7000 becomes 0 rather than
            ' a negative time.
            If mainWin.Player.Time > 10000 Then
                mainWin.Player.Time = mainWin.Player.Time - 10000
            Else
                mainWin.Player.Time = 0
            End If
        End If
    End Sub

    Public Sub CastPressed()
        ' A running casting timer marks an active cast, so a second press ends it.
        If mainWin.castingTimer.IsEnabled Then
            mainWin.btnCastingStartStop.Background = Brushes.Transparent
            mainWin.castingTimer.Stop()
            mainWin.castingTimer.IsEnabled = False
            ' Clearing the renderer returns output to the local player; Play is then called again
            ' if the player still reports playing.
            mainWin.Player.SetRenderer(Nothing)
            mainWin.btnCastingStartStop.ToolTip = "Start/Stop Casting"
            If mainWin.Player.IsPlaying Then
                mainWin.Player.Play()
            End If
        Else
            ' A cast only starts for media that is currently playing.
            If mainWin.Player.Media IsNot Nothing Then
                If mainWin.Player.IsPlaying Then
                    Dim rendererIndex As Integer
                    Dim rendererName As String
                    ' With more than one device the user picks, and -1 means cancelled. With
                    ' none the user is told so; otherwise entry 0 is used directly.
                    If mainWin.castables.RendererItems.count > 1 Then
                        rendererIndex = mainWin.OpenCastListScreen(True, mainWin.castables)
                        If rendererIndex > -1 Then
                            rendererName = mainWin.castables.RendererItems(rendererIndex).name
                            StartCasting(mainWin.castables.RendererItems(rendererIndex), rendererName)
                        Else
                            generic.ShowMessageBox("Casting cancelled")
                        End If
                    ElseIf mainWin.castables.RendererItems.count = 0 Then
                        generic.ShowMessageBox(mainWin.castables.ReturnDevicesAsString())
                    Else
                        rendererName = mainWin.castables.RendererItems(0).name
                        StartCasting(mainWin.castables.RendererItems(0), rendererName)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub StartCasting(devCastDevice As Object, strDevName As Object)
        ' Resetting the flash flag before the timer starts makes the first CastingTimer tick paint
        ' the button AliceBlue.
        mainWin.Player.SetRenderer(devCastDevice)
        mainWin.btnCastingStartStop.ToolTip = "Casting to: " & strDevName
        mainWin.castingTimer.IsEnabled = True
        MainWindow.CastingFlashState = False
        mainWin.castingTimer.Start()
        ' Each started cast is logged by a web call with the profile user name and device name,
        ' both passed through Uri.EscapeDataString so spaces or ampersands cannot break the query.
        generic.MakeWebCall("https://www.player-site.example/" & "stingray/php/addcastlog.php?username=" & Uri.EscapeDataString(profile.Username) & "&device=" & Uri.EscapeDataString(strDevName))
    End Sub

End Module

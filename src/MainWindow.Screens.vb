Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Http
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WPF
Imports Newtonsoft.Json
Imports Wpf.Ui.Controls
Imports Button = Wpf.Ui.Controls.Button

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Holds data for the current stream
    ''' </summary>
    Public Shared Property streamData As streamdetails

    Public Shared strAppVersion As String

    Public Shared strLatestVersion As String

    Public pauseimage As Uri


    ''' <summary>
    ''' Handle click events for the EPG info button
    ''' </summary>
    Private Sub btnEPGInfo_Click(sender As Object, e As RoutedEventArgs) Handles btnEPGInfo.Click
        ' Show the subscribed channels with EPG information
        Dim epgList = New ObservableCollection(Of epg_available)(epg_available_store.Instance.EPGAvailableList.Where(Function(x) x.subscribed = True))

        ' The grid is built in code. With AutoGenerateColumns off, only the two columns added
        ' below appear.
        Dim dg = New Wpf.Ui.Controls.DataGrid With {
                .ItemsSource = epgList,
                .AutoGenerateColumns = False,
                .IsReadOnly = True,
                .MaxHeight = 200,
                .Margin = New Thickness(5),
                .ColumnWidth = DataGridLength.SizeToCells,
                .HorizontalAlignment = HorizontalAlignment.Left,
                .Width = Double.NaN
            }

        ' Binds to the description property of each subscribed epg_available item.
        dg.Columns.Add(New System.Windows.Controls.DataGridTextColumn() With {
                           .Header = "EPG",
                           .Binding = New Binding("description")
                       })
        dg.Columns.Add(New System.Windows.Controls.DataGridTextColumn() With {
                           .Header = "State",
                           .Binding = New Binding("state")
                       })

        ' The grid's MaxHeight is 200, so longer lists scroll inside this viewer.
        Dim scroll As New System.Windows.Controls.ScrollViewer With {
               .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
               .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
               .Content = dg
           }

        ' Wrap it in a Border to control padding and background
        Dim popupContent As New System.Windows.Controls.Border With {
            .Background = Brushes.White,
            .BorderBrush = Brushes.Gray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(8),
            .Effect = New System.Windows.Media.Effects.DropShadowEffect With {
                .BlurRadius = 10,
                .ShadowDepth = 2,
                .Opacity = 0.4
            },
            .Child = scroll
        }

        ' Create the ToolTip
        Dim popupTip As New System.Windows.Controls.ToolTip With {
            .PlacementTarget = sender,
            .Placement = PlacementMode.Right,
            .StaysOpen = False,
            .Content = popupContent,
            .IsOpen = True
        }
    End Sub

    ''' <summary>
    ''' Handle click events for the EPG button
    ''' </summary>
    Private Sub btnEPG_Click(sender As Object, e As RoutedEventArgs) Handles btnEPG.Click

        ' Save the state of the menu popups and close them
        Dim savState As Boolean = OverlayPopup.IsOpen

        ' Stays Nothing unless exactly one category row is selected. The EPG is then opened with
        ' no category.
        Dim strCategoryID As String

        ' Only process if one item selected
        If dgCategory.SelectedItems.Count = 1 Then
            strCategoryID = (TryCast(dgCategory.SelectedItem, Category)).CategoryID
        End If

        ' Stays Nothing unless exactly one channel row is selected.
        Dim strStreamID As String

        'Only process if one item selected
        If dgChannels.SelectedItems.Count = 1 Then
            strStreamID = (TryCast(dgChannels.SelectedItem, channel)).StreamID
        End If

        ' Open EPG with currently selected category in view
        If strCategoryID Is Nothing AndAlso strStreamID IsNot Nothing AndAlso TryCast(dgChannels.SelectedItem, channel).CategoryId IsNot Nothing Then
            ' With no category row selected, the selected channel's own category is used so the
            ' EPG still opens on that channel's group.
            strCategoryID = (TryCast(dgChannels.SelectedItem, channel)).CategoryId
        End If

        ' Either ID may be Nothing when it reaches the EPG screen.
        scrEPG = New epg(strCategoryID, strStreamID)

        ' Close the overlay popup
        OverlayPopup.IsOpen = False

        ' Animation probably needs a pause or something, so pause here
        FlushDispatcher()

        ' The flag stays True for as long as ShowDialog blocks, and is cleared only once the
        ' dialog has closed.
        generic.AnotherScreenOpen = True

        scrEPG.ShowDialog()

        ' Reopens the overlay popup only if it was open before the EPG was shown.
        OverlayPopup.IsOpen = savState

        ' Drops the reference once the modal EPG window has closed.
        scrEPG = Nothing

        generic.AnotherScreenOpen = False
    End Sub

    Private Sub Image_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Save the state of the menu popups and close them
        Dim savState As Boolean = OverlayPopup.IsOpen

        ' Close the overlay popup
        OverlayPopup.IsOpen = False

        Dim aboutScreen As New aboutwindow()

        ' Animation probably needs a pause or something, so pause here
        FlushDispatcher()

        generic.AnotherScreenOpen = True

        aboutScreen.ShowDialog()

        OverlayPopup.IsOpen = savState

        generic.AnotherScreenOpen = False
    End Sub

    Public Sub PlayRecording(strFullFileName As String, strJustFilename As String)
        ' Stops the current stream or recording before new media is loaded into the shared player.
        Player.Stop()

        ' Only mode 0 is switched to mode 2. Any other mode is left as it is.
        If bytOperatingMode = 0 Then
            SetOperatingMode(OperatingModes.Series)
        End If

        ' The string must be an absolute path or URI, because the Uri constructor throws on a
        ' relative string.
        Using recordingMedia As New LibVLCSharp.Shared.Media(libVLC, New Uri(strFullFileName))
            Player.Play(recordingMedia)
        End Using
        ' The button shows the pause image because playback has just started.
        btnPlayPause.Source = New BitmapImage(pauseimage)
        blnPlayingRecording = True
        playingTimer.Start()
        ' Only the bare file name is shown as now playing, not the full path.
        streamData.nowPlaying = strJustFilename

        If scrRecMan IsNot Nothing Then
            scrRecMan = Nothing
        End If
    End Sub


    Private Sub imgDownload_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgDownload.MouseLeftButtonUp
        ' Passes the install folder and both version strings to the update screen.
        Dim scrUpdate As New updateoptions(profile.Username, AppContext.BaseDirectory, strAppVersion, strLatestVersion)

        ' Save the state of the menu popups and close them
        Dim savState As Boolean = OverlayPopup.IsOpen

        ' Close the overlay popup
        OverlayPopup.IsOpen = False

        FlushDispatcher()
        generic.AnotherScreenOpen = True

        scrUpdate.ShowDialog()
        generic.AnotherScreenOpen = False

        OverlayPopup.IsOpen = savState
    End Sub


    Private Sub btnMultiview_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnMultiview.MouseLeftButtonUp
        ' Multiview opens only when no fullscreen window exists.
        If fullscreenWindow Is Nothing Then
            ' Don't open if fullscreen active

            ' Obtain current stream ID, this is needed later
            Dim currentStreamId As String = Nothing
            ' The ID stays Nothing when there is no stream data or its ID is empty.
            If streamData IsNot Nothing AndAlso Not String.IsNullOrEmpty(streamData.currentStreamId) Then
                currentStreamId = streamData.currentStreamId
            End If

            ' Save the state of the menu popups and close them
            Dim savState As Boolean = OverlayPopup.IsOpen

            Dim scrMultiview As New multiview(libVLC, currentStreamId)

            ' Close the overlay popup
            OverlayPopup.IsOpen = False

            ' Main playback is stopped before multiview takes over.
            mediabuttons.StopPressed()

            ' Animation probably needs a pause or something, so pause here
            FlushDispatcher()
            generic.AnotherScreenOpen = True

            scrMultiview.ShowDialog()

            ' Connection counts are read again once multiview has closed.
            profile.GetActiveConnections(True)

            generic.AnotherScreenOpen = False

            OverlayPopup.IsOpen = savState
        End If
    End Sub

    Public Sub ShowOrHideDownloadIcon(ShowOrHide As Boolean)
        If ShowOrHide Then
            imgDownload.Visibility = Visibility.Visible
        Else
            ' Hidden keeps the icon's layout space, so the controls around it do not shift.
            imgDownload.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Runs an empty action at Render priority. On the UI thread this first processes queued work
    ''' at Render priority or higher, so changes such as closing the popup get drawn before a modal
    ''' dialog blocks the thread.
    ''' </summary>
    Public Sub FlushDispatcher()
        Dim flushAction As Action = Sub()
                                        ' Do nothing, just give it time to do other events
                                    End Sub

        ' Blocks until the empty action has run, so callers can rely on the flush being complete
        ' when this returns.
        Me.Dispatcher.Invoke(flushAction, DispatcherPriority.Render)
    End Sub

End Class

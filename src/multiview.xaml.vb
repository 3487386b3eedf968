' Shows two video panes side by side, each driven by its own LibVLC MediaPlayer built on the
' LibVLC instance passed to the constructor. Right-clicking a pane toggles that pane's menu. Its
' category grid is filled through the main window the first time it opens. Picking a category
' fills the channel grid, and left-clicking a channel plays that stream in the pane. SelectSound
' keeps at most one player unmuted and unchecks the other pane's sound toggle. A thread message
' hook is added in ContentRendered and removed in Closing, where both players are stopped and
' disposed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports LibVLCSharp.Shared
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Brushes = System.Windows.Media.Brushes
Imports VisualTreeHelper = System.Windows.Media.VisualTreeHelper

Public Class multiview
    ''' <summary>
    ''' These fields are declared without As, so they are typed Object and every call made through
    ''' them is late-bound. Both are read when the window is constructed.
    ''' </summary>
    Dim mw = CType(Application.Current.MainWindow, MainWindow)
    Dim profile = CType(Application.Current, Application).userprofile
    ''' <summary>
    ''' Created in New and disposed in Window_Closing, after which both fields are Nothing.
    ''' </summary>
    Private playerLHS As MediaPlayer
    Private playerRHS As MediaPlayer
    ''' <summary>
    ''' Stream id handed in by the caller; when it is Nothing, both panes start empty.
    ''' </summary>
    Private PlayingNow As String
    ''' <summary>
    ''' Set to True when the first stream starts so that only that stream gets sound automatically;
    ''' nothing resets it.
    ''' </summary>
    Dim AnythingPlaying As Boolean = False

    Public Sub New(_libVLC As LibVLC, _playingNow As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        playerLHS = New MediaPlayer(_libVLC)
        playerRHS = New MediaPlayer(_libVLC)
        lhsVideoView.MediaPlayer = playerLHS
        rhsVideoView.MediaPlayer = playerRHS

        ' A Scale of 0 lets the video fit its view, and a Nothing aspect ratio keeps the source's
        ' own ratio.
        playerLHS.AspectRatio = Nothing
        playerLHS.Scale = 0.0
        playerLHS.EnableHardwareDecoding = True
        ' VLC's own mouse handling is off, so clicks are left to the WPF grids laid over each
        ' pane.
        playerLHS.EnableMouseInput = False
        playerRHS.AspectRatio = Nothing
        playerRHS.Scale = 0.0
        playerRHS.EnableHardwareDecoding = True
        playerRHS.EnableMouseInput = False
        playerLHS.SetAudioOutput("directsound")
        playerRHS.SetAudioOutput("directsound")
        ' Both players start muted; sound is only turned on through SelectSound.
        playerLHS.Mute = True
        playerRHS.Mute = True

        PlayingNow = _playingNow

    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' The hint text is hidden on the first right-click and not shown again, while the menu toggles
    ''' on each click.
    ''' </summary>
    Private Sub lhshiddengrid_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lhshiddengrid.MouseRightButtonUp
        lhsRightClickTextGrid.Visibility = Visibility.Hidden
        ShowMenu(lhsGrid, dgLHSCategory)
    End Sub

    Private Sub rhshiddengrid_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles rhshiddengrid.MouseRightButtonUp
        rhsRightClickTextGrid.Visibility = Visibility.Hidden
        ShowMenu(rhsGrid, dgRHSCategory)
    End Sub

    ''' <summary>
    ''' Toggles the menu between Collapsed and Visible. Categories are loaded only while the grid is
    ''' empty, so later opens reuse the rows already loaded.
    ''' </summary>
    Private Sub ShowMenu(myGrid As Grid, myDataGrid As DataGrid)

        If myGrid.Visibility = Visibility.Collapsed Then
            myGrid.Visibility = Visibility.Visible
            If myDataGrid.Items.Count = 0 Then
                mw.PopulateCategory(1, myDataGrid, Nothing)
            End If
        Else
            myGrid.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ExitLHS_Click(sender As Object, e As RoutedEventArgs) Handles ExitLHS.Click
        Me.Close()
    End Sub

    Private Sub ExitRHS_Click(sender As Object, e As RoutedEventArgs) Handles ExitRHS.Click
        Me.Close()
    End Sub

    Private Sub CloseMenuLHS_Click(sender As Object, e As RoutedEventArgs) Handles CloseMenuLHS.Click
        lhsGrid.Visibility = Visibility.Collapsed
    End Sub

    Private Sub dgLHSCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgLHSCategory.SelectionChanged
        CategoryClickedOrChanged(dgLHSCategory, dgLHSChannels)
    End Sub

    Private Sub CloseMenuRHS_Click(sender As Object, e As RoutedEventArgs) Handles CloseMenuRHS.Click
        rhsGrid.Visibility = Visibility.Collapsed
    End Sub

    Private Sub dgRHSCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgRHSCategory.SelectionChanged
        CategoryClickedOrChanged(dgRHSCategory, dgRHSChannels)
    End Sub

    Private Sub CategoryClickedOrChanged(sourceDatagrid As DataGrid, targetDatagrid As DataGrid)
        ' Acts only when exactly one row is selected, so a cleared selection does nothing. The
        ' category's id and attribute fill the paired channel grid.
        If sourceDatagrid.SelectedItems.Count = 1 Then

            Dim _selectedCat As Category = TryCast(sourceDatagrid.SelectedItem, Category)

            mw.PopulateChannelList(1, _selectedCat.CategoryID, _selectedCat.CategoryAttribute, targetDatagrid, Nothing)

        End If
    End Sub

    Private Sub dgLHSChannels_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgLHSChannels.MouseLeftButtonUp
        If e.ChangedButton = Mouse.LeftButton Then
            ChannelClicked(dgLHSChannels, lhsGrid, playerLHS, Nothing)
        End If
    End Sub

    Private Sub dgRHSChannels_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgRHSChannels.MouseLeftButtonUp
        If e.ChangedButton = Mouse.LeftButton Then
            ChannelClicked(dgRHSChannels, rhsGrid, playerRHS, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The hook is removed before the players go away, and each player is stopped before it is
    ''' disposed.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs)
        RemoveHandler System.Windows.Interop.ComponentDispatcher.ThreadPreprocessMessage, AddressOf OnThreadMessage
        playerLHS.Stop()
        playerRHS.Stop()
        playerLHS.Dispose()
        playerRHS.Dispose()
        playerLHS = Nothing
        playerRHS = Nothing
    End Sub

    ''' <summary>
    ''' Stopping leaves the sound toggle as it is; only the Stop button and background are reset.
    ''' </summary>
    Private Sub StopLHS_Click(sender As Object, e As RoutedEventArgs) Handles StopLHS.Click
        playerLHS.Stop()
        StopLHS.IsEnabled = False
        lhsTop.Background = Brushes.Black
    End Sub

    Private Sub StopRHS_Click(sender As Object, e As RoutedEventArgs) Handles StopRHS.Click
        playerRHS.Stop()
        StopRHS.IsEnabled = False
        rhsTop.Background = Brushes.Black
    End Sub

    Private Sub ChannelClicked(sourceDatagrid As DataGrid, sourceGrid As Grid, targetPlayer As MediaPlayer, alreadyPlaying As String)
        ' With alreadyPlaying set, the grid selection is ignored and a new channel carrying only
        ' that StreamID is played instead.
        If sourceDatagrid.SelectedItems.Count = 1 Or alreadyPlaying IsNot Nothing Then
            Dim _selectedChannel As New channel
            If alreadyPlaying Is Nothing Then
                _selectedChannel = TryCast(sourceDatagrid.SelectedItem, channel)
            Else
                _selectedChannel.StreamID = alreadyPlaying
            End If
            Dim _media As New Media(mw.LibVLC, New Uri(GeneratePlayUrl(mw.strAlphaURL, 1, _selectedChannel.StreamID, profile.StreamType, "")))
            targetPlayer.Play(_media)
            ' The local Media handle is released as soon as it has been handed to Play.
            _media.Dispose()
            sourceGrid.Visibility = Visibility.Collapsed

            ' The first stream started gets sound. For example, if the first click is in the right
            ' pane, SoundRHS is checked and the branch below unmutes the right player. A later
            ' left click leaves SoundLHS unchecked, so the left player stays muted.
            If AnythingPlaying = False Then
                If sourceDatagrid.Name.Contains("LHS") Then
                    SoundLHS.IsChecked = True
                Else
                    SoundRHS.IsChecked = True
                End If
                AnythingPlaying = True
            End If

            ' The pane is matched by control name; the startup call passes dgLHSChannels, so it
            ' takes the left branch.
            Select Case sourceDatagrid.Name
                Case dgLHSChannels.Name
                    StopLHS.IsEnabled = True
                    If SoundLHS.IsChecked Then
                        SelectSound(SoundLHS.IsChecked, SoundLHS.Name)
                    End If
                Case dgRHSChannels.Name
                    StopRHS.IsEnabled = True
                    If SoundRHS.IsChecked Then
                        SelectSound(SoundRHS.IsChecked, SoundRHS.Name)
                    End If
            End Select

        End If
    End Sub

    Private Sub SoundRHS_Click(sender As Object, e As RoutedEventArgs) Handles SoundRHS.Click
        SelectSound(SoundRHS.IsChecked, SoundRHS.Name)
    End Sub

    Private Sub SoundLHS_Click(sender As Object, e As RoutedEventArgs) Handles SoundLHS.Click
        SelectSound(SoundLHS.IsChecked, SoundLHS.Name)
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        ' The hook is registered only once the window has rendered, and it is paired with the
        ' RemoveHandler in Window_Closing.
        AddHandler System.Windows.Interop.ComponentDispatcher.ThreadPreprocessMessage, AddressOf OnThreadMessage
        lhsTop.Background = Brushes.Black
        rhsTop.Background = Brushes.Black

        ' An initial stream goes to the left pane with its sound toggle checked before
        ' ChannelClicked runs, so that pane gets audio.
        If PlayingNow IsNot Nothing Then
            SoundLHS.IsChecked = True
            Call ChannelClicked(dgLHSChannels, lhsGrid, playerLHS, PlayingNow)
            lhsRightClickTextGrid.Visibility = Visibility.Hidden

        End If
    End Sub

    ''' <summary>
    ''' Checking one toggle unmutes that player, mutes the other and unchecks its toggle. Unchecking
    ''' mutes only that player, so both can end up silent. Any name other than "SoundLHS" is treated
    ''' as the right pane.
    ''' </summary>
    Private Sub SelectSound(blncheckstate As Boolean, strName As String)
        If blncheckstate = True Then
            If strName = "SoundLHS" Then
                playerLHS.Mute = False
                playerRHS.Mute = True
                SoundRHS.IsChecked = False
            Else
                playerLHS.Mute = True
                playerRHS.Mute = False
                SoundLHS.IsChecked = False
            End If
        Else
            If strName = "SoundLHS" Then
                playerLHS.Mute = True
            Else
                playerRHS.Mute = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the clicked element; if a ScrollBar is an ancestor, marking
    ''' the event handled stops the context menu from opening.
    ''' </summary>
    Private Sub DataGrid_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles dgLHSCategory.ContextMenuOpening, dgLHSChannels.ContextMenuOpening, dgRHSCategory.ContextMenuOpening, dgRHSChannels.ContextMenuOpening
        Dim _element As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While _element IsNot Nothing
            If TypeOf _element Is ScrollBar Then
                ' If the user clicked on a ScrollBar, suppress the pop-up
                e.Handled = True
                Exit While
            Else
                ' Did not click on a ScrollBar - keep searching
                _element = VisualTreeHelper.GetParent(_element)
            End If
        End While


    End Sub

    ''' <summary>
    ''' Runs for each message on this thread before it is dispatched. When the message id and wParam
    ''' match the fixed values, the window closes and the message is marked handled so it goes no
    ''' further.
    ''' </summary>
    Private Sub OnThreadMessage(ByRef msg As System.Windows.Interop.MSG, ByRef handled As Boolean)
        If (msg.message = 256) AndAlso (CInt(msg.wParam) = 27) Then
            Me.Close()
            handled = True
        End If
    End Sub


End Class

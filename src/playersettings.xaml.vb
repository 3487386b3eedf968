' A WPF window that lets the user switch the subtitle and audio track of a LibVLCSharp MediaPlayer
' handed in by the caller. The constructor copies the player's subtitle descriptions and audio
' tracks into observable lists, preselects the active entries and disables buttons that would have
' nothing to pick. Double-clicks and buttons both go through SelectSubtitle and SelectAudioTrack,
' which send the chosen Id back to the player. A combo box change reapplies the profile's default
' aspect ratio to the main window's player, but only after the window has first rendered.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LibVLCSharp.Shared

Public Class playersettings
    Public Property Subtitles As ObservableCollection(Of SubtitleInfo)
    Public Property AudioTracks As ObservableCollection(Of AudioTrackInfo)

    Public Property _profile As userdetails
    ''' <summary>
    ''' Stays False until ContentRendered, so selection changes raised while the window is still
    ''' loading are ignored.
    ''' </summary>
    Dim blnCanChange As Boolean = False
    Private _ourPlayer As MediaPlayer
    Dim mw = CType(Application.Current.MainWindow, MainWindow)

    Public Class SubtitleInfo
        Public Property Id As Integer
        Public Property Name As String
    End Class

    Public Class AudioTrackInfo
        Public Property Id As Integer
        Public Property Language As String
    End Class

    Public Sub New(ByVal bytOpMode As Byte, ByVal ourPlayer As MediaPlayer, profile As userdetails)
        InitializeComponent()
        ResetCursor()
        _ourPlayer = ourPlayer
        _profile = profile

        ' Track lists are built only for modes numbered above Channels; otherwise both collections
        ' stay Nothing and both select buttons are disabled.
        If bytOpMode > OperatingModes.Channels Then
            Subtitles = New ObservableCollection(Of SubtitleInfo)(
              _ourPlayer.SpuDescription.Select(Function(t) New SubtitleInfo With {.Id = t.Id, .Name = t.Name})
            )
            AudioTracks = New ObservableCollection(Of AudioTrackInfo)(
            _ourPlayer.Media.Tracks.Where(Function(t) t.TrackType = TrackType.Audio).
                    Select(Function(t) New AudioTrackInfo With {.Id = t.Id, .Language = t.Language})
            )

            ' preselect the active ones (optional)
            Dim currentAudioId = ourPlayer.AudioTrack
            ' FirstOrDefault gives Nothing when no listed track has the active id, which leaves
            ' the grid with no selected row.
            dgAudioTracks.SelectedItem = AudioTracks.FirstOrDefault(Function(s) s.Id = currentAudioId)

            Dim currentSpu = ourPlayer.Spu
            dgSubtitles.SelectedItem = Subtitles.FirstOrDefault(Function(s) s.Id = currentSpu)
            If Subtitles.Count = 0 Then
                btnSelectSubtitle.IsEnabled = False
            End If
            If AudioTracks.Count = 0 Then
                btnSelectLanguage.IsEnabled = False
            End If
        Else
            btnSelectSubtitle.IsEnabled = False
            btnSelectLanguage.IsEnabled = False
        End If
        ' Set after the collections are assigned, because these properties raise no change
        ' notification and the bindings read them only once the context is set.
        Me.DataContext = Me
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub SelectSubtitle()
        Dim selectedSub As SubtitleInfo = CType(dgSubtitles.SelectedItem, SubtitleInfo)
        ' Nothing when no row is selected, so the action then does nothing.
        If selectedSub IsNot Nothing Then
            _ourPlayer.SetSpu(selectedSub.Id)
        End If
    End Sub

    Private Sub SelectAudioTrack()
        Dim selectedTrack As AudioTrackInfo = CType(dgAudioTracks.SelectedItem, AudioTrackInfo)
        If selectedTrack IsNot Nothing Then
            _ourPlayer.SetAudioTrack(selectedTrack.Id)
        End If
    End Sub

    Private Sub dgSubtitles_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgSubtitles.MouseDoubleClick
        SelectSubtitle()
    End Sub
    Private Sub dgAudioTracks_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgAudioTracks.MouseDoubleClick
        SelectAudioTrack()
    End Sub

    Private Sub btnSelectSubtitle_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectSubtitle.Click
        SelectSubtitle()
    End Sub

    Private Sub btnSelectLanguage_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectLanguage.Click
        SelectAudioTrack()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The combo's new value is not read; the profile's DefaultAspectRatio is applied to
        ' mw.Player, and only while mw.fullscreenWindow exists.
        If blnCanChange Then
            If mw.fullscreenWindow IsNot Nothing Then
                mw.Player.AspectRatio = _profile.DefaultAspectRatio
            End If
        End If
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        blnCanChange = True
    End Sub
End Class

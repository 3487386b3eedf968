Imports System.Net.WebSockets
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Runtime.CompilerServices
Imports System.Dynamic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Stingray.userdetails
Imports <xmlns:ns="http://schemas.microsoft.com/netfx/2006/xaml/presentation">


Public Class playlistmanager

    ''' <summary>
    ''' Typed as Object, so members called on it, such as returnPlaylistIndex, are resolved at run
    ''' time.
    ''' </summary>
    Private mw As Object = CType(Application.Current.MainWindow, MainWindow)

    Property playlistinstance As playliststore
    Property bytOpMode As Byte
    Property selectedplaylistitem As playlist

    ''' <summary>
    ''' The parameters are untyped, so any playlist store and mode value are accepted and converted
    ''' when the properties are assigned.
    ''' </summary>
    Public Sub New(_playlistinstance, _bytOpMode)

        ' This call is required by the designer.
        InitializeComponent()
        playlistinstance = _playlistinstance
        bytOpMode = _bytOpMode
        ' Setting DataContext to the window itself lets the XAML bind to these properties.
        DataContext = Me

        ' GetDefaultView returns one shared view per collection, so this filter applies to every
        ' binding that uses the default view of this list.
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(playlistinstance.PlaylistList)       '***** This will filter the playlist to only the type of playlist entry.

        ' The mode is mapped through generic.SeriesOrVod and compared to each entry's
        ' PlaylistType, so the window lists only series or only movie entries.
        view.Filter = Function(ByVal item As Object) CType(item, playlist).PlaylistType = generic.SeriesOrVod(bytOpMode)


    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                ' Setting DialogResult closes the modal window, and ShowDialog then returns False.
                MyBase.DialogResult = New Nullable(Of Boolean)(False)
        End Select
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        ' Runs after rendering, so the grid already holds its filtered items when they are
        ' counted.
        updateCountLabel(bytOpMode)
    End Sub

    Private Sub updateCountLabel(bytOpMode As Byte)

        Dim strPlaylistType As String

        Select Case bytOpMode
            Case OperatingModes.Series
                strPlaylistType = "TV Series"
            Case OperatingModes.Movies
                strPlaylistType = "Movie"
        End Select

        ' Items.Count counts only the entries the grid shows, so entries hidden by the filter are
        ' not included.
        lblCount.Text = strPlaylistType & " Playlist Entries: " & dgPlaylist.Items.Count

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        MyBase.DialogResult = New Nullable(Of Boolean)(False)
    End Sub

    Private Sub dgPlaylist_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgPlaylist.SelectionChanged

        ' Play needs exactly one selection because PlaySelected reads only SelectedItem, while
        ' Delete works on any non-empty selection.
        Select Case dgPlaylist.SelectedItems.Count
            Case 0
                btnDelete.IsEnabled = False
                btnPlay.IsEnabled = False
            Case 1
                btnDelete.IsEnabled = True
                btnPlay.IsEnabled = True
            Case Is > 1
                btnDelete.IsEnabled = True
                btnPlay.IsEnabled = False
        End Select

    End Sub

    Private Sub PlaySelected()
        ' TryCast gives Nothing if the selection is not a playlist, so selectedplaylistitem can be
        ' Nothing when DialogResult is True.
        selectedplaylistitem = TryCast(dgPlaylist.SelectedItem, playlist)
        MyBase.DialogResult = New Nullable(Of Boolean)(True)
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs) Handles btnPlay.Click
        PlaySelected()
    End Sub

    Private Sub dgPlaylist_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgPlaylist.MouseDoubleClick
        If e.ChangedButton = MouseButton.Left Then PlaySelected()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Dim selecteditems As IList = dgPlaylist.SelectedItems

        Dim strPlaylistType As String

        ' When every shown entry is selected, one call deletes all entries for this user and type.
        ' Otherwise only the chosen ids are deleted.
        If selecteditems.Count = dgPlaylist.Items.Count Then
            strPlaylistType = CStr(generic.SeriesOrVod(bytOpMode))
            Dim userdetails As userdetails = CType(Application.Current, Application).userprofile
            generic.MakeWebCall("https://www.streamhost.example/" & "stingray/php/delplaylist.php?username=" & userdetails.Username & "&playtype=" & strPlaylistType)
            RemoveFromPlaylistModel(selecteditems, playlistinstance)
            CollectionViewSource.GetDefaultView(playliststore.Instance.PlaylistList).Refresh()
            updateCountLabel(bytOpMode)
            generic.SetPlaylistUNAIcon(bytOpMode)
        Else
            Dim playlistid As String = ""
            Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(playliststore.Instance.PlaylistList)
            ' Ids are joined with underscores, so entries with ids 12 and 40 give "12_40".
            For Each item As Object In selecteditems
                If playlistid = "" Then
                    playlistid &= item.PlaylistPlayId
                Else
                    playlistid &= "_" & item.PlaylistPlayId
                End If
            Next
            generic.MakeWebCall("https://www.streamhost.example/" & "stingray/php/delplaylist.php?playid=" & playlistid)

            ' DeferRefresh holds back view updates until the Using block ends, so the grid is not
            ' rebuilt after each removal.
            Using view.DeferRefresh()
                ' ToList copies the selection first, because removing entries also changes
                ' SelectedItems while it is being walked.
                For Each playlist As playlist In selecteditems.Cast(Of playlist).ToList
                    playliststore.Instance.PlaylistList.Remove(playlist)
                Next
            End Using
            CollectionViewSource.GetDefaultView(playliststore.Instance.PlaylistList).Refresh()
            updateCountLabel(bytOpMode)
            generic.SetPlaylistUNAIcon(bytOpMode)
        End If
    End Sub
    Private Sub RemoveFromPlaylistModel(selecteditems, playlistinstance)
        ' A copy is walked, because each removal also leaves the grid's selected items.
        For Each item In CType(selecteditems, IList).Cast(Of Object).ToList
            ' The index is looked up by SeriesOrMovieId and PlaylistType rather than taken from
            ' the grid position.
            playlistinstance.PlaylistList.RemoveAt(mw.returnPlaylistIndex(playlistinstance.PlaylistList, item.SeriesOrMovieId, item.PlaylistType))
        Next
    End Sub

    Private Sub dgPlaylist_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgPlaylist.MouseRightButtonUp
        ' Clearing the selection raises SelectionChanged, which disables Delete and Play.
        dgPlaylist.UnselectAll()
    End Sub

End Class

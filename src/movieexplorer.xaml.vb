' Shows one movie's details as a dialog bound to itself and hands a result back to whoever opened
' it: True when the play button is pressed, False on the close button or Escape. The constructor
' enables the playlist button only when the movie is not already on the playlist, and the TMDB
' button only when the movie has a URL. Watchlist and playlist changes are sent straight to the
' main window, which is fetched from the application when the dialog is built.
Imports System.Windows.Markup
Imports System.Web

Public Class movieexplorer
    Private _ourmovie As movie
    Private _isonplaylist As Boolean

    ''' <summary>
    ''' Declared without a type, so calls on it are resolved at run time.
    ''' </summary>
    Private mw = CType(Application.Current.MainWindow, MainWindow)

    Public Property ourmovie() As movie
        Get
            Return _ourmovie
        End Get
        Set(ByVal value As movie)
            _ourmovie = value
        End Set
    End Property


    Public Property isonplaylist() As Boolean
        Get
            Return _isonplaylist
        End Get
        Set(ByVal value As Boolean)
            _isonplaylist = value
        End Set
    End Property

    Public Sub New(_ourmovie, _isonplaylist)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ourmovie = _ourmovie
        isonplaylist = _isonplaylist
        ' Bindings in the markup read ourmovie and isonplaylist from this window.
        DataContext = Me
        If isonplaylist Then
            btnAddPlaylist.IsEnabled = False

        Else
            btnAddPlaylist.IsEnabled = True


        End If
        ' With no URL the button stays disabled, so btnTMDB_Click never passes Nothing to
        ' loadBrowser.
        If ourmovie.TMDBURL IsNot Nothing Then
            btnTMDB.IsEnabled = True
        Else
            btnTMDB.IsEnabled = False

        End If

    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then
            ' Setting DialogResult closes a window opened with ShowDialog and returns this value
            ' to the caller.
            DialogResult = False
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        DialogResult = False
    End Sub
    Private Sub btnPlayTitle_Click(sender As Object, e As RoutedEventArgs) Handles btnPlayTitle.Click
        DialogResult = True
    End Sub
    Private Sub btnTMDB_Click(sender As Object, e As RoutedEventArgs) Handles btnTMDB.Click
        loadBrowser(ourmovie.TMDBURL)
    End Sub

    Private Sub swcWatchlist_Click(sender As Object, e As RoutedEventArgs) Handles swcWatchlist.Click
        ' IsChecked is a nullable Boolean, so an unset state takes the second branch.
        If swcWatchlist.IsChecked Then
            mw.AddOrRemoveWatchlist("A", WatchlistStore.Instance.WatchlistList, Nothing, ourmovie.MovieId, ourmovie.MovieName, "V", False, False, MainWindow.bytOperatingMode)
        Else
            mw.AddOrRemoveWatchlist("R", WatchlistStore.Instance.WatchlistList, Nothing, ourmovie.MovieId, ourmovie.MovieName, "V", False, False, MainWindow.bytOperatingMode)
        End If


    End Sub

    Private Sub btnAddPlaylist_Click(sender As Object, e As RoutedEventArgs) Handles btnAddPlaylist.Click
        ' The same user and movie always hash to the same play id.
        Dim intPlayId As Integer = GetStableHash(CType(Application.Current, Application).userprofile.Username & ourmovie.MovieId & 3)
        mw.AddOrRemovePlaylist("A", playliststore.Instance.PlaylistList, Nothing, ourmovie.MovieId, ourmovie.MovieName, "V", False, intPlayId, ourmovie.ContainerExtension, False)
        generic.ShowMessageBox(ourmovie.MovieName & " added to the Playlist.")
        ' Disabling the button stops the same movie being added again from this dialog.
        btnAddPlaylist.IsEnabled = False

    End Sub

End Class

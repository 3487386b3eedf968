Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Shows a show's seasons and episodes from its get_series_info data; Play returns the chosen
''' episode as SelectedEpisode with DialogResult True.
''' </summary>
Public Class seriesexplorer

    ''' <summary>
    ''' One row of the season list. SeasonKey is the key of ShowData.Episodes for that season.
    ''' </summary>
    Class SeasonDisplay
        Public Property SeasonKey As String
        Public Property SeasonName As String
    End Class

    Private showdata As ShowData

    Public Property ourshow As tvshow
    Public Property SelectedEpisode As Episode

    Public Sub New(ByVal selectedTVShow As tvshow, ByVal responseData As ShowData)

        ' This call is required by the designer.
        InitializeComponent()

        ourshow = selectedTVShow
        showdata = responseData
        ' The title, the heading and the show plot bind to ourshow through this DataContext.
        DataContext = Me

        ' Seasons are the keys of Episodes, in number order, named from Seasons where one matches.
        If showdata IsNot Nothing AndAlso showdata.Episodes IsNot Nothing Then
            lstSeasons.ItemsSource = showdata.Episodes.Keys.OrderBy(Function(k) Val(k)).Select(Function(k) New SeasonDisplay With {
                .SeasonKey = k,
                .SeasonName = If(showdata.Seasons?.FirstOrDefault(Function(s) s.SeasonNumber.ToString = k)?.Name, "Season " & k)}).ToList
            lstSeasons.SelectedIndex = 0
        End If

    End Sub

    Private Sub lstSeasons_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstSeasons.SelectionChanged
        Dim objSeason As SeasonDisplay = TryCast(lstSeasons.SelectedItem, SeasonDisplay)
        If objSeason IsNot Nothing Then dgEpisodes.ItemsSource = showdata.Episodes(objSeason.SeasonKey)
    End Sub

    Private Sub dgEpisodes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEpisodes.SelectionChanged
        Dim objEpisode As Episode = TryCast(dgEpisodes.SelectedItem, Episode)
        tbEpisodePlot.Text = objEpisode?.Info?.Plot
        btnPlay.IsEnabled = objEpisode IsNot Nothing
    End Sub

    ''' <summary>
    ''' Only a selected episode is returned. Setting DialogResult closes the dialog.
    ''' </summary>
    Private Sub PlaySelectedEpisode()
        SelectedEpisode = TryCast(dgEpisodes.SelectedItem, Episode)
        If SelectedEpisode IsNot Nothing Then DialogResult = True
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs) Handles btnPlay.Click
        PlaySelectedEpisode()
    End Sub

    Private Sub dgEpisodes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgEpisodes.MouseDoubleClick
        If e.ChangedButton = MouseButton.Left Then PlaySelectedEpisode()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        DialogResult = False
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            DialogResult = False
        End If
    End Sub

End Class

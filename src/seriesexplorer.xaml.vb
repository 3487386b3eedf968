Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class seriesexplorer

    ''' <summary>
    ''' One row of the season list. SeasonKey is the key of ShowData.Episodes for that season.
    ''' </summary>
    Class SeasonDisplay
        Public Property SeasonKey As String
        Public Property SeasonName As String
    End Class

    Private _ourshow As tvshow
    Private _showdata As ShowData

    ''' <summary>
    ''' Set when Play is pressed or an episode is double-clicked, just before DialogResult = True.
    ''' </summary>
    Public Property SelectedEpisode As Episode

    Public Property ourshow() As tvshow
        Get
            Return _ourshow
        End Get
        Set(ByVal value As tvshow)
            _ourshow = value
        End Set
    End Property

    Public Property showdata() As ShowData
        Get
            Return _showdata
        End Get
        Set(ByVal value As ShowData)
            _showdata = value
        End Set
    End Property

    Public Sub New(ByVal selectedTVShow As tvshow, ByVal responseData As ShowData)

        ' This call is required by the designer.
        InitializeComponent()

        ourshow = selectedTVShow
        showdata = responseData
        ' The title, the heading and the show plot bind to ourshow through this DataContext.
        DataContext = Me

        lstSeasons.ItemsSource = GetSeasonList()
        ' The first season is opened straight away, so its episodes show without a click.
        If lstSeasons.Items.Count > 0 Then lstSeasons.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Seasons are taken from the keys of ShowData.Episodes, because only those have something to
    ''' play. The name comes from ShowData.Seasons when a season with that number exists, otherwise
    ''' "Season n". Missing data gives an empty list.
    ''' </summary>
    Private Function GetSeasonList() As List(Of SeasonDisplay)
        Dim lstReturn As New List(Of SeasonDisplay)

        If showdata Is Nothing OrElse showdata.Episodes Is Nothing Then Return lstReturn

        For Each strKey In showdata.Episodes.Keys.OrderBy(Function(k) SeasonSortKey(k)).ThenBy(Function(k) k)
            Dim strName As String = Nothing
            If showdata.Seasons IsNot Nothing Then
                Dim key As String = strKey
                Dim objSeason As Season = showdata.Seasons.FirstOrDefault(Function(s) s IsNot Nothing AndAlso s.SeasonNumber.ToString = key)
                If objSeason IsNot Nothing Then strName = objSeason.Name
            End If
            If String.IsNullOrEmpty(strName) Then strName = "Season " & strKey
            lstReturn.Add(New SeasonDisplay With {.SeasonKey = strKey, .SeasonName = strName})
        Next

        Return lstReturn
    End Function

    ''' <summary>
    ''' Numeric keys sort as numbers, so "10" comes after "2". Other keys go to the end.
    ''' </summary>
    Private Function SeasonSortKey(strKey As String) As Integer
        Dim intNumber As Integer
        If Integer.TryParse(strKey, intNumber) Then Return intNumber
        Return Integer.MaxValue
    End Function

    Private Sub lstSeasons_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstSeasons.SelectionChanged
        Dim objSeason As SeasonDisplay = TryCast(lstSeasons.SelectedItem, SeasonDisplay)
        Dim lstEpisodes As List(Of Episode) = Nothing

        If objSeason IsNot Nothing AndAlso showdata IsNot Nothing AndAlso showdata.Episodes IsNot Nothing Then
            showdata.Episodes.TryGetValue(objSeason.SeasonKey, lstEpisodes)
        End If

        If lstEpisodes IsNot Nothing Then
            dgEpisodes.ItemsSource = lstEpisodes.Where(Function(ep) ep IsNot Nothing).ToList
        Else
            dgEpisodes.ItemsSource = Nothing
        End If
        tbEpisodePlot.Text = ""
        btnPlay.IsEnabled = False
    End Sub

    Private Sub dgEpisodes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEpisodes.SelectionChanged
        Dim objEpisode As Episode = TryCast(dgEpisodes.SelectedItem, Episode)
        If objEpisode IsNot Nothing Then
            If objEpisode.Info IsNot Nothing AndAlso objEpisode.Info.Plot IsNot Nothing Then
                tbEpisodePlot.Text = objEpisode.Info.Plot
            Else
                tbEpisodePlot.Text = ""
            End If
            btnPlay.IsEnabled = True
        Else
            tbEpisodePlot.Text = ""
            btnPlay.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only a selected episode is returned. Setting DialogResult closes the dialog.
    ''' </summary>
    Private Sub PlaySelectedEpisode()
        Dim objEpisode As Episode = TryCast(dgEpisodes.SelectedItem, Episode)
        If objEpisode Is Nothing Then Exit Sub
        SelectedEpisode = objEpisode
        DialogResult = True
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs) Handles btnPlay.Click
        PlaySelectedEpisode()
    End Sub

    Private Sub dgEpisodes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgEpisodes.MouseDoubleClick
        ' Only a double-click on a row plays; the header and the empty area are ignored.
        Dim objSource As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If e.ChangedButton = MouseButton.Left AndAlso objSource IsNot Nothing AndAlso
            TypeOf ItemsControl.ContainerFromElement(dgEpisodes, objSource) Is DataGridRow Then
            PlaySelectedEpisode()
        End If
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

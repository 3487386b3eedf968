' A search window for programme guide data that lets the user find programmes by title,
' description or both across every subscribed guide file that is available locally. RunSearch
' reads the criteria on the UI thread, scans the files on a background task, then marshals the
' results back sorted by start time. Picking a programme fills the channel grid with channels
' sharing its guide id. With both a programme and a channel selected, the user can add a schedule
' or start playback through the main window. On close, the window reports how many searches it ran
' to a remote endpoint.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Wpf.Ui.Controls

Public Class epg_search
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Counts searches run in this window; Window_Closing sends it only when it is above zero.
    ''' </summary>
    Dim intNumSearches As Integer = 0

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' This list is only cleared and refilled in place, so bound grids follow it through the
    ''' collection's own change events.
    ''' </summary>
    Public Property EPGChannelList As New ObservableCollection(Of channel)

    Private _SearchResults As New ObservableCollection(Of epg_programme)
    Public Property SearchResults As ObservableCollection(Of epg_programme)
        Get
            Return _SearchResults
        End Get
        Set(value As ObservableCollection(Of epg_programme))
            _SearchResults = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SearchResults"))
        End Set
    End Property

    ''' <summary>
    ''' Captured once, when the window's fields are initialised, so the main window must already
    ''' exist before this window is built.
    ''' </summary>
    Dim mw = CType(Application.Current.MainWindow, MainWindow)

    Private Property _ProgrammesLabel As String
    Public Property ProgrammesLabel As String
        Get
            Return _ProgrammesLabel
        End Get
        Set(value As String)
            _ProgrammesLabel = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgrammesLabel"))
        End Set
    End Property

    Private Property _ProgrammeDescription As String
    Public Property ProgrammeDescription As String
        Get
            Return _ProgrammeDescription
        End Get
        Set(value As String)
            _ProgrammeDescription = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgrammeDescription"))
        End Set
    End Property

    Private Property _AvailableEPG As String
    Public Property AvailableEPG As String
        Get
            Return _AvailableEPG
        End Get
        Set(value As String)
            _AvailableEPG = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AvailableEPG"))
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' The window is its own binding source, so the XAML binds to the notifying properties
        ' above.
        DataContext = Me
        Me.ProgrammesLabel = "Programmes"
        tbSearchCriteria.Focus()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub tbSearchCriteria_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbSearchCriteria.TextChanged
        ' The Enter handler repeats this non-empty check, so both ways of searching need some
        ' text.
        If tbSearchCriteria.Text.Length > 0 Then btnSearch.IsEnabled = True Else btnSearch.IsEnabled = False
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        RunSearch()
    End Sub

    ''' <summary>
    ''' Every run clears the previous results and selection details before the background search
    ''' starts, so stale rows never sit beside new ones.
    ''' </summary>
    Private Sub RunSearch()
        AvailableEPG = GetBannerForOverlay()
        intNumSearches += 1

        ' Text and mode are read here on the UI thread and captured by the task, because the
        ' background code must not touch the controls.
        Dim strSearchCriteria As String = tbSearchCriteria.Text
        Dim searchMode As epgmodule.EpgSearchMode
        If rbSearchTitle.IsChecked Then
            searchMode = epgmodule.EpgSearchMode.TitleOnly
        ElseIf rbSearchDesc.IsChecked Then
            searchMode = epgmodule.EpgSearchMode.DescriptionOnly
        Else
            searchMode = epgmodule.EpgSearchMode.Both
        End If

        ' A path is the main window's data path joined directly to the guide filename, with no
        ' separator added here.
        Dim lstEPGFiles As New List(Of String)
        For Each file In epg_available_store.Instance.EPGAvailableList
            If file.subscribed Then
                If epgmodule.IsEPGAvailable(file.identifier) Then
                    lstEPGFiles.Add(mw.strDataPath & epgmodule.GetEPGFilename(file.identifier))
                End If
            End If
        Next

        ' The channel list and description belong to the old selection, so they are reset along
        ' with the results.
        SearchResults.Clear()
        EPGChannelList.Clear()
        ProgrammeDescription = ""

        LoadingOverlay.Visibility = Visibility.Visible

        ' File scanning runs on the thread pool so the window stays responsive while the overlay
        ' is shown.
        Task.Run(Sub()
                     Dim lstResults As New List(Of epg_programme)
                     For Each strEPGFile In lstEPGFiles
                         lstResults.AddRange(epgmodule.SearchProgrammes(strEPGFile, strSearchCriteria, searchMode))
                     Next

                     Application.Current.Dispatcher.Invoke(
                        Sub()
                            LoadingOverlay.Visibility = Visibility.Collapsed
                            ' An earlier search still running is replaced, not mixed in.
                            SearchResults.Clear()
                            ' Results from several files are merged by StartEpoch, so a programme
                            ' at 100 from the second file comes before one at 200 from the first.
                            For Each programme In lstResults.OrderBy(Function(x) x.StartEpoch)
                                SearchResults.Add(programme)
                            Next
                        End Sub)

                     ' Dispatcher.Invoke blocks until the UI update finishes, so the count read
                     ' here already includes every added programme.
                     ProgrammesLabel = "Programmes (" & SearchResults.Count & ")"

                 End Sub)
    End Sub

    Private Sub tbSearchCriteria_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles tbSearchCriteria.PreviewKeyDown
        If e.Key = Key.Enter Then
            If tbSearchCriteria.Text.Length > 0 Then RunSearch()
        End If
    End Sub

    Private Sub dgProgramming_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgProgramming.SelectionChanged
        ' Details and channels are shown only for a single selection; multi-select leaves the
        ' previous details in place.
        If dgProgramming.SelectedItems.Count = 1 Then
            Dim programme As epg_programme = TryCast(dgProgramming.SelectedItem, epg_programme)
            ProgrammeDescription = programme.ProgrammeDescription
            GetChannelsFromId(programme.EPGId)
            TriggerButtons()
        End If
    End Sub

    ''' <summary>
    ''' Counts every subscribed guide, whether or not its file is available, so three subscribed
    ''' guides with one file present still show "Searching 3 EPG Files...".
    ''' </summary>
    Private Function GetBannerForOverlay() As String
        Dim intNumFiles As Integer = 0
        For Each file In epg_available_store.Instance.EPGAvailableList
            If file.subscribed Then
                intNumFiles += 1
            End If
        Next

        Return "Searching " & intNumFiles.ToString & " EPG Files..."
    End Function

    ''' <summary>
    ''' Each matching channel is copied into a new object with only four fields set, so the grid
    ''' holds copies rather than the main window's own channels.
    ''' </summary>
    Private Sub GetChannelsFromId(strId As String)
        EPGChannelList.Clear()
        For Each channel In mw.Channels
            If channel.EpgId = strId Then
                Dim objChannel As New channel
                objChannel.ChannelName = channel.ChannelName
                objChannel.StreamID = channel.StreamID
                objChannel.EpgId = channel.EpgId
                objChannel.EpgType = channel.EpgType
                EPGChannelList.Add(objChannel)
            End If
        Next
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        If intNumSearches > 0 Then generic.MakeWebCall("https://www.media-app.example/" & "stingray/php/upsertsearch.php?value=" & intNumSearches)
    End Sub

    Private Sub TriggerButtons()
        ' Both buttons need a selection in both grids; the click handlers then require exactly one
        ' row in each.
        If dgEPGChannels.SelectedItems.Count > 0 AndAlso dgProgramming.SelectedItems.Count > 0 Then
            btnAddSchedule.IsEnabled = True
            btnGotoChannel.IsEnabled = True
        Else
            btnAddSchedule.IsEnabled = False
            btnGotoChannel.IsEnabled = False
        End If
    End Sub

    Private Sub dgEPGChannels_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEPGChannels.SelectionChanged
        TriggerButtons()
    End Sub

    Private Sub btnAddSchedule_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSchedule.Click
        If dgEPGChannels.SelectedItems.Count = 1 AndAlso dgProgramming.SelectedItems.Count = 1 Then
            Dim objSelectedItem As channel = TryCast(dgEPGChannels.SelectedItem, channel)
            Dim objProgramme As epg_programme = TryCast(dgProgramming.SelectedItem, epg_programme)
            epgmodule.AttemptScheduleAdd(objProgramme, objSelectedItem)
        End If
    End Sub

    Private Sub btnGotoChannel_Click(sender As Object, e As RoutedEventArgs) Handles btnGotoChannel.Click
        If dgEPGChannels.SelectedItems.Count = 1 Then
            Dim userprofile As userdetails = CType(Application.Current, Application).userprofile
            Dim objSelectedItem As channel = TryCast(dgEPGChannels.SelectedItem, channel)
            ' The play URL comes from the main window's server address and operating mode plus the
            ' user's preferred stream type.
            Dim strPlayUrl As String = generic.GeneratePlayUrl(mw.strAlphaURL, mw.bytOperatingMode, objSelectedItem.StreamID, userprofile.StreamType, "")

            mw.ConnectAndPlay(mw.streamData, strPlayUrl, objSelectedItem.ChannelName, objSelectedItem.StreamID, objSelectedItem.IsFavourite, Nothing, -1, objSelectedItem.EpgId, objSelectedItem.EpgType)

            ' Now and next information is fetched only when the chosen channel has a guide id.
            If objSelectedItem.EpgId IsNot Nothing Then generic.GetNowNext(objSelectedItem.EpgId, objSelectedItem.EpgType, False, mw.streamData)

        End If
    End Sub


End Class

' Code-behind for a programme guide window that lets the user subscribe to guide sources, browse
' categories and channels, pick a day up to seven days ahead and add a programme to the recording
' schedule. Choosing a category fills the channel grid through the main window's
' PopulateChannelList. Choosing a channel or a date calls GetEPGProgs, which reads that channel's
' guide file and replaces ProgrammesForChannel. Choosing a programme sets ProgrammeDescription and
' enables the add button. The subscription list and log come from the shared epg_available_store,
' and the collections must exist before InitializeComponent binds to them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports Wpf.Ui.Controls
Imports Wpf.Ui.TaskBar

Partial Public Class epg
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Raised only by the setters of ProgrammesForChannel, ProgrammeDescription and SelectedDate;
    ''' the other properties raise nothing, so their bindings see only the values present when
    ''' InitializeComponent runs.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Assigned the store's own collections in the constructor, so this grid and the log show the
    ''' same objects the store updates.
    ''' </summary>
    Public Property LocalEPGAvailInstance As ObservableCollection(Of epg_available)
    Public Property LocalEPGLog As ObservableCollection(Of logentry)
    ''' <summary>
    ''' This window's own collection, refilled from epg_mapping_store whenever a different available
    ''' source is selected.
    ''' </summary>
    Public Property LocalEPGMapping As ObservableCollection(Of epg_mapping)
    ''' <summary>
    ''' GetEPGProgs replaces the whole collection, so the setter must notify; the Clear calls
    ''' elsewhere act on whichever instance is current.
    ''' </summary>
    Public Property ProgrammesForChannel As ObservableCollection(Of epg_programme)
        Set(value As ObservableCollection(Of epg_programme))
            _programmesForChannel = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ProgrammesForChannel)))
        End Set
        Get
            Return _programmesForChannel
        End Get
    End Property
    Private _programmesForChannel As ObservableCollection(Of epg_programme)
    Private Property _ProgrammeDescription As String
    Public Property ProgrammeDescription As String
        Set(value As String)
            _ProgrammeDescription = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ProgrammeDescription)))
        End Set
        Get
            Return _ProgrammeDescription
        End Get
    End Property

    ''' <summary>
    ''' Set to today and today plus seven days before InitializeComponent; they raise no notice, so
    ''' later changes would not reach the bindings.
    ''' </summary>
    Public Property MinDate As DateTime
    Public Property MaxDate As DateTime
    Public Property SelectedDate As String
        Set(value As String)
            _SelectedDate = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedDate)))
        End Set
        Get
            Return _SelectedDate
        End Get
    End Property
    Private _SelectedDate As String
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If Key.Escape = e.Key Then
            Me.Close()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Declared without a type, so profile and mw are Object and calls such as profile.Username or
    ''' mw.FlushDispatcher are resolved at run time.
    ''' </summary>
    Dim profile
    Dim mw
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        dgAvailable.IsReadOnly = True
        ' First throws if no column has the header text "Subscribed", so the header must match
        ' exactly.
        dgAvailable.Columns.First(Function(c) c.Header.ToString = "Subscribed").IsReadOnly = False
        mw.FlushDispatcher
    End Sub
    Private Sub dgAvailable_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgAvailable.SelectionChanged
        Dim SelectedEPG As epg_available = TryCast(dgAvailable.SelectedItem, epg_available)
        ' Clearing the selection leaves the previous mappings displayed; only a new selection
        ' replaces them.
        If SelectedEPG IsNot Nothing Then
            LocalEPGMapping.Clear()
            For Each tepgmap As epg_mapping In (From c In epg_mapping_store.Instance.EPGMappingList Where c.identifier = SelectedEPG.identifier)
                LocalEPGMapping.Add(tepgmap)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checking registers the subscription with the web service and starts a download; unchecking
    ''' deregisters it, deletes the local guide file under strDataPath and resets the row's state. A
    ''' log entry is written only when a file existed.
    ''' </summary>
    Private Sub SubscribedClicked(sender As Object, e As RoutedEventArgs)
        Dim ClickedCheckbox As CheckBox = sender
        Dim OurEPG As epg_available = ClickedCheckbox.DataContext
        ' IsChecked is nullable, and an indeterminate box counts as unchecked.
        Dim _ischecked As Boolean = ClickedCheckbox.IsChecked.GetValueOrDefault()
        OurEPG.subscribed = _ischecked
        If _ischecked Then
            generic.MakeWebCall("https://www.epgservice.example/" & "stingray/php/epg_subscribers.php?mode=I&username=" & profile.Username & "&id=" & OurEPG.identifier)
            epg_available_store.Instance.CallDownload(OurEPG)
        Else
            generic.MakeWebCall("https://www.epgservice.example/" & "stingray/php/epg_subscribers.php?mode=D&username=" & profile.Username & "&id=" & OurEPG.identifier)
            epg_available_store.Instance.DetermineEPGToDownload(OurEPG)
            Dim fname = MainWindow.strDataPath & OurEPG.target_filename
            If IO.File.Exists(fname) Then
                IO.File.Delete(fname)
                epg_available_store.Instance.AddLog("Unsubcribed from and deleted " & OurEPG.description)
            End If
            OurEPG.state = "Not Subscribed"
            OurEPG.filedate = ""
        End If
    End Sub

    ''' <summary>
    ''' Starts a download of the row's source without looking at whether it is subscribed.
    ''' </summary>
    Private Sub RowButton_Click(sender As Object, e As RoutedEventArgs)
        Dim BtnClick As Wpf.Ui.Controls.Button = sender
        Dim OurEPG As epg_available = BtnClick.DataContext
        epg_available_store.Instance.CallDownload(OurEPG)
    End Sub
    Private Sub dgEPGCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEPGCategory.SelectionChanged
        CategoryClickedOrChanged()
    End Sub

    Private Sub dgProgramming_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgProgramming.SelectionChanged
        ' The add button follows whether the list has items, not whether one is selected;
        ' TryAddToSchedule reports a missing selection itself.
        If dgProgramming.Items.Count > 0 Then
            Dim Programme As epg_programme = TryCast(dgProgramming.SelectedItem, epg_programme)
            If Programme IsNot Nothing Then
                ProgrammeDescription = Programme.ProgrammeDescription
            End If
            btnAddSchedule.IsEnabled = True
        Else
            btnAddSchedule.IsEnabled = False

        End If

    End Sub
    Private Sub dgEPGChannels_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEPGChannels.SelectionChanged
        ' UnselectAll fires dgProgramming_SelectionChanged, which can enable the add button, so
        ' the button is disabled again after loading.
        dgProgramming.UnselectAll()
        GetEPGProgs()
        btnAddSchedule.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Acts only when exactly one channel is selected. A channel with no EpgId empties the list,
    ''' and a missing EpgType falls back to "int_alpha".
    ''' </summary>
    Private Sub GetEPGProgs()
        If dgEPGChannels.Items.Count > 0 AndAlso dgEPGChannels.SelectedItems.Count = 1 Then
            Dim SelChan As channel = TryCast(dgEPGChannels.SelectedItem, channel)
            If SelChan.EpgId IsNot Nothing Then
                Dim thisEPGType As String = ""
                If SelChan.EpgType Is Nothing Then
                    thisEPGType = "int_alpha"
                Else
                    thisEPGType = SelChan.EpgType
                End If
                If IsEPGAvailable(thisEPGType) Then
                    Dim FullFilePath = mw.strDataPath & GetEPGFilename(thisEPGType)
                    Dim thisdate As Date
                    ' For today the current time is passed rather than midnight; any other day
                    ' passes its midnight.
                    If dpSelectedDate.SelectedDate = Today Then
                        thisdate = Now
                    Else
                        thisdate = dpSelectedDate.SelectedDate.Value.Date
                    End If
                    ProgrammesForChannel = GetProgrammes(FullFilePath, SelChan.EpgId, EpgMode.Day, thisdate)
                End If
            Else
                ProgrammesForChannel.Clear()
                ProgrammeDescription = ""
            End If
        End If
    End Sub

    Private Sub dpSelectedDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dpSelectedDate.SelectedDateChanged
        ' Clearing first means an unavailable source leaves no programmes from the previous date
        ' on screen.
        ProgrammesForChannel.Clear()
        ProgrammeDescription = ""
        GetEPGProgs()

    End Sub
    ''' <summary>
    ''' Both grids need exactly one selection. For example, with two channels selected the user sees
    ''' "Channel wasn't selected" and nothing is added.
    ''' </summary>
    Private Sub TryAddToSchedule()
        Dim selchan As channel
        Dim selprog As epg_programme
        If dgEPGChannels.SelectedItems.Count = 1 Then
            selchan = TryCast(dgEPGChannels.SelectedItem, channel)
        Else
            ShowMessageBox("Channel wasn't selected")
            Exit Sub
        End If
        If dgProgramming.SelectedItems.Count = 1 Then
            selprog = TryCast(dgProgramming.SelectedItem, epg_programme)
        Else
            ShowMessageBox("Programme wasn't selected")
            Exit Sub
        End If
        AttemptScheduleAdd(selprog, selchan)
    End Sub
    Private Sub btnAddSchedule_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSchedule.Click
        TryAddToSchedule()
    End Sub

    Private Sub dgProgramming_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgProgramming.MouseDoubleClick
        TryAddToSchedule()
    End Sub

    Private Sub btnAddManual_Click(sender As Object, e As RoutedEventArgs) Handles btnAddManual.Click
        Dim manualRequest As New addmanualrequest
        ' The request is prefilled with the category and channel only when exactly one of each is
        ' selected; otherwise those fields stay at their defaults.
        If dgEPGCategory.SelectedItems.Count = 1 Then
            Dim CatObj As Category = TryCast(dgEPGCategory.SelectedItem, Category)
            manualRequest.CategoryID = CatObj.CategoryID
        End If
        If dgEPGChannels.SelectedItems.Count = 1 Then
            Dim chanobj As channel = TryCast(dgEPGChannels.SelectedItem, channel)
            manualRequest.ChannelID = chanobj.StreamID
            manualRequest.ChannelName = chanobj.ChannelName
        End If
        ' Shown without waiting, so this window stays usable while the manual request is edited.
        Dim aRecMan As New recman(Nothing, Nothing, profile, "ADDM", manualRequest, Nothing)
        aRecMan.Show()
    End Sub
    Private Sub cbFilterEPG_Click(sender As Object, e As RoutedEventArgs) Handles cbFilterEPG.Click
        ' Checked: collects every channel with an EpgId and the category of each, adding each
        ' category once. For example, channels A and B in category 5 with ids and C in category 7
        ' without one give {A, B} and {category 5}. Unchecked: reloads all categories and empties
        ' both lists.
        If sender.ischecked Then
            For Each thischan In mw.Channels
                If thischan.EpgId IsNot Nothing Then
                    filteredChannels.Add(thischan)
                    If Not IsInFilteredCatlist(thischan.CategoryId) Then
                        For Each thisCat In mw.Categories
                            If thisCat.CategoryID = thischan.CategoryId Then
                                filteredCategories.Add(thisCat)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next

            mw.PopulateCategory(1, dgEPGCategory, filteredCategories)
        Else
            mw.PopulateCategory(1, dgEPGCategory)
            filteredCategories.Clear()
            filteredChannels.Clear()
        End If
        ' Runs in both branches, so the channel grid is reloaded whenever the filter changes.
        mw.PopulateChannelList(1, "0", "", dgEPGChannels)
    End Sub
    ''' <summary>
    ''' Handed to the populate calls; while the filter is off they stay empty.
    ''' </summary>
    Dim filteredCategories As List(Of Category)
    Dim filteredChannels As List(Of channel)

    ''' <summary>
    ''' Opens the guide on the given category and channel; either may be Nothing.
    ''' </summary>
    Public Sub New(strCategoryId As String, strStreamId As String)
        ' Set before InitializeComponent: the XAML's bindings read these once, as they raise no notice.
        mw = CType(Application.Current.MainWindow, MainWindow)
        profile = CType(Application.Current, Application).userprofile
        LocalEPGAvailInstance = epg_available_store.Instance.EPGAvailableList
        LocalEPGLog = epg_available_store.Instance.EPGLog
        LocalEPGMapping = New ObservableCollection(Of epg_mapping)
        ProgrammesForChannel = New ObservableCollection(Of epg_programme)
        filteredCategories = New List(Of Category)
        filteredChannels = New List(Of channel)
        MinDate = Today
        MaxDate = Today.AddDays(7)
        InitializeComponent()
        ' Setting the date raises SelectedDateChanged, whose handler clears ProgrammesForChannel,
        ' so that collection has to exist before this line.
        dpSelectedDate.SelectedDate = Today

        mw.PopulateCategory(1, dgEPGCategory)
        ' Selecting the category fires CategoryClickedOrChanged, which fills the channel grid that
        ' the next line searches. An unmatched or Nothing id, or an ItemsSource that is not a
        ' List, leaves the grid unselected.
        dgEPGCategory.SelectedItem = TryCast(dgEPGCategory.ItemsSource, List(Of Category))?.FirstOrDefault(Function(c) c.CategoryID = strCategoryId)
        dgEPGChannels.SelectedItem = TryCast(dgEPGChannels.ItemsSource, List(Of channel))?.FirstOrDefault(Function(c) c.StreamID = strStreamId)
    End Sub

    Private Sub CategoryClickedOrChanged()
        Dim selectedCategory As Category = TryCast(dgEPGCategory.SelectedItem, Category)
        ' When nothing is selected the channel grid keeps whatever it showed before.
        If selectedCategory IsNot Nothing Then
            mw.PopulateChannelList(1, selectedCategory.CategoryID, selectedCategory.CategoryAttribute, dgEPGChannels, filteredChannels)
        End If
    End Sub
    Private Function IsInFilteredCatlist(strCatId As String) As Boolean

        ' A linear search by CategoryID that keeps the filter from adding the same category twice.
        If filteredCategories.FirstOrDefault(Function(c) c.CategoryID = strCatId) IsNot Nothing Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Sub btnSearchEPG_Click(sender As Object, e As RoutedEventArgs)
        ' Kept on the main window only while the modal search is open, and cleared once it closes.
        mw.scrEPGSearch = New epg_search
        mw.scrEPGSearch.ShowDialog
        mw.scrEPGSearch = Nothing
    End Sub
End Class

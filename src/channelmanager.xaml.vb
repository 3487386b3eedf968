Imports System.Globalization
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports System.Windows.Markup

Partial Public Class channelmanager : Inherits Window : Implements INotifyPropertyChanged
    Dim mw = CType(Application.Current.MainWindow, MainWindow)
    Dim profile As userdetails
    Dim bytOpMode As Byte   'Indicates which mode - favourites and lock/hide, or bookmark/watchlist.
    Public Property strPINText As String
    Public Property lockHideList As New List(Of LockHideDisplay)
    Public Property faveList As New List(Of FavouriteDisplay)
    Public Property unfilteredCatList As List(Of Category)
    Public Property bookmarkList As New List(Of BookmarkDisplay)
    Public Property watchlistList As New List(Of WatchlistDisplay)
    Public Property selectedBookmark As BookmarkDisplay
    Public Property Ourshow As tvshow
    Public Property OurMovie As movie
    Dim strSelectedCat As String  'This tracks where we are on the Live Screen.

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property strLockHideHeading As String
        Get
            Return _strLockHideHeading
        End Get
        Set(ByVal value As String)
            _strLockHideHeading = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("strLockHideHeading"))
        End Set
    End Property
    Private _strLockHideHeading As String
    Public Property strFavouritesHeading As String
        Get
            Return _strFavouritesHeading
        End Get
        Set(ByVal value As String)
            _strFavouritesHeading = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("strFavouritesHeading"))
        End Set
    End Property
    Private _strFavouritesHeading As String
    Public Property strBookmarksHeading As String
        Get
            Return _strBookmarksHeading
        End Get
        Set(ByVal value As String)
            _strBookmarksHeading = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("strBookmarksHeading"))
        End Set
    End Property
    Private _strBookmarksHeading As String
    Public Property strWatchlistHeading As String
        Get
            Return _strWatchlistHeading
        End Get
        Set(ByVal value As String)
            _strWatchlistHeading = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("strWatchlistHeading"))
        End Set
    End Property
    Private _strWatchlistHeading As String

    'The following CLASSES format data for the various DATAGRIDs
    Class LockHideDisplay
        Public Property lhID As String
        Public Property lhName As String
        Public Property lhTypeShort As Char
        Public Property lhTypeLong As String
    End Class
    Class FavouriteDisplay
        Public Property favID As String
        Public Property favName As String
    End Class
    Class BookmarkDisplay
        Public Property bmStreamID As String
        Public Property bmName As String
        Public Property bmType As Char
        Public Property bmContainerExtension As String
        Public Property bmPosition As String
        Public Property bmOrigPosition As Integer
        Public Property bmExpires As String
        Public Property bmStingrayID As Integer
    End Class
    Class WatchlistDisplay
        Public Property wlID As String
        Public Property wlName As String
    End Class

    Public Sub New(_bytOpMode As Byte, _profile As userdetails, _selectedCategory As String)
        InitializeComponent()
        strPINText = SetPINText()
        bytOpMode = _bytOpMode
        profile = _profile
        strSelectedCat = _selectedCategory
        DataContext = Me
        If bytOpMode = OperatingModes.Channels Then
            tabFaveLockHide.IsSelected = True
            tabBookmarkWatchlist.IsEnabled = False
            mw.PopulateCategory(bytOpMode, dgCMCategory)
            'set list of unfiltered TV Channels
            unfilteredCatList = generic.GetUnfilteredTVCategories
            SetLockAndHideDisplay()
            SetFavouritesDisplay()
        Else
            tabBookmarkWatchlist.IsSelected = True
            tabFaveLockHide.IsEnabled = False
            SetBookmarkDisplay(bytOpMode)
            SetWatchlistDisplay(bytOpMode)
            SetDeleteAllBookmarksButton()
            SetDeleteAllWatchlistButton()
        End If
    End Sub

    'The following routine occurs when Escape is pressed:
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            DialogResult = False
        End If
    End Sub

    'Close button:
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        DialogResult = False
    End Sub

    'When a category (CATEGORY MANAGER) has been clicked or changed:
    Private Sub dgCMCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCMCategory.SelectionChanged
        CategoryClickedOrChanged()

        If dgCMCategory.SelectedItems.Count > 0 Then
            btnHideSelected.Content = "Hide Selected (" & dgCMCategory.SelectedItems.Count.ToString & ")"
            btnHideSelected.IsEnabled = True
            btnLockSelected.Content = "Lock Selected (" & dgCMCategory.SelectedItems.Count.ToString & ")"
            btnLockSelected.IsEnabled = True
        Else
            btnHideSelected.Content = "Hide Selected"
            btnHideSelected.IsEnabled = False
            btnLockSelected.Content = "Lock Selected"
            btnLockSelected.IsEnabled = False
        End If
    End Sub
    Private Sub dgCMCategory_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCMCategory.MouseLeftButtonUp
        CategoryClickedOrChanged()
    End Sub
    Private Sub CategoryClickedOrChanged()
        'Lists the channels of the selected category that are not favourites yet:
        Dim selectedCategory As Category = TryCast(dgCMCategory.SelectedItem, Category)
        If selectedCategory IsNot Nothing Then mw.PopulateChannelList(bytOpMode, selectedCategory.CategoryID, selectedCategory.CategoryAttribute, dgCMChannels)
    End Sub
    Private Function SetPINText() As String
        'Adjust the PIN Text depending on whether we're using the default PIN or not.
        Dim strReturnString As String

        If mw.strUserPIN <> "0000" Then
            strReturnString = "Your PIN is not the default PIN.  You will need to enter it ONCE if you want to Unlock or Unhide in this session."
        Else
            strReturnString = "Your PIN IS the default PIN.  You will need to enter it ONCE if you want to Unlock or Unhide in this session."
        End If
        Return strReturnString
    End Function

    Private Sub SetLockAndHideDisplay()
        'Puts entries into LockHide Manager Display:
        lockHideList.Clear()

        For Each itm In FavouritesStore.Instance.FaveList
            'add each Category to the DataGrid if type = "L" or "H":
            If itm.optionType <> "F" Then
                Dim strLHCategoryName = generic.GetCategoryFromId(itm.optionId, unfilteredCatList)
                If strLHCategoryName IsNot Nothing Then lockHideList.Add(New LockHideDisplay With {.lhID = itm.optionId, .lhName = strLHCategoryName, .lhTypeShort = itm.optionType, .lhTypeLong = GetLockOrHideLongCode(itm.optionType)})
            End If
        Next
        lockHideList = lockHideList.OrderBy(Function(x) x.lhName).ToList()
        dgCMLockedAndHidden.ItemsSource = lockHideList

        strLockHideHeading = dgCMLockedAndHidden.Items.Count.ToString & " Lock and Hide entries"
    End Sub
    Private Sub SetFavouritesDisplay()
        'Puts entries into Favourites Manager Display:
        faveList.Clear()

        For Each itm In FavouritesStore.Instance.FaveList
            'add each Channel to the DataGrid if type = "F":
            If itm.optionType = "F" Then
                Dim strChannelName = generic.GetChannelNameFromId(itm.optionId)
                If strChannelName IsNot Nothing Then faveList.Add(New FavouriteDisplay With {.favID = itm.optionId, .favName = strChannelName})
            End If
        Next
        faveList = faveList.OrderBy(Function(x) x.favName).ToList()
        dgCMFavourites.ItemsSource = faveList

        strFavouritesHeading = dgCMFavourites.Items.Count.ToString & " Favourite entries"
    End Sub
    Private Function GetLockOrHideLongCode(strSourceCode As Char) As String
        'Converts L or H to a longer string:
        Dim strLongCode As String
        If strSourceCode = "L" Then
            strLongCode = "Locked"
        Else
            strLongCode = "Hidden"
        End If
        Return strLongCode
    End Function

    Private Sub AddOrRemoveLockOrHide(chrAction, lstSelectedItems)
        'takes the supplied list of selected CATEGORIES and either ADDS or DELETES them to the Favourites datatable.
        'Adding is achieved by ADDING the selected item.
        'Deleting is achieved by first FINDING the selected item, then DELETING it.
        If chrAction = "R" Then
            'remove the selected Lock or Hide items:
            For Each itm In lstSelectedItems
                'delete the lock or hide data from the web server
                generic.MakeWebCall("https://www.media-service.example/stingray/php/deluserdata.php?username=" & profile.Username & "&id=" & itm.lhID & "&type=" & itm.lhTypeShort)
                'remove the lock or hide from the favourites store:
                SetOrUnsetAttribute(chrAction, itm.lhID, itm.lhTypeShort)
            Next
            'refresh the category sidebar by calling the Main Window's Populate Category sub:
            mw.PopulateCategory(bytOpMode, dgCMCategory)
            SetLockAndHideDisplay()

        Else
            'add the selected Lock or Hide items:
            For Each itm In lstSelectedItems
                'add the category data to the web server:
                generic.MakeWebCall("https://www.media-service.example/stingray/php/adduserdata.php?username=" & profile.Username & "&id=" & itm.CategoryID & "&type=" & chrAction & "&name=" & generic.convertToFriendly(itm.CategoryName))
                'add lock or hide to the list in the favourites store:
                SetOrUnsetAttribute(chrAction, itm.CategoryID, chrAction)
            Next
            'refresh the category sidebar by calling the Main Window's Populate Category sub:
            mw.PopulateCategory(bytOpMode, dgCMCategory)
            SetLockAndHideDisplay()

        End If
        dgCMChannels.ItemsSource = Nothing
        dgCMChannels.Columns(0).Header = "Channels (0)"
    End Sub
    Private Sub SetOrUnsetAttribute(chrAction, strCatId, chrAttribute)
        'Set or delete lock or Hide

        If chrAction = "R" Then
            'Remove
            Dim itemToRemove = FavouritesStore.Instance.FaveList.FirstOrDefault(Function(f) f.optionId = strCatId And f.optionType = chrAttribute)
            If itemToRemove IsNot Nothing Then
                FavouritesStore.Instance.FaveList.Remove(itemToRemove)
            End If
        Else
            'Add
            FavouritesStore.Instance.FaveList.Add(New favourites With {.optionId = strCatId, .optionType = chrAttribute})
        End If
    End Sub

    Private Sub btnHideSelected_Click(sender As Object, e As RoutedEventArgs) Handles btnHideSelected.Click
        AddOrRemoveLockOrHide("H", dgCMCategory.SelectedItems)
    End Sub
    Private Sub btnLockSelected_Click(sender As Object, e As RoutedEventArgs) Handles btnLockSelected.Click
        AddOrRemoveLockOrHide("L", dgCMCategory.SelectedItems)
    End Sub

    Private Sub dgCMLockedAndHidden_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCMLockedAndHidden.SelectionChanged
        If dgCMLockedAndHidden.SelectedItems.Count > 0 Then
            btnUnlockUnhideSelected.Content = "Unhide/Unlock Selected (" & dgCMLockedAndHidden.SelectedItems.Count.ToString & ")"
            btnUnlockUnhideSelected.IsEnabled = True
        Else
            btnUnlockUnhideSelected.Content = "Unhide/Unlock Selected"
            btnUnlockUnhideSelected.IsEnabled = False
        End If
    End Sub

    Private Sub UnlockOrUnHideSelected()
        'routine that checks PIN, then calls the Unlock or Unhide:
        Dim blnEnteredCorrectPIN As Boolean
        'also checks to see if user PIN has already been entered this session:
        If mw.blnPINEntered = False Then blnEnteredCorrectPIN = generic.CheckUserPIN("Enter User PIN")

        If mw.blnPINEntered Or blnEnteredCorrectPIN Then AddOrRemoveLockOrHide("R", dgCMLockedAndHidden.SelectedItems)
    End Sub

    Private Sub btnUnlockUnhideSelected_Click(sender As Object, e As RoutedEventArgs) Handles btnUnlockUnhideSelected.Click
        UnlockOrUnHideSelected()
    End Sub

    Private Sub dgCMCategory_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCMCategory.MouseRightButtonUp
        dgCMCategory.UnselectAll()
    End Sub
    Private Sub dgCMLockedAndHidden_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCMLockedAndHidden.MouseRightButtonUp
        dgCMLockedAndHidden.UnselectAll()
    End Sub
    Private Sub dgCMFavourites_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCMFavourites.MouseRightButtonUp
        dgCMFavourites.UnselectAll()
    End Sub
    Private Sub dgCMChannels_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgCMChannels.MouseRightButtonUp
        dgCMChannels.UnselectAll()
    End Sub

    Private Sub dgCMLockedAndHidden_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCMLockedAndHidden.MouseDoubleClick
        UnlockOrUnHideSelected()
    End Sub

    Private Sub dgCMChannels_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCMChannels.SelectionChanged
        If dgCMChannels.SelectedItems.Count > 0 Then
            btnFavouriteSelected.Content = "Add Selected (" & dgCMChannels.SelectedItems.Count.ToString & ") to Favourites"
            btnFavouriteSelected.IsEnabled = True
        Else
            btnFavouriteSelected.Content = "Add Selected to Favourites"
            btnFavouriteSelected.IsEnabled = False
        End If
    End Sub

    Private Sub AddFavourites()
        For Each x In dgCMChannels.SelectedItems
            Dim blnOnline = IsPlayingNow(x.StreamId)
            mw.AddOrRemoveFavourite("A", x.StreamID, x.ChannelName, OnFavourites, blnOnline, False)
        Next
        SetFavouritesDisplay()
        CategoryClickedOrChanged()
    End Sub
    Private Sub RemoveFavourites()
        For Each x In dgCMFavourites.SelectedItems
            Dim blnOnline = IsPlayingNow(x.FavID)
            mw.AddOrRemoveFavourite("R", x.favID, x.favName, OnFavourites, blnOnline, False)
        Next
        SetFavouritesDisplay()
    End Sub

    Private Function OnFavourites() As Boolean
        'The following finds out if we are adding the favourite from the Favourites screen or not:
        If strSelectedCat = "0000" Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsPlayingNow(strStreamId As String) As Boolean
        'Returns TRUE if the selected channel is currently playing:
        If mw.Player.IsPlaying = False Then
            Return False
        ElseIf strStreamId = mw.streamData.currentStreamId Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub dgCMChannels_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCMChannels.MouseDoubleClick
        AddFavourites()
    End Sub
    Private Sub btnFavouriteSelected_Click(sender As Object, e As RoutedEventArgs) Handles btnFavouriteSelected.Click
        AddFavourites()
    End Sub
    Private Sub dgCMFavourites_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCMFavourites.SelectionChanged
        If dgCMFavourites.SelectedItems.Count > 0 Then
            btnUnfavouriteSelected.Content = "Remove Selected (" & dgCMFavourites.SelectedItems.Count.ToString & ") from Favourites"
            btnUnfavouriteSelected.IsEnabled = True
        Else
            btnUnfavouriteSelected.Content = "Remove Selected from Favourites"
            btnUnfavouriteSelected.IsEnabled = False
        End If
    End Sub
    Private Sub dgCMFavourites_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCMFavourites.MouseDoubleClick
        RemoveFavourites()
    End Sub
    Private Sub btnUnfavouriteSelected_Click(sender As Object, e As RoutedEventArgs) Handles btnUnfavouriteSelected.Click
        RemoveFavourites()
    End Sub

    Private Sub SetBookmarkDisplay(bytOpMode As Byte)
        bookmarkList.Clear()
        'Puts entries into Bookmark Manager Display:
        For Each itm In bookmarkstore.Instance.BookmarkList
            If itm.BookmarkType = generic.SeriesOrVod(bytOpMode) Then
                bookmarkList.Add(New BookmarkDisplay With {.bmStreamID = itm.SeriesOrMovieId, .bmName = itm.BookmarkDescription, .bmContainerExtension = itm.ContainerExtension, .bmExpires = itm.BookmarkExpires.ToString("yyyy-MM-dd"), .bmPosition = convertPositionToTime(itm.BookmarkPosition), .bmStingrayID = itm.StingrayId, .bmType = itm.BookmarkType, .bmOrigPosition = itm.BookmarkPosition})
            End If
        Next
        'sort result before displaying:
        bookmarkList = bookmarkList.OrderBy(Function(x) x.bmName).ThenBy(Function(x) x.bmPosition).ThenBy(Function(x) x.bmExpires).ToList()
        dgBookmarks.ItemsSource = bookmarkList

        strBookmarksHeading = dgBookmarks.Items.Count.ToString & " " & GetLongNameVodOrSeries(bytOpMode) & " Bookmarks"
        SetDeleteAllBookmarksButton()
    End Sub
    Private Sub SetWatchlistDisplay(bytOpMode As Byte)
        watchlistList.Clear()
        'Puts entries into Watchlist Manager Display:
        For Each itm In WatchlistStore.Instance.WatchlistList
            If itm.WatchType = generic.SeriesOrVod(bytOpMode) Then
                watchlistList.Add(New WatchlistDisplay With {.wlName = itm.WatchName, .wlID = itm.SeriesOrMovieId})
            End If
        Next
        watchlistList = watchlistList.OrderBy(Function(x) x.wlName).ToList()
        dgWatchlist.ItemsSource = watchlistList

        strWatchlistHeading = dgWatchlist.Items.Count.ToString & " " & GetLongNameVodOrSeries(bytOpMode) & " Watchlist entries"
        SetDeleteAllWatchlistButton()
    End Sub
    Private Sub PlayBookmark()
        'Play the selected bookmark - are we VOD or SERIES.
        'Ensure that a watchable item is selected:
        If dgBookmarks.SelectedItems.Count > 0 Then
            'Bookmark play relies on the Main Window to find what stream to play, and what position.
            'here we simply set the selectedbookmark property:
            selectedBookmark = TryCast(dgBookmarks.SelectedItem, BookmarkDisplay)
            DialogResult = True
        End If
    End Sub
    Private Function convertPositionToTime(strPos As String) As String
        Return TimeSpan.FromMilliseconds(Double.Parse(strPos, CultureInfo.InvariantCulture)).ToString("hh\:mm\:ss")
    End Function
    Private Function GetLongNameVodOrSeries(bytOpMode As Byte) As String
        If bytOpMode = OperatingModes.Series Then
            Return "Series"
        Else
            Return "Movie"
        End If
    End Function
    Private Sub dgBookmarks_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgBookmarks.MouseDoubleClick
        PlayBookmark()
    End Sub

    Private Sub dgBookmarks_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgBookmarks.SelectionChanged
        SetDeleteAllBookmarksButton()
        If dgBookmarks.SelectedItems.Count > 0 Then
            btnDeleteBookmark.Content = "Delete (" & dgBookmarks.SelectedItems.Count.ToString & ") Selected"
            btnDeleteBookmark.IsEnabled = True
            btnPlayBookmark.IsEnabled = True
        Else
            btnDeleteBookmark.Content = "Delete Selected"
            btnDeleteBookmark.IsEnabled = False
            btnPlayBookmark.IsEnabled = False
        End If
    End Sub
    Private Sub SetDeleteAllBookmarksButton()
        If dgBookmarks.Items.Count > 0 Then
            btnDeleteAllBookmark.IsEnabled = True
        Else
            btnDeleteAllBookmark.IsEnabled = False
        End If
    End Sub
    Private Sub SetDeleteAllWatchlistButton()
        If dgWatchlist.Items.Count > 0 Then
            btnDeleteAllWatchlist.IsEnabled = True
        Else
            btnDeleteAllWatchlist.IsEnabled = False
        End If
    End Sub

    Private Sub dgBookmarks_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgBookmarks.MouseRightButtonUp
        dgBookmarks.UnselectAll()
    End Sub
    Private Sub dgBookmarks_Loaded(sender As Object, e As RoutedEventArgs) Handles dgBookmarks.Loaded
        If dgBookmarks.Items.Count > 0 Then
            btnDeleteAllBookmark.IsEnabled = True
        Else
            btnDeleteAllBookmark.IsEnabled = False
        End If
    End Sub
    Private Sub dgWatchlist_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgWatchlist.MouseRightButtonUp
        dgWatchlist.UnselectAll()
    End Sub

    Private Sub DeleteBookmarks(bytOpMode)
        Dim chrSoV As Char = generic.SeriesOrVod(bytOpMode)
        If dgBookmarks.SelectedItems.Count = dgBookmarks.Items.Count Then
            DeleteAllBookmarks(chrSoV)
            Exit Sub
        End If
        For Each itm In dgBookmarks.SelectedItems
            'We can delete using either the stream ID or the episode ID,
            'however only the episode ID is available via this offline database structure.
            'call the webdatabase to delete the bookmark:
            generic.MakeWebCall("https://www.media-service.example/stingray/php/delbookmark.php?username=" & profile.Username & "&type=" & chrSoV & "&id=" & itm.bmStingrayID)
            'delete the bookmark from the bookmark store:
            Dim itemToRemove = bookmarkstore.Instance.BookmarkList.FirstOrDefault(Function(f) f.StingrayId = itm.bmStingrayId And f.BookmarkType = chrSoV)
            If itemToRemove IsNot Nothing Then
                bookmarkstore.Instance.BookmarkList.Remove(itemToRemove)
            End If
        Next
        'refresh the display
        SetBookmarkDisplay(bytOpMode)
    End Sub
    Private Sub DeleteAllBookmarks(chrMode As Char)
        'Delete ALL bookmarks for the current chrMode (VOD or Series):
        'delete all bookmarks for chrMode from the database:
        generic.MakeWebCall("https://www.media-service.example/stingray/php/delbookmark.php?username=" & profile.Username & "&type=" & chrMode)
        'delete all bookmarks for chrMode from the bookmark store:
        bookmarkstore.Instance.BookmarkList.RemoveAll(Function(b) b.BookmarkType = chrMode)
        SetBookmarkDisplay(bytOpMode)
    End Sub

    Private Sub btnDeleteAllBookmark_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteAllBookmark.Click
        DeleteAllBookmarks(generic.SeriesOrVod(bytOpMode))
    End Sub
    Private Sub btnDeleteBookmark_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteBookmark.Click
        DeleteBookmarks(bytOpMode)
    End Sub

    Private Sub dgWatchlist_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgWatchlist.SelectionChanged
        SetDeleteAllWatchlistButton()
        'Delete Watchlist:
        If dgWatchlist.SelectedItems.Count > 0 Then
            btnDeleteWatchlist.Content = "Delete (" & dgWatchlist.SelectedItems.Count.ToString & ") Selected"
            btnDeleteWatchlist.IsEnabled = True
        Else
            btnDeleteWatchlist.Content = "Delete Selected"
            btnDeleteWatchlist.IsEnabled = False
        End If
        'GOTO:
        If dgWatchlist.SelectedItems.Count = 1 Then
            btnGoToItem.IsEnabled = True
        Else
            btnGoToItem.IsEnabled = False
        End If
    End Sub
    Private Sub DeleteAllWatchlist(chrMode As Char)
        'Delete ALL watchlist for the current chrMode (VOD or Series):
        'delete the watchlist from the web database:
        generic.MakeWebCall("https://www.media-service.example/stingray/php/delwatchlist.php?username=" & profile.Username & "&type=" & chrMode)
        'delete all watchlist for chrMode from the Watchlist Store:
        WatchlistStore.Instance.WatchlistList.RemoveAll(Function(w) w.WatchType = chrMode)
        SetWatchlistDisplay(bytOpMode)
    End Sub
    Private Sub DeleteWatchlist(bytOpMode)
        Dim chrSoV As Char = generic.SeriesOrVod(bytOpMode)
        If dgWatchlist.SelectedItems.Count = dgWatchlist.Items.Count Then
            DeleteAllWatchlist(chrSoV)
            Exit Sub
        End If
        For Each itm In dgWatchlist.SelectedItems
            'call the webdatabase to delete the item from the watchlist:
            generic.MakeWebCall("https://www.media-service.example/stingray/php/delwatchlist.php?username=" & profile.Username & "&type=" & chrSoV & "&id=" & itm.wlId)
            'delete the watchlist item from the WatchlistStore:
            Dim itemToRemove = WatchlistStore.Instance.WatchlistList.FirstOrDefault(Function(f) f.SeriesOrMovieId = itm.wlID And f.WatchType = chrSoV)
            If itemToRemove IsNot Nothing Then
                WatchlistStore.Instance.WatchlistList.Remove(itemToRemove)
            End If
        Next
        'refresh the display
        SetWatchlistDisplay(bytOpMode)
    End Sub
    Private Sub btnDeleteWatchlist_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteWatchlist.Click
        DeleteWatchlist(bytOpMode)
    End Sub
    Private Sub btnDeleteAllWatchlist_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteAllWatchlist.Click
        DeleteAllWatchlist(generic.SeriesOrVod(bytOpMode))
    End Sub

    Private Sub btnGoToItem_Click(sender As Object, e As RoutedEventArgs) Handles btnGoToItem.Click
        GotoWatchlistItem(bytOpMode)
    End Sub
    Private Sub GotoWatchlistItem(bytOpMode As Byte)
        'Tells the main window to GO TO THAT WATCHLIST ITEM
        If bytOpMode = OperatingModes.Series Then
            'SERIES:
            For i = 0 To mw.TvShows.count - 1
                If mw.TvShows(i).SeriesID = dgWatchlist.SelectedItem.wlId Then
                    Ourshow = mw.TvShows(i)
                    Exit For
                End If
            Next
        Else
            'VOD:
            For i = 0 To mw.Movies.count - 1
                If mw.Movies(i).MovieId = dgWatchlist.SelectedItem.wlId Then
                    OurMovie = mw.Movies(i)
                    Exit For
                End If
            Next
        End If

        'Close this window:
        DialogResult = True
    End Sub
    Private Sub dgWatchlist_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgWatchlist.MouseDoubleClick
        If dgWatchlist.SelectedItem IsNot Nothing Then GotoWatchlistItem(bytOpMode)
    End Sub
    Private Sub btnChangePIN_Click(sender As Object, e As RoutedEventArgs) Handles btnChangePIN.Click
        'Routine to change the user PIN:
        If mw.blnPINEntered Then
            'we have already entered the PIN this session, so it is confirmed:
            SetUserPin()
        Else
            'Ask for current PIN:
            Dim blnCheck = generic.CheckUserPIN("Enter CURRENT PIN")
            If blnCheck = True Then SetUserPin()
        End If
    End Sub
    Private Sub SetUserPin()
        'Electronically enters the password, and sets it:
        Dim mw As MainWindow = DirectCast(Application.Current.MainWindow, MainWindow)
        'Enter USER PIN
        Dim objChangePIN = New userpin("Enter NEW PIN")
        Dim wasOpen As Boolean = mw.OverlayPopup.IsOpen
        mw.OverlayPopup.IsOpen = False
        Dim result As Boolean = objChangePIN.ShowDialog()
        mw.OverlayPopup.IsOpen = wasOpen
        If result Then
            'grab the new PIN
            Dim strNewPIN = objChangePIN.strEnteredPIN
            'Ask for confirm
            Dim objConfirmPin = New userpin("CONFIRM NEW PIN")
            wasOpen = mw.OverlayPopup.IsOpen
            mw.OverlayPopup.IsOpen = False
            Dim resultConfirmPIN As Boolean = objConfirmPin.ShowDialog()
            mw.OverlayPopup.IsOpen = wasOpen
            If resultConfirmPIN Then
                'Check PINs match:
                If strNewPIN = objConfirmPin.strEnteredPIN Then
                    'PINs match, so change the user's PIN:
                    generic.MakeWebCall("https://www.media-service.example/stingray/php/setuserpin.php?username=" & profile.Username & "&pin=" & strNewPIN)
                    MainWindow.strUserPIN = strNewPIN
                    generic.ShowMessageBox("PIN Changed")
                Else
                    generic.ShowMessageBox("PIN does not match")
                End If
            Else
                generic.ShowMessageBox("Process Cancelled")
            End If
            objConfirmPin = Nothing
        Else
            generic.ShowMessageBox("Process Cancelled")
        End If
        objChangePIN = Nothing
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        'If we have more hidden items, then hide the UNAVAILABLE on the Category Manager:
        If bytOpMode = OperatingModes.Channels Then
            If FavouritesStore.Instance.FaveList.Count = 0 Then
                'Hide if we have no hidden items:
                mw.ShowOrHideHiddenUNA(False)
            Else
                'Find if we have hidden items:
                For Each itm In FavouritesStore.Instance.FaveList
                    If itm.optionType = "H" Then
                        mw.ShowOrHideHiddenUNA(True)
                        Exit Sub
                    End If
                Next
                mw.ShowOrHideHiddenUNA(False)
            End If
        End If
    End Sub

    Private Sub btnPlayBookmark_Click(sender As Object, e As RoutedEventArgs) Handles btnPlayBookmark.Click
        PlayBookmark()
    End Sub

End Class

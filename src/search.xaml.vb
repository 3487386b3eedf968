' Searches the main window's live channels, TV shows or movies by case-insensitive name substring
' and writes the sorted matches into the DataGrid handed to the constructor. The constructor fixes
' the mode and target grid; DoSearch, reached from the Search button or Enter in the text box,
' copies matching items into a new list, sets it as the grid's ItemsSource, asks the main window
' to refresh its count and closes the dialog. Only channel mode consults the hidden and locked
' category flags kept in FavouritesStore, asking for a PIN when locked categories are included.
' When the dialog closes in channel mode, the checkbox states are written back to the main window.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class search

    '' Property Declarations
    Public Property strPrompt As String
    Public Property strIncludeHiddenLabel As String
    Public Property strIncludeLockedLabel As String
    Public Property HiddenCheckboxState As Boolean
    Public Property LockedCheckboxState As Boolean
    ''' <summary>
    ''' Typed as Object, so members such as Channels, blnPinEntered and UpdateChannelListCount are
    ''' bound late and only resolved at run time.
    ''' </summary>
    Private mw As Object = CType(Application.Current.MainWindow, MainWindow)
    Private bytOpMode As Byte
    Private dgDatagrid As DataGrid

    Public Sub New(_bytOpMode As Byte, _dgDatagrid As DataGrid, _HiddenCheckboxState As Boolean, _LockedCheckboxState As Boolean)

        ' This call is required by the designer.
        InitializeComponent()
        bytOpMode = _bytOpMode
        dgDatagrid = _dgDatagrid

        ' A mode that GetLongModeName does not recognise yields Nothing, which concatenates as
        ' empty, giving just "Search ".
        Dim strTitle As String = "Search " & GetLongModeName(bytOpMode)
        ' Bindings in the window's markup resolve against this instance, so the prompt and label
        ' properties set below feed the displayed text.
        DataContext = Me
        Title = strTitle
        strPrompt = strTitle
        strIncludeHiddenLabel = "Include Hidden Categories"
        strIncludeLockedLabel = "Include Locked Categories"

        HiddenCheckboxState = _HiddenCheckboxState
        LockedCheckboxState = _LockedCheckboxState

        ' Only modes whose value is not above Channels keep the hidden/locked group enabled, and
        ' only they have their checkboxes initialised.
        If bytOpMode > OperatingModes.Channels Then
            gbGroupbox.IsEnabled = False
        Else
            gbGroupbox.IsEnabled = True
            SetCheckBoxes()
        End If
        ' Focus goes to the criteria box so the user can type and press Enter at once.
        tbSearchCriteria.Focus()

    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        '' Key Bindings
        Select Case e.Key
            ' Escape closes without searching, leaving the grid as it was.
            Case Key.Escape
                Close()
        End Select

    End Sub

    Private Function GetLongModeName(bytOpMode As Byte) As String

        Dim strFullName As String
        Select Case bytOpMode
            Case OperatingModes.Channels
                strFullName = "Live TV Channels"
            Case OperatingModes.Series
                strFullName = "TV Shows"
            Case OperatingModes.Movies
                strFullName = "Movies"
        End Select
        ' Returns Nothing for any mode other than the three matched above.
        Return strFullName

    End Function

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        '' Cancel button clicked
        Close()

    End Sub

    Private Sub tbSearchCriteria_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles tbSearchCriteria.KeyDown

        '' reoutine performs search based on keyboard input
        Select Case e.Key
            Case Key.Enter
                ' Handled is set so the Enter key goes no further once the search has run.
                DoSearch(tbSearchCriteria.Text)
                e.Handled = True
        End Select

    End Sub


    Private Sub DoSearch(strCriteria As String)

        '' No search criteria 
        If strCriteria = Nothing Then
            tbSearchCriteria.Focus()
            Return
        End If

        ' Names are lowercased before Contains, so "news" matches "BBC News".
        strCriteria = strCriteria.ToLower

        Select Case bytOpMode

            Case OperatingModes.Channels

                '' Edge case - IsChecked could be Nothing??
                '' Hence conversion to Boolean
                Dim blnIncludeHidden As Boolean = cbIncludeHidden.IsChecked
                Dim blnIncludeLocked As Boolean = cbIncludeLocked.IsChecked

                ' Channel mode alone needs at least three characters: "ab" is rejected, "abc" is
                ' searched; TV shows and movies accept any non-empty text.
                If strCriteria = Nothing Or strCriteria.Length < 3 Then
                    generic.ShowMessageBox("Enter more than 2 characters")
                    Return
                Else
                    If blnIncludeLocked = True Then
                        ' The PIN is asked for only when locked categories are included and no PIN
                        ' has yet been entered; a wrong PIN leaves the dialog open and the grid
                        ' unchanged.
                        If mw.blnPinEntered = False Then
                            If generic.CheckUserPIN("Enter your PIN") Then
                                lblPinWarn.Visibility = Visibility.Hidden
                            Else
                                '' User got PIN wrong - escape from the routine
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                Dim lstMatchingChannels As New List(Of channel)

                ' Each match is copied into a new channel carrying only these four fields, so the
                ' grid gets copies rather than the main window's own objects.
                For Each cc In mw.Channels
                    If cc.ChannelName.ToLower.Contains(strCriteria) Then
                        ' Runs once per name match, and each call reloads the category list and
                        ' rescans the favourites.
                        If IsCategoryIncluded(cc.CategoryId, blnIncludeHidden, blnIncludeLocked) Then
                            lstMatchingChannels.Add(New channel With {
                                .CategoryId = cc.CategoryId,
                                .ChannelName = cc.ChannelName,
                                .IsFavourite = cc.IsFavourite,
                                .StreamID = cc.StreamID
                                })
                        End If
                    End If
                Next

                ' With no matches the dialog stays open and the grid keeps its previous contents.
                If lstMatchingChannels.Count = 0 Then
                    generic.ShowMessageBox("No results returned")
                    Return
                Else
                    '' Update collection view
                    lstMatchingChannels.Sort(Function(a, b) a.ChannelName.CompareTo(b.ChannelName))
                    dgDatagrid.ItemsSource = lstMatchingChannels
                End If

                '' Update counter
                mw.UpdateChannelListCount(bytOpMode, dgDatagrid, True)
                '' Close the form
                Close()

            Case OperatingModes.Series

                Dim lstMatchingTvShows As New List(Of tvshow)

                For Each tvs In mw.TvShows
                    ' A null ShowName is treated as empty, which never contains the non-empty
                    ' criteria, so no null name reaches the sort below.
                    If If(tvs.ShowName, "").ToLower.Contains(strCriteria) Then
                        lstMatchingTvShows.Add(New tvshow With {
                            .CategoryId = tvs.CategoryId,
                            .OnWatchlist = tvs.OnWatchlist,
                            .SeriesID = tvs.SeriesID,
                            .ShowCoverURL = tvs.ShowCoverURL,
                            .ShowGenre = tvs.ShowGenre,
                            .ShowName = tvs.ShowName,
                            .ShowPlot = tvs.ShowPlot
                        })
                    End If
                Next

                If lstMatchingTvShows.Count = 0 Then
                    generic.ShowMessageBox("No results returned")
                    Return
                Else
                    '' Update collection view
                    lstMatchingTvShows.Sort(Function(a, b) a.ShowName.CompareTo(b.ShowName))
                    dgDatagrid.ItemsSource = lstMatchingTvShows
                End If

                '' Update counter
                mw.UpdateChannelListCount(bytOpMode, dgDatagrid, True)
                '' Close the form
                Close()

            Case OperatingModes.Movies

                Dim lstMatchingMovies As New List(Of movie)

                For Each mov In mw.Movies
                    ' Null movie names are handled the same way as null show names, so the sort
                    ' never sees Nothing.
                    If If(mov.MovieName, "").ToLower.Contains(strCriteria) Then
                        lstMatchingMovies.Add(New movie With {
                            .CategoryId = mov.CategoryId,
                            .ContainerExtension = mov.ContainerExtension,
                            .MovieDuration = mov.MovieDuration,
                            .MovieGenre = mov.MovieGenre,
                            .MovieId = mov.MovieId,
                            .MovieImageURL = mov.MovieImageURL,
                            .MovieName = mov.MovieName,
                            .MoviePlot = mov.MoviePlot,
                            .OnWatchlist = mov.OnWatchlist,
                            .TMDBURL = mov.TMDBURL
                        })
                    End If
                Next

                If lstMatchingMovies.Count = 0 Then
                    generic.ShowMessageBox("No results returned")
                    Return
                Else
                    '' Update collection view
                    lstMatchingMovies.Sort(Function(a, b) a.MovieName.CompareTo(b.MovieName))
                    dgDatagrid.ItemsSource = lstMatchingMovies
                End If

                '' Update counter
                mw.UpdateChannelListCount(bytOpMode, dgDatagrid, True)
                '' Close the form
                Close()

        End Select
    End Sub

    ''' <summary>
    ''' Returns whether a channel in category strCatId may be shown: hidden ("H") and locked ("L")
    ''' categories pass only when their include flag is set, and every other category passes.
    ''' </summary>
    Private Function IsCategoryIncluded(strCatId As String, blnIncludeHidden As Boolean, blnIncludeLocked As Boolean) As Boolean

        '' Function compares user's favorites with hidden/locked categories
        Dim blnReturnValue As Boolean
        Dim lstCat As List(Of Category) = generic.GetUnfilteredTVCategories

        '' Cross reference against the FavouritesStore.FaveList
        For Each h As favourites In FavouritesStore.Instance.FaveList
            If h.optionType = "H" Or h.optionType = "L" Then
                ' Favourites whose id matches no category are skipped; if one id is listed more
                ' than once, the last H or L entry wins.
                Dim x As Category = lstCat.FirstOrDefault(Function(c) c.CategoryID = h.optionId)
                If x IsNot Nothing Then x.CategoryAttribute = h.optionType
            End If
        Next

        ' Any attribute other than "H" or "L", including Nothing, falls to Case Else and is
        ' included.
        Select Case lstCat.Find(Function(c) c.CategoryID = strCatId).CategoryAttribute

            Case "H"
                If blnIncludeHidden = True Then
                    blnReturnValue = True
                Else
                    blnReturnValue = False
                End If

            Case "L"
                If blnIncludeLocked = True Then
                    blnReturnValue = True
                Else
                    blnReturnValue = False
                End If

            Case Else
                blnReturnValue = True

        End Select

        Return blnReturnValue

    End Function

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        DoSearch(tbSearchCriteria.Text)
    End Sub

    ''' <summary>
    ''' Counts hidden and locked entries in the favourites list to decide which checkboxes can be
    ''' used and to show the counts on their labels.
    ''' </summary>
    Private Sub SetCheckBoxes()

        '' Check how many categories need to be adjusted
        Dim intHidden As Integer
        Dim intLocked As Integer
        For Each h As favourites In FavouritesStore.Instance.FaveList
            Select Case h.optionType
                Case "H"
                    intHidden += 1
                Case "L"
                    intLocked += 1
            End Select
        Next

        ' The checked states come from the constructor arguments, set before the enabled states,
        ' so a box can be checked yet disabled when its count is zero.
        cbIncludeHidden.IsChecked = HiddenCheckboxState
        cbIncludeLocked.IsChecked = LockedCheckboxState

        '' Are there any hidden categories?
        If intHidden = 0 Then
            cbIncludeHidden.IsEnabled = False
        Else
            cbIncludeHidden.IsEnabled = True
            ' For example three hidden entries give "Include Hidden Categories (3)".
            strIncludeHiddenLabel = strIncludeHiddenLabel & " (" & intHidden.ToString & ")"
        End If

        '' Are there any locked categories?
        If intLocked = 0 Then
            cbIncludeLocked.IsEnabled = False
        Else
            cbIncludeLocked.IsEnabled = True
            strIncludeLockedLabel = strIncludeLockedLabel & " (" & intLocked.ToString & ")"
        End If

    End Sub

    ''' <summary>
    ''' Runs on every close path (Escape, Cancel or a successful search), so the main window always
    ''' receives the states last shown.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)

        '' Return the search checkboxes to the same state as 
        '' the main window
        If bytOpMode = OperatingModes.Channels Then
            mw.blnHiddenCheckboxState = cbIncludeHidden.IsChecked
            mw.blnLockedCheckboxState = cbIncludeLocked.IsChecked
        End If

    End Sub

    Private Sub cbIncludeLocked_Click(sender As Object, e As RoutedEventArgs) Handles cbIncludeLocked.Click

        ' The warning shows only while locked categories are ticked and no PIN has been entered;
        ' DoSearch hides it again once the PIN check succeeds.
        If cbIncludeLocked.IsChecked Then
            If mw.blnPinEntered = False Then
                lblPinWarn.Visibility = Visibility.Visible
            Else
                lblPinWarn.Visibility = Visibility.Hidden
            End If
        Else
            lblPinWarn.Visibility = Visibility.Hidden
        End If


    End Sub

End Class

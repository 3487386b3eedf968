Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input

Module generic


    ''' <summary>
    ''' Raised just before ShowDialog and lowered just after it returns, in ShowSettings,
    ''' CheckUserPIN and ShowChannelManager. It is True only while one of those modal dialogs is on
    ''' screen. ShowChannelUpdate and the message boxes leave it unchanged.
    ''' </summary>
    Public Property AnotherScreenOpen As Boolean = False
    ''' <summary>
    ''' Module-level fields cannot use type inference, so this field is Object and its members are
    ''' resolved at run time. It takes the application's userprofile once, when the module is first
    ''' used, and keeps that reference. GeneratePlayUrl, CheckChannelFiles, ShowChannelManager, the
    ''' schedule calls and the web requests all read credentials and folders through it.
    ''' ShowSettings and ShowChannelUpdate read userprofile again instead.
    ''' </summary>
    Dim profile = CType(Application.Current, Application).userprofile

    ''' <summary>
    ''' Opens the settings window modally for the current profile. While it is open, the main
    ''' window's overlay popup is hidden and AnotherScreenOpen is True. Afterwards the popup goes
    ''' back to whatever state it had before.
    ''' </summary>
    Public Sub ShowSettings(caller As Window)

        Dim p = CType(Application.Current, Application).userprofile
        Dim x = New settings(p)

        ' Keep the initial owner assignment for deactivation checks
        If caller.IsVisible Then x.Owner = caller

        Dim main = CType(Application.Current.MainWindow, MainWindow)
        ' The popup state is captured before it is closed, so after the dialog it reopens only if
        ' it was open to begin with.
        Dim wasOpen = main.OverlayPopup.IsOpen

        main.OverlayPopup.IsOpen = False
        ' The same close, FlushDispatcher, show, restore order is used in CheckUserPIN and
        ' ShowChannelManager, so a change to it belongs in all three places.
        main.FlushDispatcher()

        AnotherScreenOpen = True
        ' ShowDialog blocks until the window closes, so the restore lines below run only after the
        ' user has dismissed settings.
        x.ShowDialog()

        main.OverlayPopup.IsOpen = wasOpen
        x = Nothing
        AnotherScreenOpen = False

    End Sub

    ''' <summary>
    ''' Shows an information box with a single close button. Pressing Enter sets DialogResult to
    ''' True to dismiss it. ShowDialogAsync is not awaited, so this returns at once, and callers
    ''' such as CheckUserPIN and IsScheduleValid go on and return their result while the box is
    ''' still open.
    ''' </summary>
    Public Sub ShowMessageBox(ByVal strMessage As String)
        Dim messageBox1 As New Wpf.Ui.Controls.MessageBox With {
            .Title = "Stingray (Galvitec Player 4)",
            .Content = strMessage,
            .CloseButtonAppearance = Wpf.Ui.Controls.ControlAppearance.Primary
            }

        ' The handler closes over messageBox1 so that the Enter key can close this particular box.
        AddHandler messageBox1.KeyDown, Sub(sender, e)
                                            If e.Key = Key.Enter Then
                                                messageBox1.DialogResult = True
                                            End If
                                        End Sub
        messageBox1.ShowDialogAsync()
    End Sub

    ''' <summary>
    ''' Blocks the calling thread on the async yes/no box and returns its result. The result is True
    ''' only when the Yes (primary) button was chosen.
    ''' </summary>
    Public Function ShowMessageBoxYesNo(ByVal strMessage As String) As Boolean
        Return ShowMessageBoxYesNoAsync(strMessage).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Returns the trimmed text between "--NAME START--" and the next "--NAME END--". For example,
    ''' input "a--X START-- hi --X END--" with name "X" gives "hi". Only the first start marker
    ''' counts. A Nothing input, a missing start marker, or no end marker after the start all give
    ''' an empty string, so callers can treat "" as "no section".
    ''' </summary>
    Public Function ParseSection(input As String, sectionName As String) As String
        Dim startMarker As String = $"--{sectionName} START--"
        Dim endMarker As String = $"--{sectionName} END--"

        If Not input Is Nothing Then
            Dim startIndex As Integer = input.IndexOf(startMarker)
            If startIndex = -1 Then
                Return String.Empty
            End If

            ' Stepping past the marker keeps it out of the result and makes the end search begin
            ' after it. That way an end marker placed before the start marker is never matched.
            startIndex += startMarker.Length

            Dim endIndex As Integer = input.IndexOf(endMarker, startIndex)
            If endIndex = -1 Then
                Return String.Empty
            End If

            Return input.Substring(startIndex, endIndex - startIndex).Trim()
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Adds the seconds to a midnight 1970 date of unspecified kind, then adds one hour when the
    ''' local time zone is in daylight saving time for that date. For example, "3600" gives 01:00 on
    ''' the epoch day. Val reads only the leading numeric part, so text that is not a number gives
    ''' 0, which is the epoch itself. LoadRecordingSchedule uses this to turn stored epochs into the
    ''' displayed times.
    ''' </summary>
    Public Function UnixToTimeNotUTC(ByVal strUnixTime As String) As Date
        Dim dteReturn As Date = DateAdd(DateInterval.Second, Val(strUnixTime), New Date(1970, 1, 1, 0, 0, 0))
        If dteReturn.IsDaylightSavingTime Then dteReturn = DateAdd(DateInterval.Hour, 1, dteReturn)
        Return dteReturn
    End Function

    ''' <summary>
    ''' This is the inverse of UnixToTimeNotUTC. It removes the daylight-saving hour first, then
    ''' counts whole seconds from the epoch. For example, a summer time of 13:00 produced from an
    ''' epoch is taken back to 12:00 and then converted. AddToSchedule uses it to build EpochStart
    ''' and EpochStop.
    ''' </summary>
    Public Function TimeToUnixNotUTC(ByVal dteDate As Date) As String
        If dteDate.IsDaylightSavingTime Then dteDate = DateAdd(DateInterval.Hour, -1, dteDate)
        ' DateDiff returns a Long, which is converted implicitly to the returned String, for
        ' example "3600".
        Return DateDiff(DateInterval.Second, New Date(1970, 1, 1, 0, 0, 0), dteDate)
    End Function

    ''' <summary>
    ''' Returns DateTime.MinValue for a Nothing or empty input. Long.Parse throws on non-numeric
    ''' text, unlike Val above. The result has Kind Utc; for example, "86400" gives midnight on the
    ''' day after the epoch.
    ''' </summary>
    Public Function UnixToTimeUTC(strUnixTime As String) As DateTime
        ' Check if the input string is not empty or null
        If String.IsNullOrEmpty(strUnixTime) Then
            Return DateTime.MinValue
        End If

        ' Parse the Unix timestamp as long
        Dim unixTimestamp As Long = Long.Parse(strUnixTime)

        ' Define the Unix epoch start time in UTC
        Dim unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' Convert Unix timestamp to DateTime
        Return unixEpoch.AddSeconds(unixTimestamp)
    End Function

    ''' <summary>
    ''' A date of Unspecified kind is treated as if it were already UTC, a Local date is converted,
    ''' and a Utc date is used as is. The "0" format rounds the fractional seconds to a whole
    ''' number, so 90.6 seconds after the epoch gives "91".
    ''' </summary>
    Public Function TimeToUnixUTC(dteDate As DateTime) As String
        ' Ensure the input DateTime is UTC
        If dteDate.Kind = DateTimeKind.Unspecified Then
            dteDate = DateTime.SpecifyKind(dteDate, DateTimeKind.Utc)
        End If
        ' ToUniversalTime leaves a Utc value unchanged, so only Local input is actually shifted
        ' here.
        Dim utcTime As DateTime = dteDate.ToUniversalTime()
        Dim unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' Convert the DateTime to Unix timestamp
        Return utcTime.Subtract(unixEpoch).TotalSeconds.ToString("0")
    End Function

    ''' <summary>
    ''' Swaps characters before names go into query strings in AddToSchedule, UpdateSchedule and
    ''' GetFullConfigAndUserData. Both "/" and space become "_", and convertFromFriendly turns every
    ''' "_" into a space. So "A/B" comes back as "A B", and a name that already held "_" also comes
    ''' back with a space. Nothing passes through unchanged.
    ''' </summary>
    Public Function convertToFriendly(ByVal strString As String) As String
        If Not strString Is Nothing Then
            strString = strString.Replace("/", "_")
            strString = strString.Replace(" ", "_")
            strString = strString.Replace("&", "^")
            strString = strString.Replace("'", "!")
            strString = strString.Replace("+", "~")
            strString = strString.Replace("#", "£")
        End If
        Return strString
    End Function

    ''' <summary>
    ''' Applied by the loaders below to each name field after deserializing. A "^" that was in the
    ''' text before encoding comes back as "&amp;".
    ''' </summary>
    Public Function convertFromFriendly(ByVal strString As String) As String
        If Not strString Is Nothing Then
            strString = strString.Replace("_", " ")
            strString = strString.Replace("^", "&")
            strString = strString.Replace("!", "'")
            strString = strString.Replace("~", "+")
            strString = strString.Replace("£", "#")
        End If
        Return strString
    End Function

    ''' <summary>
    ''' Gives "S" only for OperatingModes.Series. Every other mode, channels included, gives "V".
    ''' The watchlist, bookmark and playlist type fields are compared against this letter.
    ''' </summary>
    Public Function SeriesOrVod(ByVal bytOpType As Byte) As Char
        If bytOpType = OperatingModes.Series Then
            Return "S"c
        Else
            Return "V"c
        End If
    End Function

    ''' <summary>
    ''' In VB a Nothing string compares equal to "", so both Nothing and an empty string become "[]"
    ''' and load as an empty list. Clear empties the old list object before the property is replaced
    ''' with a fresh one, so anything still holding the old list sees it empty.
    ''' </summary>
    Public Sub LoadFavourites(ByVal strUserdata As String)
        If strUserdata = "" Then strUserdata = "[]"
        Stingray.FavouritesStore.Instance.FaveList.Clear()
        Stingray.FavouritesStore.Instance.FaveList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of favourites))(strUserdata)
    End Sub

    ''' <summary>
    ''' Same pattern as LoadFavourites, plus decoding of each WatchName. The Nothing check covers
    ''' JSON whose content is null, which deserializes to Nothing.
    ''' </summary>
    Public Sub LoadWatchlist(ByVal strWatchlist As String)
        If strWatchlist = "" Then strWatchlist = "[]"
        Stingray.WatchlistStore.Instance.WatchlistList.Clear()
        Stingray.WatchlistStore.Instance.WatchlistList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of watchlist))(strWatchlist)

        If Not Stingray.WatchlistStore.Instance.WatchlistList Is Nothing Then
            For i As Integer = 0 To Stingray.WatchlistStore.Instance.WatchlistList.Count - 1
                Stingray.WatchlistStore.Instance.WatchlistList(i).WatchName = convertFromFriendly(Stingray.WatchlistStore.Instance.WatchlistList(i).WatchName)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Deserializes into an ObservableCollection and then fills the display fields of each item.
    ''' Names are decoded, the EpochStart and EpochStop strings become local dates through
    ''' UnixToTimeNotUTC, and the numeric post-record code becomes its label. For example, a code of
    ''' "2" gives "Shutdown Computer". AddToSchedule writes the epochs in the reverse direction.
    ''' </summary>
    Public Sub LoadRecordingSchedule(ByVal strRecordingScheduleList As String)
        If strRecordingScheduleList = "" Then strRecordingScheduleList = "[]"
        Stingray.recordingschedulestore.Instance.RecordingScheduleList.Clear()
        Stingray.recordingschedulestore.Instance.RecordingScheduleList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of recordscheduleitem))(strRecordingScheduleList)
        For i As Integer = 0 To Stingray.recordingschedulestore.Instance.RecordingScheduleList.Count - 1
            Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).ChannelName = convertFromFriendly(Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).ChannelName)
            Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).ProgrammeName = convertFromFriendly(Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).ProgrammeName)
            Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).DateTimeStart = UnixToTimeNotUTC(Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).EpochStart)
            Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).DateTimeStop = UnixToTimeNotUTC(Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).EpochStop)
            Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).PostRecordActionString = ConvertPostRecord(Stingray.recordingschedulestore.Instance.RecordingScheduleList(i).PostRecordActionCode, "FromNumber")
        Next
    End Sub

    ''' <summary>
    ''' With "FromNumber" it maps the codes "0" to "3" to their labels. Any other direction string
    ''' maps the labels back to codes. An unmatched value in either direction returns Nothing.
    ''' CreateScheduleToValidate passes a Byte, which is converted implicitly to its digit string.
    ''' </summary>
    Public Function ConvertPostRecord(strValue As String, strDirection As String) As String
        If strDirection = "FromNumber" Then
            Select Case strValue
                Case "0"
                    Return "Nothing"
                Case "1"
                    Return "Alert"
                Case "2"
                    Return "Shutdown Computer"
                Case "3"
                    Return "Put Computer to Sleep"
            End Select
        Else
            Select Case strValue
                Case "Nothing"
                    Return "0"
                Case "Alert"
                    Return "1"
                Case "Shutdown Computer"
                    Return "2"
                Case "Put Computer to Sleep"
                    Return "3"
            End Select
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same clear, replace and decode pattern, applied to each PlaylistDescription.
    ''' </summary>
    Public Sub LoadPlaylist(ByVal strPlaylist As String)
        If strPlaylist = "" Then strPlaylist = "[]"
        Stingray.playliststore.Instance.PlaylistList.Clear()
        Stingray.playliststore.Instance.PlaylistList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of playlist))(strPlaylist)
        For i As Integer = 0 To Stingray.playliststore.Instance.PlaylistList.Count - 1
            Stingray.playliststore.Instance.PlaylistList(i).PlaylistDescription = convertFromFriendly(Stingray.playliststore.Instance.PlaylistList(i).PlaylistDescription)
        Next
    End Sub

    ''' <summary>
    ''' The parameter has no type, so it is Object. It is cast to String only for the deserializer
    ''' call.
    ''' </summary>
    Public Sub LoadBookmarks(strBookmarks)
        If strBookmarks = "" Then strBookmarks = "[]"
        Stingray.bookmarkstore.Instance.BookmarkList.Clear()
        Stingray.bookmarkstore.Instance.BookmarkList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of bookmark))(CType(strBookmarks, String))
        For i As Integer = 0 To Stingray.bookmarkstore.Instance.BookmarkList.Count - 1
            Stingray.bookmarkstore.Instance.BookmarkList(i).BookmarkDescription = convertFromFriendly(Stingray.bookmarkstore.Instance.BookmarkList(i).BookmarkDescription)
        Next
    End Sub

    ''' <summary>
    ''' Loads alerts into an ObservableCollection and decodes each AlertText.
    ''' </summary>
    Public Sub LoadAlerts(strAlerts)
        If strAlerts = "" Then strAlerts = "[]"
        Stingray.alertstore.Instance.AlertList.Clear()
        Stingray.alertstore.Instance.AlertList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of alert))(CType(strAlerts, String))
        For i As Integer = 0 To Stingray.alertstore.Instance.AlertList.Count - 1
            Stingray.alertstore.Instance.AlertList(i).AlertText = convertFromFriendly(Stingray.alertstore.Instance.AlertList(i).AlertText)
        Next
    End Sub

    ''' <summary>
    ''' Replaces three lists. The available EPGs come from the argument, and the subscribed list and
    ''' mappings come from sections of MainWindow.strAllConfigAndUserData. That shared text must
    ''' already be loaded before this runs. Each available entry is then flagged as subscribed or
    ''' not, and a summary is logged and returned.
    ''' </summary>
    Public Function LoadEPG(strEPGAvail) As String
        If strEPGAvail = "" Then strEPGAvail = "[]"
        Stingray.epg_available_store.Instance.EPGAvailableList.Clear()
        Stingray.epg_available_store.Instance.EPGAvailableList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of epg_available))(CType(strEPGAvail, String))

        ' The section name gives the markers "--EPG SUBSCRIBED START--" and "--EPG SUBSCRIBED
        ' END--". A missing section falls back to an empty list.
        Dim strEPGSubscribed As String = ParseSection(MainWindow.strAllConfigAndUserData, "EPG SUBSCRIBED")
        If strEPGSubscribed = "" Then strEPGSubscribed = "[]"
        Stingray.epg_subscribed_store.Instance.SubscribedList.Clear()
        Stingray.epg_subscribed_store.Instance.SubscribedList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of epg_subscribed))(strEPGSubscribed)

        Dim strEPGMapping As String = ParseSection(MainWindow.strAllConfigAndUserData, "EPG MAPPINGS")
        If strEPGMapping = "" Then strEPGMapping = "[]"
        Stingray.epg_mapping_store.Instance.EPGMappingList.Clear()
        Stingray.epg_mapping_store.Instance.EPGMappingList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of epg_mapping))(strEPGMapping)

        ' For example, with 5 available EPGs, of which 2 are auto_subscribe and 1 more is in the
        ' subscribed list by identifier, the count is 3. The summary then reads "EPG's supported:
        ' 5 | EPG's subscribed: 3 | External EPG Mappings: n".
        Dim intSubscribedCount = 0
        For Each x In Stingray.epg_available_store.Instance.EPGAvailableList
            If x.auto_subscribe Then
                x.subscribed = True
                intSubscribedCount += 1
            ElseIf Not (epg_subscribed_store.Instance.SubscribedList.FirstOrDefault(Function(c) c.identifier = x.identifier)) Is Nothing Then
                x.subscribed = True
                intSubscribedCount += 1
            Else
                x.state = "Not Subscribed"
            End If
        Next
        Dim totalAvailable As String = Stingray.epg_available_store.Instance.EPGAvailableList.Count.ToString()
        Dim totalMapped As String = Stingray.epg_mapping_store.Instance.EPGMappingList.Count.ToString()
        Dim strOurLog As String = "EPG's supported: " & totalAvailable & " | EPG's subscribed: " & intSubscribedCount.ToString & " | External EPG Mappings: " & totalMapped
        epg_available_store.Instance.AddLog(strOurLog)
        Return strOurLog
    End Function

    ''' <summary>
    ''' Opens the channel updater modally. Unlike ShowSettings, it leaves the overlay popup and
    ''' AnotherScreenOpen as they are.
    ''' </summary>
    Public Sub ShowChannelUpdate(caller As Window)
        Dim p As userdetails = CType(Application.Current, Application).userprofile
        Dim x As New channelupdater(p)

        ' Keep the initial owner assignment for deactivation checks
        If caller.IsVisible Then x.Owner = caller

        x.ShowDialog()

    End Sub

    ''' <summary>
    ''' Builds the stream address as base, then a kind folder, then user, password and id. The base
    ''' must end with "/" because the segments are appended directly. Mode 1 (live) uses
    ''' strPreferredOutputType, while modes 2 (series) and 3 (movie) use strVodExt. For example,
    ''' mode 3, id "12" and extension "mkv" give base &amp; "movie/user/pass/12.mkv". Any other mode
    ''' returns Nothing.
    ''' </summary>
    Public Function GeneratePlayUrl(strBaseURL, bytOpMode, strStreamId, strPreferredOutputType, strVodExt) As String
        Select Case bytOpMode
            Case 1
                Return (strBaseURL & "live/" & profile.Username & "/" & profile.Password & "/" & strStreamId & "." & strPreferredOutputType)
            Case 2
                Return (strBaseURL & "series/" & profile.Username & "/" & profile.Password & "/" & strStreamId & "." & strVodExt)
            Case 3
                Return (strBaseURL & "movie/" & profile.Username & "/" & profile.Password & "/" & strStreamId & "." & strVodExt)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up now and next for an EPG id; a Nothing type defaults to "int_alpha". If that EPG is
    ''' not available, it returns "". With blnReturnNow True it returns only the current title.
    ''' Otherwise it writes epgNow and epgNext onto the late-bound clsStreamData and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetNowNext(EpgId As String, EpgType As String, blnReturnNow As Boolean, clsStreamData As Object) As String
        Dim type = If(EpgType Is Nothing, "int_alpha", EpgType)
        Dim epgPath As String = MainWindow.strDataPath & epgmodule.GetEPGFilename(type)
        If Not epgmodule.IsEPGAvailable(type) Then Return ""

        ' Query Now/Next
        Dim nowNext = epgmodule.GetProgrammes(epgPath, EpgId, epgmodule.EpgMode.NowNext, Now())
        Dim strNow As String
        Dim strNext As String
        ' The count selects which titles exist. A count outside 0 to 2 matches no Case, which
        ' leaves both strings Nothing.
        Select Case nowNext.Count
            Case 0 ' nothing actually playing now
                strNow = ""
                strNext = ""
            Case 1 ' something playing now but nothing next
                strNow = nowNext(0).ProgrammeName
                strNext = ""
            Case 2 ' what's now and what's next
                strNow = nowNext(0).ProgrammeName
                strNext = nowNext(1).ProgrammeName
        End Select
        If blnReturnNow = True Then
            ' *** Just return what's on now ***
            Return strNow
        Else
            ' *** Update NowNext in parent object ***
            clsStreamData.epgNow = strNow
            ' clsStreamData is Object, so epgNow and epgNext are resolved at run time on whatever
            ' object the caller passed.
            clsStreamData.epgNext = strNext
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks any enumerable whose items expose StreamID and returns the zero-based position of the
    ''' first match. If nothing matches it also returns 0, so a missing id and an id in the first
    ''' position give the same result.
    ''' </summary>
    Public Function GetChannelListIndex(objClasslist As Object, strStreamId As String) As Integer
        Dim intReturnIndex As Integer
        For Each tmpItem In objClasslist
            If tmpItem.StreamID = strStreamId Then
                'found it!
                Return intReturnIndex
            End If
            intReturnIndex += 1
        Next
        ' *** Should not get to this line... ***
        Return 0

    End Function

    ''' <summary>
    ''' Finds the category whose CategoryID matches and reports it as "That &lt;prefix&gt; is found
    ''' in &lt;suffix&gt;: &lt;name&gt;".
    ''' </summary>
    Public Sub ShowStreamCategory(objCatList As Object, strCatId As String, strPrefix As String, strSuffix As String)
        Dim ObjCategory = objCatList.Find(New Predicate(Of Category)(Function(c) c.CategoryID = strCatId))
        ShowMessageBox("That " & strPrefix & " is found in " & strSuffix & ": " & ObjCategory.CategoryName)
    End Sub

    ''' <summary>
    ''' Clearing OverrideCursor hands control back to the elements' own cursors. SetCursor and
    ''' UpdateCursor then show the arrow immediately instead of waiting for the mouse to move.
    ''' </summary>
    Public Sub ResetCursor()
        System.Windows.Input.Mouse.OverrideCursor = Nothing
        System.Windows.Input.Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        System.Windows.Input.Mouse.UpdateCursor()
    End Sub

    ''' <summary>
    ''' Shows the PIN dialog with the overlay hidden, the same way ShowSettings does. If the dialog
    ''' is accepted and the entry equals MainWindow.strUserPIN, it sets the shared blnPINEntered
    ''' flag and returns True. A wrong PIN shows "Incorrect PIN" and returns False. A cancelled
    ''' dialog returns False with no message.
    ''' </summary>
    Public Function CheckUserPIN(strLabelText) As Boolean
        Dim x As New userpin(strLabelText)
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        Dim wasOpen = main.OverlayPopup.IsOpen

        main.OverlayPopup.IsOpen = False
        main.FlushDispatcher()

        AnotherScreenOpen = True
        Dim blnReturn As Boolean = x.ShowDialog()
        main.OverlayPopup.IsOpen = wasOpen
        AnotherScreenOpen = False

        ' The entered PIN is read only when the dialog result is True, so a cancelled dialog is
        ' never compared.
        If blnReturn Then
            Dim tmpPIN = x.strEnteredPIN
            x = Nothing
            If tmpPIN = MainWindow.strUserPIN Then
                MainWindow.blnPINEntered = True
                Return True
            Else
                ShowMessageBox("Incorrect PIN")
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shows imgBookmark when any watchlist entry or bookmark has the "S" or "V" type for this
    ''' mode, and hides it otherwise. Hidden keeps the icon's layout space. Or evaluates both
    ''' lookups every time.
    ''' </summary>
    Public Sub SetBookmarkUNAIcon(bytOpMode As Byte)

        Dim strWLOpMode = SeriesOrVod(bytOpMode)
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        If (Stingray.WatchlistStore.Instance.WatchlistList.FirstOrDefault(Function(w) w.WatchType = strWLOpMode) IsNot Nothing) Or
           (Stingray.bookmarkstore.Instance.BookmarkList.FirstOrDefault(Function(w) w.BookmarkType = strWLOpMode) IsNot Nothing) Then

            main.imgBookmark.Visibility = Visibility.Visible
        Else
            main.imgBookmark.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Same rule for imgPlaylist, using only the playlist store.
    ''' </summary>
    Public Sub SetPlaylistUNAIcon(bytOpMode As Byte)

        Dim strOpMode = SeriesOrVod(bytOpMode)
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        If (Stingray.playliststore.Instance.PlaylistList.FirstOrDefault(Function(w) w.PlaylistType = strOpMode) IsNot Nothing) Then

            main.imgPlaylist.Visibility = Visibility.Visible
        Else
            main.imgPlaylist.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes with SHA-256 and reads the first four bytes as an Int32 in the
    ''' machine's byte order. Unlike String.GetHashCode, which is randomised per process on .NET
    ''' Core, the same text gives the same value on every run.
    ''' </summary>
    Public Function GetStableHash(ByVal input As String) As Integer
        Using sha256 = System.Security.Cryptography.SHA256.Create()
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = sha256.ComputeHash(bytes)

            ' Use the first 4 bytes of the hash to create an integer
            Return BitConverter.ToInt32(hashBytes, 0)
        End Using
    End Function

    ''' <summary>
    ''' Hands the quoted URL to explorer.exe, so the Windows shell chooses the program that opens
    ''' it.
    ''' </summary>
    Public Sub loadBrowser(url As String)
        System.Diagnostics.Process.Start("explorer.exe", $"""{url}""")
    End Sub

    ''' <summary>
    ''' Returns True when the "1-cat" file in the data folder is missing, or was last written on an
    ''' earlier calendar day. It also copies that file date into the profile. DateDiff by day counts
    ''' midnights crossed: a file written at 23:59 and checked at 00:01 gives 1 and so True. A file
    ''' written today gives 0 and so False.
    ''' </summary>
    Public Function CheckChannelFiles() As Boolean
        Dim strChannelFileDate As String = Nothing
        If System.IO.File.Exists(MainWindow.strDataPath & "1-cat") Then
            Dim fi As New System.IO.FileInfo(MainWindow.strDataPath & "1-cat")
            ' LastWriteTime is stored as text in the current culture. It is converted back to a
            ' Date by CType below, so both conversions use the same culture.
            strChannelFileDate = fi.LastWriteTime
        Else
            Return True
        End If

        If strChannelFileDate = Nothing Then
            Return True
        Else
            Dim dteChannelFileDate As Date = CType(strChannelFileDate, Date)
            profile.ChannelFileDate = strChannelFileDate
            If CShort(DateDiff(DateInterval.Day, dteChannelFileDate, Now)) > 0 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Opens the channel manager for a mode. It passes the selected category's id, or "----" when
    ''' none is selected. In channels mode the category grid is refilled whatever the result. An
    ''' accepted dialog either plays the chosen bookmark or opens the series or movie explorer.
    ''' </summary>
    Public Sub ShowChannelManager(bytOpMode As Byte)

        Dim main = CType(Application.Current.MainWindow, MainWindow)

        Dim ourCatID As String
        If Not main.dgCategory.SelectedItem Is Nothing Then
            ' The selected row is cast to Category; its CategoryID is passed as text.
            ourCatID = TryCast(main.dgCategory.SelectedItem, Category).CategoryID.ToString
        Else
            ourCatID = "----"
        End If
        Dim chanMan As New channelmanager(bytOpMode, profile, ourCatID)

        Dim wasOpen = main.OverlayPopup.IsOpen
        main.OverlayPopup.IsOpen = False
        main.FlushDispatcher()
        AnotherScreenOpen = True
        Dim blnReturn As Boolean = chanMan.ShowDialog()
        main.OverlayPopup.IsOpen = wasOpen
        AnotherScreenOpen = False

        If bytOpMode = OperatingModes.Channels Then main.PopulateCategory(bytOpMode, main.dgCategory, Nothing)

        If blnReturn Then
            If Not chanMan.selectedBookmark Is Nothing Then
                ' The play URL is built from MainWindow.bytOperatingMode and strAlphaURL rather
                ' than from bytOpMode. An empty output type is passed, since only live mode (1)
                ' uses it. bmOrigPosition is passed on to ConnectAndPlay.
                main.ConnectAndPlay(MainWindow.streamData, GeneratePlayUrl(MainWindow.strAlphaURL, MainWindow.bytOperatingMode, chanMan.selectedBookmark.bmStreamID, "", chanMan.selectedBookmark.bmContainerExtension), chanMan.selectedBookmark.bmName, chanMan.selectedBookmark.bmStreamID, False, chanMan.selectedBookmark.bmContainerExtension, chanMan.selectedBookmark.bmOrigPosition, Nothing, Nothing)
            Else
                If bytOpMode = OperatingModes.Series Then
                    If Not chanMan.Ourshow Is Nothing Then
                        main.ShowSeriesExplorer(chanMan.Ourshow)
                    Else
                        ShowMessageBox("Series may not be present anymore or there's a problem accessing the server")
                        ' Exit Sub here skips the SetBookmarkUNAIcon refresh at the end.
                        Exit Sub
                    End If
                Else
                    If Not chanMan.OurMovie Is Nothing Then
                        main.ShowMovieExplorer(chanMan.OurMovie)
                    Else
                        ShowMessageBox("Movie may not be present anymore or there's a problem accessing the server")
                        Exit Sub
                    End If
                End If
            End If
        End If

        chanMan = Nothing

        ' Runs after a cancelled dialog, after a bookmark starts playing, and after an explorer
        ' opens. It sets the icon from the watchlist and bookmark lists as they stand once the
        ' dialog is closed.
        SetBookmarkUNAIcon(bytOpMode)

    End Sub

    ''' <summary>
    ''' Returns the name of the first category in lstSource with this id, or Nothing when there is
    ''' none.
    ''' </summary>
    Public Function GetCategoryFromId(strCatId As String, lstSource As List(Of Category)) As String

        ' find category based on id
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        For Each item As Category In lstSource
            If item.CategoryID = strCatId Then
                Return item.CategoryName
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Scans main.Channels in order and returns the name of the first channel with this stream id,
    ''' or Nothing.
    ''' </summary>
    Public Function GetChannelNameFromId(strChannelId As String) As String

        Dim main = CType(Application.Current.MainWindow, MainWindow)
        For Each item As channel In main.Channels
            If item.StreamID = strChannelId Then
                Return item.ChannelName
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads and deserializes "1-cat" from disk on every call, with no filtering. There is no
    ''' return type, so the List(Of Category) is returned as Object. File.ReadAllText throws if the
    ''' file is absent.
    ''' </summary>
    Public Function GetUnfilteredTVCategories()
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        Dim strCats = System.IO.File.ReadAllText(MainWindow.strDataPath & "1-cat")
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Category))(strCats)
    End Function

    ''' <summary>
    ''' Returns the index of the first matching channel in main.Channels. When there is no match,
    ''' intReturn keeps its default of 0.
    ''' </summary>
    Public Function GetChannelIndex(strStreamId As String) As Integer

        Dim intReturn As Integer
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        For i As Integer = 0 To main.Channels.Count - 1
            If main.Channels(i).StreamID = strStreamId Then
                intReturn = i
                Exit For
            End If
        Next
        Return intReturn
    End Function

    ''' <summary>
    ''' Searches main.ChannelList rather than main.Channels. The index it returns is a position in
    ''' ChannelList only, and 0 is returned when there is no match.
    ''' </summary>
    Public Function GetChannelIndexFromList(strStreamId As String) As Integer

        Dim intReturn As Integer
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        For i As Integer = 0 To main.ChannelList.Count - 1
            If main.ChannelList(i).StreamID = strStreamId Then
                intReturn = i
                Exit For
            End If
        Next
        Return intReturn
    End Function

    ''' <summary>
    ''' Returns the first matching position in main.Categories, or 0 when the id is not found.
    ''' </summary>
    Public Function GetCategoryIndex(strCategoryId As String) As Integer

        Dim intReturn As Integer
        Dim main = CType(Application.Current.MainWindow, MainWindow)
        For i As Integer = 0 To main.Categories.Count - 1
            If main.Categories(i).CategoryID = strCategoryId Then
                intReturn = i
                Exit For
            End If
        Next
        Return intReturn

    End Function

    Public Sub sleepDisallow()
        powermanagement.PreventSleep()
    End Sub

    Public Sub sleepAllow()
        powermanagement.AllowSleep()
    End Sub

    ''' <summary>
    ''' Builds "&lt;prefix&gt; &lt;yyyy-MM-dd HH-mm-ss&gt; - channel (programme).ext", leaving out
    ''' the bracketed part when there is no programme. The characters Windows forbids in file names
    ''' are then removed or replaced. For example, channel "A/B" and programme "Q: Live?" give "...
    ''' - A_B (Q Live).ts". The time format uses hyphens, so the ":" removal only affects the names.
    ''' </summary>
    Public Function GetRecordingFilename(strChannelName As String, strProgrammeName As String, strFileExtension As String) As String
        Dim strTmpFileName As String = "[Stingray] " & Date.Now.ToString("yyyy-MM-dd HH-mm-ss") & " - " & strChannelName

        Dim strReturnFileName As String
        If String.IsNullOrEmpty(strProgrammeName) Then
            strReturnFileName = strTmpFileName & "." & strFileExtension
        Else
            strReturnFileName = strTmpFileName & " (" & strProgrammeName & ")." & strFileExtension
        End If

        strReturnFileName = strReturnFileName.Replace("|", "")
        strReturnFileName = strReturnFileName.Replace(":", "")
        strReturnFileName = strReturnFileName.Replace("'", "")
        strReturnFileName = strReturnFileName.Replace(",", " ")
        strReturnFileName = strReturnFileName.Replace("/", "_")
        strReturnFileName = strReturnFileName.Replace("\", "_")
        strReturnFileName = strReturnFileName.Replace("?", "")
        strReturnFileName = strReturnFileName.Replace("*", "")
        strReturnFileName = strReturnFileName.Replace("""", "")
        strReturnFileName = strReturnFileName.Replace("<", "")
        strReturnFileName = strReturnFileName.Replace(">", "")
        Return strReturnFileName

    End Function

    ''' <summary>
    ''' Shows imgRecordings when the folder directly holds at least one .mp4, .ts or .mkv file.
    ''' GetFiles does not look in subfolders, and it throws if the folder does not exist.
    ''' </summary>
    Public Sub SetRecordingsUNAIcon(recfolder As String)
        Dim main = CType(Application.Current.MainWindow, MainWindow)

        Dim mp4Files As String() = Directory.GetFiles(recfolder, "*.mp4")
        Dim tsFiles As String() = Directory.GetFiles(recfolder, "*.ts")
        Dim mkvfiles As String() = Directory.GetFiles(recfolder, "*.mkv")
        Dim totalFiles As Integer = mp4Files.Concat(tsFiles).Concat(mkvfiles).Count()

        If totalFiles > 0 Then
            main.imgRecordings.Visibility = Visibility.Visible
            Exit Sub
        End If

        main.imgRecordings.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Makes a repeatable Guid from the SHA-1 of the parts joined without a separator. Empty or
    ''' Nothing parts are written as a marker, so a blank part still changes the text. Because there
    ''' is no separator, ("ab","c") and ("a","bc") give the same Guid. The first 16 of the 20 hash
    ''' bytes are used as they are.
    ''' </summary>
    Public Function GenerateUuidFromStrings(ParamArray parts As String()) As Guid
        ' Set default value if parts array is empty
        If parts Is Nothing OrElse parts.Length = 0 Then parts = {"__EMPTY__"}

        ' Concatenate the strings, using a marker for empty parts
        Dim combined As New Text.StringBuilder()
        For Each part In parts
            combined.Append(If(String.IsNullOrEmpty(part), "__EMPTY__", part))
        Next

        ' Hash the concatenated string using SHA1
        Using sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
            Dim hashBytes As Byte() = sha1.ComputeHash(System.Text.Encoding.UTF8.GetBytes(combined.ToString()))

            ' Create a new byte array for the first 16 bytes of the hash
            Dim guidBytes(15) As Byte
            Array.Copy(hashBytes, 0, guidBytes, 0, 16)

            ' Return a new Guid based on the first 16 bytes of the hash
            Return New Guid(guidBytes)
        End Using

    End Function

    ''' <summary>
    ''' Checks a new recording against every existing one. An empty schedule accepts the times
    ''' unchanged. Otherwise an identical ScheduleHash, or any overlap with the end points included,
    ''' shows a message and returns Result False. NewStartDateTime and NewStopDateTime are filled
    ''' only when Result is True.
    ''' </summary>
    Public Function IsScheduleValid(itemtoadd As recordscheduleitem) As schedulevalidatorresult
        Dim returnvalue As New schedulevalidatorresult
        If recordingschedulestore.Instance.RecordingScheduleList.Count = 0 Then
            Dim datNewStart As Date = CType(itemtoadd.DateTimeStart, Date)
            Dim datNewEnd As Date = CType(itemtoadd.DateTimeStop, Date)
            returnvalue.Result = True
            returnvalue.NewStartDateTime = datNewStart
            returnvalue.NewStopDateTime = datNewEnd
            Return returnvalue
        Else
            Dim datNewStart As Date = CType(itemtoadd.DateTimeStart, Date)
            Dim datNewEnd As Date = CType(itemtoadd.DateTimeStop, Date)
            For Each objitem As recordscheduleitem In Stingray.recordingschedulestore.Instance.RecordingScheduleList
                Dim datExistingStart As Date = CType(objitem.DateTimeStart, Date)
                Dim datExistingEnd As Date = CType(objitem.DateTimeStop, Date)
                ' A start that equals an existing end moves 10 seconds later, and the moved start
                ' is kept for later items and returned. For example, with 20:00-21:00 already
                ' scheduled, a new 21:00-22:00 becomes 21:00:10 and passes the check. A new
                ' 20:30-21:30 overlaps because 20:30 <= 21:00 and 20:00 <= 21:30.
                If datNewStart = datExistingEnd Then datNewStart = datNewStart.AddSeconds(10)
                If objitem.ScheduleHash = itemtoadd.ScheduleHash Then
                    ' *** Exact same schedule added...
                    ShowMessageBox("Exact duplicate found, this is already on the schedule.")
                    returnvalue.Result = False
                    Return returnvalue
                ElseIf (datNewStart <= datExistingEnd AndAlso datExistingStart <= datNewEnd) Then
                    ShowMessageBox("There is a clash because you're scheduled to record between " & datExistingStart & " and " & datExistingEnd)
                    returnvalue.Result = False
                    Return returnvalue
                End If
            Next
            ' *** If we have got to here then the validation has passed
            returnvalue.Result = True
            returnvalue.NewStartDateTime = datNewStart
            returnvalue.NewStopDateTime = datNewEnd
            Return returnvalue
        End If

    End Function

    ''' <summary>
    ''' Builds an unsaved schedule item from the form values; the epochs are left for AddToSchedule
    ''' to fill. The hash covers username, machine name, start text, stop text and channel. Two
    ''' entries that differ only in programme, stream id or post action therefore get the same hash,
    ''' which IsScheduleValid treats as a duplicate.
    ''' </summary>
    Public Function CreateScheduleToValidate(strUsername As String, strStartDateTime As String, strStopDateTime As String, strChannelName As String, bytPostAction As Byte,
                                            strProgname As String, strStreamId As String) As recordscheduleitem
        Dim itemtoadd As New recordscheduleitem
        itemtoadd.ChannelName = strChannelName
        itemtoadd.DateTimeStart = strStartDateTime
        itemtoadd.DateTimeStop = strStopDateTime
        itemtoadd.PostRecordActionCode = bytPostAction
        itemtoadd.PostRecordActionString = ConvertPostRecord(bytPostAction, "FromNumber")
        itemtoadd.ProgrammeName = strProgname
        itemtoadd.StreamId = strStreamId
        itemtoadd.ScheduleHash = GenerateUuidFromStrings(strUsername, Environment.MachineName, strStartDateTime, strStopDateTime, strChannelName).ToString
        Return itemtoadd

    End Function

    ''' <summary>
    ''' Fills EpochStart and EpochStop from the local dates before anything else uses them. It then
    ''' appends the item, sorts the list and sends the item to the server. The request is
    ''' fire-and-forget, and its outcome is not reported. Channel and programme names are encoded
    ''' with convertToFriendly; the other values go into the query as they are.
    ''' </summary>
    Public Sub AddToSchedule(ByVal itemtoadd As recordscheduleitem)
        itemtoadd.EpochStart = TimeToUnixNotUTC(CType(itemtoadd.DateTimeStart, Date))
        itemtoadd.EpochStop = TimeToUnixNotUTC(CType(itemtoadd.DateTimeStop, Date))
        Stingray.recordingschedulestore.Instance.RecordingScheduleList.Add(itemtoadd)
        Stingray.recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)
        MakeWebCall("https://www.player-service.example/" & "stingray/php/addschedule.php?scheduleid=" & itemtoadd.ScheduleHash & "&username=" & profile.Username & "&hostname=" & Environment.MachineName &
                    "&streamid=" & itemtoadd.StreamId & "&channelname=" & convertToFriendly(itemtoadd.ChannelName) & "&recstarttime=" & itemtoadd.EpochStart & "&recstoptime=" & itemtoadd.EpochStop & "&progname=" &
                    convertToFriendly(itemtoadd.ProgrammeName) & "&postaction=" & itemtoadd.PostRecordActionCode & "&rectype=" & itemtoadd.RecordType)
        ShowMessageBox("Item added to Recording Schedule.")
    End Sub

    ''' <summary>
    ''' Sends only the epochs, programme name and post action for an existing hash. It does not
    ''' touch the local list or recompute the epochs, so the caller must set EpochStart and
    ''' EpochStop first.
    ''' </summary>
    Public Sub UpdateSchedule(itemtoupdate As recordscheduleitem)
        MakeWebCall("https://www.player-service.example/" & "stingray/php/updateschedule.php?scheduleid=" & itemtoupdate.ScheduleHash & "&recstarttime=" & itemtoupdate.EpochStart & "&recstoptime=" &
                    itemtoupdate.EpochStop & "&progname=" & convertToFriendly(itemtoupdate.ProgrammeName) & "&postaction=" & itemtoupdate.PostRecordActionCode)
    End Sub

    ''' <summary>
    ''' With exactly one item, it returns 0 without comparing hashes. Otherwise it returns the
    ''' position of the first matching hash, or 0 when none matches.
    ''' </summary>
    Public Function GetScheduleIndex(strHashcode As String) As Integer
        Dim index As Integer
        If Stingray.recordingschedulestore.Instance.RecordingScheduleList.Count = 1 Then Return 0
        For Each item In Stingray.recordingschedulestore.Instance.RecordingScheduleList
            If item.ScheduleHash = strHashcode Then
                Return index
            End If
            index += 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Maps the state digits "0" to "7" to names; any other value returns Nothing.
    ''' </summary>
    Public Function ReturnRecorderState(strState As String) As String
        Select Case strState
            Case "0"
                Return "NothingSpecial"
            Case "1"
                Return "Opening"
            Case "2"
                Return "Buffering"
            Case "3"
                Return "Playing"
            Case "4"
                Return "Paused"
            Case "5"
                Return "Stopped"
            Case "6"
                Return "Ended"
            Case "7"
                Return "Error"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the log request without waiting. The values go into the query string unencoded.
    ''' </summary>
    Public Sub WriteToWebLog(username As String, FromVer As String, ToVer As String, Action As String)
        Dim strHostName = System.Environment.MachineName
        ' Run in the background without waiting
        MakeWebCall($"https://www.player-service.example/stingray/php/adddownloadlog.php?username={username}&source=Stingray&action={Action}&hostname={strHostName}&from={FromVer}&to={ToVer}")
    End Sub

    ''' <summary>
    ''' Uses a new HttpClient for each call, with a five-minute timeout. A network failure, a
    ''' timeout, or a non-success status (raised by EnsureSuccessStatusCode, for example on a 404)
    ''' all return Nothing, so every caller has to check for Nothing.
    ''' </summary>
    Public Async Function GetWebRequestAsync(url As String) As Task(Of String)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                Dim response As HttpResponseMessage = Await client.GetAsync(url)
                response.EnsureSuccessStatusCode()
                Return Await response.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards to GetWebRequestAsync, so failures also come back as Nothing.
    ''' </summary>
    Public Async Function GetData(url As String) As Task(Of String)
        Return Await GetWebRequestAsync(url)
    End Function

    ''' <summary>
    ''' Async Sub cannot be awaited, so it returns to the caller at the first Await and the request
    ''' finishes later. The response and its status are ignored, and every exception is swallowed.
    ''' </summary>
    Public Async Sub MakeWebCall(url As String)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                Await client.GetAsync(url)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Config type 0 asks for the data without username or hostname; any other type includes both.
    ''' The testmode value is always "false" here. The app version is encoded with
    ''' convertToFriendly, so "1.2 b" is sent as "1.2_b". On failure, Nothing is returned unchanged.
    ''' </summary>
    Public Async Function GetFullConfigAndUserData(bytConfigType As Byte) As Task(Of String)
        Dim strAllConfigUserData As String
        Dim blnTestMode = False
        Dim strTestMode = blnTestMode.ToString.ToLower()
        If bytConfigType = 0 Then
            strAllConfigUserData = Await GetData("https://www.player-service.example/" & "stingray/php/getallconfiguserdata.php?cfgtype=" & bytConfigType & "&testmode=" & strTestMode &
                "&appver=" & convertToFriendly(MainWindow.strAppVersion))
        Else
            strAllConfigUserData = Await GetData("https://www.player-service.example/" & "stingray/php/getallconfiguserdata.php?username=" & profile.username & "&cfgtype=" & bytConfigType & "&testmode=" & strTestMode &
                "&appver=" & convertToFriendly(MainWindow.strAppVersion) & "&hostname=" & Environment.MachineName)

        End If
        If Not strAllConfigUserData Is Nothing Then
            ' Removes "<br />" tags and line-feed characters from the response. Carriage returns
            ' are left in place.
            strAllConfigUserData = strAllConfigUserData.Replace("<br />", "")
            strAllConfigUserData = strAllConfigUserData.Replace(vbLf, "")
        End If

        Return strAllConfigUserData
    End Function

    ''' <summary>
    ''' Requests the series info with the profile credentials and deserializes it into ShowData.
    ''' </summary>
    Public Async Function GetSeriesSpecificData(strSeriesId As String) As Task(Of ShowData)

        Dim strSeriesData = Await GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.username & "&password=" & profile.password & "&action=get_series_info&series_id=" & strSeriesId)
        ' A failed request gives no data, and the series explorer then opens with no seasons.
        If strSeriesData Is Nothing Then Return Nothing
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of ShowData)(strSeriesData)

    End Function

    ''' <summary>
    ''' Returns the raw movie info text, or Nothing if the request fails; parsing is left to the
    ''' caller.
    ''' </summary>
    Public Async Function GetExtraMovieData(strMovieId As String) As Task(Of String)

        Return Await GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.username & "&password=" & profile.password & "&action=get_vod_info&vod_id=" & strMovieId)

    End Function

    ''' <summary>
    ''' appPath must end with "\" because Updater.exe is looked for by plain concatenation. If the
    ''' updater is missing, it is downloaded first. The updater is then started elevated with
    ''' username, quoted folder, and the from and to versions, and this process exits immediately.
    ''' </summary>
    Public Async Sub LaunchUpdater(appPath As String, username As String, FromVer As String, ToVer As String)
        If Not File.Exists(appPath & "Updater.exe") Then
            ' download the updater from the update server...
            Await DownloadFileAsync("https://www.player-service.example/" & "stingray/download/Updater.exe", appPath & "Updater.exe")
        End If

        ' Without this trim, a trailing backslash would sit just before the closing quote of the
        ' folder argument. Windows command-line parsing reads \" as an escaped quote, which would
        ' merge the following arguments into it.
        appPath = appPath.TrimEnd("\"c)
        Dim psi As New ProcessStartInfo()

        Dim strArgs As String = username & " " & """" & appPath & """" & " " & FromVer & " " & ToVer

        ' Verb "runas" requests elevation, and the verb is only honoured when UseShellExecute is
        ' True.
        psi.UseShellExecute = True
        psi.FileName = Path.Combine(appPath, "Updater.exe")
        psi.Arguments = strArgs
        psi.WindowStyle = ProcessWindowStyle.Normal
        psi.Verb = "runas"
        WriteToWebLog(username, FromVer, ToVer, "Launched Updater")

        Process.Start(psi)
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Streams the response to "&lt;destination&gt;.part" and moves it over the destination only
    ''' after the whole body is written. A failed download therefore never replaces an existing
    ''' file. ResponseHeadersRead lets reading start before the whole body has arrived, and a
    ''' non-success status throws before any file is created.
    ''' </summary>
    Public Async Function DownloadFileAsync(url As String, destination As String) As Task
        ' Download the file from the server
        Using client As New HttpClient()
            Using response = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                Using contentStream = Await response.Content.ReadAsStreamAsync()
                    ' The file is written beside the old one and replaces it only when complete.
                    Using fileStream = File.Create(destination & ".part")
                        ' VB gives the upper bound, so this buffer holds 8192 bytes.
                        Dim buffer(8191) As Byte
                        Dim bytesRead As Integer
                        Do
                            bytesRead = Await contentStream.ReadAsync(buffer, 0, buffer.Length)
                            ' ReadAsync returns 0 only at the end of the stream, which ends the
                            ' copy loop.
                            If bytesRead = 0 Then Exit Do
                            Await fileStream.WriteAsync(buffer, 0, bytesRead)
                        Loop
                    End Using
                End Using
            End Using
        End Using
        File.Move(destination & ".part", destination, True)
    End Function

    ''' <summary>
    ''' Shows Yes as the primary button and No as the secondary one. The result is True only for
    ''' Yes; No or closing the box gives False.
    ''' </summary>
    Public Async Function ShowMessageBoxYesNoAsync(strMessage As String) As Task(Of Boolean)
        Dim msgbox = New Wpf.Ui.Controls.MessageBox With {
            .Title = "Stingray (Galvitec Player 4)",
            .Content = strMessage,
            .PrimaryButtonText = "Yes",
            .SecondaryButtonText = "No",
            .PrimaryButtonAppearance = Wpf.Ui.Controls.ControlAppearance.Primary,
            .SecondaryButtonAppearance = Wpf.Ui.Controls.ControlAppearance.Secondary,
            .IsPrimaryButtonEnabled = True,
            .IsSecondaryButtonEnabled = True
        }
        Dim result = Await msgbox.ShowDialogAsync()

        Return result = Wpf.Ui.Controls.MessageBoxResult.Primary
    End Function

End Module

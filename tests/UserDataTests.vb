Imports Xunit

''' <summary>
''' The user data from the web service, loaded into the stores the way the splash screen does.
''' </summary>
Public Class UserDataTests

    ''' <summary>
    ''' Each section sits between "--NAME START--" and "--NAME END--" markers, holding JSON except
    ''' for the PIN. Names arrive in friendly form ("_" for a space, "^" for "&amp;", "!" for "'")
    ''' and must be decoded on load.
    ''' </summary>
    Private Const UserData As String =
        "--CONFIG START--[{""configitem"":""alphaurl"",""configvalue"":""http://localhost/""}]--CONFIG END--" &
        "--FAVOURITES START--[{""id"":""101"",""type"":""F""},{""id"":""7"",""type"":""H""}]--FAVOURITES END--" &
        "--WATCHLIST START--[{""streamid"":""55"",""watchtype"":""S"",""watchname"":""Tom_^_Jerry!s""}]--WATCHLIST END--" &
        "--PLAYLIST START--[{""playid"":-42,""playtype"":""V"",""desc"":""The_Film"",""streamid"":""9"",""ext"":""mkv""}]--PLAYLIST END--" &
        "--BOOKMARKS START--[{""streamid"":""9"",""bmname"":""The_Film"",""bmtype"":""V"",""bmext"":""mkv"",""bmpos"":60000,""bmexpiry"":""2027-01-01T00:00:00"",""stingrayid"":5}]--BOOKMARKS END--" &
        "--ALERTS START--[{""alertcode"":""R004"",""paramtext"":""BBC_One"",""alerthash"":""h1"",""isread"":""N""}]--ALERTS END--" &
        "--RECORDING SCHEDULE START--[{""recstarttime"":""1800000000"",""recstoptime"":""1800003600"",""streamid"":""101"",""channelname"":""BBC_One"",""progname"":""News_^_Weather"",""scheduleid"":""abc"",""postaction"":1}]--RECORDING SCHEDULE END--" &
        "--USER PIN START--1234--USER PIN END--"

    <Fact>
    Public Sub EverySectionLoadsIntoItsStore()
        ' ParseSection takes the text between a section's markers, and each Load fills its own
        ' singleton store from that text.
        generic.LoadFavourites(generic.ParseSection(UserData, "FAVOURITES"))
        generic.LoadWatchlist(generic.ParseSection(UserData, "WATCHLIST"))
        generic.LoadPlaylist(generic.ParseSection(UserData, "PLAYLIST"))
        generic.LoadBookmarks(generic.ParseSection(UserData, "BOOKMARKS"))
        generic.LoadAlerts(generic.ParseSection(UserData, "ALERTS"))
        generic.LoadRecordingSchedule(generic.ParseSection(UserData, "RECORDING SCHEDULE"))

        Assert.StartsWith("[{""configitem"":""alphaurl""", generic.ParseSection(UserData, "CONFIG"))
        ' The PIN section comes back as plain text, not JSON.
        Assert.Equal("1234", generic.ParseSection(UserData, "USER PIN"))
        ' Favourites are kept in reply order with id and type intact, so joining them gives "101F"
        ' and "7H".
        Assert.Equal({"101F", "7H"}, FavouritesStore.Instance.FaveList.Select(Function(f) f.optionId & f.optionType))

        Dim show = WatchlistStore.Instance.WatchlistList.Single()
        ' WatchType is a Char, and "Tom_^_Jerry!s" must decode to "Tom & Jerry's".
        Assert.Equal(("55", "S"c, "Tom & Jerry's"), (show.SeriesOrMovieId, show.WatchType, show.WatchName))

        Dim film = playliststore.Instance.PlaylistList.Single()
        ' The negative playid stays -42, and "The_Film" is decoded to "The Film".
        Assert.Equal((-42, "V"c, "The Film", "9", "mkv"), (film.PlaylistPlayId, film.PlaylistType, film.PlaylistDescription, film.SeriesOrMovieId, film.ContainerExtension))

        Dim mark = bookmarkstore.Instance.BookmarkList.Single()
        ' bmpos is read as a Long (60000) and stingrayid as an integer.
        Assert.Equal(("The Film", 60000L, 5), (mark.BookmarkDescription, mark.BookmarkPosition, mark.StingrayId))

        Dim alert = alertstore.Instance.AlertList.Single()
        ' AlertText holds the decoded parameter "BBC One", not the alert's template text.
        Assert.Equal(("R004", "BBC One", "N"), (alert.AlertCode, alert.AlertText, alert.AlertRead))

        Dim rec = recordingschedulestore.Instance.RecordingScheduleList.Single()
        ' postaction 1 must give "Alert", the same name ConvertPostRecord gives for "1", and
        ' scheduleid becomes ScheduleHash.
        Assert.Equal(("BBC One", "News & Weather", "Alert", "abc"), (rec.ChannelName, rec.ProgrammeName, rec.PostRecordActionString, rec.ScheduleHash))
        ' The epoch start and stop become local date text through UnixToTimeNotUTC, so the
        ' expected values are built the same way.
        Assert.Equal(CStr(generic.UnixToTimeNotUTC("1800000000")), rec.DateTimeStart)
        Assert.Equal(CStr(generic.UnixToTimeNotUTC("1800003600")), rec.DateTimeStop)
    End Sub

    <Fact>
    Public Sub AMissingSectionLoadsAnEmptyStore()
        ' The section has no END marker; the store must still end up empty even if another test
        ' has already filled it.
        generic.LoadFavourites(generic.ParseSection("--FAVOURITES START--[{""id"":""1"",""type"":""F""}]", "FAVOURITES"))
        ' A Nothing reply must likewise leave the playlist store empty rather than throw.
        generic.LoadPlaylist(generic.ParseSection(Nothing, "PLAYLIST"))

        Assert.Empty(FavouritesStore.Instance.FaveList)
        Assert.Empty(playliststore.Instance.PlaylistList)
    End Sub

    <Fact>
    Public Sub DefaultStartModeConvertsBothWays()
        Dim profile As New userdetails

        ' Codes "0" to "3" give the four start modes. Going the other way, each entry of
        ' DefaultStartModeOptions must give back its code in the same order.
        Assert.Equal({"None", "Live TV", "VOD (Series)", "VOD (Movies)"}, {"0", "1", "2", "3"}.Select(Function(m) CStr(profile.ConvertDefaultStartup(m, "FromSettings"))))
        Assert.Equal({0, 1, 2, 3}, profile.DefaultStartModeOptions.Select(Function(m) CInt(profile.ConvertDefaultStartup(m, "ToSettings"))))
        ' An unknown code gives Nothing.
        Assert.Null(profile.ConvertDefaultStartup("9", "FromSettings"))
    End Sub

End Class

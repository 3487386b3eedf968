Imports System.IO
Imports System.IO.Compression
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' epgmodule against small XMLTV files: the provider's plain file (with epoch attributes) and an
''' external gzip file (times from the start/stop text only).
''' </summary>
Public Class EpgTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test writes its guides into
    ''' its own temporary folder.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName

    Private Shared Function Programme(channel As String, start As DateTimeOffset, [stop] As DateTimeOffset, title As String, desc As String) As String
        ' Writes both the XMLTV start/stop text in UTC with a +0000 offset and the epoch
        ' attributes, so each guide gives the same times by either route.
        Return $"<programme start=""{start:yyyyMMddHHmmss} +0000"" stop=""{[stop]:yyyyMMddHHmmss} +0000"" start_timestamp=""{start.ToUnixTimeSeconds()}"" stop_timestamp=""{[stop].ToUnixTimeSeconds()}"" channel=""{channel}""><title>{title}</title><desc>{desc}</desc><category>x</category></programme>"
    End Function

    Private Function WriteGuide(name As String, ParamArray programmes As String()) As String
        Dim path As String = IO.Path.Combine(folder, name)
        Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8""?><tv>" & String.Concat(programmes) & "</tv>"
        If name.EndsWith(".gz") Then
            ' The writer is disposed before the gzip stream, so its text is flushed into the
            ' compressor before the gzip trailer is written to the file.
            Using gz As New GZipStream(File.Create(path), CompressionLevel.Optimal), w As New StreamWriter(gz)
                w.Write(xml)
            End Using
        Else
            File.WriteAllText(path, xml)
        End If
        Return path
    End Function

    <Fact>
    Public Sub NowNextReturnsWhatIsOnNowThenWhatIsNext()
        Dim n As DateTimeOffset = DateTimeOffset.UtcNow
        Dim path = WriteGuide("alpha.xml",
            Programme("one", n.AddHours(-2), n.AddHours(-1), "Earlier", ""),
            Programme("two", n.AddMinutes(-30), n.AddMinutes(30), "Other channel", ""),
            Programme("one", n.AddMinutes(-30), n.AddMinutes(1), "On Now", "now desc"),
            Programme("one", n.AddMinutes(1), n.AddMinutes(2), "Up Next", ""),
            Programme("one", n.AddMinutes(2), n.AddMinutes(3), "Later", ""))

        ' n is UTC, while the call is given the local Now. "Earlier" has ended, "two" is another
        ' channel, and only the current programme and the one after it come back, so "Later" is
        ' left out.
        Dim result = epgmodule.GetProgrammes(path, "one", epgmodule.EpgMode.NowNext, Now)

        Assert.Equal({"On Now", "Up Next"}, result.Select(Function(p) p.ProgrammeName))
        Assert.Equal("now desc", result(0).ProgrammeDescription)
        ' StartEpoch is the Unix seconds as text, here taken from the programme that began 30
        ' minutes ago.
        Assert.Equal(n.AddMinutes(-30).ToUnixTimeSeconds().ToString(), result(0).StartEpoch)
        ' A guide file that does not exist gives an empty result rather than an exception.
        Assert.Empty(epgmodule.GetProgrammes(IO.Path.Combine(folder, "missing.xml"), "one", epgmodule.EpgMode.NowNext, Now))
    End Sub

    <Theory>
    <InlineData("alpha.xml")>
    <InlineData("external.xml.gz")>
    Public Sub DayModeForAFutureDateGivesThatDaysProgrammesInOrder(name As String)
        ' Every programme is placed a whole number of hours from midnight of the chosen day; "Day
        ' before" ends exactly at that midnight and is not part of the day.
        Dim day As New DateTimeOffset(Today.AddDays(3), TimeSpan.Zero)
        Dim path = WriteGuide(name,
            Programme("one", day.AddHours(-1), day, "Day before", ""),
            Programme("one", day.AddHours(20), day.AddHours(21), "Evening", ""),
            Programme("one", day.AddHours(8), day.AddHours(9), "Morning", ""),
            Programme("two", day.AddHours(9), day.AddHours(10), "Other channel", ""),
            Programme("one", day.AddHours(24), day.AddHours(25), "Next day", ""),
            Programme("one", day.AddHours(10), day.AddHours(11), "Listed after the next day", ""))
        ' The guide is taken to be in time order, so reading stops at the first programme of a later day.

        Dim result = epgmodule.GetProgrammes(path, "one", epgmodule.EpgMode.Day, day.Date)

        ' Evening is listed before Morning in the file, so the day's programmes come back in start
        ' order. "Next day" stops the reading, which drops the 10:00 programme listed after it.
        Assert.Equal({"Morning", "Evening"}, result.Select(Function(p) p.ProgrammeName))
        Assert.Equal({"08:00", "20:00"}, result.Select(Function(p) p.StartTime))
        Assert.Equal(day.AddHours(8).ToUnixTimeSeconds().ToString(), result(0).StartEpoch)
        ' A one-hour programme gives "1:00", hours then two-digit minutes.
        Assert.Equal("1:00", result(0).ProgrammeLength)
    End Sub

    <Fact>
    Public Sub SearchMatchesTitleDescriptionOrBothInFutureProgrammes()
        Dim n As DateTimeOffset = DateTimeOffset.UtcNow
        Dim path = WriteGuide("alpha.xml",
            Programme("one", n.AddHours(-3), n.AddHours(-2), "Football Classics", "ended"),
            Programme("one", n.AddHours(2), n.AddHours(3), "Football Live", "the match"),
            Programme("two", n.AddHours(1), n.AddHours(2), "News", "football highlights"),
            Programme("two", n.AddHours(4), n.AddHours(5), "Weather", "rain"))

        ' The padded capitals in " FOOTBALL " still match "Football", so the search term is
        ' trimmed and compared without regard to case; "Football Classics" ended two hours ago and
        ' is never returned.
        Dim titles = Function(mode As epgmodule.EpgSearchMode) epgmodule.SearchProgrammes(path, " FOOTBALL ", mode).Select(Function(p) p.ProgrammeName).ToArray()

        Assert.Equal({"Football Live"}, titles(epgmodule.EpgSearchMode.TitleOnly))
        Assert.Equal({"News"}, titles(epgmodule.EpgSearchMode.DescriptionOnly))
        ' News (+1 h) comes before Football Live (+2 h), the reverse of the file, so matches come
        ' out in start-time order.
        Assert.Equal({"News", "Football Live"}, titles(epgmodule.EpgSearchMode.Both))
        ' EPGId carries the programme's channel attribute.
        Assert.Equal("two", epgmodule.SearchProgrammes(path, "news", epgmodule.EpgSearchMode.TitleOnly).Single().EPGId)
    End Sub

    <Fact>
    Public Sub SearchInAnExternalGuideKeepsOnlyMappedChannels()
        Dim n As DateTimeOffset = DateTimeOffset.UtcNow
        Dim path = WriteGuide("external.xml.gz",
            Programme("ext.mapped", n.AddHours(1), n.AddHours(2), "Film Night", ""),
            Programme("ext.unmapped", n.AddHours(1), n.AddHours(2), "Film Club", ""))
        ' The mapping store is a shared singleton replaced here; parallel tests are switched off
        ' for the assembly so stores like this are not changed under another test.
        epg_mapping_store.Instance.EPGMappingList = New ObjectModel.ObservableCollection(Of epg_mapping) From {
            New epg_mapping With {.identifier = "ext", .external_channel_name = "ext.mapped", .alpha_channel_name = "Film Channel"}}

        ' Only "ext.mapped" has a mapping entry, so "Film Club" on the unmapped channel is dropped
        ' although its title matches.
        Dim result = epgmodule.SearchProgrammes(path, "film", epgmodule.EpgSearchMode.TitleOnly)

        Assert.Equal("Film Night", result.Single().ProgrammeName)
    End Sub

    <Fact>
    Public Async Function ADownloadThatBreaksOffKeepsTheOldGuide() As Task
        Dim path As String = WriteGuide("alpha.xml", Programme("one", DateTimeOffset.UtcNow, DateTimeOffset.UtcNow.AddHours(1), "Old", ""))
        ' Port 0 lets the system choose a free port, read back from LocalEndpoint when the URL is
        ' built.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim server = Task.Run(Sub()
                                  Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                      Dim request(4095) As Byte
                                      stream.Read(request, 0, request.Length)
                                      ' The reply promises 100000 bytes but sends only "<tv>"
                                      ' before the connection closes, so the download breaks off
                                      ' part-way.
                                      Dim reply = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 100000" & vbCrLf & vbCrLf & "<tv>")
                                      stream.Write(reply, 0, reply.Length)
                                  End Using
                              End Sub)
        Dim url As String = $"http://localhost:{CType(listener.LocalEndpoint, Net.IPEndPoint).Port}/"

        ' The broken download must throw, and afterwards the guide already on disk must still hold
        ' the old programme.
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() epg_available_store.Instance.DownloadFileAsync(url, path))

        ' Waiting for the server task before stopping the listener lets it finish its reply and
        ' close the client first.
        Await server
        listener.Stop()
        Assert.Contains("<title>Old</title>", File.ReadAllText(path))
    End Function

    <Fact>
    Public Sub AvailabilityAndFileNameComeFromTheLoadedEpgList()
        epg_available_store.Instance.EPGAvailableList = New ObjectModel.ObservableCollection(Of epg_available) From {
            New epg_available With {.identifier = "int_alpha", .target_filename = "alpha_database.xml", .CanBeUsed = True},
            New epg_available With {.identifier = "uk", .target_filename = "uk.xml.gz", .CanBeUsed = False}}

        ' A guide counts as available only when its identifier is in the list and CanBeUsed is
        ' True; an unknown identifier gives False.
        Assert.True(epgmodule.IsEPGAvailable("int_alpha"))
        Assert.False(epgmodule.IsEPGAvailable("uk"))
        Assert.False(epgmodule.IsEPGAvailable("unknown"))
        Assert.Equal("uk.xml.gz", CStr(epgmodule.GetEPGFilename("uk")))
        ' An unknown identifier gives Nothing for the file name.
        Assert.Null(epgmodule.GetEPGFilename("unknown"))
    End Sub

End Class

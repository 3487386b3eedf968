Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' The provider's replies, read into the program's classes as the channel lists and explorers
''' read them.
''' </summary>
Public Class ProviderDataTests

    <Fact>
    Public Sub RepliesDeserializeIntoTheProgramsClasses()
        ' The snake_case keys of the reply map onto the program's property names;
        ' CategoryAttribute is expected to be vbNullChar, a one-character string, not empty text.
        Dim cat = JsonConvert.DeserializeObject(Of List(Of Category))("[{""category_id"":""12"",""category_name"":""News"",""parent_id"":0}]").Single()
        Assert.Equal(("12", "News", vbNullChar), (cat.CategoryID, cat.CategoryName, cat.CategoryAttribute))

        Dim chan = JsonConvert.DeserializeObject(Of List(Of channel))("[{""num"":1,""name"":""BBC One"",""stream_id"":101,""category_id"":""12"",""epg_channel_id"":""bbc1.uk""}]").Single()
        ' The numeric stream_id 101 must arrive as the text "101". IsFavourite and EpgType are not
        ' in the reply, so they keep False and Nothing.
        Assert.Equal(("BBC One", "101", "12", "bbc1.uk", False, Nothing), (chan.ChannelName, chan.StreamID, chan.CategoryId, chan.EpgId, chan.IsFavourite, chan.EpgType))

        Dim show = JsonConvert.DeserializeObject(Of List(Of tvshow))("[{""name"":""Doctor Who"",""series_id"":55,""category_id"":""3"",""cover"":""c.jpg"",""plot"":""Time"",""genre"":""Sci-Fi""}]").Single()
        Assert.Equal(("Doctor Who", "55", "3", "c.jpg", "Time", "Sci-Fi"), (show.ShowName, show.SeriesID, show.CategoryId, show.ShowCoverURL, show.ShowPlot, show.ShowGenre))

        Dim film = JsonConvert.DeserializeObject(Of List(Of movie))("[{""name"":""The Film"",""stream_id"":9,""category_id"":""4"",""container_extension"":""mkv"",""stream_icon"":""f.jpg""}]").Single()
        ' OnWatchlist is not sent by the provider and stays False after reading.
        Assert.Equal(("The Film", "9", "4", "mkv", "f.jpg", False), (film.MovieName, film.MovieId, film.CategoryId, film.ContainerExtension, film.MovieImageURL, film.OnWatchlist))

        ' "episodes" is an object keyed by season number as text, each key holding a list of
        ' episodes, while "seasons" is a plain array.
        Dim data = JsonConvert.DeserializeObject(Of ShowData)("{""seasons"":[{""id"":7,""name"":""Season 1"",""season_number"":1}],""episodes"":{""1"":[{""id"":""900"",""title"":""Pilot"",""container_extension"":""mp4"",""season"":1,""info"":{""plot"":""It begins""}}]}}")
        Assert.Equal((7, "Season 1", 1), (data.Seasons.Single().Id, data.Seasons.Single().Name, data.Seasons.Single().SeasonNumber))
        Dim ep = data.Episodes("1").Single()
        ' The episode id stays the text "900", the season is an integer, and the plot is read from
        ' the nested "info" object.
        Assert.Equal(("900", "Pilot", "mp4", 1, "It begins"), (ep.Id, ep.Title, ep.ContainerExtension, ep.Season, ep.Info.Plot))
    End Sub

End Class

Imports Newtonsoft.Json
Imports System.ComponentModel
''' <summary>
''' One entry of the provider's get_vod_streams reply. Image, duration and TMDB link come later
''' from get_vod_info (ShowMovieExplorer); OnWatchlist is set from the watchlist.
''' </summary>
Public Class movie
    <JsonProperty("name")>
    Public Property MovieName() As String

    <JsonProperty("stream_id"), Browsable(False)>
    Public Property MovieId() As String

    <JsonProperty("category_id"), Browsable(False)>
    Public Property CategoryId() As String

    <JsonProperty("container_extension"), Browsable(False)>
    Public Property ContainerExtension() As String

    <JsonProperty("stream_icon"), Browsable(False)>
    Public Property MovieImageURL() As String

    <JsonProperty("genre"), Browsable(False)>
    Public Property MovieGenre() As String

    <JsonProperty("plot"), Browsable(False)>
    Public Property MoviePlot() As String

    <Browsable(False)>
    Public Property MovieDuration() As String

    <Browsable(False)>
    Public Property TMDBURL() As String

    Public Property OnWatchlist() As Boolean
End Class

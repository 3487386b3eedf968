' Holds one bookmark as read from JSON: the series or movie it belongs to, its description, type,
' file extension, position, expiry and numeric id.
Imports Newtonsoft.Json

Public Class bookmark
    <JsonProperty("streamid")> Public Property SeriesOrMovieId As String
    <JsonProperty("bmname")> Public Property BookmarkDescription As String
    <JsonProperty("bmtype")> Public Property BookmarkType As Char
    <JsonProperty("bmext")> Public Property ContainerExtension As String
    <JsonProperty("bmpos")> Public Property BookmarkPosition As Long
    <JsonProperty("bmexpiry")> Public Property BookmarkExpires As Date
    <JsonProperty("stingrayid")> Public Property StingrayId As Integer
End Class

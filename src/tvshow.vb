' Describes one TV series deserialized from JSON. Only ShowName is visible in component-model
' property listings. The ids, cover URL, plot and genre are marked Browsable(False).
Imports Newtonsoft.Json
Imports System.ComponentModel
Public Class tvshow
    <JsonProperty("name")>
    Public Property ShowName() As String

    <JsonProperty("series_id"), Browsable(False)>
    Public Property SeriesID() As String

    <JsonProperty("category_id"), Browsable(False)>
    Public Property CategoryId() As String

    <JsonProperty("cover"), Browsable(False)>
    Public Property ShowCoverURL() As String

    <JsonProperty("plot"), Browsable(False)>
    Public Property ShowPlot() As String

    <JsonProperty("genre"), Browsable(False)>
    Public Property ShowGenre() As String

    ''' <summary>
    ''' No JSON attribute, so it serializes under its own name.
    ''' </summary>
    Public Property OnWatchlist() As Boolean
End Class

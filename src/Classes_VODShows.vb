Imports Newtonsoft.Json

Public Class ShowData
    ''' <summary>
    ''' Left as Nothing when the JSON has no "seasons" key, because Newtonsoft.Json sets only the
    ''' properties it finds.
    ''' </summary>
    <JsonProperty("seasons")>
    Public Property Seasons As List(Of Season)

    ''' <summary>
    ''' JSON object keys always deserialize as strings, and each key maps to its own list of
    ''' episodes.
    ''' </summary>
    <JsonProperty("episodes")>
    Public Property Episodes As Dictionary(Of String, List(Of Episode))
End Class

Public Class Season
    <JsonProperty("id")>
    Public Property Id As Integer

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("overview")>
    Public Property Overview As String

    <JsonProperty("season_number")>
    Public Property SeasonNumber As Integer

    <JsonProperty("cover")>
    Public Property Cover As String
End Class

Public Class Episode
    ''' <summary>
    ''' Episode ids are strings, unlike the integer Season.Id, so the two cannot be compared
    ''' directly.
    ''' </summary>
    <JsonProperty("id")>
    Public Property Id As String

    <JsonProperty("title")>
    Public Property Title As String

    <JsonProperty("container_extension")>
    Public Property ContainerExtension As String

    ''' <summary>
    ''' Plot sits in a nested object, so Info is Nothing when "info" is missing and needs checking
    ''' before Plot is read.
    ''' </summary>
    <JsonProperty("info")>
    Public Property Info As EpisodeInfo

    ''' <summary>
    ''' Read from the episode's own "season" field, separate from the dictionary key it was listed
    ''' under.
    ''' </summary>
    <JsonProperty("season")>
    Public Property Season As Integer

End Class

Public Class EpisodeInfo
    <JsonProperty("plot")>
    Public Property Plot As String
End Class

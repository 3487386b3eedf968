' Holds one channel from JSON; IsFavourite and EpgType have no JSON key and are set elsewhere.
Imports Newtonsoft.Json
Public Class channel
    <JsonProperty("name")>
    Public Property ChannelName As String
    <JsonProperty("stream_id"), ComponentModel.Browsable(False)>
    Public Property StreamID As String
    <JsonProperty("category_id"), ComponentModel.Browsable(False)>
    Public Property CategoryId As String
    ''' <summary>
    ''' StreamID, CategoryId and IsFavourite are hidden from views that honour Browsable.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public Property IsFavourite As Boolean
    <JsonProperty("epg_channel_id")>
    Public Property EpgId As String
    Public Property EpgType As String
End Class

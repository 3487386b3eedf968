Imports Newtonsoft.Json

''' <summary>
''' One PLAYLIST entry of the user data; the keys match the addplaylist.php parameters.
''' </summary>
Public Class playlist
    <JsonProperty("playid")> Public Property PlaylistPlayId As Integer
    <JsonProperty("playtype")> Public Property PlaylistType As Char
    <JsonProperty("desc")> Public Property PlaylistDescription As String
    <JsonProperty("streamid")> Public Property SeriesOrMovieId As String
    <JsonProperty("ext")> Public Property ContainerExtension As String
    <JsonProperty("timestamp")> Public Property TimestampAdded As Date
End Class

''' <summary>
''' The playlist is shared process-wide through Instance.
''' </summary>
Public Class playliststore

    Private Shared ReadOnly _instance As New playliststore()
    Public Shared ReadOnly Property Instance As playliststore
        Get
            Return _instance
        End Get
    End Property

    Public Property PlaylistList As New List(Of playlist)

    Private Sub New()
    End Sub
End Class

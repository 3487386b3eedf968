Imports Newtonsoft.Json

''' <summary>
''' One FAVOURITES entry of the user data: a favourite channel (F) by stream id, or a hidden (H)
''' or locked (L) category by category id.
''' </summary>
Public Class favourites
    <JsonProperty("id")> Public Property optionId As String
    <JsonProperty("type")> Public Property optionType As Char
End Class

''' <summary>
''' The favourites, hides and locks are shared process-wide through Instance.
''' </summary>
Public Class FavouritesStore

    Private Shared ReadOnly _instance As New FavouritesStore()
    Public Shared ReadOnly Property Instance As FavouritesStore
        Get
            Return _instance
        End Get
    End Property

    Public Property FaveList As New List(Of favourites)

    Private Sub New()
    End Sub
End Class

Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class watchlist


    <JsonProperty("streamid")>
    Public Property SeriesOrMovieId As String
    <JsonProperty("watchtype")>
    Public Property WatchType As Char 's = series  m = movie
    <JsonProperty("watchname")>
    Public Property WatchName As String
End Class

''' <summary>
''' The watchlist is shared process-wide through Instance.
''' </summary>
Public Class WatchlistStore

    ''' <summary>
    ''' This is created once, on first use of the class. The private constructor makes it the only
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly _instance As New WatchlistStore()

    Public Property WatchlistList As New List(Of watchlist)

    ' Shared instance (global access)
    Public Shared ReadOnly Property Instance As WatchlistStore
        Get
            Return _instance
        End Get
    End Property

    Private Sub New()

    End Sub
End Class

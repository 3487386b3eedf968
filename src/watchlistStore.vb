' Defines a watchlist entry that Newtonsoft.Json serializes under short lowercase keys, and a
' store holding such entries in one list. WatchlistStore has a private constructor and a single
' shared instance, so code reaches the list only through Instance.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class watchlist
    Implements IComparable(Of watchlist)

    <JsonProperty("streamid")>
    Public Property SeriesOrMovieId As String
    <JsonProperty("watchtype")>
    Public Property WatchType As Char 'S = series  V = movie
    <JsonProperty("watchname")>
    Public Property WatchName As String

    ''' <summary>
    ''' Entries sort by name.
    ''' </summary>
    Public Function CompareTo(other As watchlist) As Integer Implements IComparable(Of watchlist).CompareTo
        ' String.Compare orders a Nothing name before any other name.
        Return String.Compare(WatchName, other.WatchName)
    End Function
End Class

Public Class WatchlistStore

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

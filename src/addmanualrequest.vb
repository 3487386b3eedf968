''' <summary>
''' Holds a category ID, channel ID and channel name as strings.
''' </summary>
Public Class addmanualrequest
    Property CategoryID As String
    Property ChannelID As String
    Property ChannelName As String
End Class

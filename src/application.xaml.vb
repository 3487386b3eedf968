''' <summary>
''' Application object holding the current user's profile and the castable device list.
''' </summary>
Class Application
    Public Property userprofile As New userdetails
    Public Property castlist As New castables
End Class

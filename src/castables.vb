Imports LibVLCSharp
Imports LibVLCSharp.[Shared]
Imports LibVLCSharp.WPF
Imports System.Collections.ObjectModel

Public Class castables
    Public Property RendererItems As New ObservableCollection(Of RendererItem)

    ' Iterates through a system call to LibVLC for these items and returns them in a rendererItem collection belonging to this class.
    Public Sub GetCastables(_libVLC As Object)
        Dim _rendererDiscoverer = New RendererDiscoverer(_libVLC)
        AddHandler _rendererDiscoverer.ItemAdded, AddressOf RendererDiscoverer_ItemAdded
        _rendererDiscoverer.Start()
    End Sub

    Private Sub RendererDiscoverer_ItemAdded(sender As Object, e As [Shared].RendererDiscovererItemAddedEventArgs)
        ' Devices found while the cast list is open are dropped, not queued. The event comes on
        ' a libVLC thread, so the bound list is changed on the UI thread.
        If Not MainWindow.blnCastlistOpen Then Application.Current.Dispatcher.BeginInvoke(Sub() RendererItems.Add(e.RendererItem))
    End Sub

    ' Returns the rendererItems not as collection but string list of items. Strings are "Name".
    Public Function ReturnDevicesAsString()
        ' Returning early on an empty list also keeps the trim below from cutting into the prefix.
        If RendererItems.Count = 0 Then Return "No Castable devices found."
        Dim toreturn As String = "Found Castable device/s: "
        For Each i As RendererItem In RendererItems
            toreturn = toreturn & "[" & i.Name & "], "
        Next
        ' Drops the trailing ", ". For devices A and B the result is "Found Castable device/s:
        ' [A], [B]".
        toreturn = toreturn.Substring(0, toreturn.Length - 2)
        Return toreturn
    End Function

End Class

' Dialog that offers two upgrade routes between the stored versions: launching the updater, or
' downloading a portable upgrade zip into a folder the user picks. The constructor keeps the user
' name, location and both versions, and the button handlers pass them on to the generic helpers.
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Wpf.Ui.Controls
Public Class updateoptions

    Public Property Username As String
    Public Property Location As String
    Public Property FromVersion As String
    Public Property ToVersion As String

    Public Sub New(ByVal _username As String, ByVal _location As String, ByVal _fromversion As String, ByVal _toversion As String)
        InitializeComponent()
        Username = _username
        Location = _location
        FromVersion = _fromversion
        ToVersion = _toversion
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Escape closes the window at the preview stage, before any focused child control handles
        ' the key.
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnStingrayUpdater_Click(sender As Object, e As RoutedEventArgs) Handles btnStingrayUpdater.Click
        generic.LaunchUpdater(Location, Username, FromVersion, ToVersion)
    End Sub

    Private Async Sub btnPortableUpgrade_Click(sender As Object, e As RoutedEventArgs) Handles btnPortableUpgrade.Click
        Dim folderDialog As New OpenFolderDialog With {.Title = "Where to save file?", .InitialDirectory = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")}
        folderDialog.Multiselect = False
        Dim result = folderDialog.ShowDialog()
        ' ShowDialog returns a nullable Boolean, so cancelling gives False and nothing is
        ' downloaded.
        If result = True Then
            Dim strFolder As String = folderDialog.FolderName
            Dim strBaseUrl As String = "https://www.updates.example/"
            ' The log entry and message run only after the awaited download finishes; if it
            ' throws, neither runs.
            Await generic.DownloadFileAsync(strBaseUrl & "stingray/download/stingray-portable-upgrade.zip", strFolder & "/stingray-portable-upgrade.zip")
            generic.WriteToWebLog(Username, FromVersion, ToVersion, "Downloaded Portable Upgrade Zip")
            generic.ShowMessageBox("Downloaded to " & strFolder)
        End If
    End Sub
End Class

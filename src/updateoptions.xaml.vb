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

    ''' <summary>
    ''' The preview event tunnels from the window first, so Escape closes it even while a button has
    ''' focus.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnStingrayUpdater_Click(sender As Object, e As RoutedEventArgs) Handles btnStingrayUpdater.Click
        generic.LaunchUpdater(Location, Username, FromVersion, ToVersion)
    End Sub

    Private Async Sub btnPortableUpgrade_Click(sender As Object, e As RoutedEventArgs) Handles btnPortableUpgrade.Click
        Dim __owner As Window = Application.Current.MainWindow
        Dim __browser As New OpenFolderDialog With {.Title = "Where to save file?", .InitialDirectory = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")}
        __browser.Multiselect = False
        Dim __browseresult = __browser.ShowDialog()
        ' ShowDialog returns a nullable Boolean, so a cancelled or closed picker yields no True
        ' and nothing is downloaded.
        If __browseresult = True Then
            Dim __location As String = __browser.FolderName
            Dim __uri As String = "https://www.updates.example/"
            ' Awaiting keeps the log entry and message until the file is written; if the download
            ' throws, both are skipped.
            Await generic.DownloadFileAsync(__uri & "stingray/download/stingray-portable-upgrade.zip", __location & "/stingray-portable-upgrade.zip")
            generic.WriteToWebLog(Username, FromVersion, ToVersion, "Downloaded Portable Upgrade Zip")
            generic.ShowMessageBox("Downloaded to " & __location)
        End If
    End Sub
End Class

' Shows the running app's release history in a window. The constructor starts a download of a JSON
' changelog without waiting for it. Only entries whose version is at or below the app's own
' version are kept, sorted newest first. They are copied into LogEntries, which the window binds
' to as its own data context.
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports Newtonsoft.Json

Public Class releasenotes

    ''' <summary>
    ''' Supplies strAppVersion and strGalvitecURL, so the main window must already be set when this
    ''' window is built.
    ''' </summary>
    Private mw = CType(Application.Current.MainWindow, MainWindow)

    Public Class ChangelogEntry
        <JsonProperty("version")> Public Property Version As String
        <JsonProperty("date")> Public Property ReleaseDate As String
        <JsonProperty("changes")> Public Property Changes As List(Of String)
    End Class

    Public Property LogEntries As New ObservableCollection(Of ChangelogEntry)

    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me
        LoadChangelog()
    End Sub

    ''' <summary>
    ''' Finishes after the constructor returns; the list stays empty until the download completes,
    ''' and for good if it fails or an entry's version cannot be read.
    ''' </summary>
    Private Async Sub LoadChangelog()
        Try
            Dim lstEntries = Await GetVersionHistory(mw.strAppVersion)
            ' Each entry is added to the observable collection so bindings see every item appear.
            LogEntries.Clear()
            For Each entry In lstEntries
                LogEntries.Add(entry)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Public Async Function GetVersionHistory(currentAppVersion As String) As Task(Of List(Of ChangelogEntry))
        Dim currentVersion As New Version(currentAppVersion)
        Using client As New HttpClient()
            Dim json = Await client.GetStringAsync($"{mw.strGalvitecURL}stingray/stingray-changelog.json")
            Dim allEntries = JsonConvert.DeserializeObject(Of List(Of ChangelogEntry))(json)

            ' With app version 2.1.0, entries 2.2.0, 2.0.5 and 2.1.0 become 2.1.0 then 2.0.5.
            Return allEntries.
                Where(Function(x) New Version(x.Version) <= currentVersion).
                OrderByDescending(Function(x) New Version(x.Version)).
                ToList()
        End Using
    End Function

End Class

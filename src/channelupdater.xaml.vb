' Downloads a user's live TV, series and movie listings from the server into local data files,
' then closes the window and records when the listings were refreshed. Showing the window starts
' the download after rendering, which first deletes old files, then fetches a category file and a
' stream file for each of the three modes in turn. After each mode, StatusText and the progress
' bar are updated. The window stays open with an error message if any fetch or write throws.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Threading
Public Class channelupdater
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Declared as Object, so Username, Password and ChannelFileDate are resolved late-bound at run
    ''' time; the constructor replaces the initial value with the passed profile.
    ''' </summary>
    Dim profile As Object = DirectCast(Application.Current, Application).userprofile
    Private _statusText As String = ""
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            ' Raising only on a real change keeps bound controls from refreshing for repeated
            ' identical text.
            If _statusText <> value Then
                _statusText = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusText"))
            End If
        End Set
    End Property

    Public Sub New(ByVal profile As userdetails)
        InitializeComponent()
        Me.profile = profile
        ' Binding to this window lets the XAML show StatusText as each stage starts.
        DataContext = Me

        pbProgressBar.Value = 0
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        ' Waiting for ContentRendered means the window is visible before work starts; the async
        ' download returns here at its first Await.
        DownloadChannelFiles()
    End Sub

    Private Sub WriteOutFile(ByVal strData As String, ByVal bytNumber As Byte, ByVal strSuffix As String)

        ' When no data came back, no file is written and only a message is shown, so later steps
        ' still run.
        If Not strData = Nothing Then
            'write cat file
            Dim swWriter As New StreamWriter(MainWindow.strDataPath & bytNumber & "-" & strSuffix, False)
            swWriter.WriteLine(strData)
            swWriter.Close()
        Else
            'error message - writing file but no data back from server
            generic.ShowMessageBox("No Channel Data - Potential issue talking to server")
        End If

    End Sub

    Private Async Sub DownloadChannelFiles()

        Me.Cursor = Cursors.Wait

        'delete any existing files
        Dim strPath As String
        Try

            ' A failed delete only shows a message; downloading still goes ahead.
            For i = 1 To 3
                strPath = MainWindow.strDataPath & i & "-cat"
                If File.Exists(strPath) Then File.Delete(strPath)
                strPath = MainWindow.strDataPath & i & "-str"
                If File.Exists(strPath) Then File.Delete(strPath)

            Next
        Catch ex As Exception
            generic.ShowMessageBox("Could not delete Channel Files")
        End Try

        Dim strData As String

        Try
            'get user live tv

            StatusText = "Getting LIVE TV"
            ' Each mode fetches its categories, then its streams, and each response is written
            ' before the next request.
            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_live_categories")

            WriteOutFile(strData, OperatingModes.Channels, "cat")

            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_live_streams")

            WriteOutFile(strData, OperatingModes.Channels, "str")

            ' The bar counts finished modes, so 1 here, then 2 and 3.
            pbProgressBar.Value = 1


            'get user catchup TV series
            StatusText = "Getting VOD Series"
            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_series_categories")
            WriteOutFile(strData, OperatingModes.Series, "cat")

            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_series")
            WriteOutFile(strData, OperatingModes.Series, "str")

            pbProgressBar.Value = 2

            'get user VOD movies
            StatusText = "Getting VOD Movies"
            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_vod_categories")
            WriteOutFile(strData, OperatingModes.Movies, "cat")

            strData = Await generic.GetData(MainWindow.strAlphaURL & "player_api.php?username=" & profile.Username & "&password=" & profile.Password & "&action=get_vod_streams")
            WriteOutFile(strData, OperatingModes.Movies, "str")

            pbProgressBar.Value = 3

            ' The recorded time is the live TV category file's write time, kept as it was when
            ' no file was written.
            Dim catFileInfo As FileInfo = New FileInfo(MainWindow.strDataPath + "1-cat")
            If catFileInfo.Exists Then profile.ChannelFileDate = catFileInfo.LastWriteTime

            Me.Cursor = Cursors.Arrow
            ' The window closes only when every stage succeeded.
            Me.Close()

        Catch ex As Exception
            'unable to get category list - give up, can't update
            Me.Cursor = Cursors.Arrow
            ' Any exception, from a request or a file write, lands here, leaving already written
            ' files in place and ChannelFileDate unchanged.
            generic.ShowMessageBox("Unable to connect to the server, check your internet and try again or seek advice on the support channel")
        End Try

    End Sub
End Class

' Code-behind for a diagnostics window that binds to itself and shows three lists: local data
' files, server connection status and a ping log. Once the window has rendered, it fills the file
' grid and derives a status message from it. It then starts an asynchronous server check and pings
' two hosts, adding timestamped rows to the log. The shared paths and URLs come from the main
' window captured when the form is created, so the main window must already exist.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Wpf.Ui.Controls
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Net.NetworkInformation

Public Class diagnostics
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Read once at construction, so every later path and URL lookup uses this same main window
    ''' instance.
    ''' </summary>
    Dim mw = CType(Application.Current.MainWindow, MainWindow)
    Public Property Filelist As New ObservableCollection(Of ChannelFileEntry)
    Public Property ServerStatusList As New ObservableCollection(Of ServerStatus)
    Public Property PingLogList As New ObservableCollection(Of PingLog)
    Private Property _FileStatus As String
    ''' <summary>
    ''' Only this property raises PropertyChanged, because the three collections are never
    ''' reassigned and report their own changes.
    ''' </summary>
    Public Property FileStatus As String
        Get
            Return _FileStatus
        End Get
        Set(value As String)
            _FileStatus = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileStatus"))
        End Set
    End Property
    Class ChannelFileEntry
        Public Property FileType As String
        Public Property FileSize As String
        Public Property FileDate As String
    End Class
    Public Class ServerStatus
        Public Property ServerName As String
        Public Property sm As String
    End Class
    Public Class PingLog
        Public Property Timestamp As Date
        Public Property LogText As String
    End Class
    Public Sub New()
        InitializeComponent()
        DataContext = Me

        ' The view sorts by Timestamp, so the log shows rows oldest first whatever order they are
        ' added in.
        Dim logView = CollectionViewSource.GetDefaultView(PingLogList)
        logView.SortDescriptions.Clear()
        logView.SortDescriptions.Add(New SortDescription("Timestamp", ListSortDirection.Ascending))
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' The list is cleared first, so pressing refresh replaces all six rows instead of appending
    ''' duplicates.
    ''' </summary>
    Private Sub PopulateFilelistGrid()
        Filelist.Clear()
        Filelist.Add(GetFileInformation(mw.strDataPath & "1-cat", "Live Categories"))
        Filelist.Add(GetFileInformation(mw.strDataPath & "1-str", "Live Channels"))
        Filelist.Add(GetFileInformation(mw.strDataPath & "2-cat", "VOD Series Categories"))
        Filelist.Add(GetFileInformation(mw.strDataPath & "2-str", "VOD Series Shows"))
        Filelist.Add(GetFileInformation(mw.strDataPath & "3-cat", "VOD Movie Categories"))
        Filelist.Add(GetFileInformation(mw.strDataPath & "3-str", "VOD Movie Movies"))
        FileStatus = GetStatusText()
    End Sub

    Private Function GetFileInformation(strFilename As String, strDescription As String) As ChannelFileEntry
        Dim strFileSize As String
        Dim strFileDate As String
        Dim x As New ChannelFileEntry
        ' A missing file gets an empty date and a size text that GetStatusText looks for.
        If IO.File.Exists(strFilename) Then
            strFileDate = IO.File.GetLastWriteTime(strFilename).ToString
            strFileSize = FileLen(strFilename).ToString
        Else
            strFileDate = ""
            strFileSize = "!FILE MISSING!"
        End If
        x.FileType = strDescription
        x.FileSize = strFileSize
        x.FileDate = strFileDate
        Return x
    End Function

    Private Function GetStatusText() As String
        Dim intFileSize As Integer

        ' A failed parse sets intFileSize to 0, so a missing-file row fails the check through both
        ' conditions. A 5-byte file also fails. The first bad row ends the loop.
        For Each F In Filelist
            Integer.TryParse(F.FileSize, intFileSize)
            If F.FileSize.Contains("MISSING") Or intFileSize < 10 Then
                Return "There's a problem with one or more Channel files." & Environment.NewLine & "Refresh the Channel List!"
            End If
        Next
        Return "Your Channel files look normal."
    End Function

    ''' <summary>
    ''' The server check returns to this method at its first Await, so the machine-name row and the
    ''' blocking pings run before the web check finishes.
    ''' </summary>
    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        PopulateFilelistGrid()
        GetServerStatus()
        PingLogList.Add(New PingLog With {.LogText = "Machine Name: " & Environment.MachineName, .Timestamp = Now})
        PingServers()
    End Sub

    Private Function ConvertBooleanStatus(blnStatus As Boolean) As String
        If blnStatus Then Return "Yes"
        Return "No"
    End Function

    Async Sub GetServerStatus()
        Dim strResponse As String
        Dim u As userdetails = CType(Application.Current, Stingray.Application).userprofile
        ServerStatusList.Clear()
        ' This is called before AlphaConnected is read, so the Alpha row reflects whatever state
        ' it leaves.
        u.GetSubInfo()
        ServerStatusList.Add(New ServerStatus With {.ServerName = "Alpha", .sm = ConvertBooleanStatus(u.AlphaConnected)})
        strResponse = Await generic.GetData(mw.strGalvitecURL & "stingray/php/webcheck.php?key=YOUR_WEBCHECK_KEY")
        ' No reply, or one that is not a boolean, counts as not connected.
        Dim blnWebUp As Boolean
        ' blnWebUp starts as False, and a failed cast leaves it unchanged.
        Try
            blnWebUp = CBool(strResponse)
        Catch ex As InvalidCastException
        End Try
        ServerStatusList.Add(New ServerStatus With {.ServerName = "Galvitec Player", .sm = ConvertBooleanStatus(blnWebUp)})
    End Sub

    Public Function returnPingTime(strHostname As String) As String
        ' Send blocks the UI thread until the reply or timeout arrives. RoundtripTime is 0 when
        ' the ping does not succeed, and a host that cannot be reached at all also gives 0.
        Using x As New Ping
            Try
                Return x.Send(strHostname).RoundtripTime & " MS"
            Catch ex As PingException
                Return "0 MS"
            End Try
        End Using
    End Function

    Private Sub PingServers()
        PingLogList.Add(New PingLog With {.Timestamp = Now, .LogText = "Galvitec Player Server: " & returnPingTime("www.streamserver.example")})

        Dim strAlpha As String = mw.strAlphaURL
        strAlpha = strAlpha.Replace("https://", "")
        strAlpha = strAlpha.Replace("/", "")
        Dim intPos As Short = strAlpha.IndexOf(":")
        If intPos > 0 Then strAlpha = strAlpha.Remove(intPos)
        PingLogList.Add(New PingLog With {.Timestamp = Now, .LogText = "Alpha Server: " & returnPingTime(strAlpha)})
        ' New rows carry the latest timestamp, so the last added item is also the last row in the
        ' sorted view.
        dgPingLog.ScrollIntoView(PingLogList.Last)
    End Sub

    ''' <summary>
    ''' Re-pings only and appends to the log. The file and server lists are not refreshed.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        PingServers()
    End Sub


End Class

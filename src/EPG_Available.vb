Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json.Serialization
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Wpf.Ui.Controls
Imports Wpf.Ui.Markup

''' <summary>
''' Describes one guide source: the JSON-mapped fields come from the source list, while subscribed,
''' filedate, state, needsdownloading and CanBeUsed are runtime status that bound views follow
''' through PropertyChanged.
''' </summary>
Public Class epg_available
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with the name passed in, so each setter must pass its own property name
    ''' exactly or bindings on that property will not refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    <JsonProperty("identifier")>
    Public Property identifier As String

    <JsonProperty("description")>
    Public Property description As String

    <JsonProperty("auto_subscribe")>
    Public Property auto_subscribe As Boolean

    <JsonProperty("source_filename")>
    Public Property source_filename As String

    <JsonProperty("target_filename")>
    Public Property target_filename As String

    Private _subscribed As Boolean

    Public Property subscribed As Boolean
        Get
            Return _subscribed
        End Get
        Set(value As Boolean)
            ' Each setter below writes and notifies only when the value differs, so assigning the
            ' same value again raises no event.
            If _subscribed <> value Then
                _subscribed = value
                OnPropertyChanged("subscribed")
            End If
        End Set
    End Property

    Private Property _filedate As String

    Public Property filedate As String
        Get
            Return _filedate
        End Get
        Set(value As String)
            If _filedate <> value Then
                _filedate = value
                OnPropertyChanged("filedate")
            End If
        End Set
    End Property

    Private Property _state As String

    Public Property state As String
        Get
            Return _state
        End Get
        Set(value As String)
            If _state <> value Then
                _state = value
                OnPropertyChanged("state")
            End If
        End Set
    End Property

    Private Property _needsdownloading As Boolean

    Public Property needsdownloading As Boolean
        Get
            Return _needsdownloading
        End Get
        Set(value As Boolean)
            If _needsdownloading <> value Then
                _needsdownloading = value
                OnPropertyChanged("needsdownloading")
            End If
        End Set
    End Property

    Private Property _CanBeUsed As Boolean

    Public Property CanBeUsed As Boolean
        Get
            Return _CanBeUsed
        End Get
        Set(value As Boolean)
            If _CanBeUsed <> value Then
                _CanBeUsed = value
                OnPropertyChanged("CanBeUsed")
            End If
        End Set
    End Property

End Class

''' <summary>
''' Holds the shared list of guide sources and its log; CheckAndDownloadEPG checks each subscribed
''' file's age and starts downloads, which then update the same entries in place.
''' </summary>
Public Class epg_available_store

    Public Shared ReadOnly Property Instance As New epg_available_store()

    Public Property EPGAvailableList As ObservableCollection(Of epg_available)

    Public Property EPGLog As ObservableCollection(Of logentry)

    ''' <summary>
    ''' The constructor is private, so Instance is the only store and every caller shares its two
    ''' collections.
    ''' </summary>
    Private Sub New()
        ' Private constructor for singleton pattern
        EPGAvailableList = New ObservableCollection(Of epg_available)
        EPGLog = New ObservableCollection(Of logentry)
    End Sub

    Public Sub AddLog(strText As String)
        ' Stamped with local time at the moment of logging.
        EPGLog.Add(New logentry With {.Timestamp = Date.Now, .Message = strText})
    End Sub

    ''' <summary>
    ''' Looks for the file under MainWindow.strDataPath; a missing file gives an empty date and
    ''' needs downloading, otherwise the date is its last write time as text.
    ''' </summary>
    Public Function CheckEPGFile(strFile As String) As ReturnFileData
        Dim rRet As New ReturnFileData
        Dim lastWrite As String = Nothing
        If File.Exists(MainWindow.strDataPath & strFile) Then
            Dim fileInfo As New IO.FileInfo(MainWindow.strDataPath & strFile)
            lastWrite = fileInfo.LastWriteTime
            rRet.Filedate = lastWrite
        Else
            rRet.Filedate = ""
            rRet.NeedsDownloading = True
            Return rRet
        End If

        ' A string compared with Nothing in VB also matches an empty string, so an empty date is
        ' treated like a missing file.
        If lastWrite = Nothing Then
            rRet.Filedate = ""
            rRet.NeedsDownloading = True
            Return rRet
        Else
            ' Get the file's last write time
            Dim lastWriteTime As Date = CDate(lastWrite)

            ' Get the current system time
            Dim currentTime As DateTime = Now

            ' Calculate the difference
            Dim timeDifference As Int16 = DateDiff(DateInterval.Day, lastWriteTime, currentTime)

            ' Age is the DateDiff day count from last write to now; a file written three days ago
            ' gives 3 and is fetched again, while one written yesterday gives 1 and is kept.
            If timeDifference >= 2 Then
                rRet.NeedsDownloading = True
                Return rRet
            Else
                rRet.NeedsDownloading = False
                Return rRet
            End If
        End If
    End Function

    Public Class ReturnFileData
        Public Property NeedsDownloading As Boolean
        Public Property Filedate As String
    End Class

    ''' <summary>
    ''' Builds where to fetch an entry from and what name to save it under; only the URL depends on
    ''' the identifier, and the save name is always target_filename.
    ''' </summary>
    Public Function DetermineEPGToDownload(entry As epg_available) As DownloadRequest
        Dim userprofile As userdetails = CType(Application.Current, Application).userprofile
        Dim DR As New DownloadRequest
        ' The "int_alpha" source is fetched from xmltv.php under MainWindow.strAlphaURL, with the
        ' name and password from the application's userprofile in the query string, so a profile
        ' must be loaded before this runs.
        If entry.identifier = "int_alpha" Then
            DR.URLToHit = (MainWindow.strAlphaURL & "xmltv.php?username=" & userprofile.Username & "&password=" & userprofile.Password)
        Else
            ' Any other identifier is fetched from a fixed remote base address using its
            ' source_filename.
            DR.URLToHit = "https://epgshare01.online/epgshare01/" & entry.source_filename
        End If
        DR.SaveFilename = entry.target_filename
        Return DR
    End Function

    Public Class DownloadRequest
        Public Property URLToHit As String
        Public Property SaveFilename As String
    End Class
    ''' <summary>
    ''' The work runs through Task.Run, off the calling thread; the first pass sets status on
    ''' subscribed entries only, and the second starts a download for each entry flagged as needing
    ''' one.
    ''' </summary>
    Public Async Function CheckAndDownloadEPG() As Task

        Await Task.Run(Async Function()
                           Dim needToDownload As Boolean = False
                           For Each epg As epg_available In epg_available_store.Instance.EPGAvailableList
                               If epg.subscribed = True Then
                                   Dim FileData As ReturnFileData = CheckEPGFile(epg.target_filename)
                                   epg.filedate = FileData.Filedate
                                   epg.needsdownloading = FileData.NeedsDownloading
                                   ' A stale or missing file marks the entry unusable until its
                                   ' download finishes.
                                   If FileData.NeedsDownloading = True Then
                                       epg.state = "Needs Downloading"
                                       needToDownload = True
                                       epg.CanBeUsed = False
                                   Else
                                       epg.state = "Available"
                                       epg.CanBeUsed = True
                                   End If
                                   AddLog(epg.description & " - " & epg.state)
                               End If
                           Next
                           ' The second pass selects entries by needsdownloading alone, not by
                           ' subscribed.
                           If needToDownload = True Then
                               For Each epg As epg_available In epg_available_store.Instance.EPGAvailableList
                                   If epg.needsdownloading = True Then
                                       ' CallDownload is an Async Sub and is not awaited, so
                                       ' downloads run at the same time and the returned task can
                                       ' complete before they finish.
                                       CallDownload(epg)
                                   End If
                               Next
                           End If
                       End Function)

    End Function

    ''' <summary>
    ''' Any exception from building the request or from the download is caught here, leaving the
    ''' entry marked "Failed Download" and unusable; in that case the log shows only that the
    ''' download started.
    ''' </summary>
    Public Async Sub CallDownload(entry As epg_available)
        Try
            Dim downloadinfo As DownloadRequest = DetermineEPGToDownload(entry)

            AddLog("Downloading " & entry.description)
            entry.state = "Downloading"
            Await DownloadFileAsync(downloadinfo.URLToHit, MainWindow.strDataPath & downloadinfo.SaveFilename)
            AddLog("Finished Downloading " & entry.description)
            entry.state = "Available"
            entry.CanBeUsed = True
            ' Now is stored as text, because filedate is a String.
            entry.filedate = Now
        Catch ex As Exception
            entry.state = "Failed Download"
            entry.CanBeUsed = False
        End Try


    End Sub

    ''' <summary>
    ''' The guide is fetched like any other file, through generic.DownloadFileAsync.
    ''' </summary>
    Public Function DownloadFileAsync(url As String, destination As String) As Task
        Return generic.DownloadFileAsync(url, destination)
    End Function

End Class

''' <summary>
''' One row linking a channel name in the live list (alpha_channel_name) to a channel id in an
''' external guide, with identifier naming that guide's source.
''' </summary>
Public Class epg_mapping

    <JsonProperty("identifier")> Public Property identifier As String

    <JsonProperty("external_channel_name")> Public Property external_channel_name As String

    <JsonProperty("alpha_channel_name")> Public Property alpha_channel_name As String

End Class

''' <summary>
''' Shared store of mappings; InjectMappings applies them to the main window's channels.
''' </summary>
Public Class epg_mapping_store

    Public Shared ReadOnly Property Instance As New epg_mapping_store()

    Public Property EPGMappingList As New ObservableCollection(Of epg_mapping)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gives each live channel named by a mapping the external EPG id and source of that mapping,
    ''' so the guide and now/next read the external file for it.
    ''' </summary>
    Public Sub InjectMappings()
        ' Needs the application's main window to be a MainWindow with its Channels already filled;
        ' channels added after this call get no mapping.
        Dim mw As MainWindow = CType(Application.Current.MainWindow, MainWindow)
        For Each map In EPGMappingList
            ' Every channel with that name is updated, and if several mappings name the same
            ' channel, the last one in the list wins.
            For Each chan In mw.Channels.Where(Function(c) c.ChannelName = map.alpha_channel_name)
                chan.EpgId = map.external_channel_name
                chan.EpgType = map.identifier
            Next
        Next
    End Sub

End Class

Public Class epg_subscribed
    <JsonProperty("identifier")> Public Property identifier As String
End Class

''' <summary>
''' Shared store of subscribed identifiers, reached only through Instance like the other stores.
''' </summary>
Public Class epg_subscribed_store

    Public Shared ReadOnly Property Instance As New epg_subscribed_store()

    Public Property SubscribedList As New ObservableCollection(Of epg_subscribed)

    Private Sub New()
    End Sub

End Class

''' <summary>
''' One entry in EPGLog, as written by AddLog.
''' </summary>
Public Class logentry
    Public Property Timestamp As Date
    Public Property Message As String
End Class

' Backs a WPF window for managing recordings: one tab lists scheduled recordings and the recorded
' video files in the profile's recording folder, and the other is an editor for adding or changing
' a schedule entry. The constructor picks the starting mode from ActionMode, and the window is its
' own DataContext, so StartTime, StopTime and the Concat fields drive the editor controls. Files
' are listed in two passes: LoadFiles fills Files at once, then LoadDurationsAsync reads each
' duration off the UI thread and pushes it back through FileEntry's change notification. EditMode
' decides what btnSave does, and CleanupAdd clears it when the editor closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WPF
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert
Imports System.ComponentModel
Imports System.IO

Imports MediaInfo.DotNetWrapper
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlTypes
Imports System.Windows.Media.Animation
Imports System.Web
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Partial Public Class recman
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Classes"

    ''' <summary>
    ''' Row model for the recorded-files grid. Only Duration raises PropertyChanged, because it is
    ''' the one value filled in later by LoadDurationsAsync. The other values are set once, when
    ''' LoadFiles creates the row.
    ''' </summary>
    Class FileEntry : Implements INotifyPropertyChanged

        Public Property Name As String
        Public Property FullPath As String

        Public Property Size As Long

        Public Property Created As Date

        Private _Duration As String
        Public Property Duration As String
            Get
                Return _Duration
            End Get
            Set(value As String)
                _Duration = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Duration"))
            End Set
        End Property

        ''' <summary>
        ''' Size in binary megabytes with two decimals, for example 1,536,000 bytes / 1,048,576 =
        ''' 1.4648…, shown as "1.46". A zero or negative size gives "0".
        ''' </summary>
        Public ReadOnly Property SizeMB As String
            Get
                If Size <= 0 Then Return "0"
                Dim MB As Double = Size / (1024 ^ 2)
                Return String.Format("{0:0.00}", MB)
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

#End Region

#Region "Declarations etc"
    ''' <summary>
    ''' Declared without a type, so calls such as mw.StopRecording and mw.PlayRecording are
    ''' late-bound on the main window.
    ''' </summary>
    Private mw = CType(Application.Current.MainWindow, MainWindow)
    ''' <summary>
    ''' Hash of the schedule entry being edited. EditEntry sets it, btnSave copies it onto the
    ''' rebuilt entry so the old one can be found and replaced, and it is cleared after use.
    ''' </summary>
    Private strTempHash As String
    Property profile As userdetails
    Property CurrRec As recordingnow
    Property lstSchedule As recordingschedulestore
    Public Property Files As New ObservableCollection(Of FileEntry)
    Public Property ActionMode As String
    Public Property ManualRequest As addmanualrequest
    Public Property EditMode As String
    ''' <summary>
    ''' The original entry as it was when editing began, kept so btnSave can put it back if the
    ''' edited version fails validation.
    ''' </summary>
    Public Property TempSchedule As recordscheduleitem

    ''' <summary>
    ''' Display labels for the post-recording choice. They are turned into and out of stored codes
    ''' with generic.ConvertPostRecord.
    ''' </summary>
    Private vPostRecordingActions As New List(Of String) From {"Nothing", "Alert", "Shutdown Computer", "Put Computer to Sleep"}
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property PostRecordingActions As List(Of String)
        Get
            Return vPostRecordingActions
        End Get
        Set(value As List(Of String))
            vPostRecordingActions = value
        End Set
    End Property

    Private _SelectedPostRecord As String
    Public Property SelectedPostRecord As String
        Get
            Return _SelectedPostRecord
        End Get
        Set(value As String)
            If _SelectedPostRecord <> value Then
                _SelectedPostRecord = value
                OnPropertyChanged("SelectedPostRecord")
            End If
        End Set
    End Property

    Private _StartTime As String
    ''' <summary>
    ''' Editor start time as "HH:mm". A value that fails IsStrictTime is dropped, but
    ''' PropertyChanged is still raised so a bound control re-reads and shows the stored value
    ''' again. A valid value also rebuilds ConcatStart and ConcatStop.
    ''' </summary>
    Public Property StartTime As String
        Get
            Return _StartTime
        End Get
        Set(value As String)
            If IsStrictTime(value) Then
                _StartTime = value
                OnPropertyChanged("StartTime")
                UpdateConcatFields()
            Else
                OnPropertyChanged("StartTime")
            End If
        End Set
    End Property

    Private _StopTime As String
    ''' <summary>
    ''' Same rules as StartTime: only a valid "H:mm" value is kept, and an invalid one just raises
    ''' PropertyChanged so the control shows the last good value.
    ''' </summary>
    Public Property StopTime As String
        Get
            Return _StopTime
        End Get
        Set(value As String)
            If IsStrictTime(value) Then
                _StopTime = value
                OnPropertyChanged("StopTime")
                UpdateConcatFields()
            Else
                OnPropertyChanged("StopTime")
            End If
        End Set
    End Property

    Private _ConcatStart As String
    ''' <summary>
    ''' Date and time of the start as one string ("short date HH:mm"), built only by
    ''' UpdateConcatFields and parsed by btnSave.
    ''' </summary>
    Public Property ConcatStart As String
        Get
            Return _ConcatStart
        End Get
        Set(value As String)
            If _ConcatStart <> value Then
                _ConcatStart = value
                OnPropertyChanged("ConcatStart")
            End If
        End Set
    End Property

    Private _ConcatStop As String
    Public Property ConcatStop As String
        Get
            Return _ConcatStop
        End Get
        Set(value As String)
            If _ConcatStop <> value Then
                _ConcatStop = value
                OnPropertyChanged("ConcatStop")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The dates are set before the times on purpose. Setting StartTime and StopTime calls
    ''' UpdateConcatFields, which needs a selected date to fill ConcatStart and ConcatStop.
    ''' ActionMode "LOAD" opens with the editor disabled, "ADDM" opens the manual-add editor, and
    ''' "EDIT" loads _entry into the editor. Any other value leaves both tabs as the designer set
    ''' them.
    ''' </summary>
    Public Sub New(_currentlyRecording As recordingnow, _lstSchedule As recordingschedulestore, _userprofile As userdetails, _actionmode As String, _manualrequest As addmanualrequest, _entry As recordscheduleitem)
        ' This call is required by the designer.
        InitializeComponent()

        CurrRec = _currentlyRecording
        lstSchedule = _lstSchedule
        profile = _userprofile

        ActionMode = _actionmode
        Me.DataContext = Me

        ' Free space is only refreshed when a folder is set. LoadFiles later checks
        ' RecordFolderFreeDriveSpace before listing anything.
        If profile.RecordingFolder IsNot Nothing AndAlso profile.RecordingFolder <> "" Then
            profile.GetFreeSpace()
        End If

        dpStartRecording.DisplayDateStart = Date.Today
        dpStopRecording.DisplayDateStart = Date.Today

        dpStartRecording.SelectedDate = Date.Today
        dpStopRecording.SelectedDate = Date.Today
        ' Both times start at the current time rounded to 5 minutes, so a new entry begins with
        ' start equal to stop.
        Dim _time = RoundTo5Minutes(Date.Now.TimeOfDay)
        StartTime = _time.ToString("hh\:mm")
        StopTime = _time.ToString("hh\:mm")

        If _manualrequest IsNot Nothing Then
            ManualRequest = _manualrequest
        End If

        Select Case ActionMode
            Case "LOAD"
                tabEditor.IsEnabled = False
            Case "ADDM"
                AddManual()
            Case "EDIT"
                EditEntry(_entry)
        End Select

    End Sub


#End Region

#Region "Date/Time handling"


    ''' <summary>
    ''' The date part is the current culture's short date, whatever its length. btnSave parses the
    ''' "date HH:mm" result back with CDate in the same culture.
    ''' </summary>
    Private Sub UpdateConcatFields()
        ' A side without a selected date keeps its previous combined value.
        If dpStartRecording.SelectedDate.HasValue Then
            ConcatStart = dpStartRecording.SelectedDate.Value.ToShortDateString() & " " & StartTime
        End If

        If dpStopRecording.SelectedDate.HasValue Then
            ConcatStop = dpStopRecording.SelectedDate.Value.ToShortDateString() & " " & StopTime
        End If
    End Sub
    ''' <summary>
    ''' Rounds to the nearest 5 minutes. CInt rounds halves to even: 14:37 is 877 min, 877/5 = 175.4
    ''' gives 175, so 14:35; 14:38 gives 175.6, so 176 and 14:40; 14:32:30 gives exactly 174.5,
    ''' which rounds to 174, so 14:30.
    ''' </summary>
    Private Function RoundTo5Minutes(ts As TimeSpan) As TimeSpan
        Return TimeSpan.FromMinutes(CInt(ts.TotalMinutes / 5) * 5)
    End Function


#End Region

#Region "Scheduled recordings grid"
    ''' <summary>
    ''' A right-click clears the whole selection, which also switches the delete and edit buttons
    ''' off through SelectionChanged.
    ''' </summary>
    Private Sub dgScheduledRecordings_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgScheduledRecordings.MouseRightButtonUp
        dgScheduledRecordings.UnselectAll()
    End Sub
#End Region

#Region "Recorded files grid"
    ''' <summary>
    ''' Rebuilds the list from scratch. It runs only when the profile has a free-space value and a
    ''' non-empty folder. The refresh button stays disabled until LoadDurationsAsync has finished,
    ''' which also stops HyperlinkButton_Click from starting a second load meanwhile.
    ''' </summary>
    Private Sub LoadFiles(folderPath As String)
        Files.Clear()

        If profile.RecordFolderFreeDriveSpace IsNot Nothing And profile.RecordingFolder <> "" Then
            btnRefreshDirectory.IsEnabled = False

            ' Lists .mp4, .ts and .mkv files from the top folder only, merged and sorted by full
            ' path, so files of all three kinds are interleaved by name.
            Dim allfiles As IEnumerable(Of String) = Directory.GetFiles(folderPath, "*.mp4").
                Concat(Directory.GetFiles(folderPath, "*.ts")).
                Concat(Directory.GetFiles(folderPath, "*.mkv")).
                OrderBy(Function(f) f)

            For Each file In allfiles
                Dim info As New FileInfo(file)
                ' Duration starts empty. It is filled in later, one file at a time.
                Files.Add(New FileEntry With {.Name = info.Name, .FullPath = info.FullName, .Size = info.Length, .Created = info.CreationTime, .Duration = ""})

            Next
            LoadDurationsAsync()
        End If

    End Sub

    Private Async Sub LoadDurationsAsync()
        ' A copy is walked, so LoadFiles may clear the list while durations are still loading.
        For Each file In Files.ToList()
            Dim filePath = file.FullPath
            ' Each file is read on a pool thread, one after another, and the result is set on the
            ' UI thread, where FileEntry.Duration raises PropertyChanged so the grid cell updates.
            Dim durationText As String = Await Task.Run(Function() GetDuration(filePath))
            Await Dispatcher.InvokeAsync(Sub() file.Duration = durationText)
        Next
        btnRefreshDirectory.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Reads the file's length in milliseconds through the MediaInfo wrapper and formats it as
    ''' hours:minutes:seconds, for example 5,025,000 ms becomes "01:23:45". A zero length or any
    ''' exception while reading gives "", so an unreadable file just shows a blank duration.
    ''' </summary>
    Private Function GetDuration(path As String) As String
        Try
            Dim wrapper As New MediaInfo.DotNetWrapper.MediaInfoWrapper(path)
            Dim dur As Integer = wrapper.Duration

            If dur > 0 Then
                Return TimeSpan.FromMilliseconds(dur).ToString("hh\:mm\:ss")
            End If
        Catch 'Ignored
        End Try
        Return ""
    End Function
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        LoadFiles(profile.RecordingFolder)
    End Sub

    Private Sub btnCloseRecMan_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseRecMan.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Files are loaded after the window is first drawn, so the window appears before the folder is
    ''' read. The recording section is opened only while the main window's recording timer is
    ''' running.
    ''' </summary>
    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        LoadFiles(profile.RecordingFolder)

        If mw.recordingTimer.isEnabled = True Then
            expRecordingExpander.IsEnabled = True
            expRecordingExpander.IsExpanded = True
        End If


    End Sub


#End Region

#Region "Scheduled recordings grid"
    ''' <summary>
    ''' Delete works on any number of selected rows and shows the count, for example "Delete
    ''' Selected (3)". Edit is enabled only when exactly one row is selected.
    ''' </summary>
    Private Sub dgScheduledRecordings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgScheduledRecordings.SelectionChanged
        Dim selectedCount = dgScheduledRecordings.SelectedItems.Count
        If selectedCount > 0 Then
            btnDeleteSchedule.Content = "Delete Selected (" & selectedCount & ")"
            btnDeleteSchedule.IsEnabled = True
        Else
            btnDeleteSchedule.Content = "Delete Selected"
            btnDeleteSchedule.IsEnabled = False
            btnEditSchedule.IsEnabled = False
        End If

        If selectedCount = 1 Then
            btnEditSchedule.IsEnabled = True
        Else
            btnEditSchedule.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the settings dialog and reloads the file list only if the recording folder changed and
    ''' no listing is still loading durations.
    ''' </summary>
    Private Sub HyperlinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim folder As String = profile.RecordingFolder
        generic.ShowSettings(Me)
        If profile.RecordingFolder <> folder And btnRefreshDirectory.IsEnabled = True Then
            LoadFiles(profile.RecordingFolder)
        End If
    End Sub

    ''' <summary>
    ''' Stops the current recording with its own post-recording action and channel, then reloads so
    ''' the new file shows up.
    ''' </summary>
    Private Sub btnStopRecording_Click(sender As Object, e As RoutedEventArgs) Handles btnStopRecording.Click
        mw.StopRecording("RECMAN", CurrRec.PostRecordActionCode, CurrRec.ChannelName)
        LoadFiles(profile.RecordingFolder)
    End Sub
    Private Sub btnAddManual_Click(sender As Object, e As RoutedEventArgs) Handles btnAddManual.Click
        AddManual()
    End Sub

    ''' <summary>
    ''' Each selected row is matched to the shared schedule store by ScheduleHash, removed there and
    ''' reported to the web service by hash. The loop runs from the last selected item down, so
    ''' removing entries does not shift the positions of items not yet visited. Rows whose hash is
    ''' no longer in the store are skipped and not counted. The store is re-sorted once at the end.
    ''' </summary>
    Private Sub btnDeleteSchedule_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteSchedule.Click
        Dim _selectedItems As IList = dgScheduledRecordings.SelectedItems
        Dim deletecount As Integer = 0
        For index = _selectedItems.Count - 1 To 0 Step -1
            Dim _itemtodelete As recordscheduleitem = recordingschedulestore.Instance.RecordingScheduleList.FirstOrDefault(Function(c) c.ScheduleHash = _selectedItems(index).ScheduleHash)
            Dim indextodelete As Integer = recordingschedulestore.Instance.RecordingScheduleList.IndexOf(_itemtodelete)
            If _itemtodelete IsNot Nothing Then
                Dim recordHash As String = _selectedItems(index).ScheduleHash
                recordingschedulestore.Instance.RecordingScheduleList.RemoveAt(indextodelete)
                generic.MakeWebCall("https://www.media-service.example/" & "stingray/php/delschedule.php?id=" & recordHash)
                deletecount += 1
            End If
        Next
        recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)
        generic.ShowMessageBox("Removed " & deletecount.ToString & " Recording Schedule entries.")
    End Sub
#End Region

#Region "Recorded files grid"
    Private Sub DataGrid_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        dgFilelist.UnselectAll()
    End Sub

    ''' <summary>
    ''' Several rows can be deleted at once, but only a single selected row can be played.
    ''' </summary>
    Private Sub dgFilelist_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgFilelist.SelectionChanged
        Dim selectedCount = dgFilelist.SelectedItems.Count
        If selectedCount > 0 Then
            If selectedCount > 1 Then
                btnDeleteRecording.IsEnabled = True
                btnPlaySelected.IsEnabled = False
            Else
                btnDeleteRecording.IsEnabled = True
                btnPlaySelected.IsEnabled = True
            End If
        Else
            btnDeleteRecording.IsEnabled = False
            btnPlaySelected.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Plays the first selected file in the main window and then sets DialogResult, which closes
    ''' this window when it was opened as a dialog. DialogResult is set even when nothing is
    ''' selected.
    ''' </summary>
    Private Sub PlaySelectedFile()
        Dim selectedItems As IList = dgFilelist.SelectedItems
        If selectedItems.Count > 0 Then
            Dim selectedPath As String = selectedItems(0).FullPath
            Dim selectedName As String = selectedItems(0).Name
            mw.PlayRecording(selectedPath, selectedName)
            profile.GetActiveConnections(False)
        End If
        Me.DialogResult = True
    End Sub


    Private Sub btnPlaySelected_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaySelected.Click
        PlaySelectedFile()
    End Sub

    Private Sub dgFilelist_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgFilelist.MouseDoubleClick
        If e.ChangedButton = MouseButton.Left Then
            PlaySelectedFile()
        End If
    End Sub

    ''' <summary>
    ''' Each failed delete shows its own message and the loop carries on with the rest. The list is
    ''' rebuilt afterwards, so files that could not be deleted stay listed.
    ''' </summary>
    Private Sub btnDeleteRecording_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteRecording.Click
        For Each item In dgFilelist.SelectedItems
            Try
                File.Delete(item.FullPath)
            Catch ex As Exception
                generic.ShowMessageBox("Error deleting: " & item.FullPath & Environment.NewLine & Environment.NewLine & "Check it is not in use in another program.")
            End Try
        Next
        LoadFiles(profile.RecordingFolder)
    End Sub
#End Region

#Region "Date/Time Functions"

    ''' <summary>
    ''' Every 5-minute time of the day, 24 × 12 = 288 entries from "00:00" to "23:55", matching the
    ''' RoundTo5Minutes step.
    ''' </summary>
    Public ReadOnly Property TimeOptions As List(Of String)
        Get
            Return Enumerable.Range(0, 24).SelectMany(Function(h) Enumerable.Range(0, 12).[Select](Function(m) $"{h:00}:{m * 5:00}")).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Each date and time control rebuilds the combined strings on change. LostFocus also covers
    ''' typed times that raise no selection change.
    ''' </summary>
    Private Sub dpStartRecording_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dpStartRecording.SelectedDateChanged
        UpdateConcatFields()
    End Sub

    Private Sub StartRecordingTime_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles StartRecordingTime.SelectionChanged
        UpdateConcatFields()
    End Sub

    Private Sub StartRecordingTime_LostFocus(sender As Object, e As RoutedEventArgs) Handles StartRecordingTime.LostFocus
        UpdateConcatFields()
    End Sub

    Private Sub dpStopRecording_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dpStopRecording.SelectedDateChanged
        UpdateConcatFields()
    End Sub

    Private Sub StopRecordingTime_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles StopRecordingTime.SelectionChanged
        UpdateConcatFields()
    End Sub

    Private Sub StopRecordingTime_LostFocus(sender As Object, e As RoutedEventArgs) Handles StopRecordingTime.LostFocus
        UpdateConcatFields()
    End Sub

    ''' <summary>
    ''' Accepts "hour:minute" with hour 0–23 and minute 0–59. Padding is not required, so "9:5"
    ''' passes, while "24:00", "09:60", "0930" and "9:30:00" fail. The parts are parsed with
    ''' Integer.TryParse, so surrounding spaces such as " 9:30" are also accepted.
    ''' </summary>
    Private Function IsStrictTime(value As String) As Boolean
        Dim parts = value.Split(":"c, StringSplitOptions.None)
        If parts.Length <> 2 Then Return False

        Dim hour As Integer
        Dim minute As Integer

        If Not Integer.TryParse(parts(0), hour) Then Return False
        If Not Integer.TryParse(parts(1), minute) Then Return False

        If hour < 0 OrElse hour > 23 Then Return False
        If minute < 0 OrElse minute > 59 Then Return False

        Return True
    End Function

#End Region

#Region "Data Entry and Controls"


    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        ' The date-only comparison is Nothing when either date is missing, and Nothing = True
        ' counts as false, so then only the full date-and-time comparison can reject the stop
        ' time.
        Dim dateproblem As Boolean? = dpStopRecording.SelectedDate < dpStartRecording.SelectedDate
        If CDate(ConcatStop) < CDate(ConcatStart) Then dateproblem = True
        If dateproblem = True Then
            generic.ShowMessageBox("Invalid Stop Date/Time.")
            Exit Sub
        End If

        ' The start must be strictly after the current time, so a start equal to now is rejected
        ' too.
        If CDate(ConcatStart) <= Date.Now Then
            generic.ShowMessageBox("Start Time cannot be now or in the past.")
            Exit Sub
        End If

        ' EditMode is "" after CleanupAdd, so a save with the editor closed passes the checks
        ' above and then does nothing.
        Select Case EditMode
            Case "ADD"
                If dgEditChannels.SelectedItems.Count = 0 Then
                    generic.ShowMessageBox("Select a Channel to record.")
                    Exit Sub
                End If
                ' The validator may adjust the times, so its NewStartDateTime and NewStopDateTime
                ' replace the ones entered before the entry is stored. "M" marks the entry as
                ' manually added. A failed validation leaves the editor open.
                Dim _tmpEntry As recordscheduleitem = generic.CreateScheduleToValidate(profile.Username, ConcatStart, ConcatStop, dgEditChannels.SelectedItem.ChannelName, generic.ConvertPostRecord(SelectedPostRecord, "ToNumber"), tbProgrammeName.Text, dgEditChannels.SelectedItem.StreamID)
                Dim _valResult As schedulevalidatorresult = generic.IsScheduleValid(_tmpEntry)
                If _valResult.Result = True Then
                    _tmpEntry.DateTimeStart = _valResult.NewStartDateTime
                    _tmpEntry.DateTimeStop = _valResult.NewStopDateTime
                    _tmpEntry.RecordType = "M"
                    generic.AddToSchedule(_tmpEntry)
                    CleanupAdd()
                End If
            Case "EDIT"
                ' The hash saved by EditEntry ties the new entry to the one being replaced. It is
                ' cleared right away so it cannot be used twice, and restored if validation fails.
                Dim _tmpEntry As recordscheduleitem = generic.CreateScheduleToValidate(profile.Username, ConcatStart, ConcatStop, dgEditChannels.SelectedItem.ChannelName, generic.ConvertPostRecord(SelectedPostRecord, "ToNumber"), tbProgrammeName.Text, dgEditChannels.SelectedItem.StreamID)
                _tmpEntry.ScheduleHash = strTempHash
                strTempHash = ""
                ' The old entry is taken out of the store before validation, so the edited version
                ' is not checked against the entry it replaces.
                Dim removeindex As Integer = generic.GetScheduleIndex(_tmpEntry.ScheduleHash)
                recordingschedulestore.Instance.RecordingScheduleList.RemoveAt(removeindex)

                If generic.IsScheduleValid(_tmpEntry).Result = True Then
                    ' A time with only one colon is given seconds, for example "… 14:35" becomes
                    ' "… 14:35:00", before the epoch values are worked out from it.
                    If _tmpEntry.DateTimeStart.Count(Function(c As Char) c = ":"c) = 1 Then
                        _tmpEntry.DateTimeStart = _tmpEntry.DateTimeStart & ":00"
                    End If
                    If _tmpEntry.DateTimeStop.Count(Function(c As Char) c = ":"c) = 1 Then
                        _tmpEntry.DateTimeStop = _tmpEntry.DateTimeStop & ":00"
                    End If

                    _tmpEntry.EpochStart = generic.TimeToUnixNotUTC(_tmpEntry.DateTimeStart)
                    _tmpEntry.EpochStop = generic.TimeToUnixNotUTC(_tmpEntry.DateTimeStop)

                    recordingschedulestore.Instance.RecordingScheduleList.Add(_tmpEntry)
                    recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)
                    generic.ShowMessageBox("Recording Schedule Item has been updated.")
                    generic.UpdateSchedule(_tmpEntry)
                    CleanupAdd()
                Else
                    ' Validation failed, so the entry saved in TempSchedule goes back into the
                    ' store and the hash is restored, which lets the user change the values and
                    ' save again.
                    strTempHash = TempSchedule.ScheduleHash
                    recordingschedulestore.Instance.RecordingScheduleList.Add(TempSchedule)
                    recordingschedulestore.Instance.SortAndSetLabel(profile.RecordingFolder)
                End If
        End Select

    End Sub


#End Region

#Region "Manual Add and Edit"

    ''' <summary>
    ''' Opens the editor in ADD mode with category, channel and search enabled. With a
    ''' ManualRequest, its category is preselected and scrolled into view, and when a channel is
    ''' given, that category's channels are loaded and the channel is selected too. Either way the
    ''' post-recording action starts at code "0".
    ''' </summary>
    Private Sub AddManual()
        tabEditor.IsEnabled = True
        tabRecMan.IsEnabled = False

        dgEditCategory.IsEnabled = True
        dgEditChannels.IsEnabled = True
        btnSearch.IsEnabled = True
        tabEditor.Focus()

        EditMode = "ADD"

        mw.PopulateCategory(1, dgEditCategory, Nothing)
        If ManualRequest IsNot Nothing Then
            If ManualRequest.CategoryID IsNot Nothing Then
                Dim Idx As Integer = generic.GetCategoryIndex(ManualRequest.CategoryID)
                dgEditCategory.SelectedIndex = Idx
                dgEditCategory.ScrollIntoView(dgEditCategory.Items(Idx))
            End If

            If ManualRequest.ChannelID IsNot Nothing Then
                mw.PopulateChannelList(1, ManualRequest.CategoryID, "", dgEditChannels, Nothing)
                Dim Idx As Integer = generic.GetChannelIndexFromList(ManualRequest.ChannelID)
                dgEditChannels.SelectedIndex = Idx
                dgEditChannels.ScrollIntoView(dgEditChannels.Items(Idx))
            End If
            SelectedPostRecord = generic.ConvertPostRecord("0", "FromNumber")

        Else
            SelectedPostRecord = generic.ConvertPostRecord("0", "FromNumber")
        End If
    End Sub

    ''' <summary>
    ''' Opens the editor in EDIT mode with category, channel and search enabled, but loads no entry
    ''' and sets neither TempSchedule nor the stored hash.
    ''' </summary>
    Private Sub EditFromEPG(strHash As String)
        tabEditor.IsEnabled = True
        tabRecMan.IsEnabled = False

        dgEditCategory.IsEnabled = True
        dgEditChannels.IsEnabled = True
        btnSearch.IsEnabled = True
        tabEditor.Focus()

        EditMode = "EDIT"
    End Sub

#End Region

    ''' <summary>
    ''' Resets the editor and returns to the main tab. Clearing EditMode and ActionMode means a
    ''' later save does nothing and a later EditEntry leaves the date, time and name fields
    ''' editable.
    ''' </summary>
    Private Sub CleanupAdd()
        dgEditCategory.IsEnabled = False
        dgEditChannels.IsEnabled = False
        dgEditCategory.UnselectAll()
        dgEditChannels.UnselectAll()
        tbProgrammeName.Text = ""
        tabEditor.IsEnabled = False
        tabRecMan.IsEnabled = True
        EditMode = ""
        ActionMode = ""
        tabRecMan.Focus()

    End Sub

#Region "Category and Channel Selections"
    ''' <summary>
    ''' Reloads the channel grid for the selected category. Nothing happens when no category is
    ''' selected, for example after UnselectAll.
    ''' </summary>
    Private Sub CategoryClickedOrChanged()
        If dgEditCategory.SelectedIndex >= 0 Then
            Dim CurCat As Category = TryCast(dgEditCategory.SelectedItem, Category)
            mw.PopulateChannelList(1, CurCat.CategoryID, CurCat.CategoryAttribute, dgEditChannels, Nothing)
        End If
    End Sub

    Private Sub dgEditCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgEditCategory.SelectionChanged
        CategoryClickedOrChanged()
    End Sub
#End Region

    ''' <summary>
    ''' Both selections are cleared before the search dialog opens, and the dialog fills
    ''' dgEditChannels itself. The main window's overlay popup is closed while the modal dialog is
    ''' open and then put back to its earlier state.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        dgEditCategory.UnselectAll()
        dgEditChannels.UnselectAll()
        Dim s As New search(OperatingModes.Channels, dgEditChannels, mw.blnHiddenCheckboxState, mw.blnLockedCheckboxState)
        Dim wasOpen As Boolean = mw.OverlayPopup.IsOpen
        mw.OverlayPopup.IsOpen = False
        s.ShowDialog()
        s = Nothing
        mw.OverlayPopup.IsOpen = wasOpen
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub btnCancelChanges_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelChanges.Click
        CleanupAdd()
    End Sub

    Private Sub btnEditSchedule_Click(sender As Object, e As RoutedEventArgs) Handles btnEditSchedule.Click
        TriggerEdit()
    End Sub

    Private Sub TriggerEdit()
        EditEntry(dgScheduledRecordings.SelectedItem)
    End Sub

    ''' <summary>
    ''' The original entry is kept in TempSchedule and its hash in strTempHash for btnSave.
    ''' Category, channel and search stay disabled, so the channel cannot change while editing. The
    ''' channel is found in the main window's channel list by StreamID, then its category is
    ''' selected, that category's channels are loaded and the channel is selected. When the window
    ''' was opened with ActionMode "EDIT", dates, times and programme name are locked as well,
    ''' leaving the post-recording action as the only thing to change.
    ''' </summary>
    Private Sub EditEntry(entry As recordscheduleitem)
        TempSchedule = entry
        tabEditor.IsEnabled = True
        tabRecMan.IsEnabled = False
        dgEditCategory.IsEnabled = False
        dgEditChannels.IsEnabled = False
        btnSearch.IsEnabled = False

        mw.PopulateCategory(1, dgEditCategory, Nothing)
        tabEditor.Focus()

        EditMode = "EDIT"

        strTempHash = entry.ScheduleHash
        Dim curChannel As Object = DirectCast(mw, MainWindow).Channels.Find(Function(c As channel) c.StreamID = entry.StreamId)
        Dim CatIdx As Integer = generic.GetCategoryIndex(curChannel.CategoryId)
        dgEditCategory.SelectedIndex = CatIdx
        dgEditCategory.ScrollIntoView(dgEditCategory.Items(CatIdx))
        mw.PopulateChannelList(1, curChannel.CategoryId, "", dgEditChannels, Nothing)
        Dim ChanIdx As Integer = generic.GetChannelIndexFromList(entry.StreamId)
        dgEditChannels.SelectedIndex = ChanIdx
        dgEditChannels.ScrollIntoView(dgEditChannels.Items(ChanIdx))
        dpStartRecording.SelectedDate = CDate(entry.DateTimeStart)
        dpStopRecording.SelectedDate = CDate(entry.DateTimeStop)
        ' The time of day is read from the entry's date as "HH:mm", so "… 14:35:00" gives "14:35"
        ' and a date without a time (midnight) gives "00:00".
        Dim _timeStr As String = CDate(entry.DateTimeStart).ToString("HH:mm")

        ' Both the combo text and the bound property are set. Setting StartTime also rebuilds
        ' ConcatStart from the dates chosen just above.
        StartRecordingTime.Text = _timeStr
        StartTime = _timeStr
        _timeStr = CDate(entry.DateTimeStop).ToString("HH:mm")

        StopRecordingTime.Text = _timeStr
        StopTime = _timeStr
        tbProgrammeName.Text = entry.ProgrammeName
        SelectedPostRecord = generic.ConvertPostRecord(entry.PostRecordActionCode, "FromNumber")

        If ActionMode = "EDIT" Then
            dpStartRecording.IsEnabled = False
            dpStopRecording.IsEnabled = False
            StartRecordingTime.IsEnabled = False
            StopRecordingTime.IsEnabled = False
            tbProgrammeName.IsEnabled = False
        Else
            dpStartRecording.IsEnabled = True
            dpStopRecording.IsEnabled = True
            StartRecordingTime.IsEnabled = True
            StopRecordingTime.IsEnabled = True
            tbProgrammeName.IsEnabled = True
        End If

    End Sub


    ''' <summary>
    ''' When a recording folder is set, the recordings icon is refreshed for it as the window
    ''' closes.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not String.IsNullOrEmpty(profile.RecordingFolder) Then
            generic.SetRecordingsUNAIcon(profile.RecordingFolder)
        End If
    End Sub
End Class

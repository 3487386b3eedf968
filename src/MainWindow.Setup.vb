Imports System.Windows
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shared across all MainWindow instances; stays Nothing until something assigns it.
    ''' </summary>
    Public Shared strUpdaterVersion As String

    ''' <summary>
    ''' The program's own folder for channel and EPG files, ending in a separator.
    ''' </summary>
    Public Shared strDataPath As String
    ''' <summary>
    ''' ContentRendered sets this back to Nothing once the splash has closed, so it holds data only
    ''' during startup.
    ''' </summary>
    Public Shared strAllConfigAndUserData As String
    Public Shared strUserPIN As String
    Public Shared blnCastlistOpen As Boolean
    Public Shared CastingFlashState As Boolean
    Public Shared RecordingFlashState As Boolean

    'Lists of the current mode, read from the channel files
    Public Channels As List(Of channel)
    ''' <summary>
    ''' DisplayMessage_TVSeries and DisplayMessage_Movie look up genre names in this list, so it
    ''' must hold the current mode's categories.
    ''' </summary>
    Public Categories As List(Of Category)
    Public TvShows As List(Of tvshow)
    Public TvShowData As ShowData
    Public Movies As List(Of movie)
    Public TVList As List(Of tvshow)
    Public MovieList As List(Of movie)

    ''' <summary>
    ''' This is created in the constructor but not started there; it ticks every 500 ms only once
    ''' something calls Start.
    ''' </summary>
    Public castingTimer As DispatcherTimer
    Public playimage As Uri
    Public soundimage As Uri
    Public muteimage As Uri

    ''' <summary>
    ''' InitializeComponent runs first because later steps touch named controls such as
    ''' mediabuttons. The profile must be assigned before the AlphaConnectedChanged handler is
    ''' attached at the end.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        profile = CType(Application.Current, Application).userprofile
        castables = CType(Application.Current, Application).castlist
        streamData = New streamdetails
        currentlyRecording = New recordingnow

        playimage = New Uri("pack://application:,,,/Resources/MediaControls/Play.png")
        pauseimage = New Uri("pack://application:,,,/Resources/MediaControls/Pause.png")
        soundimage = New Uri("pack://application:,,,/Resources/MediaControls/Sound.png")
        muteimage = New Uri("pack://application:,,,/Resources/MediaControls/Mute.png")

        ' The folder sits under the user's local application data, and the trailing separator lets
        ' callers append file names directly. CreateDirectory does nothing if the folder already
        ' exists.
        strDataPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Stingray") & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(strDataPath)
        strAppVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        SetupVLC()
        mediabuttons.VolumeChanged()

        ' CreateTimer returns stopped timers. Connecting, playing, recording, recording-monitor
        ' and casting stay idle until started elsewhere.
        connectingTimer = CreateTimer(TimeSpan.FromSeconds(1), AddressOf ConnectingTimer_Tick)
        playingTimer = CreateTimer(TimeSpan.FromSeconds(1), AddressOf PlayingTimer_Tick)
        recordingTimer = CreateTimer(TimeSpan.FromMilliseconds(500), AddressOf RecordingTimer_Tick)
        recordingMonitorTimer = CreateTimer(TimeSpan.FromMinutes(1), AddressOf RecordingMonitorTimer_Tick)
        castingTimer = CreateTimer(TimeSpan.FromMilliseconds(500), AddressOf CastingTimer_Tick)
        ' Only the clock (250 ms) and five-minute timers start here. They are not kept in fields,
        ' so nothing can stop them later.
        CreateTimer(TimeSpan.FromMilliseconds(250), AddressOf ClockTimer_Tick).Start()
        CreateTimer(TimeSpan.FromMinutes(5), AddressOf FiveMinuteTasksTimer_Tick).Start()

        ' Handlers are attached last, after the profile, timers and images are ready.
        AddHandler profile.AlphaConnectedChanged, AddressOf OnConnectedChanged
        AddHandler Application.Current.Activated, AddressOf OnAppActivated
        AddHandler Application.Current.Deactivated, AddressOf OnAppDeactivated
    End Sub

    ''' <summary>
    ''' The timer is returned stopped. Its Tick handler runs on the UI thread because it is a
    ''' DispatcherTimer.
    ''' </summary>
    Private Function CreateTimer(interval As TimeSpan, handler As EventHandler) As DispatcherTimer
        Dim timer As New DispatcherTimer With {.Interval = interval}
        AddHandler timer.Tick, handler
        Return timer
    End Function

    ''' <summary>
    ''' Fills the side panel's connection read-outs from the profile. It runs on a worker thread,
    ''' so the controls are set through the Dispatcher.
    ''' </summary>
    Public Sub fetchHomeViewData()
        ' Invoke blocks the worker thread until the UI thread has set all three read-outs, so the
        ' awaited Task.Run in ContentRendered ends only after they show.
        Dispatcher.Invoke(Sub()
                              tbActiveConnections.Text = "Active Connections: " & profile.SubActiveConnections
                              tbMaxConnections.Text = "Max Connections: " & profile.SubMaxConnections
                              lblLastConnection.Text = "Last Connection: " & profile.LastAlphaLoginDateTime
                          End Sub)
    End Sub

    ''' <summary>
    ''' Channel categories come from the unfiltered TV category list, while the series and movie
    ''' handlers below use Categories.
    ''' </summary>
    Private Sub DisplayMessage_Channel(sender As Object, e As RoutedEventArgs)
        generic.ShowStreamCategory(generic.GetUnfilteredTVCategories(), TryCast(dgChannels.SelectedItem, channel).CategoryId, "Channel", "Category")
    End Sub

    Private Sub DisplayMessage_TVSeries(sender As Object, e As RoutedEventArgs)
        generic.ShowStreamCategory(Categories, TryCast(dgChannels.SelectedItem, tvshow).CategoryId, "TV Show", "Genre")
    End Sub

    Private Sub DisplayMessage_Movie(sender As Object, e As RoutedEventArgs)
        generic.ShowStreamCategory(Categories, TryCast(dgChannels.SelectedItem, movie).CategoryId, "Movie", "Genre")
    End Sub

End Class

Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.VisualBasic.FileIO

Partial Public Class FullscreenWindow

    ''' <summary>
    ''' Each mouse move or key press restarts this 3-second countdown. Its Tick hides the control
    ''' bar, but only in fullscreen mode.
    ''' </summary>
    Public inactivityTimer As New DispatcherTimer
    Public blnPoppedOut As Boolean
    Private strNowPlaying As String
    Public pop As Popup

    Private _videoView As LibVLCSharp.WPF.VideoView

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const SC_CLOSE As Integer = &HF060
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_GRAYED As Integer = &H1
    Private Const MF_ENABLED As Integer = &H0

    Public Declare Ansi Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    Public Declare Ansi Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Public Declare Ansi Function GetSystemMenu Lib "user32" Alias "GetSystemMenu" (ByVal hwnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    Public Declare Ansi Function EnableMenuItem Lib "user32" Alias "EnableMenuItem" (ByVal hMenu As IntPtr, ByVal uIDEnableItem As Integer, ByVal uEnable As Integer) As Boolean

    Public Property videoView() As LibVLCSharp.WPF.VideoView
        Get
            Return _videoView
        End Get
        Set(ByVal value As LibVLCSharp.WPF.VideoView)
            _videoView = value
        End Set
    End Property


    ''' <summary>
    ''' The parameters are untyped, so they arrive as Object. The now-playing title and screen
    ''' centring apply only when popping out.
    ''' </summary>
    Public Sub New(_videoView, _poppingout, _nowplaying, _overlaypopup)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        pop = _overlaypopup
        videoView = _videoView
        blnPoppedOut = _poppingout
        If blnPoppedOut Then
            strNowPlaying = _nowplaying
            Title = strNowPlaying
            WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then mediabuttons.ToggleFullscreen()
        If e.Key = Input.Key.Space Then mediabuttons.PlayPause()


    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Topmost is on only until the first render (see Window_ContentRendered), which brings the
        ' window to the front without pinning it above other windows.
        Topmost = True

        ' you first subscribe a hide panel sub to the timer tick event, set the timer intervallength and start the timer
        ' then for each mouse move and key down, we reset the timer which in turn resets the ticker

        'removes the hiding of the panel if popped out, and simply returns or hides the read. The user has to close the window by clicking on the title bar factious X
        If blnPoppedOut = False Then
            ' The auto-hide timer and its reset handlers are wired only in fullscreen mode. A
            ' popped-out window keeps its title bar and never hides the cursor.
            inactivityTimer.Interval = TimeSpan.FromSeconds(3)
            AddHandler inactivityTimer.Tick, AddressOf HideControlPanel
            inactivityTimer.Start()
            AddHandler MouseMove, AddressOf ResetInactivityTimer
            AddHandler KeyDown, AddressOf ResetInactivityTimer
        End If

        If blnPoppedOut Then
            HideControlPanel()
            SetPoppedOutConditions(strNowPlaying)
            UpdateCloseButtonState()
        End If
    End Sub

    Private Sub SetPoppedOutWindow(strnowplaying As String)
        Dim myPoppedOutDimensions() = Split(My.Settings.PopoutXY, ",")
        WindowState = WindowState.Normal ''if maxmized then normalize useful if we change from fullsceen mode where window is maximixed
        WindowStyle = WindowStyle.SingleBorderWindow
        ResizeMode = ResizeMode.CanResizeWithGrip
        pop.IsOpen = True
        ' PopoutXY must hold "width,height", the form Window_Closing writes. Anything without a
        ' comma has no index 1.
        Width = myPoppedOutDimensions(0)    'This is essentially 16 x 9 and this is set when its jujst opened to balnk app invocation.. At close the windows's wximum dimension gets saved, and retreived at next invocatino.
        Height = myPoppedOutDimensions(1)
        ' Centres on the primary screen. For example, a screen 1920 wide and a window 1280 wide
        ' give Left = 320.
        Left = (SystemParameters.PrimaryScreenWidth - Width) / 2    'centre the window when it opens
        Top = (SystemParameters.PrimaryScreenHeight - Height) / 2
        Title = strnowplaying
        ShowInTaskbar = True
        ' These handlers keep the overlay popup aligned with the window as it is resized or moved.
        AddHandler SizeChanged, AddressOf UpdateOverlayPopup
        AddHandler LocationChanged, AddressOf UpdateOverlayPopup
        videoView.Focus()
    End Sub

    Private Sub ResetInactivityTimer(sender As Object, e As EventArgs)
        If blnPoppedOut = False Then
            If fsCPanel.Visibility <> Visibility.Visible Then
                fsCPanel.Visibility = Visibility.Visible
                ResetCursor()
                ' Row 1 returns to Auto height and the bottom margin reserves space, so the bar no
                ' longer covers the video.
                CType(Content, Grid).RowDefinitions(1).Height = GridLength.Auto
                videoView.Margin = New Thickness(-2, 0, 2, 92)
            End If

            ' Window_Closing sets the timer to Nothing while MouseMove and KeyDown stay
            ' subscribed, so this check guards input that arrives after closing.
            If inactivityTimer IsNot Nothing Then
                ' Stop then Start restarts the interval from zero.
                inactivityTimer.Stop()
                inactivityTimer.Start()
            End If
        End If


    End Sub

    Private Sub HideControlPanel()
        fsCPanel.Visibility = Visibility.Collapsed
        If blnPoppedOut = False Then Mouse.OverrideCursor = Cursors.None
        ' Collapsing row 1 to zero and removing the bottom margin lets the video fill the whole
        ' window.
        CType(Content, Grid).RowDefinitions(1).Height = New GridLength(0)
        videoView.Margin = New Thickness(-2, 0, 2, 0)
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)   'We dont want the fsv deallocated as it is only hidden the mw does the deallogictions in its closing procedure
        If blnPoppedOut = True Then
            ' Only the popped-out size is stored, so a fullscreen size never replaces the
            ' remembered window size. Whole pixels are stored, so no decimal comma joins the list.
            My.Settings.PopoutXY = CStr(CInt(Width)) & "," & CStr(CInt(Height))
            My.Settings.Save()
        End If
        RemoveHandler inactivityTimer.Tick, AddressOf HideControlPanel
        inactivityTimer.Stop()
        inactivityTimer = Nothing

        ResetCursor()
        blnPoppedOut = Nothing

    End Sub

    Private Sub UpdateOverlayPopup(sender As Object, e As EventArgs)  'mic popup must be open and when this is called just to recalibrate its postion after the fullscreewindow has been posed out
        If pop.IsOpen = True Then
            ' A Popup does not follow its window on its own. Moving the offset away and back makes
            ' it recompute its position.
            pop.HorizontalOffset += 1
            pop.HorizontalOffset -= 1
        End If

    End Sub


    Public Sub SetPoppedOutConditions(strnowplaying As String)
        inactivityTimer.Stop()
        inactivityTimer.IsEnabled = False

        HideControlPanel()
        SetPoppedOutWindow(strnowplaying)
        blnPoppedOut = True
    End Sub

    Public Sub ToggleTitleBar()
        If WindowStyle = WindowStyle.None Then
            WindowStyle = WindowStyle.SingleBorderWindow
        Else
            WindowStyle = WindowStyle.None
        End If
    End Sub


    ''' <summary>
    ''' Greys the title bar's close button while popped out: closing there would take the main
    ''' window's player and controls with it, which only FullscreenToggle moves back.
    ''' </summary>
    Public Sub UpdateCloseButtonState()
        Dim hMenu As IntPtr = GetSystemMenu(New Interop.WindowInteropHelper(Me).Handle, False)
        EnableMenuItem(hMenu, SC_CLOSE, MF_BYCOMMAND Or If(blnPoppedOut, MF_GRAYED, MF_ENABLED))
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        Topmost = False
    End Sub
End Class

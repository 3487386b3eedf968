' Stands in for the LibVLCSharp.WPF package. Written for this project; holds only what the program uses.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports Color = System.Windows.Media.Color
Imports SolidColorBrush = System.Windows.Media.SolidColorBrush
Imports Visual = System.Windows.Media.Visual
Imports LibVLCSharp.Shared

Namespace LibVLCSharp.WPF

    ''' <summary>
    ''' Shows a MediaPlayer's video in a native child window. A native window covers WPF content in
    ''' the same window, so the view's Content is shown in a borderless, transparent window owned
    ''' by the view's window and kept over the view while the view is visible.
    ''' </summary>
    Public Class VideoView
        Inherits ContentControl

        Private ReadOnly host As VideoHost
        Private player As MediaPlayer
        Private hwnd As IntPtr
        Private overlay As Window
        Private overlayHost As ContentHost
        Private ownerWindow As Window

        Public Sub New()
            ' No template: the only visual child is the native video window; Content goes to the overlay.
            Template = Nothing
            host = New VideoHost(Me)
            AddVisualChild(host)
            AddHandler Loaded, Sub() OpenOverlay()
            AddHandler Unloaded, Sub() CloseOverlay()
            AddHandler IsVisibleChanged, Sub() PlaceOverlay()
            AddHandler LayoutUpdated, Sub() PlaceOverlay()
        End Sub

        ''' <summary>The player drawn in this view; may be set before or after the view is loaded.</summary>
        Public Property MediaPlayer As MediaPlayer
            Get
                Return player
            End Get
            Set(value As MediaPlayer)
                player = value
                GiveHandle()
            End Set
        End Property

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return host
        End Function

        ''' <summary>Called by the host when its native window is created (or destroyed, with Zero).</summary>
        Friend Sub SetHandle(handle As IntPtr)
            hwnd = handle
            GiveHandle()
        End Sub

        Private Sub GiveHandle()
            If player IsNot Nothing AndAlso hwnd <> IntPtr.Zero Then player.Hwnd = hwnd
        End Sub

        Private Sub OpenOverlay()
            CloseOverlay()
            If Not TypeOf Content Is UIElement Then Return
            ownerWindow = Window.GetWindow(Me)
            If ownerWindow Is Nothing Then Return
            AddHandler ownerWindow.LocationChanged, AddressOf OwnerMoved
            PlaceOverlay()
        End Sub

        Private Sub CloseOverlay()
            If overlay IsNot Nothing Then overlay.Close()
            If ownerWindow IsNot Nothing Then RemoveHandler ownerWindow.LocationChanged, AddressOf OwnerMoved
            ownerWindow = Nothing
        End Sub

        ' Runs when this view closes the overlay and when the owner window closes it along with itself.
        Private Sub OverlayClosed(sender As Object, e As EventArgs)
            If sender IsNot overlay Then Return
            overlayHost.Release()
            overlay = Nothing
            overlayHost = Nothing
        End Sub

        Private Sub OwnerMoved(sender As Object, e As EventArgs)
            PlaceOverlay()
        End Sub

        ''' <summary>Keeps the overlay on the view's screen area, shown only while the view is visible.</summary>
        Private Sub PlaceOverlay()
            If ownerWindow Is Nothing Then Return
            Dim source = PresentationSource.FromVisual(Me)
            If Not IsVisible OrElse source Is Nothing OrElse ActualWidth <= 0 OrElse ActualHeight <= 0 Then
                If overlay IsNot Nothing AndAlso overlay.IsVisible Then overlay.Hide()
                Return
            End If
            If overlay Is Nothing Then
                ' Made only when first shown, so that closing it always raises Closed.
                overlayHost = New ContentHost(CType(Content, UIElement))
                ' Alpha 1, not 0: fully transparent pixels of a layered window pass clicks to the video below.
                overlay = New Window With {
                    .Owner = ownerWindow, .WindowStyle = WindowStyle.None, .AllowsTransparency = True,
                    .ResizeMode = ResizeMode.NoResize, .ShowInTaskbar = False, .ShowActivated = False,
                    .Background = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0)), .Content = overlayHost}
                AddHandler overlay.Closed, AddressOf OverlayClosed
            End If
            Dim topLeft = source.CompositionTarget.TransformFromDevice.Transform(PointToScreen(New Point(0, 0)))
            overlay.Left = topLeft.X
            overlay.Top = topLeft.Y
            overlay.Width = ActualWidth
            overlay.Height = ActualHeight
            If Not overlay.IsVisible Then overlay.Show()
        End Sub

    End Class

    ''' <summary>The native child window that LibVLC draws into.</summary>
    Friend NotInheritable Class VideoHost
        Inherits HwndHost

        Private Const WS_CHILD As Integer = &H40000000
        Private Const WS_VISIBLE As Integer = &H10000000
        Private Const WS_CLIPCHILDREN As Integer = &H2000000
        Private Const SS_BLACKRECT As Integer = &H4

        Private Declare Unicode Function CreateWindowEx Lib "user32" Alias "CreateWindowExW" (
            exStyle As Integer, className As String, windowName As String, style As Integer,
            x As Integer, y As Integer, width As Integer, height As Integer,
            parent As IntPtr, menu As IntPtr, instance As IntPtr, param As IntPtr) As IntPtr
        Private Declare Function DestroyWindow Lib "user32" (hwnd As IntPtr) As Boolean

        Private ReadOnly view As VideoView

        Friend Sub New(owner As VideoView)
            view = owner
        End Sub

        Protected Overrides Function BuildWindowCore(hwndParent As HandleRef) As HandleRef
            ' A black static control; it lets mouse messages through to the WPF window beneath it.
            Dim handle = CreateWindowEx(0, "static", "", WS_CHILD Or WS_VISIBLE Or WS_CLIPCHILDREN Or SS_BLACKRECT,
                                        0, 0, 0, 0, hwndParent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
            view.SetHandle(handle)
            Return New HandleRef(Me, handle)
        End Function

        Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
            view.SetHandle(IntPtr.Zero)
            DestroyWindow(hwnd.Handle)
        End Sub

    End Class

    ''' <summary>
    ''' Shows the view's Content as its only visual child in the overlay window; the view stays
    ''' the Content's logical parent.
    ''' </summary>
    Friend NotInheritable Class ContentHost
        Inherits FrameworkElement

        Private child As UIElement

        Friend Sub New(content As UIElement)
            child = content
            AddVisualChild(child)
        End Sub

        ''' <summary>Gives the Content back so a later overlay can show it.</summary>
        Friend Sub Release()
            If child Is Nothing Then Return
            RemoveVisualChild(child)
            child = Nothing
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(child Is Nothing, 0, 1)
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return child
        End Function

        Protected Overrides Function MeasureOverride(availableSize As Size) As Size
            If child Is Nothing Then Return New Size()
            child.Measure(availableSize)
            Return child.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            If child IsNot Nothing Then child.Arrange(New Rect(finalSize))
            Return finalSize
        End Function

    End Class

End Namespace

' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A SnackbarPresenter is placed in a window; Snackbar.Show puts the snackbar in it (replacing
' any shown one) and takes it out again after Timeout. Templates are in Themes/Generic.xaml.
Imports System.Windows
Imports System.Windows.Threading

Namespace Wpf.Ui.Controls

    Public Class SnackbarPresenter
        Inherits System.Windows.Controls.ContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(SnackbarPresenter), New FrameworkPropertyMetadata(GetType(SnackbarPresenter)))
        End Sub

    End Class

    Public Class Snackbar
        Inherits System.Windows.Controls.ContentControl

        Public Shared ReadOnly TitleProperty As DependencyProperty =
            DependencyProperty.Register("Title", GetType(String), GetType(Snackbar),
                                        New PropertyMetadata(""))

        Public Shared ReadOnly AppearanceProperty As DependencyProperty =
            DependencyProperty.Register("Appearance", GetType(ControlAppearance), GetType(Snackbar),
                                        New PropertyMetadata(ControlAppearance.Secondary))

        Private ReadOnly _presenter As SnackbarPresenter
        Private _timer As DispatcherTimer

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(Snackbar), New FrameworkPropertyMetadata(GetType(Snackbar)))
        End Sub

        Public Sub New(presenter As SnackbarPresenter)
            _presenter = presenter
        End Sub

        Public Property Title As String
            Get
                Return CStr(GetValue(TitleProperty))
            End Get
            Set(value As String)
                SetValue(TitleProperty, value)
            End Set
        End Property

        Public Property Appearance As ControlAppearance
            Get
                Return CType(GetValue(AppearanceProperty), ControlAppearance)
            End Get
            Set(value As ControlAppearance)
                SetValue(AppearanceProperty, value)
            End Set
        End Property

        Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(3)

        Public Sub Show()
            ' This Show replaces whatever the presenter holds at once and starts its own timer; in
            ' WPF-UI, Show queues the snackbar on the presenter, which shows queued snackbars one
            ' after another.
            _presenter.Content = Me
            _timer = New DispatcherTimer With {.Interval = Timeout}
            AddHandler _timer.Tick, AddressOf OnTimeout
            _timer.Start()
        End Sub

        Private Sub OnTimeout(sender As Object, e As EventArgs)
            _timer.Stop()
            If _presenter.Content Is Me Then _presenter.Content = Nothing
        End Sub

    End Class

End Namespace

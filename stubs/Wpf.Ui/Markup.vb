' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' Resource dictionaries merged into a window: ThemesDictionary holds the theme brushes the
' program's XAML looks up; ControlsDictionary is empty (the default styles live in Themes/Generic.xaml).
Imports System.Windows
Imports System.Windows.Media

Namespace Wpf.Ui.Markup

    Public Enum ApplicationTheme
        Dark
        Light
    End Enum

    Public Class ThemesDictionary
        Inherits ResourceDictionary

        Private _theme As ApplicationTheme

        Public Sub New()
            Theme = ApplicationTheme.Dark
        End Sub

        Public Property Theme As ApplicationTheme
            Get
                Return _theme
            End Get
            Set(value As ApplicationTheme)
                _theme = value
                Dim dark = value = ApplicationTheme.Dark
                Me("WindowBackground") = MakeBrush(If(dark, &H20, &HF3))
                Me("ControlElevationBorderBrush") = MakeBrush(If(dark, &H2D, &HE5))
                Me("TextControlBackground") = MakeBrush(If(dark, &H2D, &HFF))
                Me("TextControlPlaceholderForeground") = MakeBrush(If(dark, &H9E, &H70))
            End Set
        End Property

        ' A frozen grey brush of the given shade.
        Private Shared Function MakeBrush(shade As Integer) As SolidColorBrush
            Dim brush As New SolidColorBrush(Color.FromRgb(CByte(shade), CByte(shade), CByte(shade)))
            brush.Freeze()
            Return brush
        End Function

    End Class

    Public Class ControlsDictionary
        Inherits ResourceDictionary
    End Class

End Namespace

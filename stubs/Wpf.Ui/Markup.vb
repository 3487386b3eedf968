' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' Resource dictionaries merged into a window: ThemesDictionary holds the theme brushes the
' program's XAML looks up; ControlsDictionary is empty (the default styles live in Themes/Generic.xaml).
Imports System.Windows
Imports System.Windows.Media

Namespace Wpf.Ui.Markup

    Public Enum ApplicationTheme
        Dark
    End Enum

    Public Class ThemesDictionary
        Inherits ResourceDictionary

        Public Sub New()
            Me("WindowBackground") = MakeBrush(&H20)
            Me("ControlElevationBorderBrush") = MakeBrush(&H2D)
            Me("TextControlBackground") = MakeBrush(&H2D)
            Me("TextControlPlaceholderForeground") = MakeBrush(&H9E)
        End Sub

        ' The program asks only for the dark theme, whose brushes the constructor sets.
        Public Property Theme As ApplicationTheme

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

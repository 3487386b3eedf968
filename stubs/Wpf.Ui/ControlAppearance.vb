' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' The colour scheme of a Button, Snackbar or MessageBox button (brushes in Themes/Generic.xaml).
Namespace Wpf.Ui.Controls

    Public Enum ControlAppearance
        Primary
        Secondary
        Success
        Danger
    End Enum

End Namespace

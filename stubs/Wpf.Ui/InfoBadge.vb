' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A small dot in the Background colour (red by default; template in Themes/Generic.xaml).
Imports System.Windows

Namespace Wpf.Ui.Controls

    Public Class InfoBadge
        Inherits System.Windows.Controls.Control

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(InfoBadge), New FrameworkPropertyMetadata(GetType(InfoBadge)))
        End Sub

    End Class

End Namespace

' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A ring in the Foreground colour; its arc turns while IsIndeterminate is True and the ring is
' visible (template and animation in Themes/Generic.xaml).
Imports System.Windows

Namespace Wpf.Ui.Controls

    Public Class ProgressRing
        Inherits System.Windows.Controls.Control

        Public Shared ReadOnly IsIndeterminateProperty As DependencyProperty =
            DependencyProperty.Register("IsIndeterminate", GetType(Boolean), GetType(ProgressRing),
                                        New PropertyMetadata(False))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(ProgressRing), New FrameworkPropertyMetadata(GetType(ProgressRing)))
        End Sub

        Public Property IsIndeterminate As Boolean
            Get
                Return CBool(GetValue(IsIndeterminateProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsIndeterminateProperty, value)
            End Set
        End Property

    End Class

End Namespace

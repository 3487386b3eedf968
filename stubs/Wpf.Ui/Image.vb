' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' An image that is a Control, so it has a Background: its template (Themes/Generic.xaml) is a
' Border painting Background around a plain WPF Image showing Source.
Imports System.Windows
Imports System.Windows.Media

Namespace Wpf.Ui.Controls

    Public Class Image
        Inherits System.Windows.Controls.Control

        Public Shared ReadOnly SourceProperty As DependencyProperty =
            DependencyProperty.Register("Source", GetType(ImageSource), GetType(Image),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(Image), New FrameworkPropertyMetadata(GetType(Image)))
        End Sub

        Public Property Source As ImageSource
            Get
                Return CType(GetValue(SourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(SourceProperty, value)
            End Set
        End Property

    End Class

End Namespace

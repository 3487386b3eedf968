' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A button tinted by Appearance, with rounded corners and an optional icon (template in Themes/Generic.xaml).
Imports System.Windows

Namespace Wpf.Ui.Controls

    ' The icons the program puts on buttons; each is drawn as a Segoe icon-font glyph.
    Public Enum IconSymbol
        None
        Dismiss24
        DeleteArrowBack32
    End Enum

    Public Class Button
        Inherits System.Windows.Controls.Button

        Public Shared ReadOnly AppearanceProperty As DependencyProperty =
            DependencyProperty.Register("Appearance", GetType(ControlAppearance), GetType(Button),
                                        New PropertyMetadata(ControlAppearance.Secondary))

        Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
            DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(Button),
                                        New PropertyMetadata(New CornerRadius(4)))

        Public Shared ReadOnly IconProperty As DependencyProperty =
            DependencyProperty.Register("Icon", GetType(IconSymbol), GetType(Button),
                                        New PropertyMetadata(IconSymbol.None))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(Button), New FrameworkPropertyMetadata(GetType(Button)))
        End Sub

        Public Property Appearance As ControlAppearance
            Get
                Return CType(GetValue(AppearanceProperty), ControlAppearance)
            End Get
            Set(value As ControlAppearance)
                SetValue(AppearanceProperty, value)
            End Set
        End Property

        Public Property CornerRadius As CornerRadius
            Get
                Return CType(GetValue(CornerRadiusProperty), CornerRadius)
            End Get
            Set(value As CornerRadius)
                SetValue(CornerRadiusProperty, value)
            End Set
        End Property

        Public Property Icon As IconSymbol
            Get
                Return CType(GetValue(IconProperty), IconSymbol)
            End Get
            Set(value As IconSymbol)
                SetValue(IconProperty, value)
            End Set
        End Property

    End Class

End Namespace

' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A text block that shows its Glyph in whatever FontFamily is set on it.
Imports System.Windows

Namespace Wpf.Ui.Controls

    Public Class FontIcon
        Inherits System.Windows.Controls.TextBlock

        Public Shared ReadOnly GlyphProperty As DependencyProperty =
            DependencyProperty.Register("Glyph", GetType(String), GetType(FontIcon),
                                        New PropertyMetadata("", AddressOf OnGlyphChanged))

        Public Property Glyph As String
            Get
                Return CStr(GetValue(GlyphProperty))
            End Get
            Set(value As String)
                SetValue(GlyphProperty, value)
            End Set
        End Property

        Private Shared Sub OnGlyphChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, FontIcon).Text = CStr(e.NewValue)
        End Sub

    End Class

End Namespace

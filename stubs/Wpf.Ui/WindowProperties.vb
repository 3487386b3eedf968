' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' Attached properties set on windows in XAML. The backdrop ones are only stored; Placement
' centres a window on the screen.
Imports System.Windows

Namespace Wpf.Ui.Controls

    Public Enum WindowBackdropType
        None
        Mica
    End Enum

    Public NotInheritable Class WindowBackdrop

        ''' <summary>
        ''' Setting Mica here changes nothing on screen, whereas WPF-UI applies the Mica backdrop to
        ''' the window where the system supports it.
        ''' </summary>
        Public Shared ReadOnly BackdropTypeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("BackdropType", GetType(WindowBackdropType), GetType(WindowBackdrop),
                                                New PropertyMetadata(WindowBackdropType.None))

        Public Shared ReadOnly IsTopEdgeHitTestVisibleProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("IsTopEdgeHitTestVisible", GetType(Boolean), GetType(WindowBackdrop),
                                                New PropertyMetadata(True))

        Private Sub New()
        End Sub

        Public Shared Function GetBackdropType(element As DependencyObject) As WindowBackdropType
            Return CType(element.GetValue(BackdropTypeProperty), WindowBackdropType)
        End Function

        Public Shared Sub SetBackdropType(element As DependencyObject, value As WindowBackdropType)
            element.SetValue(BackdropTypeProperty, value)
        End Sub

        Public Shared Function GetIsTopEdgeHitTestVisible(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(IsTopEdgeHitTestVisibleProperty))
        End Function

        Public Shared Sub SetIsTopEdgeHitTestVisible(element As DependencyObject, value As Boolean)
            element.SetValue(IsTopEdgeHitTestVisibleProperty, value)
        End Sub

    End Class

    Public Enum WindowPlacementMode
        None
        Center
    End Enum

    Public NotInheritable Class WindowPlacement

        Public Shared ReadOnly PlacementProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Placement", GetType(WindowPlacementMode), GetType(WindowPlacement),
                                                New PropertyMetadata(WindowPlacementMode.None, AddressOf OnPlacementChanged))

        Private Sub New()
        End Sub

        Public Shared Function GetPlacement(element As DependencyObject) As WindowPlacementMode
            Return CType(element.GetValue(PlacementProperty), WindowPlacementMode)
        End Function

        Public Shared Sub SetPlacement(element As DependencyObject, value As WindowPlacementMode)
            element.SetValue(PlacementProperty, value)
        End Sub

        Private Shared Sub OnPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim target = TryCast(d, Window)
            If target Is Nothing OrElse CType(e.NewValue, WindowPlacementMode) <> WindowPlacementMode.Center Then Return
            target.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End Sub

    End Class

End Namespace

' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' Controls that are the standard WPF ones under WPF-UI names, with their standard look.
Imports System.Windows

Namespace Wpf.Ui.Controls

    Public Class TextBox
        Inherits System.Windows.Controls.TextBox

        ' Only stored: no clear button is drawn.
        Public Shared ReadOnly ClearButtonEnabledProperty As DependencyProperty =
            DependencyProperty.Register("ClearButtonEnabled", GetType(Boolean), GetType(TextBox),
                                        New PropertyMetadata(False))

        Public Property ClearButtonEnabled As Boolean
            Get
                Return CBool(GetValue(ClearButtonEnabledProperty))
            End Get
            Set(value As Boolean)
                SetValue(ClearButtonEnabledProperty, value)
            End Set
        End Property

    End Class

    Public Class TextBlock
        Inherits System.Windows.Controls.TextBlock
    End Class

    Public Class RichTextBox
        Inherits System.Windows.Controls.RichTextBox
    End Class

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

    Public Class MenuItem
        Inherits System.Windows.Controls.MenuItem
    End Class

    Public Class TabView
        Inherits System.Windows.Controls.TabControl
    End Class

    Public Class TabViewItem
        Inherits System.Windows.Controls.TabItem
    End Class

    ' Shown as a check box with its Content as the label.
    Public Class ToggleSwitch
        Inherits System.Windows.Controls.CheckBox
    End Class

End Namespace

' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' A modal dialog window: the text set as Content above a row of buttons (Primary and Secondary
' when their text is set, then Close). ShowDialogAsync shows it with ShowDialog and returns a
' task that is already complete, so waiting on it on the UI thread cannot deadlock.
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls

Namespace Wpf.Ui.Controls

    Public Enum MessageBoxResult
        None
        Primary
        Secondary
    End Enum

    Public Class MessageBox
        Inherits Window

        Private _result As MessageBoxResult = MessageBoxResult.None

        Public Property PrimaryButtonText As String = ""
        Public Property SecondaryButtonText As String = ""
        Public Property PrimaryButtonAppearance As ControlAppearance = ControlAppearance.Primary
        Public Property SecondaryButtonAppearance As ControlAppearance = ControlAppearance.Secondary
        Public Property CloseButtonAppearance As ControlAppearance = ControlAppearance.Secondary
        Public Property IsPrimaryButtonEnabled As Boolean = True
        Public Property IsSecondaryButtonEnabled As Boolean = True

        Public Sub New()
            SizeToContent = SizeToContent.WidthAndHeight
            MinWidth = 320
            MaxWidth = 560
            ResizeMode = ResizeMode.NoResize
            ShowInTaskbar = False
            WindowStartupLocation = WindowStartupLocation.CenterScreen
        End Sub

        ' Primary or Secondary for those buttons; None for Close, Escape, the title bar's close
        ' box or the caller setting DialogResult.
        Public Function ShowDialogAsync() As Task(Of MessageBoxResult)
            Dim main As Window = If(Application.Current Is Nothing, Nothing, Application.Current.MainWindow)
            If main IsNot Nothing AndAlso main IsNot Me AndAlso main.IsVisible Then
                Owner = main
                WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If

            Content = BuildLayout(Content)
            _result = MessageBoxResult.None
            ShowDialog()
            Return Task.FromResult(_result)
        End Function

        Private Function BuildLayout(message As Object) As UIElement
            Dim buttons As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(20, 0, 20, 16)
            }
            If Not String.IsNullOrEmpty(PrimaryButtonText) Then
                buttons.Children.Add(MakeButton(PrimaryButtonText, PrimaryButtonAppearance, IsPrimaryButtonEnabled, MessageBoxResult.Primary))
            End If
            If Not String.IsNullOrEmpty(SecondaryButtonText) Then
                buttons.Children.Add(MakeButton(SecondaryButtonText, SecondaryButtonAppearance, IsSecondaryButtonEnabled, MessageBoxResult.Secondary))
            End If
            Dim closeButton = MakeButton("Close", CloseButtonAppearance, True, MessageBoxResult.None)
            closeButton.IsCancel = True
            buttons.Children.Add(closeButton)

            Dim text As New System.Windows.Controls.TextBlock With {
                .Text = Convert.ToString(message),
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(20, 20, 20, 20)
            }

            Dim layout As New DockPanel
            DockPanel.SetDock(buttons, Dock.Bottom)
            layout.Children.Add(buttons)
            layout.Children.Add(text)
            Return layout
        End Function

        Private Function MakeButton(text As String, appearance As ControlAppearance, enabled As Boolean, result As MessageBoxResult) As Button
            Dim dialogButton As New Button With {
                .Content = text,
                .Appearance = appearance,
                .IsEnabled = enabled,
                .MinWidth = 80,
                .Margin = New Thickness(8, 0, 0, 0)
            }
            AddHandler dialogButton.Click, Sub(sender, e)
                                               _result = result
                                               Close()
                                           End Sub
            Return dialogButton
        End Function

    End Class

End Namespace

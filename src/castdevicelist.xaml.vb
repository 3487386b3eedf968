' Modal list of cast renderers that either just displays them or asks the user to pick one. A
' shared MainWindow flag stays raised from construction until the window closes. Choosing a row
' stores its index and closes with DialogResult True, while cancelling a prompt returns False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class castdevicelist

    Public SelectedDeviceNumber As Integer

    ''' <summary>
    ''' Both parameters are late bound, so objCastables only needs a RendererItems member at run
    ''' time.
    ''' </summary>
    Public Sub New(ByVal blnPromptToSelect, ByVal objCastables)
        ' This call is required by the designer.
        InitializeComponent()
        MainWindow.blnCastlistOpen = True
        If CType(blnPromptToSelect, Boolean) = True Then
            btnCloseOrCancel.Content = "Cancel"
        Else
            btnCloseOrCancel.Content = "Close"
            dgCastableDevices.IsEnabled = False
        End If
        dgCastableDevices.ItemsSource = objCastables.RendererItems
    End Sub

    Private Sub btnCloseOrCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseOrCancel.Click
        CloseDialog()
    End Sub

    Private Sub CloseDialog()
        ' The button caption doubles as the mode flag: "Close" means view-only and returns True,
        ' and "Cancel" means an aborted pick and returns False.
        If btnCloseOrCancel.Content = "Close" Then
            Me.DialogResult = True
        Else
            Me.DialogResult = False
        End If
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            CloseDialog()
        End If
    End Sub

    Private Sub dgCastableDevices_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCastableDevices.SelectionChanged
        ' The index is zero-based, so picking the third row stores 2.
        SelectedDeviceNumber = dgCastableDevices.SelectedIndex
        Me.DialogResult = True
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        MainWindow.blnCastlistOpen = False
    End Sub
End Class

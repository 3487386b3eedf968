Imports System.Windows
Imports System.Windows.Input

Public Class userpin

    ''' <summary>
    ''' The PIN as typed. It is set only when the dialog is confirmed, just before DialogResult =
    ''' True; the caller compares it.
    ''' </summary>
    Public strEnteredPIN As String

    Public Sub New(ByVal strLabelText As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tbPrompt.Text = strLabelText

    End Sub

    Private Sub AcceptPIN()
        strEnteredPIN = pbPIN.Password
        ' Setting DialogResult closes the dialog.
        DialogResult = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        AcceptPIN()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Handled, so the key does not also reach a focused button after the dialog has closed.
        If e.Key = Key.Enter Then
            e.Handled = True
            AcceptPIN()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            DialogResult = False
        End If
    End Sub

End Class

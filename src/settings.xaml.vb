' A settings window edits a userdetails profile in place, as its DataContext and through _profile.
' Radio-button handlers write format strings and the folder and password handlers write paths and
' the password. Subscription info is requested when the window opens with both username and
' password present, and again on login. On closing, a missing username or password clears the
' connection and subscription fields but does not cancel the close.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports Wpf.Ui.Controls

Public Class settings

    Private _profile As userdetails
    Public Sub New(ByVal profile As userdetails)
        InitializeComponent()
        _profile = profile
        Me.DataContext = _profile
        ' PasswordBox.Password cannot be data-bound, so it is copied in here and copied back in
        ' pbPassword_PasswordChanged.
        pbPassword.Password = _profile.Password

        ' Both credentials must be non-empty before GetSubInfo runs, so a new profile opens
        ' without a lookup.
        If Not String.IsNullOrEmpty(_profile.Username) AndAlso Not String.IsNullOrEmpty(_profile.Password) Then
            _profile.GetSubInfo()
        End If
    End Sub
    ''' <summary>
    ''' The buttons start at the profile's current choice, so a Checked from that sets the same
    ''' value again; a new value comes only when the user picks the other button.
    ''' </summary>
    Private Sub rec_ts_Checked(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, userdetails).RecordingType = "ts"
    End Sub

    Private Sub rec_mp4_Checked(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, userdetails).RecordingType = "mp4"
    End Sub
    Private Sub str_ts_Checked(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, userdetails).StreamType = "ts"
    End Sub

    Private Sub str_hls_Checked(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, userdetails).StreamType = "hls"
    End Sub

    Private Sub pbPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
        _profile.Password = pbPassword.Password
    End Sub

    Private Sub btnLoginButton_Click(sender As Object, e As RoutedEventArgs) Handles btnLoginButton.Click
        _profile.GetSubInfo()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        'close if the escape key is pressed
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Or evaluates both sides, so either value being empty triggers the reset; for example, a
        ' username with no password still zeroes the connection counts and expiry.
        If String.IsNullOrEmpty(_profile.Username) Or String.IsNullOrEmpty(_profile.Password) Then
            ShowMessageBox("Profile isn't set up.")
            _profile.AlphaConnected = False
            _profile.SubActiveConnections = 0
            _profile.SubMaxConnections = 0
            _profile.SubExpiryDate = ""
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnFolderSelectButton_Click(sender As Object, e As RoutedEventArgs) Handles btnFolderSelectButton.Click
        Dim openFolderDialog As OpenFolderDialog = New OpenFolderDialog()
        openFolderDialog.Title = "Select a folder"
        openFolderDialog.InitialDirectory = "c:\"
        If openFolderDialog.ShowDialog() = True Then
            ' The chosen path is lowercased before it is stored, as the typed path is checked
            ' below.
            _profile.RecordingFolder = openFolderDialog.FolderName.ToLower
        End If
    End Sub

    Private Sub tbRecordingFolder_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbRecordingFolder.LostFocus
        Dim sFolder As String = tbRecordingFolder.Text.Trim.ToLower
        ' The length test uses untrimmed text, so "   " passes it. The trimmed empty path then
        ' fails Directory.Exists, and the box is cleared.
        If tbRecordingFolder.Text.Length > 0 Then
            If Not System.IO.Directory.Exists(sFolder) Then
                ShowMessageBox("Sorry, the folder: " & tbRecordingFolder.Text & " does not exist. Use the Browse button to select your Recording Folder.")
                tbRecordingFolder.Text = ""
            End If
        End If
    End Sub

End Class

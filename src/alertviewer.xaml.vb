' Shows the user's alerts in a grid and fills a description for the selected alert. It records
' reads both on the local alert objects and through a remote web call. Selecting a row marks that
' one alert read, while the mark-all button marks every alert and sends a single request for the
' user. When the window closes, the alert store is asked to remove read alerts. The description is
' published through INotifyPropertyChanged so the bound control refreshes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class alertviewer
    Implements INotifyPropertyChanged

    Private profile As Object = CType(Application.Current, Application).userprofile
    Public Property alertinstance As alertstore
    Private _alertdescription As String
    Public Property alertdescription() As String
        Get
            Return _alertdescription
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no change event.
            If _alertdescription <> value Then
                _alertdescription = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("alertdescription"))
            End If
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal _alertinstance As Object)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        alertinstance = _alertinstance
        ' Binding to the window itself lets the XAML reach alertinstance and alertdescription
        ' directly.
        DataContext = Me
    End Sub

    Private Sub dgAlerts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgAlerts.SelectionChanged
        If dgAlerts.SelectedItems.Count > 0 Then
            Dim alt As alert = TryCast(dgAlerts.SelectedItem, alert)
            Dim altstring As String = alertinstance.getAlertString(alt.AlertCode)
            ' For example, the template "Disk low {0}" with AlertText "C:" becomes "Disk low
            ' (C:)".
            altstring = altstring.Replace("{0}", "(" & alt.AlertText & ")")
            alertdescription = altstring
            SetSingleRead(alt.AlertHash)
        End If
    End Sub

    Private Sub SetSingleRead(strHash As String)
        For Each alert In alertinstance.AlertList
            ' Only the first alert with a matching hash is marked, and Exit For keeps it to one
            ' web call even if hashes repeat.
            If alert.AlertHash = strHash Then
                alert.AlertRead = "Y"
                generic.MakeWebCall("https://www.majicplayer.uk/" & "stingray/php/alerting.php?mode=U&alerthash=" & alert.AlertHash)
                Exit For
            End If
        Next
    End Sub

    Private Sub SetAllRead()
        For Each alert In alertinstance.AlertList
            alert.AlertRead = "Y"
        Next
        ' Local flags are set first, then one request keyed by username covers every alert instead
        ' of one request per hash.
        generic.MakeWebCall("https://www.majicplayer.uk/" & "stingray/php/alerting.php?mode=A&username=" & profile.Username)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Closing fires for the close button, Escape and the title bar alike, so read alerts are
        ' always pruned on the way out.
        alertinstance.RemoveReadAlerts()
    End Sub

    Private Sub btnMarkAllRead_Click(sender As Object, e As RoutedEventArgs) Handles btnMarkAllRead.Click
        SetAllRead()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class

' Keeps one shared list of alerts and a count of the unread ones for the main window to bind to.
' CreateAlert adds an alert marked "N", sends it to a web service, then calls RefreshUNAIcon,
' which recounts and shows or hides the main window's badge. RemoveReadAlerts drops alerts marked
' "Y". The main window must already exist before any recount runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows

Public Class alertstore
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Built once on first use of the class; its constructor fills the message table.
    ''' </summary>
    Private Shared ReadOnly _instance As New alertstore()
    Public Shared ReadOnly Property Instance As alertstore
        Get
            Return _instance
        End Get
    End Property

    Public Property AlertList As New ObservableCollection(Of alert)
    Private _intNumUnreadAlerts As Integer
    Public Property intNumUnreadAlerts As Integer
        Get
            Return _intNumUnreadAlerts
        End Get
        Set(value As Integer)
            ' Only a changed count raises PropertyChanged, so the badge binding updates once per
            ' new value.
            If _intNumUnreadAlerts <> value Then
                _intNumUnreadAlerts = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("intNumUnreadAlerts"))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Maps alert codes to message templates whose {0} takes the alert's text.
    ''' </summary>
    Public dictionary As New Dictionary(Of String, String)


    Private Sub New()
        ' Private constructor to prevent instantiation from outside the class.
        createDictionary()
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a key already present, so a second call would fail; the constructor
    ''' calls this once.
    ''' </summary>
    Public Sub createDictionary()
        dictionary.Add("R001", "The recording {0} is at risk of being aborted as it could be offline or there's a problem with the connection.")
        dictionary.Add("R002", "The recording {0} has recovered.")
        dictionary.Add("R003", "The recording {0} has been stopped as it does not appear to be online.")
        dictionary.Add("R004", "Your scheduled recording {0} has now finished.")
    End Sub

    Public Function getAlertString(strAlertCode As String)
        Dim val As String = Nothing
        ' Unknown codes give an empty string, e.g. "R999" returns "" while "R002" returns its
        ' template.
        If dictionary.TryGetValue(strAlertCode, val) Then
            Return val
        Else
            Return ""
        End If
    End Function

    Public Sub CreateAlert(strAlertCode As String, strAlertText As String)
        Dim options As userdetails = CType(System.Windows.Application.Current, Stingray.Application).userprofile
        ' The same hash is stored on the local alert and sent to the web service.
        Dim strAlertHash As String = generic.GenerateUuidFromStrings(options.Username, Date.Now.ToString, strAlertCode).ToString
        AlertList.Add(New alert With {.AlertCode = strAlertCode, .AlertText = strAlertText, .CreatedTimestamp = Date.Now, .AlertHash = strAlertHash, .AlertRead = "N"})
        generic.MakeWebCall("https://www.media-service.example/" & "stingray/php/alerting.php?mode=I" &
                 "&username=" & options.Username & "&alertcode=" & strAlertCode & "&alerttext=" &
                  generic.convertToFriendly(strAlertText) & "&alerthash=" & strAlertHash)
        RefreshUNAIcon()
    End Sub

    Public Sub RefreshUNAIcon()
        Dim mainwin = CType(Application.Current.MainWindow, MainWindow)
        Dim intCount As Integer = 0
        ' Only a flag of exactly "N" counts as unread; "Y" or any other value does not.
        For Each alert As alert In AlertList
            If alert.AlertRead = "N" Then intCount = intCount + 1
        Next
        intNumUnreadAlerts = intCount
        If intNumUnreadAlerts > 0 Then
            mainwin.bdgAlerts.Visibility = Visibility.Visible
        Else
            ' Hidden, not Collapsed, so the badge keeps its layout space when nothing is unread.
            mainwin.bdgAlerts.Visibility = Visibility.Hidden
        End If
    End Sub

    Public Sub RemoveReadAlerts()
        ' ToList copies the matches first, since removing from AlertList while enumerating it
        ' directly would throw.
        For Each readAlert As alert In AlertList.Where(Function(a) a.AlertRead = "Y").ToList
            AlertList.Remove(readAlert)
        Next
    End Sub

End Class

Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Wpf.Ui.Controls

Public Class userdetails
    Implements INotifyPropertyChanged



    ''' <summary>
    ''' Writes the backing fields directly instead of the properties, so loading raises no
    ''' PropertyChanged and saves nothing back; AlphaConnected starts False without raising
    ''' AlphaConnectedChanged.
    ''' </summary>
    Public Sub LoadProfile()
        _Username = My.Settings.Username
        _Password = My.Settings.Password
        _Volume = My.Settings.Volume
        _AlphaConnected = False

        ' An empty or whitespace stored ratio falls back to Best Fit, which is one of the entries
        ' in AspectRatioOptions.
        If String.IsNullOrWhiteSpace(My.Settings.AspectRatio) Then
            _DefaultAspectRatio = "Best Fit"
        Else
            _DefaultAspectRatio = My.Settings.AspectRatio
        End If

        _RecordingType = My.Settings.RecordingType
        _StreamType = My.Settings.StreamType

        _RecordingFolder = My.Settings.RecordingFolder
        ' GetFreeSpace reads RecordingFolder.Length, so it runs only for a non-empty folder;
        ' otherwise RecordFolderFreeDriveSpace stays unset after loading.
        If Not String.IsNullOrEmpty(RecordingFolder) Then
            GetFreeSpace()
        End If


        ' The stored mode is turned from its digit form into the display label, e.g. a stored 2
        ' becomes VOD (Series).
        _DefaultStartMode = ConvertDefaultStartup(My.Settings.DefaultStartMode, "FromSettings")
        _LastAlphaLoginDateTime = Nothing
    End Sub

    ''' <summary>
    ''' Raised by the AlphaConnected setter, after PropertyChanged, carrying the new value, and only
    ''' when the value actually changes.
    ''' </summary>
    Public Event AlphaConnectedChanged(value As Boolean)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Username As String
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            ' The new name is stored and saved only when it differs, so reassigning the same name
            ' neither notifies nor writes the settings file.
            If Not _Username = value Then
                _Username = value

                My.Settings.Username = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Username)))

                My.Settings.Username = value
                My.Settings.Save()
            End If

        End Set
    End Property

    Private _Password As String
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            If Not _Password = value Then
                _Password = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Password)))


                My.Settings.Password = value
                My.Settings.Save()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by GetSubInfo to a date string or to Unlimited on success, and to an empty string on
    ''' failure; it is not persisted.
    ''' </summary>
    Private _SubExpiryDate As String
    Public Property SubExpiryDate As String
        Get
            Return _SubExpiryDate
        End Get
        Set(value As String)
            If Not _SubExpiryDate = value Then
                _SubExpiryDate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SubExpiryDate)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Byte caps the count at 255; GetSubInfo fills it from the JSON active_cons value and zeroes
    ''' it when the query fails.
    ''' </summary>
    Private _SubActiveConnections As Byte
    Public Property SubActiveConnections As Byte
        Get
            Return _SubActiveConnections
        End Get
        Set(value As Byte)
            If Not _SubActiveConnections = value Then
                _SubActiveConnections = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SubActiveConnections)))
            End If
        End Set
    End Property

    Private _SubMaxConnections As Byte
    Public Property SubMaxConnections As Byte
        Get
            Return _SubMaxConnections
        End Get
        Set(value As Byte)
            If Not _SubMaxConnections = value Then
                _SubMaxConnections = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SubMaxConnections)))
            End If
        End Set
    End Property

    Private _ChannelFileDate As String
    Public Property ChannelFileDate As String
        Get
            Return _ChannelFileDate
        End Get
        Set(value As String)
            If Not _ChannelFileDate = value Then
                _ChannelFileDate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ChannelFileDate)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not persisted: LoadProfile starts it False each run, and GetSubInfo sets it True only after
    ''' the response has been parsed and read.
    ''' </summary>
    Private _AlphaConnected As Boolean
    Public Property AlphaConnected As Boolean
        Get
            Return _AlphaConnected
        End Get
        Set(value As Boolean)
            If Not _AlphaConnected = value Then
                _AlphaConnected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AlphaConnected)))
                'auto start pause connections sub uses
                RaiseEvent AlphaConnectedChanged(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Byte limits the stored volume to 0 through 255, and each change is saved to My.Settings
    ''' immediately.
    ''' </summary>
    Private _Volume As Byte
    Public Property Volume As Byte
        Get
            Return _Volume
        End Get
        Set(value As Byte)
            If Not _Volume = value Then
                _Volume = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Volume)))
                My.Settings.Volume = value
                My.Settings.Save()
            End If
        End Set
    End Property

    Private _DefaultAspectRatio As String
    Public Property DefaultAspectRatio As String
        Get
            Return _DefaultAspectRatio
        End Get
        Set(value As String)
            If Not _DefaultAspectRatio = value Then
                _DefaultAspectRatio = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DefaultAspectRatio)))

                My.Settings.AspectRatio = value
                My.Settings.Save()
            End If
        End Set
    End Property

    Private _RecordingType As String
    Public Property RecordingType As String
        Get
            Return _RecordingType
        End Get
        Set(value As String)
            If Not _RecordingType = value Then
                _RecordingType = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RecordingType)))

                My.Settings.RecordingType = value
                My.Settings.Save()
            End If
        End Set
    End Property

    Private _StreamType As String
    Public Property StreamType As String
        Get
            Return _StreamType
        End Get
        Set(value As String)
            If Not _StreamType = value Then
                _StreamType = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StreamType)))

                My.Settings.StreamType = value
                My.Settings.Save()
            End If
        End Set
    End Property

    Private _RecordingFolder As String
    Public Property RecordingFolder As String
        Get
            Return _RecordingFolder
        End Get
        Set(value As String)
            ' The field keeps the lowercased path while My.Settings keeps the value as given;
            ' GetFreeSpace uppercases the drive prefix before matching, so the case difference
            ' does not affect the lookup.
            If Not _RecordingFolder = value Then
                _RecordingFolder = value.ToLower
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RecordingFolder)))

                My.Settings.RecordingFolder = value
                My.Settings.Save()

                ' Recomputes RecordFolderFreeDriveSpace for the new folder, which raises that
                ' property's own PropertyChanged.
                GetFreeSpace()
            End If
        End Set
    End Property

    Private _DefaultStartMode As String
    Public Property DefaultStartMode As String
        Get
            Return _DefaultStartMode
        End Get
        Set(value As String)

            If Not _DefaultStartMode = value Then
                _DefaultStartMode = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DefaultStartMode)))

                ' The display label is saved in its digit form, e.g. Live TV is saved as 1, the
                ' reverse of the mapping LoadProfile applies.
                My.Settings.DefaultStartMode = ConvertDefaultStartup(value, "ToSettings")
                My.Settings.Save()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Human-readable free space such as 12.34 GB, or UNKNOWN; only GetFreeSpace assigns it.
    ''' </summary>
    Private _RecordFolderFreeDriveSpace As String
    Public Property RecordFolderFreeDriveSpace As String
        Get
            Return _RecordFolderFreeDriveSpace
        End Get
        Set(value As String)
            If Not _RecordFolderFreeDriveSpace = value Then
                _RecordFolderFreeDriveSpace = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RecordFolderFreeDriveSpace)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the local time of the last successful query as text; it is cleared to Nothing on load
    ''' and on a failed GetSubInfo.
    ''' </summary>
    Private _LastAlphaLoginDateTime As String
    Public Property LastAlphaLoginDateTime As String
        Get
            Return _LastAlphaLoginDateTime
        End Get
        Set(value As String)
            If Not _LastAlphaLoginDateTime = value Then
                _LastAlphaLoginDateTime = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastAlphaLoginDateTime)))
            End If
        End Set
    End Property


    Public Sub New()
        LoadProfile()
    End Sub

    ''' <summary>
    ''' Choices offered for the aspect ratio; the Best Fit fallback used by LoadProfile is among
    ''' them.
    ''' </summary>
    Public Property AspectRatioOptions As New List(Of String) From {"Default", "Fill", "Best Fit", "16:9", "4:3"}
    ''' <summary>
    ''' These labels must match the cases in ConvertDefaultStartup for a selection to round-trip
    ''' through settings.
    ''' </summary>
    Public Property DefaultStartModeOptions As New List(Of String) From {"None", "Live TV", "VOD (Series)", "VOD (Movies)"}

    ''' <summary>
    ''' Compares against lower-case codes, so a stored value in another case, such as TS, leaves
    ''' both recording checks False.
    ''' </summary>
    Public ReadOnly Property RecTypeIsTSChecked As Boolean
        Get
            Return Me.RecordingType = "ts"
        End Get
    End Property

    Public ReadOnly Property RecTypeIsMP4Checked As Boolean
        Get
            Return Me.RecordingType = "mp4"
        End Get
    End Property

    Public ReadOnly Property StreamTypeIsTSChecked As Boolean
        Get
            Return Me.StreamType = "ts"
        End Get
    End Property

    Public ReadOnly Property StreamTypeIsHLSChecked As Boolean
        Get
            Return Me.StreamType = "hls"
        End Get
    End Property

    ''' <summary>
    ''' Matches the folder's first three characters, uppercased, against each drive root name. For
    ''' example, d:\recordings gives D:\, and 53,687,091,200 free bytes divided by 1024 three times
    ''' shows as 50.00 GB. A folder shorter than three characters, or one with no matching drive
    ''' root, ends at UNKNOWN.
    ''' </summary>
    Public Sub GetFreeSpace()
        Dim arrDrives() As DriveInfo = DriveInfo.GetDrives
        For Each Drive In arrDrives
            If RecordingFolder.Length >= 3 AndAlso Drive.Name = RecordingFolder.Substring(0, 3).ToUpper Then
                RecordFolderFreeDriveSpace = (Drive.AvailableFreeSpace / 1024 / 1024 / 1024).ToString("n2") & " GB"
                Exit Sub
            End If
        Next

        RecordFolderFreeDriveSpace = "UNKNOWN"
    End Sub

    ''' <summary>
    ''' Maps start modes between display labels and the digits kept in settings. The ToSettings
    ''' direction turns a label into an Integer from 0 to 3, and any other direction turns a digit
    ''' string back into a label. An unmatched input reaches the end with no Return, so the result
    ''' is Nothing.
    ''' </summary>
    Public Function ConvertDefaultStartup(strMode As String, strDirection As String)
        If strDirection = "ToSettings" Then
            Select Case strMode
                Case "None"
                    Return 0
                Case "Live TV"
                    Return 1
                Case "VOD (Series)"
                    Return 2
                Case "VOD (Movies)"
                    Return 3
            End Select
        Else
            Select Case strMode
                Case "0"
                    Return "None"
                Case "1"
                    Return "Live TV"
                Case "2"
                    Return "VOD (Series)"
                Case "3"
                    Return "VOD (Movies)"
            End Select
        End If

        'These are control values now
        'None
        'Live TV
        'VOD (Series)
        'VOD (Movies)
    End Function

    ''' <summary>
    ''' With either credential empty it only shows a message and changes nothing. On any exception
    ''' from the request, the parse or a conversion, it shows one combined message and resets the
    ''' connection state to disconnected defaults.
    ''' </summary>
    Public Async Function GetSubInfo() As Task
        If String.IsNullOrEmpty(Username) Or String.IsNullOrEmpty(Password) Then
            ShowMessageBox("Enter Username and Password first!")
        Else

            Try
                Dim strAlphaData = Await GetData(MainWindow.strAlphaURL & "player_api.php?username=" & _Username & "&password=" & _Password)
                Dim jsonObject = JObject.Parse(strAlphaData)
                SubActiveConnections = jsonObject("user_info")("active_cons") 'current
                SubMaxConnections = jsonObject("user_info")("max_connections") 'have
                Dim strAlphaExpiry As String = UnixToTimeNotUTC(jsonObject("user_info")("exp_date"))

                ' The string 01/01/1970 is the Unix epoch date, and it is displayed as Unlimited
                ' instead of as a real expiry.
                If Not strAlphaExpiry = "01/01/1970" Then
                    SubExpiryDate = strAlphaExpiry
                Else
                    SubExpiryDate = "Unlimited"
                End If

                ' Set after the counts and expiry are filled, so handlers of AlphaConnectedChanged
                ' already see current values.
                AlphaConnected = True

                LastAlphaLoginDateTime = Date.Now.ToString
            Catch ex As Exception
                ShowMessageBox("Could not connect to Alpha for one of the following reasons:" & Environment.NewLine & Environment.NewLine & "Username or Password incorrect" & Environment.NewLine & "Sub may have expired" & Environment.NewLine & "The server may be down")
                AlphaConnected = False
                SubActiveConnections = 0
                SubMaxConnections = 0
                SubExpiryDate = ""
                LastAlphaLoginDateTime = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it. When blnPause is True it waits one second first, and
    ''' it does nothing unless an earlier GetSubInfo left AlphaConnected True. Only the active count
    ''' and the login time change, and failures in the request or the parse leave every value as it
    ''' was.
    ''' </summary>
    Public Async Sub GetActiveConnections(blnPause As Boolean)
        'just updates the connect info after pause time

        If blnPause Then Await Task.Delay(TimeSpan.FromSeconds(1))

        If Not AlphaConnected Then Exit Sub

        Try
            Dim strAlphaData = Await GetData(MainWindow.strAlphaURL & "player_api.php?username=" & _Username & "&password=" & _Password)
            Dim jsonObject = JObject.Parse(strAlphaData)
            SubActiveConnections = jsonObject("user_info")("active_cons") 'current
            ' Date.Now is assigned to a String property, so it is stored as text, matching what
            ' GetSubInfo stores.
            LastAlphaLoginDateTime = Date.Now
        Catch ex As Exception

        End Try


    End Sub

End Class

Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' The recording in progress: StartRecording fills it, the recording timers update its state and
''' recman shows it. Every setter raises PropertyChanged so recman's read-outs follow the timers.
''' </summary>
Public Class recordingnow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Handlers receive this object as sender and the changed property's name, so a listener such
    ''' as a binding can re-read just that one property.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When called from a property setter, the compiler fills name with that property's name, so
    ''' each setter passes only the field and the new value.
    ''' </summary>
    Private Sub SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = Nothing)
        ' The field is written before the event is raised, so a handler that reads the property
        ' already sees the new value. There is no equality check, so assigning the same value
        ' again still raises the event.
        field = value
        ' With no handlers attached, RaiseEvent does nothing, so the object works the same when
        ' nothing is bound to it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _ChannelName As String
    Public Property ChannelName As String
        Get
            Return _ChannelName
        End Get
        Set(value As String)
            SetField(_ChannelName, value)
        End Set
    End Property

    Private _ProgrammeName As String
    Public Property ProgrammeName As String
        Get
            Return _ProgrammeName
        End Get
        Set(value As String)
            SetField(_ProgrammeName, value)
        End Set
    End Property

    Private _Filename As String
    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            SetField(_Filename, value)
        End Set
    End Property

    Private _RecordPath As String
    Public Property RecordPath As String
        Get
            Return _RecordPath
        End Get
        Set(value As String)
            SetField(_RecordPath, value)
        End Set
    End Property

    Private _RecordingType As String
    Public Property RecordingType As String
        Get
            Return _RecordingType
        End Get
        Set(value As String)
            SetField(_RecordingType, value)
        End Set
    End Property

    ''' <summary>
    ''' Start and stop times are held as text, not dates; whatever string is assigned is stored and
    ''' shown exactly as given.
    ''' </summary>
    Private _StartDateTime As String
    Public Property StartDateTime As String
        Get
            Return _StartDateTime
        End Get
        Set(value As String)
            SetField(_StartDateTime, value)
        End Set
    End Property

    Private _StopDateTime As String
    Public Property StopDateTime As String
        Get
            Return _StopDateTime
        End Get
        Set(value As String)
            SetField(_StopDateTime, value)
        End Set
    End Property

    ''' <summary>
    ''' A Byte holds 0 to 255. ClearAll resets it to 0.
    ''' </summary>
    Private _PostRecordActionCode As Byte
    Public Property PostRecordActionCode As Byte
        Get
            Return _PostRecordActionCode
        End Get
        Set(value As Byte)
            SetField(_PostRecordActionCode, value)
        End Set
    End Property

    Private _PostRecordActionString As String
    Public Property PostRecordActionString As String
        Get
            Return _PostRecordActionString
        End Get
        Set(value As String)
            SetField(_PostRecordActionString, value)
        End Set
    End Property

    Private _RecorderPreviousTime As String
    Public Property RecorderPreviousTime As String
        Get
            Return _RecorderPreviousTime
        End Get
        Set(value As String)
            SetField(_RecorderPreviousTime, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False and is set back to False by ClearAll, the same as a new instance.
    ''' </summary>
    Private _RecorderWarning As Boolean
    Public Property RecorderWarning As Boolean
        Get
            Return _RecorderWarning
        End Get
        Set(value As Boolean)
            SetField(_RecorderWarning, value)
        End Set
    End Property

    Private _RecorderState As String
    Public Property RecorderState As String
        Get
            Return _RecorderState
        End Get
        Set(value As String)
            SetField(_RecorderState, value)
        End Set
    End Property

    Private _RecordingBitRate As String
    Public Property RecordingBitRate As String
        Get
            Return _RecordingBitRate
        End Get
        Set(value As String)
            SetField(_RecordingBitRate, value)
        End Set
    End Property

    ''' <summary>
    ''' A Long rather than an Integer, because an Integer stops at 2,147,483,647, about 2 GB, which
    ''' a long recording can pass.
    ''' </summary>
    Private _BytesRead As Long
    Public Property BytesRead As Long
        Get
            Return _BytesRead
        End Get
        Set(value As Long)
            SetField(_BytesRead, value)
        End Set
    End Property

    ''' <summary>
    ''' Empties every field, so nothing of one recording is shown for the next.
    ''' </summary>
    Public Sub ClearAll()
        ' Resetting goes through the properties rather than the backing fields, so each one raises
        ' its own PropertyChanged: fourteen events in all, one per property. Every bound read-out
        ' then blanks out.
        ChannelName = Nothing
        ProgrammeName = Nothing
        Filename = Nothing
        RecordPath = Nothing
        RecordingType = Nothing
        StartDateTime = Nothing
        StopDateTime = Nothing
        PostRecordActionCode = 0
        PostRecordActionString = Nothing
        RecorderPreviousTime = Nothing
        RecorderWarning = False
        RecorderState = Nothing
        RecordingBitRate = Nothing
        ' After this line, every property matches a freshly constructed instance: strings are
        ' Nothing, numbers are 0 and the flag is False.
        BytesRead = 0
    End Sub
End Class

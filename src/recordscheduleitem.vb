' Holds one scheduled recording as exchanged in JSON through Newtonsoft attributes. The epoch
' start/stop, stream, channel, programme, schedule id and post-action code map to lowercase keys.
' DateTimeStart, DateTimeStop, PostRecordActionString and RecordType have no attribute, so they
' serialize under their own property names.
Imports Newtonsoft.Json

Public Class recordscheduleitem

    <JsonProperty("recstarttime")>
    Public Property EpochStart As String

    <JsonProperty("recstoptime")>
    Public Property EpochStop As String

    Private _DateTimeStart As String

    ''' <summary>
    ''' Plain string with an explicit backing field; nothing here derives it from EpochStart.
    ''' </summary>
    Public Property DateTimeStart() As String
        Get
            Return _DateTimeStart
        End Get
        Set(ByVal value As String)
            _DateTimeStart = value
        End Set
    End Property

    Private _DateTimeStop As String

    Public Property DateTimeStop() As String
        Get
            Return _DateTimeStop
        End Get
        Set(ByVal value As String)
            _DateTimeStop = value
        End Set
    End Property

    <JsonProperty("streamid")>
    Public Property StreamId As String

    <JsonProperty("channelname")>
    Public Property ChannelName As String

    <JsonProperty("progname")>
    Public Property ProgrammeName As String

    <JsonProperty("scheduleid")>
    Public Property ScheduleHash As String

    ''' <summary>
    ''' Byte, so a JSON number outside 0–255 will not convert.
    ''' </summary>
    <JsonProperty("postaction")>
    Public Property PostRecordActionCode As Byte

    Public Property PostRecordActionString As String

    Public Property RecordType As String
End Class

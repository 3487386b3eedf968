Imports System.ComponentModel

''' <summary>
''' One programme read from an EPG file by epgmodule. The epochs are Unix seconds as text; StartTime
''' and StopTime are "HH:mm", or "dd/MM/yyyy HH:mm" for search results.
''' </summary>
Public Class epg_programme
    <Browsable(False)> Public Property EPGId As String
    Public Property ProgrammeName As String
    <Browsable(False)> Public Property ProgrammeDescription As String
    <Browsable(False)> Public Property StartEpoch As String
    <Browsable(False)> Public Property StopEpoch As String
    Public Property StartTime As String
    Public Property StopTime As String

    ''' <summary>
    ''' Running time from the epochs as "h:mm", e.g. 5400 seconds gives "1:30".
    ''' </summary>
    Public ReadOnly Property ProgrammeLength As String
        Get
            Return TimeSpan.FromSeconds(Val(StopEpoch) - Val(StartEpoch)).ToString("h\:mm")
        End Get
    End Property
End Class

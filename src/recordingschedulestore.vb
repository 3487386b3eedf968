Imports System.Collections.ObjectModel

''' <summary>
''' The recording schedule, shared process-wide through Instance. Entry 0 is always the next
''' recording: the clock timer and StartRecording read it.
''' </summary>
Public Class recordingschedulestore

    Private Shared ReadOnly _instance As New recordingschedulestore()
    Public Shared ReadOnly Property Instance As recordingschedulestore
        Get
            Return _instance
        End Get
    End Property

    Public Property RecordingScheduleList As New ObservableCollection(Of recordscheduleitem)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sorts the schedule by start in place (recman's grid is bound to it), shows the next
    ''' recording in the main window's lblQueueNext and keeps the PC awake while one is due.
    ''' </summary>
    Public Sub SortAndSetLabel(strRecordingFolder As String)
        Dim sorted = RecordingScheduleList.OrderBy(Function(r) CDate(r.DateTimeStart)).ToList
        For i As Integer = 0 To sorted.Count - 1
            RecordingScheduleList.Move(RecordingScheduleList.IndexOf(sorted(i)), i)
        Next

        Dim mw As MainWindow = CType(Application.Current.MainWindow, MainWindow)
        If RecordingScheduleList.Count = 0 Then
            mw.lblQueueNext.Text = "No recordings scheduled"
        Else
            Dim nextItem As recordscheduleitem = RecordingScheduleList(0)
            mw.lblQueueNext.Text = "Next recording: " & nextItem.ChannelName & " - " & nextItem.ProgrammeName & " at " & nextItem.DateTimeStart
            If String.IsNullOrEmpty(strRecordingFolder) Then mw.lblQueueNext.Text &= " (Recording Folder is not set)"
            generic.sleepDisallow()
        End If
    End Sub

End Class

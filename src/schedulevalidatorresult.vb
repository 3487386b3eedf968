''' <summary>
''' Carries a pass/fail flag plus replacement start and stop times as strings.
''' </summary>
Public Class schedulevalidatorresult
    Public Property Result As Boolean
    Public Property NewStartDateTime As String
    Public Property NewStopDateTime As String
End Class

Imports System.Runtime.InteropServices

''' <summary>
''' Keeps Windows from sleeping while recordings are running or due.
''' </summary>
Public Class powermanagement

    Private Const ES_CONTINUOUS As UInteger = &H80000000UI
    Private Const ES_SYSTEM_REQUIRED As UInteger = &H1UI

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetThreadExecutionState(esFlags As UInteger) As UInteger
    End Function

    Public Shared Sub PreventSleep()
        SetThreadExecutionState(ES_CONTINUOUS Or ES_SYSTEM_REQUIRED)
    End Sub

    Public Shared Sub AllowSleep()
        SetThreadExecutionState(ES_CONTINUOUS)
    End Sub

End Class

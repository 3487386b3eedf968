' Puts the Windows machine to sleep through the PowrProf.dll power API.
Imports System.Runtime.InteropServices

Public Class shutdownpc

    <DllImport("PowrProf.dll", SetLastError:=True)>
    Private Shared Function SetSuspendState(hibernate As Boolean, force As Boolean, disableWakeEvent As Boolean) As Boolean
    End Function

    Public Shared Sub Sleep()
        ' Requests sleep rather than hibernate, forced, with wake events still enabled.
        SetSuspendState(False, True, False)
    End Sub

End Class

Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shared across all MainWindow instances; stays Nothing until something assigns it.
    ''' </summary>
    Public Shared strUpdaterVersion As String

End Class

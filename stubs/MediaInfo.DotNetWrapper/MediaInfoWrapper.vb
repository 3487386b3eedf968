' Stands in for the MediaInfo.DotNetWrapper package. Written for this project; holds only what the program uses.
Imports LibVLCSharp.Shared

Namespace MediaInfo.DotNetWrapper

    ''' <summary>Reads the length of a local media file by letting LibVLC parse it.</summary>
    Public Class MediaInfoWrapper

        ' One LibVLC serves every file. New LibVLC() loads the native library itself
        ' (its constructor reaches Core.EnsureLoaded), so Core.Initialize() is not called here.
        Private Shared ReadOnly vlc As New Lazy(Of LibVLC)(Function() New LibVLC())
        Private Const ParseTimeoutMs As Integer = 10000

        ''' <summary>Length in milliseconds; 0 when unknown.</summary>
        Public ReadOnly Property Duration As Integer

        Public Sub New(path As String)
            Using media As New Media(vlc.Value, path, FromType.FromPath)
                Dim parsing = media.Parse(MediaParseOptions.ParseLocal, ParseTimeoutMs)
                If Not parsing.Wait(ParseTimeoutMs + 2000) Then
                    media.ParseStop()
                ElseIf media.Duration > 0 Then
                    Duration = CInt(Math.Min(media.Duration, Integer.MaxValue))
                End If
            End Using
        End Sub

    End Class

End Namespace

''' <summary>
''' Choices for playersettings' aspect ratio list: Name is shown, Value goes to the profile and
''' the player.
''' </summary>
Public Class webValueHelper

    Public Class NameValue
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Shared ReadOnly Property AspectRatioValues As List(Of NameValue) =
        (From strRatio In {"Default", "Fill", "Best Fit", "16:9", "4:3"} Select New NameValue With {.Name = strRatio, .Value = strRatio}).ToList()

End Class

' Holds one alert as read from or written to JSON, keeping its read flag behind a property that
' tells bound views when the flag changes to a different value.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class alert
    Implements INotifyPropertyChanged

    <JsonProperty("timestamp")> Public Property CreatedTimestamp As Date
    <JsonProperty("alertcode")> Public Property AlertCode As String
    <JsonProperty("paramtext")> Public Property AlertText As String
    <JsonProperty("alerthash")> Public Property AlertHash As String
    ''' <summary>
    ''' Serialized under the isread key but private, so code outside the class reads and writes the
    ''' flag only through AlertRead.
    ''' </summary>
    <JsonProperty("isread")> Private Property _AlertRead As String

    ' This is needed to raise an event when the class is updated for binds to pick up.
    Public Property AlertRead As String
        Get
            Return _AlertRead
        End Get
        Set(value As String)
            ' Setting the same value again raises no event, so bindings refresh only on a real
            ' change.
            If _AlertRead <> value Then
                _AlertRead = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AlertRead"))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

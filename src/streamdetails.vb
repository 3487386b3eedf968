' Holds the state of the stream currently playing: title, EPG now/next text, resolution, frame
' rate, bit rate, ids, favourite flag and container extension. It notifies listeners such as data
' bindings whenever one of these changes. Every setter follows the same pattern. It compares the
' incoming value with the stored one, stores it only if different, then raises PropertyChanged
' with that property's name. Repeated assignments of the same value therefore trigger no refresh.
Imports System.ComponentModel

Public Class streamdetails
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Backing fields. Within this class they are written only by the matching setters, so every
    ''' stored change is announced.
    ''' </summary>
    Private _nowPlaying As String
    Private _streamResolution As String
    Private _epgNow As String
    Private _epgNext As String
    Private _streamFPS As Decimal
    Private _streamBitRate As String
    Private _epgId As String
    Private _epgType As String
    Private _currentStreamId As String
    Private _isFavourite As Boolean
    Private _containerExtension As String

    Public Property nowPlaying As String
        Get
            Return _nowPlaying
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so changing one to
            ' the other stores nothing and raises no event.
            If _nowPlaying <> value Then
                _nowPlaying = value
                ' NameOf keeps the announced name equal to the property name, which listeners
                ' match on. Renaming the property renames the event argument with it.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(nowPlaying)))
            End If
        End Set
    End Property

    Public Property epgNow As String
        Get
            Return _epgNow
        End Get
        Set(value As String)
            If _epgNow <> value Then
                _epgNow = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(epgNow)))
            End If
        End Set
    End Property

    Public Property epgNext As String
        Get
            Return _epgNext
        End Get
        Set(value As String)
            If _epgNext <> value Then
                _epgNext = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(epgNext)))
            End If
        End Set
    End Property

    Public Property streamResolution As String
        Get
            Return _streamResolution
        End Get
        Set(value As String)
            If _streamResolution <> value Then
                _streamResolution = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(streamResolution)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal, unlike the other display values, which are strings.
    ''' </summary>
    Public Property streamFPS As Decimal
        Get
            Return _streamFPS
        End Get
        Set(value As Decimal)
            ' Decimal compares by numeric value, so setting 25.00 when 25 is stored counts as
            ' unchanged and raises nothing.
            If _streamFPS <> value Then
                _streamFPS = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(streamFPS)))
            End If
        End Set
    End Property

    Public Property streamBitRate As String
        Get
            Return _streamBitRate
        End Get
        Set(value As String)
            If _streamBitRate <> value Then
                _streamBitRate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(streamBitRate)))
            End If
        End Set
    End Property

    Public Property epgId As String
        Get
            Return _epgId
        End Get
        Set(value As String)
            If _epgId <> value Then
                _epgId = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(epgId)))
            End If
        End Set
    End Property

    Public Property epgType As String
        Get
            Return _epgType
        End Get
        Set(value As String)
            If _epgType <> value Then
                _epgType = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(epgType)))
            End If
        End Set
    End Property

    Public Property currentStreamId As String
        Get
            Return _currentStreamId
        End Get
        Set(value As String)
            ' Only a real change of id is announced, so listeners can treat the event as a switch
            ' to a different stream.
            If _currentStreamId <> value Then
                _currentStreamId = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(currentStreamId)))
            End If
        End Set
    End Property

    Public Property isFavourite As Boolean
        Get
            Return _isFavourite
        End Get
        Set(value As Boolean)
            ' Boolean compare: raises only on a true/false flip, so repeated toggles to the same
            ' state are silent.
            If _isFavourite <> value Then
                _isFavourite = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(isFavourite)))
            End If
        End Set
    End Property

    Public Property containerExtension As String
        Get
            Return _containerExtension
        End Get
        Set(value As String)
            If _containerExtension <> value Then
                _containerExtension = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(containerExtension)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so the setters work without any
    ''' listener.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

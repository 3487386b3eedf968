''' <summary>
''' One shared bookmark holder, reached through Instance because New is private.
''' </summary>
Public Class bookmarkstore


    Private Shared ReadOnly _instance As New bookmarkstore()
    Public Shared ReadOnly Property Instance As bookmarkstore
        Get
            Return _instance
        End Get
    End Property

    Public Property BookmarkList As New List(Of bookmark)


    Private Sub New()
        ' Private constructor to prevent instantiation from outside the class.
    End Sub

End Class

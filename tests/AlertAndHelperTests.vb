Imports Xunit

Public Class AlertAndHelperTests

    <Fact>
    Public Sub AlertTextComesFromItsCodeAndUnknownCodesGiveEmptyText()
        ' CStr turns Nothing into empty text too, so the second assert holds whether an unknown
        ' code gives Nothing or "".
        Assert.Equal("Your scheduled recording {0} has now finished.", CStr(alertstore.Instance.getAlertString("R004")))
        Assert.Equal("", CStr(alertstore.Instance.getAlertString("X999")))
    End Sub

    <Fact>
    Public Sub RemovingReadAlertsKeepsTheUnreadOnes()
        Dim alerts = alertstore.Instance.AlertList
        alerts.Clear()
        ' Each hash is built from the count before its Add, giving h0 to h3; the "N" (unread)
        ' ones, h1 and h3, must survive.
        For Each state In {"Y", "N", "Y", "N"}
            alerts.Add(New alert With {.AlertHash = "h" & alerts.Count, .AlertRead = state})
        Next

        alertstore.Instance.RemoveReadAlerts()

        Assert.Equal({"h1", "h3"}, alerts.Select(Function(a) a.AlertHash))
    End Sub

    <Fact>
    Public Sub FriendlyNamesConvertBothWays()
        Dim name As String = "Tom & Jerry's #1 + Friends"
        Dim friendly As String = generic.convertToFriendly(name)

        ' Worked mapping: "&" becomes "^", "'" becomes "!", "#" becomes "£", "+" becomes "~" and
        ' spaces become "_".
        Assert.Equal("Tom_^_Jerry!s_£1_~_Friends", friendly)
        Assert.Equal(name, generic.convertFromFriendly(friendly))
        ' "/" also becomes "_", the mark used for a space, so this result would convert back as
        ' "AC DC" rather than "AC/DC".
        Assert.Equal("AC_DC", generic.convertToFriendly("AC/DC"))
    End Sub

    <Fact>
    Public Sub StableHashIsTheSameForTheSameInput()
        Assert.Equal(generic.GetStableHash("user93"), generic.GetStableHash("user93"))
        Assert.NotEqual(generic.GetStableHash("user93"), generic.GetStableHash("user94"))
    End Sub

End Class

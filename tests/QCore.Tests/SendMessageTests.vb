''' <summary>
''' Checks that SendMessage returns 0 and writes one AlertNotification row with sender, recipient,
''' subject and text, leaving fromModuleID and WddCode at 0. It must return -1 when the insert
''' fails.
''' </summary>
Public Class SendMessageTests
    Inherits DatabaseTest

    <Fact>
    Public Sub WritesOneAlertForTheUser()
        Assert.Equal(0, Access.SendMessage("clerk", "boss", "Stock", "It's low", DbName))

        Dim alerts = Query("SELECT * FROM AlertNotification")
        Assert.Equal(1, alerts.Rows.Count)
        Dim row = alerts.Rows(0)
        Assert.Equal("clerk", CStr(row("fromUsercd")))
        Assert.Equal("boss", CStr(row("toUserCd")))
        Assert.Equal("Stock", CStr(row("Subject")))
        Assert.Equal("It's low", CStr(row("UserText")))
        Assert.Equal(0, CInt(row("fromModuleID")))
        Assert.Equal(0, CInt(row("WddCode")))
    End Sub

    <Fact>
    Public Sub FailedInsertGivesMinusOne()
        ' Dropping the table makes the insert fail, and the test expects -1 from the call.
        Query("DROP TABLE AlertNotification")
        Assert.Equal(-1, Access.SendMessage("clerk", "boss", "Stock", "Low", DbName))
    End Sub
End Class

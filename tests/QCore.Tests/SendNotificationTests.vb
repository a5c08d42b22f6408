''' <summary>
''' Checks how SendNotification routes a sales order draft through approval templates. The
''' constructor builds template 1 for clerk, with stages 10 and 20, and a separate template 2. Each
''' test reads appstatus, AlertNotification and the salesorder header to see who was notified and
''' which stage the draft reached. SendOnFromStageOne puts the draft at stage 1 first, so those
''' tests exercise the move to stage 2.
''' </summary>
Public Class SendNotificationTests
    Inherits DatabaseTest

    ' clerk's sales orders follow template 1: stage 10 (approvers one and two), then stage 20
    ' (approver three). Template 2 is not clerk's; its stage 2 is stage 30 (approver nobody).
    Public Sub New()
        Query("INSERT INTO users (userID, usercd) VALUES (@p0, @p1), (@p2, @p3), (@p4, @p5), (@p6, @p7), (@p8, @p9)",
              1, "clerk", 2, "one", 3, "two", 4, "three", 5, "nobody")
        Query("INSERT INTO appTemplate (wtmCode, conds, isactive) VALUES (@p0, @p1, @p0), (@p2, @p3, @p0)", 1, "N", 2, "Y")
        Query("INSERT INTO apptemp1 (wtmCode, userID) VALUES (@p0, @p0)", 1)
        ' Rows are (template, stage, SortID): template 1 has stage 10 at SortID 1 and stage 20 at
        ' SortID 2, and template 2 has stage 30 at SortID 2, so template 2's stage 2 means stage
        ' 30.
        Query("INSERT INTO apptemp2 (wtmCode, wstCode, SortID) VALUES (@p0, @p1, @p0), (@p0, @p2, @p3), (@p3, @p4, @p3)", 1, 10, 20, 2, 30)
        Query("INSERT INTO apptemp3 (wtmCode, transType) VALUES (@p0, @p1)", 1, UserAccess.QObjModules.SalesOrder)
        Query("INSERT INTO appstage (wstCode, MaxReqr, MaxRejReqr) VALUES (@p0, @p1, @p2), (@p3, @p2, @p2), (@p4, @p2, @p2)", 10, 2, 1, 20, 30)
        Query("INSERT INTO appstagel (wstCode, userID) VALUES (@p0, @p1), (@p0, @p2), (@p3, @p4), (@p5, @p6)", 10, 2, 3, 20, 4, 30, 5)
        Query("INSERT INTO menu (menuID, tableHeader) VALUES (@p0, @p1)", UserAccess.QObjModules.SalesOrder, "salesorder")
        Query("INSERT INTO salesorder (draftNo, documentDate, totalBeforeDiscount, approvalStat) VALUES (@p0, @p1, @p2, @p3)", "D1", New DateTime(2026, 12, 1), 100, 0)
    End Sub

    <Fact>
    Public Sub NewDraftGoesToEveryStageOneApprover()
        Assert.Equal(0, Access.SendNotification("clerk", UserAccess.QObjModules.SalesOrder, "D1", "Please approve", DbName))

        Dim sent = Query("SELECT s.*, a.toUserCd, a.Subject, a.UserText, a.fromModuleID FROM appstatus s " &
                         "JOIN AlertNotification a ON a.WddCode = s.WddCode ORDER BY s.toUserID")
        Assert.Equal(2, sent.Rows.Count)
        Assert.Equal(2, Query("SELECT * FROM AlertNotification").Rows.Count)
        ' Each stage-10 approver, user 2 "one" and user 3 "two", gets one appstatus row joined to
        ' one alert.
        Assert.Equal({"2 one", "3 two"}, sent.Rows.Cast(Of DataRow).Select(Function(r) r("toUserID") & " " & r("toUserCd")))
        Dim row = sent.Rows(0)
        Assert.Equal(1, CInt(row("fromuserID")))
        Assert.Equal(1, CInt(row("WtmCode")))
        Assert.Equal(10, CInt(row("CurrStep")))
        Assert.Equal(2, CInt(row("MaxReqr")))
        Assert.Equal("P", CStr(row("Status")))
        Assert.Equal(New DateTime(2026, 12, 1), CDate(row("DocDate")))
        Assert.Equal("Please approve", CStr(row("UserText")))
        Assert.Equal(CInt(UserAccess.QObjModules.SalesOrder), CInt(row("fromModuleID")))

        Dim header = Query("SELECT approvalStat, noOfStages, currentStage FROM salesorder").Rows(0)
        ' After the first send the header reads approvalStat 1, noOfStages 2 (template 1 has two
        ' stages) and currentStage 1.
        Assert.Equal({1, 2, 1}, header.ItemArray.Select(Function(v) CInt(v)))
    End Sub

    ' Sends clerk's draft D1, already at stage 1, on and returns the columns of the one appstatus row.
    Private Function SendOnFromStageOne(ByVal columns As String) As Integer()
        ' Status and stage 1 mark a draft already in approval at SortID 1, so the send should move
        ' it to SortID 2.
        Query("UPDATE salesorder SET approvalStat = @p0, currentStage = @p0", 1)
        Assert.Equal(0, Access.SendNotification("clerk", UserAccess.QObjModules.SalesOrder, "D1", "Next", DbName))
        Dim sent = Query("SELECT " & columns & " FROM appstatus")
        Assert.Equal(1, sent.Rows.Count)
        Return sent.Rows(0).ItemArray.Select(Function(v) CInt(v)).ToArray()
    End Function

    <Fact>
    Public Sub DraftAtStageOneGoesToStageTwo()
        ' Template 1's SortID 2 is stage 20, whose only approver is user 4 "three".
        Assert.Equal({4, 20}, SendOnFromStageOne("toUserID, CurrStep"))
        Assert.Equal(2, CInt(Query("SELECT currentStage FROM salesorder").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DraftInApprovalFollowsOnlyItsOwnTemplatesConditions()
        ' Template 2's total condition would send the draft to template 2's stage 2; clerk's own
        ' condition moves it to stage 2 of template 1.
        Query("UPDATE appTemplate SET conds = @p0 WHERE wtmCode = @p1", "Y", 1)
        ' This binds two rows: template 1 condition 1 with opCode 2 and "Max 0", and template 2
        ' condition 1 with opCode 4 and "Max 1000".
        Query("INSERT INTO apptemp4 (wtmCode, CondId, opCode, opValue) VALUES (@p0, @p0, @p1, @p2), (@p1, @p0, @p3, @p4)", 1, 2, "Max 0", 4, "Max 1000")
        Assert.Equal({1, 4}, SendOnFromStageOne("WtmCode, toUserID"))
    End Sub

    <Fact>
    Public Sub LineOverTheDiscountLimitRoutesTheDraftThoughALaterLineIsUnder()
        ' The discount lookup names template 2, whose discount condition is the first stored, so a
        ' line over the limit sends the draft to template 2's stage 2.
        Query("UPDATE appTemplate SET conds = @p0 WHERE wtmCode = @p1", "Y", 1)
        ' Both rows are condition 1, opCode 1, "Max 10"; template 2's row is inserted before
        ' template 1's.
        Query("INSERT INTO apptemp4 (wtmCode, CondId, opCode, opValue) VALUES (@p0, @p1, @p1, @p2), (@p1, @p1, @p1, @p2)", 2, 1, "Max 10")
        ' Discount 15 is over the cap of 10, and the later line at 5 must not undo that.
        Query("INSERT INTO salesorderl (transNo, discount) VALUES (@p0, @p1), (@p0, @p2)", "D1", 15, 5)
        ' WtmCode 2 with user 5 "nobody" means the draft went to template 2's stage 30.
        Assert.Equal({2, 5}, SendOnFromStageOne("WtmCode, toUserID"))
    End Sub

    <Fact>
    Public Sub UserWithNoActiveTemplateGetsOneAndNothingIsWritten()
        ' "nobody" is in no apptemp1 row, so no template applies; the expected 1 comes with no
        ' rows written and approvalStat still 0.
        Assert.Equal(1, Access.SendNotification("nobody", UserAccess.QObjModules.SalesOrder, "D1", "Please", DbName))

        Assert.Equal(0, Query("SELECT * FROM appstatus").Rows.Count)
        Assert.Equal(0, Query("SELECT * FROM AlertNotification").Rows.Count)
        Assert.Equal(0, CInt(Query("SELECT approvalStat FROM salesorder").Rows(0)(0)))
    End Sub
End Class

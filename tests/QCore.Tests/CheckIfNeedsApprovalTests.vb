Public Class CheckIfNeedsApprovalTests
    Inherits DatabaseTest

    ' clerk follows a conds N template; seller a conds Y template whose condition 4, opCode 1, caps
    ' a line discount at 10 (opValue holds its number from the 5th character on).
    Public Sub New()
        Query("INSERT INTO users (userID, usercd) VALUES (@p0, @p1), (@p2, @p3)", 1, "clerk", 2, "seller")
        Query("INSERT INTO appTemplate (wtmCode, conds, isactive) VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 1, "N", 1, 2, "Y", 1)
        Query("INSERT INTO apptemp1 (wtmCode, userID) VALUES (@p0, @p0), (@p1, @p1)", 1, 2)
        Query("INSERT INTO apptemp3 (wtmCode, transType) VALUES (@p0, @p2), (@p1, @p2)", 1, 2, UserAccess.QObjModules.SalesOrder)
        Query("INSERT INTO apptemp4 (wtmCode, CondId, opCode, opValue) VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7)", 1, 1, 0, "Max 0", 2, 4, 1, "Max 10")
        Query("INSERT INTO salesorderl (transNo, usercd, discount) VALUES (@p0, @p2, @p3), (@p1, @p2, @p4)", "SO1", "SO2", "seller", 15, 10)
    End Sub

    <Fact>
    Public Sub CondsNTemplateNeedsApproval()
        Assert.True(Access.CheckIfNeedsApproval("clerk", UserAccess.QObjModules.SalesOrder, DbName))
    End Sub

    <Fact>
    Public Sub DiscountOverTheLimitNeedsApprovalAndOneEqualToItDoesNot()
        Assert.True(Access.CheckIfNeedsApproval("seller", UserAccess.QObjModules.SalesOrder, DbName, "SO1"))
        Assert.False(Access.CheckIfNeedsApproval("seller", UserAccess.QObjModules.SalesOrder, DbName, "SO2"))
    End Sub
End Class

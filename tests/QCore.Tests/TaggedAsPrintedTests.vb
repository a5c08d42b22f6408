''' <summary>
''' Checks that TaggedAsPrinted stamps the salesorder row with IsPrinted, the printing user and a
''' time. A second print keeps the first user. A module whose menu row has an empty tableHeader
''' returns False.
''' </summary>
Public Class TaggedAsPrintedTests
    Inherits DatabaseTest

    Public Sub New()
        Query("INSERT INTO menu (menuID, tableHeader) VALUES (@p0, @p1), (@p2, @p3)",
              UserAccess.QObjModules.SalesOrder, "salesorder", UserAccess.QObjModules.Delivery, "")
        Query("INSERT INTO salesorder (transNo) VALUES (@p0)", "SO1")
    End Sub

    <Fact>
    Public Sub StampsTheDocumentOnceKeepingTheFirstPrint()
        Assert.True(Access.TaggedAsPrinted(UserAccess.QObjModules.SalesOrder, "SO1", "clerk", DbName))
        ' The second call still returns True, yet printedByUser must remain "clerk".
        Assert.True(Access.TaggedAsPrinted(UserAccess.QObjModules.SalesOrder, "SO1", "other", DbName))

        Dim row = Query("SELECT IsPrinted, printedByUser, dtPrinted FROM salesorder").Rows(0)
        Assert.Equal(1, CInt(row("IsPrinted")))
        Assert.Equal("clerk", CStr(row("printedByUser")))
        Assert.IsType(Of DateTime)(row("dtPrinted"))
    End Sub

    <Fact>
    Public Sub ModuleWithNoHeaderTableGivesFalse()
        Assert.False(Access.TaggedAsPrinted(UserAccess.QObjModules.Delivery, "SO1", "clerk", DbName))
    End Sub
End Class

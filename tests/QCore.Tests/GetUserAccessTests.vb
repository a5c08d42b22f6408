''' <summary>
''' Checks that GetUserAccess reads a module's access type from the role tied to the user. Clerk
''' gets role 1 with FullAccess to sales orders, ReadOnly to deliveries and a NULL type for returns.
''' The tests expect NoAccess both for that NULL and for a module with no roleaccess row.
''' </summary>
Public Class GetUserAccessTests
    Inherits DatabaseTest

    Public Sub New()
        Query("INSERT INTO roles (roleID) VALUES (@p0)", 1)
        Query("INSERT INTO users (userID, usercd, roleID) VALUES (@p0, @p1, @p0)", 1, "clerk")
        ' @p5 binds role 1 in every row, so all three rows belong to one role, and the returns row
        ' stores NULL on purpose.
        Query("INSERT INTO roleaccess (roleID, moduleID, AccessType) VALUES (@p5, @p0, @p1), (@p5, @p2, @p3), (@p5, @p4, NULL)",
              UserAccess.QObjModules.SalesOrder, "FullAccess", UserAccess.QObjModules.Delivery, "ReadOnly", UserAccess.QObjModules.Returns, 1)
    End Sub

    <Fact>
    Public Sub ReadsTheRolesAccessToAModule()
        Assert.Equal(UserAccess.AccessType.FullAccess, Access.GetUserAccess("clerk", UserAccess.QObjModules.SalesOrder, DbName))
        Assert.Equal(UserAccess.AccessType.ReadOnly, Access.GetUserAccess("clerk", UserAccess.QObjModules.Delivery, DbName))
    End Sub

    <Fact>
    Public Sub NullAccessTypeOrNoRoleRowGivesNoAccess()
        Assert.Equal(UserAccess.AccessType.NoAccess, Access.GetUserAccess("clerk", UserAccess.QObjModules.Returns, DbName))
        Assert.Equal(UserAccess.AccessType.NoAccess, Access.GetUserAccess("clerk", UserAccess.QObjModules.ARInvoice, DbName))
    End Sub
End Class

''' <summary>
''' Checks that AddUser appends to Users in call order and that its decimal arguments come back as
''' strings, so 101D reads "101" in userCD and 5D reads "5" in usernm.
''' </summary>
Public Class QCoreUsersTests
    <Fact>
    Public Sub AddUserKeepsUsersInOrderWithDecimalsAsStrings()
        Dim list As New QCoreUsers
        list.AddUser("7", 101D, 5D, "BR1", "pw")
        list.AddUser("8", 102D, 6D, "BR2", "pw2")

        Assert.Equal(2, list.Users.Count)
        Assert.Equal("7", list.Users(0).userID)
        Assert.Equal("101", list.Users(0).userCD)
        Assert.Equal("5", list.Users(0).usernm)
        Assert.Equal("BR1", list.Users(0).brCode)
        Assert.Equal("8", list.Users(1).userID)
        Assert.Equal("102", list.Users(1).userCD)
    End Sub
End Class
